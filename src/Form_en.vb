' Walks the user through updating a device's firmware over a serial port that is located through
' the FTDI D2XX driver. btn_yes_Click is a state machine on my_step: it shows a prompt, opens the
' port with Open_com, waits while Timer1_Tick polls for a version banner and sets flg_code_ok,
' asks for confirmation, and then calls btnSend_Click to stream a firmware image embedded in the
' resources. btnSend_Click handshakes first; the device's reply picks the main or sensor image
' through file_check_num and flg_sure before the method calls itself to do the transfer. send_step
' counts finished downloads, and the second one ends the program.
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public Class Form_en
    ''' <summary>
    ''' Shared by every handler; it stays Nothing until Open_com runs at wizard step 1.
    ''' </summary>
    Dim WithEvents RS232 As SerialPort
    Dim mBaudRate As Integer
    Dim mParity As Parity
    Dim mDataBit As Integer
    Dim mStopbit As StopBits
    Dim mPortName As String
    Dim fName As String
    Dim Buf_ver As String  '讀取儲存區
    Dim intByte() As Integer
    Dim bteRead As Byte() = New Byte(0) {}
    Dim dataByte As Byte() = New Byte((800000)) {}
    ''' <summary>
    ''' btnSend_Click resizes this to hold the offset of every byte 69 in the chosen image, and the
    ''' image is sent in chunks between consecutive offsets.
    ''' </summary>
    Dim data_index As Integer() = New Integer((100000)) {}
    ''' <summary>
    ''' Handle from FT_Open, used only to look up the COM number of device 0 before it is closed
    ''' again.
    ''' </summary>
    Protected m_hPort As Integer

    ''' <summary>
    ''' 0 selects the main image and 1 the sensor image; btnSend_Click sets it from the handshake
    ''' reply before its nested call and resets it to 0 afterwards.
    ''' </summary>
    Dim file_check_num As Int16 = 0
    ''' <summary>
    ''' True only inside the nested btnSend_Click call, where it makes the method skip the real
    ''' handshake.
    ''' </summary>
    Dim flg_sure As Boolean = False

    ''' <summary>
    ''' Wizard state for btn_yes_Click, 0 through 5; Open_com sets -1 on failure, and step 1 then
    ''' ends the program.
    ''' </summary>
    Dim my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick once a valid version banner arrives; step 2 of btn_yes_Click spins until
    ''' it is True.
    ''' </summary>
    Dim flg_code_ok As Boolean = False
    ''' <summary>
    ''' 0 on the first download pass and 1 on the second; a successful second pass ends the program.
    ''' </summary>
    Dim send_step As Integer = 0

    Private Sub Form_en_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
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
        ' File.ReadAllText throws if this path does not exist, so the form cannot load without the
        ' file.
        Dim log As String = System.IO.File.ReadAllText("C:\My_setting\MiteTor\log.txt")
        ' The file holds "0" until the installer has run once. Shell runs it hidden, and
        ' writing 1 stops later launches from running it again.
        If log = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide)
            System.IO.File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)
        End If
        ' Starts the wizard at step 0, which shows the first picture and waits for a Yes or No
        ' click.
        btn_yes_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Opens FTDI device 0 only to learn its COM number, then reopens it as a SerialPort at 57600
    ''' baud, 8 data bits, no parity, one stop bit.
    ''' </summary>
    Private Sub Open_com()
        Dim IntPort As Int16
        Dim declSTATUS As D2XX_mod.FT_STATUS
        declSTATUS = D2XX_mod.FT_Open(0, m_hPort)
        ' The status enum is compared by its name, so every other status counts as failure.
        If declSTATUS.ToString() = "FT_OK" Then
        Else
            MsgBox("3G Updater fail..Try again")
            my_step = -1
            Exit Sub
        End If
        D2XX_mod.FT_GetComPortNumber(m_hPort, IntPort)
        mPortName = "COM" + IntPort.ToString()
        ' The D2XX handle is released before the same device is opened through SerialPort.
        D2XX_mod.FT_Close(m_hPort)
        Try
            mBaudRate = 57600
            mParity = Parity.None
            mDataBit = 8
            mStopbit = StopBits.One
            RS232 = New System.IO.Ports.SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
            RS232.Encoding = System.Text.Encoding.ASCII
            ' Enabled before the port opens; Timer1_Tick returns early while IsOpen is False.
            Timer1.Enabled = True
            If Not RS232.IsOpen Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text &= "3G Updater Opened." & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try
    End Sub
    ''' <summary>
    ''' Busy-waits DT milliseconds while pumping messages, so timer ticks and clicks can run inside
    ''' the delay. With DT = 500 the loop exits at the first check where at least 500 ms have
    ''' passed.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim Start As Integer = Environment.TickCount
        Do
            If Environment.TickCount - Start >= DT Then
                Exit Do
            End If
            Application.DoEvents()
        Loop
    End Sub
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim p As Integer = 0
        Dim return_step As Boolean = False
        ' Stops Timer1_Tick from calling ReadExisting and consuming the device's handshake reply.
        Timer1.Enabled = False

        Dim intByte() As Integer
        Dim i As Integer
        Dim bteRead As Byte() = New Byte(0) {}
        Dim dataByte As Byte() = New Byte((800000)) {}
        Dim LocData As Long
        Dim Buffer As String
        Dim data() As Byte
        Dim Syncbuf As String
        Dim byTemp As Byte
        Dim count As Integer
        Dim f As Integer
        Dim sCount As Integer

        Try
            If file_check_num = 0 Then
                dataByte = My.Resources._3G_FL760_Main_V2_FF_100519
            ElseIf file_check_num = 1 Then
                dataByte = My.Resources._3G_FL760_Sensor_V2_FF_100519
            End If
            Dim File As FileStream
            Dim i_a As Integer = 0
            ' Two passes over the image: the first counts the byte 69 delimiters and the second
            ' records their offsets. For bytes 69 at offsets 40, 90 and 150, data_index becomes
            ' {40, 90, 150}.
            For i = 0 To dataByte.Length - 1
                If dataByte(i) = 69 Then   '0x45
                    i_a = i_a + 1
                End If
            Next

            ' With no byte 69 the array is empty, and the later data_index(0) throws into the
            ' timeout handler.
            ReDim data_index(i_a - 1)
            i_a = 0
            For i = 0 To dataByte.Length - 1
                If dataByte(i) = 69 Then   '0x45
                    data_index(i_a) = i
                    i_a = i_a + 1
                End If
            Next
        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try

        Try
            ' The real handshake sends "U" and then the first 12 image bytes as a header, then
            ' gives the device 500 ms to answer.
            If flg_sure = False Then
                RS232.Write("U")
                For f = 0 To 11
                    RS232.Write(dataByte, f, 1)
                Next
                TimeDelay(500)
                Syncbuf = RS232.ReadExisting
            ElseIf flg_sure = True Then
                Syncbuf = " G_Code Pass MBOOT" '測試用
            End If

            If Mid(Syncbuf, 9, 1) <> "P" Then    '如果第９個字元不是P則代表無法進入MBOOT模式 程式中止 
                RS232.Close()
                TextBox1.Text &= mPortName & "  Closed" & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                Exit Sub
            End If

            ' Character 14 of the reply names the image the device wants: S gives the sensor image
            ' and M gives the main one. The nested call skips the handshake and does the transfer,
            ' and the flags are reset once it returns. Any other character falls through to a
            ' download with the current file_check_num.
            If flg_sure = False Then
                If Mid(Syncbuf, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                ElseIf Mid(Syncbuf, 14, 1) = "M" Then
                    flg_sure = True
                    file_check_num = 0
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                End If
            End If

            TextBox1.Text &= "G _Code PASS" & vbCrLf & "Download...Please wait" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()
            Try
                ' The first chunk runs from offset 12 through the first delimiter inclusive; with
                ' data_index(0) = 40 that is 29 bytes, at offsets 12 to 40.
                RS232.Write(dataByte, 12, data_index(0) - 12 + 1)
                Do
                    ' A 2000 ms read timeout raises an exception, which the inner Catch reports as
                    ' a timeout.
                    RS232.ReadTimeout = 2000
                    Buffer = RS232.ReadChar
                Loop While Buffer <> &H11

                ' Each chunk starts just after one delimiter and ends on the next: with {40, 90,
                ' 150}, i = 0 sends offsets 41 to 90 and i = 1 sends 91 to 150. For the last chunk
                ' the loop reads one character and exits whatever it is.
                For i = 0 To data_index.Length - 2
                    RS232.Write(dataByte, data_index(i) + 1, (data_index(i + 1) - data_index(i)))
                    Do
                        RS232.ReadTimeout = 2000
                        Buffer = RS232.ReadChar
                    Loop Until Buffer = &H11 Or (i = data_index.Length - 2)
                    ' With 4 offsets, i = 0 gives 2 / 4 * 100 = 50 and i = 2 gives 100; the Double
                    ' is rounded into the Integer property.
                    ProgressBar1.Value = (i + 2) / data_index.Length * 100
                    Application.DoEvents()
                Next

            Catch ex As Exception
                MsgBox("Timeout!! " + ex.Message, vbCritical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text &= "Try Again." & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                flg_sure = False
                file_check_num = 0
                return_step = False
                Exit Sub
            End Try

            return_step = True
            TextBox1.Text &= "Success and ENJOY IT!" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White
            Timer1.Enabled = True

            ' On the second successful pass the last picture shows for 4 seconds, then the program
            ' ends.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.EN_05
                TimeDelay(4000)
                MsgBox("Your 3G updated to V2 successfully!")
                End
            End If

            flg_sure = False
            ' In the M and S branches this runs inside the nested call, so each handshake advances
            ' send_step once.
            send_step = send_step + 1
            If send_step > 1 Then send_step = 0
            Exit Sub   '跳離點
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Closes the port once a port name is known; the combo box is hidden at load.
    ''' </summary>
    Private Sub cmbCOM_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbCOM.MouseClick
        Try
            If mPortName <> "" Then
                RS232.Close()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text = ""
                TextBox1.Text &= mPortName & "  Closed" & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls for the version banner the device sends after the port opens. The first character A
    ''' and the length decide whether the banner arrived whole, arrived split, or is noise to
    ''' discard.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim Buf_G As Integer
        Dim Ver As String
        Dim Buf_V As Integer
        Dim Ver_tmp As String
        Try
            If RS232.IsOpen = False Then Exit Sub
            Buf_ver = RS232.ReadExisting()
            If Buf_ver = "" Then Exit Sub
            ' For a whole banner the version is the text from the first V up to two characters
            ' before the last G: with V at 10 and the last G at 20, Mid takes 9 characters,
            ' positions 10 to 18.
            If Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                Timer1.Enabled = False
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text &= Buf_ver & vbCrLf
                Buf_V = InStr(Buf_ver, "V")
                Buf_G = InStrRev(Buf_ver, "G")
                Ver = Mid(Buf_ver, Buf_V, Buf_G - Buf_V - 1)
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                btnSend.Enabled = True
                btnSend.BackgroundImage = My.Resources.download_f
                btnSend.ForeColor = Color.Black
                btnSend.BackColor = Color.White
                btnSend.Focus()
                Label2.Visible = True
                Label2.Text = "OK，Current Ver.：" + Ver
                flg_code_ok = True

                Timer1.Enabled = True
            ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                Timer1.Enabled = False
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text &= Buf_ver
                Buf_V = InStr(Buf_ver, "V")
                Ver_tmp = Mid(Buf_ver, Buf_V, 4)
                TimeDelay(500)
                Buf_ver = RS232.ReadExisting()
                If Buf_ver.Length = 26 Then
                    TextBox1.Text &= Buf_ver & vbCrLf
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()
                    btnSend.Enabled = True
                    btnSend.BackgroundImage = My.Resources.download_f
                    btnSend.ForeColor = Color.Black
                    btnSend.BackColor = Color.White
                    btnSend.Focus()
                    Label2.Visible = True
                    Label2.Text = "OK，Current Ver.：" + Ver_tmp
                    flg_code_ok = True

                    Timer1.Enabled = True
                Else
                    Label2.Visible = True
                    Label2.Text = "Please Try again"
                    flg_code_ok = False
                    Timer1.Enabled = True
                End If
            Else
                ' Anything that does not start with A is dropped, along with whatever arrived
                ' after it.
                Timer1.Enabled = False
                Buf_ver = RS232.ReadExisting()
                Buf_ver = ""
                Timer1.Enabled = True
                Exit Sub

            End If

            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text &= mPortName & "  Closed" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Each step from 1 to 5 advances my_step and calls itself, so one Yes click at step 1 runs the
    ''' rest of the wizard as nested calls. Only step 0 stops to wait for the user.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.EN_01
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

            Case 2
                ' send_step chooses the picture for the first or the second download pass.
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.EN_02
                End If

                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.EN_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False

                ' Runs until Timer1_Tick accepts a banner; if the port closes or the form is
                ' disposed first, flg_code_ok is still False and the program ends.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok Or RS232.IsOpen = False Or IsDisposed
                If flg_code_ok = False Then End
                flg_code_ok = False
                my_step += 1
                btn_yes_Click(sender, e)
                ' Runs only after every nested step below has returned.
                Timer1.Enabled = False

            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim reply = MsgBox("Your 3G can update to V2, are you sure?", MsgBoxStyle.YesNo)

                If reply = MsgBoxResult.No Then
                    End
                End If
                Timer1.Enabled = False
                my_step += 1
                btn_yes_Click(sender, e)
            Case 4
                PictureBox1.Image = My.Resources.EN_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' btnSend_Click returns after one pass whether it succeeds or fails, and step 5
                ' then resets the wizard either way.
                btnSend_Click(sender, e)
                my_step += 1
                btn_yes_Click(sender, e)
            Case 5
                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.EN_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                my_step = 0
                ' The port is closed here and reopened by Open_com when the user confirms step 1
                ' again.
                RS232.Close()
                btn_yes_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Every wizard step asks the same question, and a Yes ends the process at once.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Select Case my_step
            Case 0
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
            Case 1
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
            Case 2
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
            Case 3
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
            Case 4
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
            Case 5
                Dim reply = MsgBox("Are yor sure to leave this program！", MsgBoxStyle.YesNo)
                If reply = MsgBoxResult.Yes Then
                    End
                End If
        End Select
    End Sub
End Class
