' Drives a step-by-step dialog that sends two built-in firmware images to a device over a serial
' port. btn_yes_Click is a state machine on my_step. It opens the port through Open_com and waits
' while Timer1_Tick polls the device until flg_code_ok is set. It then asks for confirmation,
' calls btnSend_Click and loops back to step 0. btnSend_Click sends a handshake, picks the image
' from the device's reply, and writes the image in chunks split at each &H45 byte, waiting for an
' acknowledgement after each chunk. Several handlers call themselves recursively and rely on the
' shared flags being reset on the way back.
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal

Imports System.String

Public Class Form_ja

    ''' <summary>
    ''' Created in Open_com; the timer, send and close handlers all use it afterwards.
    ''' </summary>
    Private WithEvents RS232 As IO.Ports.SerialPort
    Private mBaudRate As Integer
    Private mParity As IO.Ports.Parity
    Private mDataBit As Integer
    Private mStopbit As IO.Ports.StopBits
    Private mPortName As String
    Private fName As String
    Private Buf_ver As String

    Dim bteRead() As Byte = New Byte(0) {0}

    Private intByte() As Integer
    Dim dataByte(800000) As Byte
    ''' <summary>
    ''' Positions of every &amp;H45 byte in the image being sent; btnSend_Click resizes it to the
    ''' exact marker count before filling it.
    ''' </summary>
    Dim data_index(100000) As Integer

    Protected m_hPort As Integer
    ''' <summary>
    ''' Selects the image: 0 loads the Main resource, 1 the Sensor resource; it is set back to 0
    ''' after each pass.
    ''' </summary>
    Dim file_check_num As Int16 = 0
    ''' <summary>
    ''' True while btnSend_Click re-enters itself after the handshake, so the inner call skips the
    ''' header and uses a fixed reply instead.
    ''' </summary>
    Dim flg_sure As Boolean = False
    ''' <summary>
    ''' Current step of the btn_yes_Click state machine, 0 to 5; Open_com sets it to -1 on failure,
    ''' which makes step 1 end the program.
    ''' </summary>
    Dim my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick once an accepted version reply arrives; step 2 waits on it.
    ''' </summary>
    Dim flg_code_ok As Boolean = False
    ''' <summary>
    ''' Count of completed downloads; a success while it is 1 ends the program.
    ''' </summary>
    Dim send_step As Integer = 0


    Private Sub Form_ja_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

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

        ' The file acts as a run-once marker: when it holds 0, CDM20600.exe runs hidden and the
        ' file is rewritten to 1, so later starts skip that call.
        Dim log As String = System.IO.File.ReadAllText("C:\My_setting\MiteTor\log.txt")
        If log = 0 Then
            Shell("CDM20600.exe", vbHide)
            System.IO.File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)
        End If

        ' Starts the state machine at step 0 without a user click.
        btn_yes_Click(sender, e)

    End Sub
    ''' <summary>
    ''' Looks up the COM number of device index 0 through the FT_ calls, then opens that port as a
    ''' SerialPort at 57600 baud, 8 data bits, no parity and one stop bit. A failure sets my_step to
    ''' -1.
    ''' </summary>
    Private Sub Open_com()
        Dim devnum As Int16
        Dim ftStatus As FT_STATUS

        ftStatus = FT_Open(0, m_hPort)
        If ftStatus.ToString = "FT_OK" Then
        Else
            MsgBox("3G　更新失敗のため、もう一回実行してください。")
            my_step = -1
            Exit Sub
        End If
        ftStatus = FT_GetComPortNumber(m_hPort, devnum)
        ' A devnum of 5, for example, gives mPortName "COM5".
        mPortName = "COM" + devnum.ToString

        ' The FT handle is closed before the same device is opened again by its COM name.
        ftStatus = FT_Close(m_hPort)

        Try

            Me.mBaudRate = 57600
            Me.mParity = System.IO.Ports.Parity.None
            Me.mDataBit = 8
            Me.mStopbit = System.IO.Ports.StopBits.One
            Me.RS232 = New System.IO.Ports.SerialPort(Me.mPortName, Me.mBaudRate, Me.mParity, Me.mDataBit, Me.mStopbit)
            RS232.Encoding = System.Text.Encoding.ASCII
            ' The timer starts before Open; Timer1_Tick returns early while the port is closed.
            Timer1.Enabled = True

            If RS232.IsOpen = False Then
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
                ' The new port object already reports open, so the program ends after the message.
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try

    End Sub
    ''' <summary>
    ''' Waits DT milliseconds while still pumping UI messages, so timers and redraws keep running;
    ''' TimeDelay(500) loops until TickCount has advanced by 500.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim D1 As Integer
        D1 = System.Environment.TickCount
        While System.Environment.TickCount - D1 < DT
            Application.DoEvents()
        End While
    End Sub
    ''' <summary>
    ''' Downloads one firmware image. Without flg_sure it sends "U" and the image's first 12 bytes,
    ''' then reads the reply 500 ms later. Letters in the reply choose the image, and the handler
    ''' calls itself with flg_sure set to do the transfer.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        Dim bteRead() As Byte = New Byte(0) {0}
        Dim i As Integer = 0
        Dim file_ok As Boolean = False

        Dim start_sign As String
        Dim current_byte As Integer
        Dim mark_count As Integer
        Dim check_sum As Long = 0
        Dim receivedata As String

        Dim db_write(800000) As Byte
        Dim byte_index As Integer


        Timer1.Enabled = False
        Try
            ' Only the values 0 and 1 load an image; db_write is replaced by the resource array,
            ' so its length is the resource's.
            If (file_check_num = 0) Then db_write = My.Resources._3G_FL760_Main_V2_FF_100519
            If (file_check_num = 1) Then db_write = My.Resources._3G_FL760_Sensor_V2_FF_100519
            byte_index = 0
            mark_count = 0
            ' Two passes over the image: the first counts &H45 bytes to size data_index, and the
            ' second stores their positions. Markers at 100 and 250, for example, give data_index
            ' = {100, 250}.
            For i = 0 To db_write.Length - 1
                If db_write(i) = &H45 Then
                    mark_count += 1
                End If
            Next

            ' With no marker, mark_count is 0 and ReDim to -1 gives an empty array.
            ReDim data_index(mark_count - 1)
            mark_count = 0
            For i = 0 To db_write.Length - 1
                If db_write(i) = &H45 Then
                    data_index(mark_count) = i
                    mark_count += 1

                End If
            Next


        Catch s As IO.IOException
            MessageBox.Show(s.Message)
        End Try

        Try

            If flg_sure = False Then
                ' Handshake: "U", then bytes 0 to 11 of the image, one at a time.
                RS232.Write("U")
                For i = 0 To 11
                    RS232.Write(db_write, i, 1)
                Next
                TimeDelay(500)
                receivedata = RS232.ReadExisting
            ElseIf flg_sure = True Then
                ' No handshake is sent on the recursive call. This fixed string has "P" at
                ' position 9 and "M" at 14, so it passes the check below.
                receivedata = " G_Code Pass MBOOT"
            End If

            ' Mid is 1-based: position 9 must be "P" for the reply to count as a pass.
            start_sign = Mid(receivedata, 9, 1)
            If start_sign <> "P" Then
                RS232.Close()
                TextBox1.Text &= mPortName & "  " & "Closed" & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage() = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                Exit Sub
            Else
                ' Position 14 picks the image: "S" loads the Sensor image and "M" the Main image.
                ' The recursive call performs the download, and the flags are reset after it
                ' returns. Any other letter falls through and downloads the image already loaded.
                If flg_sure = False Then
                    If Mid(receivedata, 14, 1) = "S" Then
                        flg_sure = True
                        file_check_num = 1
                        btnSend_Click(sender, e)
                        Timer1.Enabled = True
                        flg_sure = False
                        file_check_num = 0
                        Exit Sub
                    ElseIf Mid(receivedata, 14, 1) = "M" Then
                        flg_sure = True
                        file_check_num = 0
                        btnSend_Click(sender, e)
                        Timer1.Enabled = True
                        flg_sure = False
                        file_check_num = 0
                        Exit Sub
                    End If

                End If
            End If

            TextBox1.Text &= "G _Code PASS" & vbCrLf & "Download...Please wait" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()

            'send code
            Try
                ' Sends byte 12 through the first marker inclusive (data_index(0)=100 sends 89
                ' bytes), then waits for the device to return 17. ReadChar throws after 2000 ms
                ' without data, which lands in the Timeout handler.
                RS232.Write(db_write, 12, data_index(0) - 12 + 1)
                Do
                    RS232.ReadTimeout = 2000
                    start_sign = RS232.ReadChar()
                Loop Until start_sign = 17

                ' Each later chunk runs from just after marker i through marker i+1, so 101 to 250
                ' is 150 bytes. On the last chunk the wait ends after a single read.
                For i = 0 To data_index.Length - 2
                    RS232.Write(db_write, data_index(i) + 1, data_index(i + 1) - data_index(i))
                    Do
                        RS232.ReadTimeout = 2000
                        start_sign = RS232.ReadChar()
                    Loop Until (start_sign = 17) Or i = data_index.Length - 2
                    ' Percent done: with 5 markers, i=0 gives 2/5*100 = 40 and the last pass, i=3,
                    ' gives 100.
                    ProgressBar1.Value = (i + 2) / data_index.Length * 100
                    Application.DoEvents()

                Next

            Catch ex3 As Exception

                MsgBox("Timeout!! " + ex3.Message, MsgBoxStyle.Critical, "System Message")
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
                file_ok = False
                Exit Sub

            End Try

            file_ok = True

            TextBox1.Text &= "Success and ENJOY IT!" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage() = My.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White
            Timer1.Enabled = True

            ' When the pass that just succeeded is the second one, the final picture is shown;
            ' after 4 s the program ends.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.JA_05
                TimeDelay(4000)
                MsgBox("3G FL760　V2 に更新成功！")
                End
            End If

            ' send_step alternates between 0 and 1, so the next step 2 shows the picture for the
            ' second image.
            flg_sure = False
            send_step += 1
            If send_step > 1 Then
                send_step = 0
            End If


        Catch ex2 As Exception
            MsgBox(ex2.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Closes the port whenever a port name is known, then disables the send button.
    ''' </summary>
    Private Sub cmbCOM_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbCOM.MouseClick
        Try
            If mPortName <> "" Then
                RS232.Close()

                btnSend.Enabled = False
                btnSend.BackgroundImage() = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text = ""
                TextBox1.Text &= mPortName & "  " & "Closed" & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the port for the device's version text. A reply that starts with "A" and is 63 or 64
    ''' characters long is shown and accepted at once. A shorter one is accepted only if a second
    ''' read 500 ms later is exactly 26 characters.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim Start_str_loc As Integer
        Dim End_str_loc As Integer
        Dim version As String
        Dim ver_str_loc As Integer
        Dim version_1 As String

        Try

            If RS232.IsOpen = False Then Exit Sub

            Buf_ver = RS232.ReadExisting

            If Buf_ver = "" Then
                Exit Sub
            ElseIf Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                Timer1.Enabled = False

                ' Every ".0" becomes a line break and "Ver=" becomes "V" before the text is shown.
                Buf_ver = Strings.Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Strings.Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Strings.Replace(Buf_ver, "Ver=", "V")

                TextBox1.Text = ""
                TextBox1.Text &= Buf_ver & vbCrLf

                Start_str_loc = InStr(Buf_ver, "V")
                End_str_loc = InStrRev(Buf_ver, "G")
                ' Takes from the first "V" up to two characters before the last "G"; with "V" at 3
                ' and "G" at 20, Mid gets length 16 and returns characters 3 to 18.
                version = Mid(Buf_ver, Start_str_loc, End_str_loc - Start_str_loc - 1)

                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                btnSend.Enabled = True
                btnSend.BackgroundImage() = My.Resources.download_f
                btnSend.ForeColor = Color.Black
                btnSend.BackColor = Color.White
                btnSend.Focus()

                Label2.Visible = True
                Label2.Text = "はい、正しいバージョン：" & version
                flg_code_ok = True
                Timer1.Enabled = True
            ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                Timer1.Enabled = False

                Buf_ver = Strings.Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Strings.Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Strings.Replace(Buf_ver, "Ver=", "V")

                TextBox1.Text = ""
                TextBox1.Text &= Buf_ver

                ver_str_loc = InStr(Buf_ver, "V")
                ' The version shown is the four characters starting at the first "V".
                version_1 = Mid(Buf_ver, ver_str_loc, 4)

                TimeDelay(500)

                Buf_ver = RS232.ReadExisting

                If Buf_ver.Length = 26 Then
                    TextBox1.Text &= Buf_ver & vbCrLf
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()
                    btnSend.Enabled = True
                    btnSend.BackgroundImage() = My.Resources.download_f
                    btnSend.ForeColor = Color.Black
                    btnSend.BackColor = Color.White
                    btnSend.Focus()

                    Label2.Visible = True
                    Label2.Text = "はい、正しいバージョン：" & version_1
                    flg_code_ok = True
                    Timer1.Enabled = True

                Else
                    Label2.Visible = True
                    Label2.Text = "もう一回試してください。"
                    flg_code_ok = False
                    Timer1.Enabled = True
                End If
            Else
                ' Unrecognised text is read out of the buffer and discarded, so the next tick
                ' starts empty.
                Timer1.Enabled = False
                Buf_ver = RS232.ReadExisting
                Buf_ver = ""
                Timer1.Enabled = True
            End If

        Catch ex As Exception
            ' A read error closes the port; the timer keeps running, but later ticks return early
            ' while the port is closed.
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text &= mPortName & "  " & "Closed" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' State machine on my_step; most steps advance my_step and call this handler again, so one
    ''' click can run several steps. Step 0 shows yes/no, 1 opens the port, 2 waits for a version
    ''' reply, 3 asks for confirmation, 4 downloads, and 5 closes the port and resets to 0.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.JA_01
                btn_yes.Visible() = True
                btn_no.Visible() = True

                my_step += 1

            Case 1
                Timer1.Enabled = False
                Open_com()
                ' A value of -1 from Open_com ends the program.
                If my_step <> -1 Then
                    my_step += 1
                    btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If


            Case 2
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.JA_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.JA_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible() = False
                btn_no.Visible() = False


                ' Busy-waits with DoEvents so Timer1_Tick can run. The loop stops on an accepted
                ' version, a closed port or a disposed form, and only the first lets the program
                ' go on.
                Do
                    Application.DoEvents()
                Loop While flg_code_ok = False And RS232.IsOpen And Not IsDisposed
                If flg_code_ok = False Then End

                ' Cleared so the next pass waits for a fresh version reply.
                flg_code_ok = False

                my_step += 1
                btn_yes_Click(sender, e)
                Timer1.Enabled = False

            Case 3
                TimeDelay(1000)
                Label2.Visible() = False
                btn_yes.Visible() = False
                btn_no.Visible() = False

                Dim result As Object = MsgBox("3G FL760を最新版の V2 にバージョンアップして、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.No Then
                    End
                End If

                Timer1.Enabled = False
                my_step += 1
                btn_yes_Click(sender, e)

            Case 4
                PictureBox1.Image = My.Resources.JA_04
                btn_yes.Visible() = False
                btn_no.Visible() = False
                ProgressBar1.Visible = True
                ' Returns after the download finishes or fails, unless it has ended the program.
                btnSend_Click(sender, e)
                my_step += 1
                btn_yes_Click(sender, e)

            Case 5
                ProgressBar1.Visible = False
                btn_no.Visible() = False
                btn_yes.Visible() = True
                PictureBox1.Image = My.Resources.JA_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                ' Back to step 0, so the next pass starts from the first picture and step 1
                ' reopens the port.
                my_step = 0
                RS232.Close()
                btn_yes_Click(sender, e)

        End Select
    End Sub

    ''' <summary>
    ''' Every step asks the same quit question: Yes ends the program, and No leaves my_step
    ''' unchanged.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Dim result As Object
        Select Case my_step
            Case 0
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 1
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 2
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 3
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 4
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 5
                result = MsgBox("このプログラムを終了しても、宜しいですか。", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                End If
        End Select
    End Sub
End Class
