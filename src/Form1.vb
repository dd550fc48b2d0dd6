' A Windows Forms wizard that finds a USB serial adapter, opens its COM port, waits for the
' attached board to report its version, and then streams one of two embedded firmware images to it
' in delimiter-separated chunks. btn_yes_Click drives the flow as a state machine on my_step (0 to
' 5) and advances by calling itself recursively. Open_com creates RS232, Timer1_Tick polls it for
' the version text and sets flg_code_ok, and btnSend_Click runs the check handshake and the
' transfer. The fields flg_sure, file_check_num and send_step carry state across recursive
' btnSend_Click calls and across passes through the wizard, and many failure paths end the process
' with End.
Imports System.IO
Imports System.IO.Ports
Public Class Form1
    ''' <summary>
    ''' Hides the working controls and launches the hidden helper executable only when the settings
    ''' file's content compares equal to 0, writing 1 back so later runs skip it. The file must
    ''' exist, or ReadAllText throws before the wizard starts.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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
        Dim log As String = File.ReadAllText("C:\My_setting\MiteTor\log.txt")
        If log = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide)
            File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)

        End If

        ' Enters step 0 directly, so the first screen appears without a click.
        btn_yes_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Uses FT_Open on device index 0 only to learn its COM port number, closes that handle, then
    ''' opens the same device through SerialPort at 57600 baud, 8 data bits, no parity, one stop
    ''' bit. On failure it sets my_step to -1, which case 1 of btn_yes_Click treats as the signal to
    ''' end the program.
    ''' </summary>
    Private Sub Open_com()
        Dim mPortNum As Short
        Dim mStatus As FT_STATUS
        mStatus = FT_Open(0, m_hPort)

        ' The status is tested by its enum name text, so anything other than FT_OK counts as no
        ' device.
        If mStatus.ToString = "FT_OK" Then

        Else
            MsgBox("3G Updater未連接..請重新執行")
            my_step = -1
            Exit Sub
        End If


        FT_GetComPortNumber(m_hPort, mPortNum)

        mPortName = "COM" & mPortNum.ToString
        ' The handle is released here, before SerialPort opens the same device by its COM name.
        FT_Close(m_hPort)

        Try
            mBaudRate = 57600
            mParity = Parity.None
            mDataBit = 8
            mStopbit = StopBits.One
            RS232 = New SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)

            RS232.Encoding = System.Text.Encoding.ASCII
            Timer1.Enabled = True
            If RS232.IsOpen = False Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White
                TextBox1.Text &= "3G Updater Opened." + ControlChars.NewLine
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                ' A port that is already open shows this message and then ends the whole process.
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try

    End Sub

    Dim fName As String
    Dim Buf_ver As String
    Private WithEvents RS232 As SerialPort
    Private mBaudRate As Integer
    Private mParity As Parity
    Private mDataBit As Integer
    Private mStopbit As StopBits
    Private mPortName As String


    ''' <summary>
    ''' Busy-waits DT milliseconds while pumping messages, so Timer1 ticks and button clicks can run
    ''' inside the wait; callers disable Timer1 where that would interfere.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim PreTime As Integer = Environment.TickCount
        Do While (Environment.TickCount - PreTime) < DT
            Application.DoEvents()
        Loop
    End Sub
    Private intByte() As Integer
    Private bteRead() As Byte = {0}
    Private dataByte(800000) As Byte
    ''' <summary>
    ''' Holds the positions of every delimiter byte in the current image, reallocated by
    ''' btnSend_Click before each transfer.
    ''' </summary>
    Private data_index(100000) As Integer
    Protected m_hPort As Integer
    ''' <summary>
    ''' Selects the image to send: 0 is the first embedded resource, 1 the second.
    ''' </summary>
    Private file_check_num As Int16 = 0
    ''' <summary>
    ''' True while a recursive btnSend_Click call runs, telling it to skip the handshake because the
    ''' outer call has already done it.
    ''' </summary>
    Private flg_sure As Boolean = False
    ''' <summary>
    ''' Wizard state for btn_yes_Click and btn_no_Click; -1 marks a failed port open.
    ''' </summary>
    Private my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick once a valid version reply arrives; step 2 waits for it and clears it.
    ''' </summary>
    Private flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts completed downloads; after the second one the program ends.
    ''' </summary>
    Private send_step As Integer = 0

    ''' <summary>
    ''' Loads the selected image, indexes its delimiter bytes, verifies the device with a handshake,
    ''' and then sends the image chunk by chunk, waiting after each chunk for an acknowledgement
    ''' byte.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim my_cnt As Integer = 0
        Dim flg_success As Boolean = False
        Timer1.Enabled = False


        Dim bteWrite() As Byte = {0}

        Dim imageByte() As Byte = New Byte(800000) {}
        Dim reply As String
        Dim ii As Integer = 0

        Dim cc As Long = 0
        Dim jj As Integer = 0
        Dim kk As Integer = 0

        Try


            If file_check_num = 0 Then
                imageByte = My.Resources._3G_FL760_Main_V2_FF_100519

            ElseIf file_check_num = 1 Then
                imageByte = My.Resources._3G_FL760_Sensor_V2_FF_100519

            End If
            ' Two passes: the first counts bytes equal to 69, the second records their positions.
            ' Example: matches at offsets 20, 50 and 90 give data_index = {20, 50, 90}.
            For jj = 0 To imageByte.Length - 1
                If imageByte(jj) = 69 Then
                    kk += 1
                End If
            Next
            ' With no matching byte the array becomes empty, so data_index(0) below throws and
            ' ends up in the timeout handler.
            ReDim data_index(kk - 1)
            kk = 0
            For jj = 0 To imageByte.Length - 1
                If imageByte(jj) = 69 Then
                    data_index(kk) = jj
                    kk += 1
                End If
            Next
        Catch ex As System.IO.IOException
            MessageBox.Show(ex.Message)
        End Try
        '==============================檢查檔案是否正確 Start=============
        Try
            ' The handshake sends "U" followed by the first 12 image bytes one at a time, waits
            ' 500 ms, and takes whatever text the device has returned.
            If flg_sure = False Then
                RS232.Write("U")
                For ii = 0 To 11
                    RS232.Write(imageByte, ii, 1)
                Next
                TimeDelay(500)
                reply = RS232.ReadExisting
            ElseIf flg_sure = True Then
                ' The canned reply passes the check below: its 9th character is "P".
                reply = " G_Code Pass MBOOT"
            End If


            ' Mid is 1-based, so this tests the 9th character of the reply; anything else closes
            ' the port and re-arms the timer.
            If Mid(reply, 9, 1) <> "P" Then
                RS232.Close()
                TextBox1.Text &= mPortName + "  Closed" + ControlChars.NewLine
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White
                Timer1.Enabled = True
                Return
            Else

                If flg_sure = False Then


                    ' The 14th reply character chooses the image: "S" re-enters with
                    ' file_check_num 1, "M" with 0, and flg_sure set so the handshake is skipped;
                    ' the flags are restored once it returns. Any other character falls through
                    ' and sends the current image.
                    If Mid(reply, 14, 1) = "S" Then
                        flg_sure = True
                        file_check_num = 1
                        btnSend_Click(sender, e)
                        Timer1.Enabled = True
                        flg_sure = False
                        file_check_num = 0
                        Return

                    ElseIf Mid(reply, 14, 1) = "M" Then
                        flg_sure = True
                        file_check_num = 0
                        btnSend_Click(sender, e)
                        Timer1.Enabled = True
                        flg_sure = False
                        file_check_num = 0
                        Return
                    End If
                End If

            End If

            '==============================檢查檔案是否正確 End====================

            TextBox1.Text &= "G _Code PASS" + ControlChars.NewLine + "Download...Please wait" + ControlChars.NewLine
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()

            Try
                ' The first chunk runs from offset 12 through the first delimiter inclusive, e.g.
                ' data_index(0) = 20 sends 9 bytes (12 to 20). Each read waits up to 2 s until the
                ' value read equals 17.
                RS232.Write(imageByte, 12, data_index(0) - 12 + 1)
                Do
                    RS232.ReadTimeout = 2000
                    reply = RS232.ReadChar()
                Loop Until reply = 17

                ' Each further chunk runs from just after one delimiter through the next one
                ' inclusive, e.g. 20 and 50 send the 30 bytes 21 to 50. Bytes after the last
                ' delimiter are never sent, and the last chunk takes a single read whatever its
                ' value.
                For ii = 0 To data_index.Length - 2
                    RS232.Write(imageByte, data_index(ii) + 1, data_index(ii + 1) - data_index(ii))
                    Do
                        RS232.ReadTimeout = 2000
                        reply = RS232.ReadChar()
                    Loop Until reply = 17 Or ii = data_index.Length - 2
                    ' With 3 delimiters, ii = 0 gives 66 and ii = 1 gives 100, so the bar ends at
                    ' 100.
                    ProgressBar1.Value = ((ii + 2) / data_index.Length) * 100
                    Application.DoEvents()
                Next

            Catch ex As Exception
                ' Any failure during the transfer, including a ReadChar timeout, resets the flags
                ' and the UI and returns. The caller still advances to step 5.
                MsgBox("Timeout!! " + ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text &= "Try Again." + ControlChars.NewLine
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White
                Timer1.Enabled = True
                flg_sure = False
                file_check_num = 0
                flg_success = False
                Return
            End Try
            flg_success = True
            TextBox1.Text &= "Success and ENJOY IT!" + ControlChars.NewLine
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = System.Drawing.Color.White
            btnSend.BackColor = System.Drawing.Color.White
            Timer1.Enabled = True

            ' send_step = 1 means this is the second successful download, so the program shows the
            ' final picture, waits 4 s and ends.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.CH_05
                TimeDelay(4000)
                MsgBox("3G更新至V2完成!")
                End


            End If
            ' After the first download send_step becomes 1, so the next pass through the wizard
            ' shows the second prompt picture and ends after sending.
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
    ''' Polls the port for the board's version reply. Each branch turns Timer1 off while it works,
    ''' so TimeDelay's message pumping cannot start another tick on top of it.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If RS232.IsOpen = False Then Exit Sub

            Buf_ver = RS232.ReadExisting

            If Buf_ver = "" Then
                Exit Sub
            Else


                ' A reply starting with "A" and 63 or 64 characters long counts as complete. The
                ' text is reformatted, and the version is taken from the first "V" up to two
                ' characters before the last "G".
                If (Strings.Left(Buf_ver, 1) = "A") And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then

                    Timer1.Enabled = False
                    Buf_ver = Replace(Buf_ver, "Control Board ", "")
                    Buf_ver = Replace(Buf_ver, ".0", vbNewLine)
                    Buf_ver = Replace(Buf_ver, "Ver=", "V")
                    TextBox1.Text = ""
                    TextBox1.Text &= Buf_ver + ControlChars.NewLine

                    Dim sp As Integer
                    Dim ep As Integer
                    sp = InStr(Buf_ver, "V")
                    ep = InStrRev(Buf_ver, "G")

                    Dim Ver As String
                    Ver = Mid(Buf_ver, sp, ep - sp - 1)
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()

                    btnSend.Enabled = True


                    btnSend.BackgroundImage = My.Resources.download_f
                    btnSend.ForeColor = System.Drawing.Color.Black
                    btnSend.BackColor = System.Drawing.Color.White
                    btnSend.Focus()
                    Label2.Visible = True
                    Label2.Text = "操作正確，現在版本：" & Ver
                    flg_code_ok = True
                    Timer1.Enabled = True

                ElseIf ((Strings.Left(Buf_ver, 1) = "A") And (Buf_ver.Length < 63)) Then


                    Timer1.Enabled = False
                    Buf_ver = Replace(Buf_ver, "Control Board ", "")
                    Buf_ver = Replace(Buf_ver, ".0", vbNewLine)
                    Buf_ver = Replace(Buf_ver, "Ver=", "V")
                    TextBox1.Text = ""
                    TextBox1.Text &= Buf_ver

                    Dim sp As Integer
                    Dim V As String
                    sp = InStr(Buf_ver, "V")
                    V = Mid(Buf_ver, sp, 4)
                    TimeDelay(500)
                    Buf_ver = RS232.ReadExisting
                    If Buf_ver.Length = 26 Then
                        TextBox1.Text &= Buf_ver + ControlChars.NewLine
                        TextBox1.SelectionStart = TextBox1.Text.Length
                        TextBox1.ScrollToCaret()

                        btnSend.Enabled = True
                        btnSend.BackgroundImage = My.Resources.download_f
                        btnSend.ForeColor = System.Drawing.Color.Black
                        btnSend.BackColor = System.Drawing.Color.White
                        btnSend.Focus()
                        Label2.Visible = True
                        Label2.Text = "操作正確，現在版本：" & V
                        flg_code_ok = True
                        Timer1.Enabled = True
                    Else

                        Label2.Visible = True
                        Label2.Text = "請再試一次"
                        flg_code_ok = False
                        Timer1.Enabled = True

                    End If

                Else
                    ' Any other input is drained and dropped, so a stray fragment cannot be merged
                    ' into the next reply.
                    Timer1.Enabled = False

                    Buf_ver = RS232.ReadExisting
                    Buf_ver = ""
                    Timer1.Enabled = True
                End If


            End If


        Catch ex As Exception
            ' On error the buffers are discarded and the port is closed. That also ends step 2's
            ' wait through RS232.IsOpen, and the program then ends because flg_code_ok is still
            ' false.
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text &= mPortName + "  Closed" + ControlChars.NewLine
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True

        End Try


    End Sub


    ''' <summary>
    ''' Runs the wizard. Steps 1, 2, 3, 4 and 5 each move on by calling this method again, so one
    ''' click can run through the whole chain. Step 0 waits for the user, and step 5 returns to it
    ''' after closing the port.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.CH_01
                btn_yes.Visible = True
                btn_no.Visible = True
                my_step += 1
            Case 1
                Timer1.Enabled = False
                ' Open_com reports failure only through my_step = -1.
                Open_com()
                If my_step <> -1 Then
                    my_step += 1
                    btn_yes_Click(sender, e)

                Else
                    End

                End If


            Case 2

                ' The prompt picture depends on whether this is the first or second download.
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.CH_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.CH_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False

                ' Spins the message loop until Timer1_Tick reports a valid version, the port
                ' closes, or the form is disposed. Only the first case continues; the others end
                ' the program.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                If flg_code_ok = False Then End
                flg_code_ok = False
                my_step += 1
                btn_yes_Click(sender, e)
                ' Runs only after the rest of the recursive chain has returned.
                Timer1.Enabled = False
            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim msg = MsgBox("您的3G版本可更新至V2，是否要更新?", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.No Then
                    End
                End If
                Timer1.Enabled = False
                my_step += 1
                btn_yes_Click(sender, e)

            Case 4

                PictureBox1.Image = My.Resources.CH_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' Sends the image synchronously; step 5 follows whether or not the transfer
                ' succeeded.
                btnSend_Click(sender, e)
                my_step += 1
                btn_yes_Click(sender, e)

            Case 5
                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.CH_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                my_step = 0
                ' The port is closed so the next pass can reopen it cleanly in Open_com.
                RS232.Close()
                btn_yes_Click(sender, e)

        End Select

    End Sub

    ''' <summary>
    ''' In every step, a "Yes" to the exit prompt ends the program. "No" leaves my_step unchanged,
    ''' so the wizard stays where it was.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Select Case my_step

            Case 0
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If
            Case 1
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If

            Case 2
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If
            Case 3
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If

            Case 4
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If
            Case 5
                Dim msg = MsgBox("您確定要離開更新程式！", MsgBoxStyle.YesNo)
                If msg = MsgBoxResult.Yes Then
                    End
                End If
        End Select

    End Sub



End Class
