' Runs a step-by-step firmware update wizard over a serial link. It finds a USB serial adapter,
' opens it as a COM port, waits for the device to report its version, then streams one of two
' embedded images to it in chunks. btn_yes_Click is a state machine on my_step that advances by
' calling itself. Step 2 spins until Timer1_Tick, which polls the port, sets flg_code_ok.
' btnSend_Click splits the chosen image at every &H45 byte and waits for an acknowledgement char
' after each chunk. Open_com must run before Timer1_Tick or btnSend_Click touch RS232.
Imports System.IO.Ports
Imports System.IO

Public Class Form_cn
    Private mBaudRate As Integer
    Private mParity As Parity
    Private mDataBit As Integer
    Private mStopbit As StopBits
    Private mPortName As String
    ''' <summary>
    ''' Stays Nothing until Open_com creates it, so every handler that uses it depends on wizard
    ''' step 1 having run first.
    ''' </summary>
    Private WithEvents RS232 As SerialPort
    Private fName, Buf_ver As String
    Private intByte() As Integer
    Private bteRead() As Byte = {0}
    Private dataByte(800000) As Byte
    ''' <summary>
    ''' Holds the offset of every &amp;H45 byte in the current image; btnSend_Click resizes it with
    ''' ReDim to exactly that count.
    ''' </summary>
    Private data_index(100000) As Integer
    Protected m_hPort As Integer
    ''' <summary>
    ''' Selects the image to send: 0 for the first embedded resource, 1 for the second.
    ''' </summary>
    Dim file_check_num As Int16 = 0
    ''' <summary>
    ''' True only during the recursive call in btnSend_Click, where it makes the handshake be
    ''' skipped and a passing reply be used instead.
    ''' </summary>
    Dim flg_sure As Boolean = False
    ''' <summary>
    ''' Wizard step, 0 through 5; Open_com sets -1 on failure, which step 1 turns into program exit.
    ''' </summary>
    Dim my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick once a version reply is accepted; wizard step 2 loops until it turns
    ''' true.
    ''' </summary>
    Dim flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts successful downloads; a success while it is 1 ends the program.
    ''' </summary>
    Dim send_step As Integer = 0

    Private Sub Form_cn_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Label1.Visible = False
        cmbCOM.Visible = False
        Openfile.Visible = False
        FileNametxt.Visible = False
        RadioButton1.Visible = False
        RadioButton2.Visible = False
        btnSend.Visible = False
        Label2.Visible = False
        ProgressBar1.Visible = False
        Timer1.Enabled = False



        Dim logText As String = System.IO.File.ReadAllText("C:\My_setting\MiteTor\log.txt")

        ' The text is converted to a number for the comparison, so the file must hold a numeric
        ' value; 0 launches the helper and writing 1 keeps it from launching again.
        If logText = 0 Then

            Shell("CDM20600.exe", AppWinStyle.Hide)
            IO.File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)
        End If

        ' Enters the wizard at step 0 without waiting for a click.
        btn_yes_Click(sender, e)

    End Sub

    
    ''' <summary>
    ''' Opens device 0 only to read its COM port number, then opens that COM port at 57600 baud, 8
    ''' data bits, no parity, one stop bit. Failure is reported through my_step = -1 rather than an
    ''' exception.
    ''' </summary>
    Private Sub Open_com()
        Dim ftStatus As FT_STATUS, portNum As Short

        ftStatus = FT_Open(0, m_hPort)
        If ftStatus.ToString = "FT_OK" Then
        Else
            MsgBox("3G Updater未连接..请重新执行")
            my_step = -1
            Exit Sub
        End If

       

        FT_GetComPortNumber(m_hPort, portNum) 'retrieve com port number
        mPortName = "COM" + portNum.ToString
        ' The handle is used only for the port number lookup and is closed before the serial port
        ' is opened.
        FT_Close(m_hPort)


        Try
            mBaudRate = 57600
            mParity = Parity.None
            mDataBit = 8
            mStopbit = StopBits.One
            RS232 = New SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
            RS232.Encoding = System.Text.Encoding.ASCII
            '4   Port Ready
            Timer1.Enabled = True

            If RS232.IsOpen = False Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text += "3G Updater Opened." + vbCrLf

                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                ' The program ends after this box whichever button is pressed.
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1

        End Try

    End Sub

    ''' <summary>
    ''' Busy-waits DT milliseconds while pumping messages, so Timer1_Tick and button clicks can run
    ''' during the wait.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        'Call subroutine to delay for a specified time
        Dim T As Integer = Environment.TickCount 'Milliseconds since the system started.
        While (Environment.TickCount - T < DT)
            Application.DoEvents()
        End While
    End Sub


    ''' <summary>
    ''' Sends a header handshake, then the image split at &amp;H45 bytes. The device reply can
    ''' redirect the send to the first or second image through one recursive call. The outer call
    ''' then returns without downloading.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        Dim dataByte As Byte() = {0}, Sbuf As String, ok_fg As Boolean = False
        Timer1.Enabled = False
        ' The 800001-byte allocation is replaced by the resource array, so imageByte.Length is the
        ' resource's length.
        Dim i1, i2 As Int32, imageByte(800000) As Byte
        Dim fileLength As Int64 = 0

        Dim count As Integer
        Dim reply As String, sum As Integer

        Try
            If file_check_num = 0 Then

                imageByte = My.Resources._3G_FL760_Main_V2_FF_100519

            ElseIf file_check_num = 1 Then

                imageByte = My.Resources._3G_FL760_Sensor_V2_FF_100519

            End If

            ' First pass counts &H45 bytes to size data_index. Example: markers at offsets 20, 50
            ' and 90 give sum = 3 and data_index = {20, 50, 90}.
            For i2 = 0 To imageByte.Length - 1
                If imageByte(i2) = &H45 Then
                    sum += 1
                End If
            Next

            ' With no &H45 byte this makes an empty array, and the later data_index(0) access
            ' lands in the transfer's exception handler.
            ReDim data_index(sum - 1)
            sum = 0

            For i2 = 0 To imageByte.Length - 1
                If imageByte(i2) = &H45 Then
                    data_index(sum) = i2
                    sum += 1

                End If

            Next

        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try

        Try
            If flg_sure = False Then
                ' Handshake: "U" followed by the image's first 12 bytes one at a time. After 500
                ' ms, whatever has arrived becomes the reply.
                RS232.Write("U")

                For i1 = 0 To 11

                    RS232.Write(imageByte, i1, 1)

                Next

                TimeDelay(500)

                reply = RS232.ReadExisting()

            ElseIf flg_sure = True Then

                ' Position 9 of this text is "P", so the check below passes; the position-14
                ' branch is skipped because flg_sure is True.
                reply = " G_Code Pass MBOOT"
            End If

            ' Mid is 1-based; a reply shorter than 9 chars yields "" and also fails.
            If Mid(reply, 9, 1) <> "P" Then
                RS232.Close()
                TextBox1.Text += mPortName + "  Closed" + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White

                Timer1.Enabled = True
                Exit Sub


            ElseIf flg_sure = False Then
                ' Position 14 picks the image: "S" resends with the second image, "M" with the
                ' first. Any other char falls through and downloads the image already loaded.
                ' Flags are restored after the recursive call returns.
                If Mid(reply, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                ElseIf Mid(reply, 14, 1) = "M" Then
                    flg_sure = True
                    file_check_num = 0
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                End If
            End If

            TextBox1.Text += "G _Code PASS" & vbCrLf & "Download...Please wait" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()

            Try
                ' First chunk is bytes 12 through data_index(0) inclusive. Example: data_index(0)
                ' = 20 sends 9 bytes, offsets 12..20.
                RS232.Write(imageByte, 12, data_index(0) - 12 + 1)
                ' Each read waits up to 2000 ms; a timeout throws into the handler below.
                ' ReadChar's integer code is compared with 17 through String conversion.
                Do
                    RS232.ReadTimeout = 2000

                    Sbuf = RS232.ReadChar()

                Loop Until Sbuf = 17


                For i1 = 0 To data_index.Length - 2
                    ' Chunk i1 runs from just after one marker through the next. Example: markers
                    ' 20 and 50 give offset 21, count 30, so bytes 21..50. Bytes after the last
                    ' marker are not sent by this loop.
                    RS232.Write(imageByte, data_index(i1) + 1, data_index(i1 + 1) - data_index(i1))

                    Do
                        RS232.ReadTimeout = 2000

                        Sbuf = RS232.ReadChar()

                    Loop Until Sbuf = 17 Or i1 = data_index.Length - 2

                    ' Example with 3 markers: i1 = 0 gives 2/3*100, stored as 67; i1 = 1 gives
                    ' 100.
                    ProgressBar1.Value = ((i1 + 2) / data_index.Length) * 100

                    Application.DoEvents()

                Next

            Catch ex As Exception
                ' Any transfer error, including a read timeout, resets the flags and the button so
                ' the wizard can continue.
                MsgBox("Timeout!! " + ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text += "Try Again." + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                flg_sure = False
                file_check_num = 0
                ok_fg = False
                Exit Sub
            End Try

            ok_fg = True
            TextBox1.Text += "Success and ENJOY IT!" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White

            Timer1.Enabled = True
            ' Second success: show the final picture, wait four seconds, report completion and end
            ' the program.
            If send_step = 1 Then
               
                PictureBox1.Image = My.Resources.CN_05
                TimeDelay(4000)                
                MsgBox("3G更新至V2完成!")
                End

            End If


            flg_sure = False
            send_step += 1
            If send_step > 1 Then
                send_step = 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the port and disables sending whenever a port name has been set.
    ''' </summary>
    Private Sub cmbCOM_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbCOM.MouseClick
        'Close the old port
        Try
            If mPortName <> "" Then
                RS232.Close()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text = ""
                TextBox1.Text += mPortName + "  Closed" + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Reads whatever the device has sent and classifies it by first char "A" and length. An
    ''' accepted reply enables sending and sets flg_code_ok.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim verPT As Integer, verPT_1 As Integer, SVer As String, ver_num As Integer, ver_num_st As String

        'Require to Input G Code
        Try

            If RS232.IsOpen = False Then Exit Sub

            Buf_ver = RS232.ReadExisting()

            If Buf_ver = "" Then
                Exit Sub
            ElseIf (Strings.Left(Buf_ver, 1) = "A") And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                Timer1.Enabled = False

                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text += Buf_ver + vbCrLf
                verPT_1 = InStr(Buf_ver, "V")
                verPT = InStrRev(Buf_ver, "G")
                ver_num_st = Mid(Buf_ver, verPT_1, verPT - verPT_1 - 1)
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                btnSend.Enabled = True
                btnSend.BackgroundImage = My.Resources.Resources.download_f
                btnSend.ForeColor = Color.Black
                btnSend.BackColor = Color.White
                btnSend.Focus()
                Label2.Visible = True
                Label2.Text = "操作正确，现在版本：" & ver_num_st
                flg_code_ok = True

                Timer1.Enabled = True
                Exit Sub
            ElseIf (Strings.Left(Buf_ver, 1) = "A") And (Buf_ver.Length < 63) Then
                ' Ticks are stopped because TimeDelay pumps messages and would otherwise let this
                ' handler re-enter.
                Timer1.Enabled = False

                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text += Buf_ver


                verPT = InStr(Buf_ver, "V")
                ' Takes four chars starting at the first "V" as the version. The rest of the
                ' report is expected in a second read of exactly 26 chars.
                SVer = Mid(Buf_ver, verPT, 4)
                TimeDelay(500)
                Buf_ver = RS232.ReadExisting()

                If Buf_ver.Length = 26 Then
                    TextBox1.Text += Buf_ver + vbCrLf
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()
                    btnSend.Enabled = True
                    btnSend.BackgroundImage = My.Resources.Resources.download_f
                    btnSend.ForeColor = Color.Black
                    btnSend.BackColor = Color.White
                    btnSend.Focus()
                    Label2.Visible = True
                    Label2.Text = "操作正确，现在版本：" & SVer
                    flg_code_ok = True
                    Timer1.Enabled = True
                Else
                    Label2.Visible = True
                    Label2.Text = "请再试一次"
                    flg_code_ok = False
                    Timer1.Enabled = True
                End If
                Exit Sub

            Else
                ' Anything else is drained and discarded so the next tick starts clean.
                Timer1.Enabled = False
                Buf_ver = RS232.ReadExisting()

                Buf_ver = ""
                Timer1.Enabled = True

            End If

        Catch ex As Exception
            ' Closing the port here ends wizard step 2's wait loop with flg_code_ok False, which
            ' exits the program.
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text += mPortName + "  Closed" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Each step advances my_step and calls itself, so one click can run several steps. Only step 0
    ''' stops and waits for the next click.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.Resources.CN_01
                btn_yes.Visible = True
                btn_no.Visible = True
                my_step += 1
            Case 1
                Timer1.Enabled = False
                Open_com()
                If my_step <> -1 Then
                    my_step += 1
                    btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If
                Exit Select
            Case 2

                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.Resources.CN_02
                End If

                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.Resources.CN_03
                End If

                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False

                ' Waits for Timer1_Tick to accept a version reply. A closed port or disposed form
                ' ends the loop, and then the program ends.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                If flg_code_ok = False Then End
                flg_code_ok = False
                my_step += 1
                btn_yes_Click(sender, e)
                ' Runs only after the recursive chain below has returned.
                Timer1.Enabled = False
                Exit Select
            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim message As Object = MsgBox("您的3G版本可更新至V2，是否要更新?", MsgBoxStyle.YesNo)
                ' Answering No ends the program here.
                If message = MsgBoxResult.No Then
                    End
                End If

                Timer1.Enabled = False
                my_step += 1
                btn_yes_Click(sender, e)
                Exit Select
            Case 4

                PictureBox1.Image = My.Resources.Resources.CN_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' The download runs synchronously; if it was the second success the program ends
                ' inside it, otherwise step 5 follows.
                btnSend_Click(sender, e)
                my_step += 1
                btn_yes_Click(sender, e)
                Exit Select
            ' Resets to step 0 and closes the port; the next Yes click reopens it in step 1.
            Case 5
                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.Resources.CN_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                my_step = 0
                RS232.Close()
                btn_yes_Click(sender, e)
                Exit Select
        End Select

    End Sub

    ''' <summary>
    ''' Every step asks the same exit question; Yes ends the program, No leaves my_step unchanged.
    ''' my_step = -1 matches no case.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Select Case my_step
            Case 0
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)

                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
            Case 1
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)
                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
            Case 2
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)
                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
            Case 3
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)
                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
            Case 4
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)
                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
            Case 5
                Dim message As Object = MsgBox("您确定要离开更新程序！", MsgBoxStyle.YesNo)
                If message = MsgBoxResult.Yes Then
                    End
                End If

                Exit Select
        End Select

    End Sub
End Class
