' Runs a step-by-step serial update wizard: btn_yes_Click moves my_step through an intro, opening
' the port, waiting for the device's version reply, a confirmation and a download of an embedded
' byte resource. Open_com looks up the COM port number through the FT_ calls and opens a
' 57600-baud SerialPort. Timer1_Tick polls that port for the version reply and sets flg_code_ok,
' which releases the wait in step 2. btnSend_Click performs a handshake, picks one of two
' resources from the reply, then writes the chosen resource in chunks split at byte value 69,
' waiting for &H11 after each chunk. The wizard runs twice, tracked by send_step, and the second
' successful download ends the program.
Imports System.IO
Imports System.IO.Ports
Imports System.Text

Public Class Form_PL

#Region "Fields, Load and the serial port"
    ''' <summary>
    ''' Stays Nothing until Open_com creates it; after that it is shared by the timer poll, the
    ''' download and the port close in step 5.
    ''' </summary>
    Private WithEvents RS232 As SerialPort
    Private mBaudRate As Integer
    Private mParity As Parity
    Private mDataBit As Integer
    Private mStopbit As StopBits
    ''' <summary>
    ''' Built as "COM" plus the number from FT_GetComPortNumber, so 3 gives "COM3"; it also appears
    ''' in the log lines.
    ''' </summary>
    Private mPortName As String
    Private fName As String
    Private Buf_ver As String
    Private intByte() As Integer
    Private bteRead() As Byte = New Byte() {0}
    Private dataByte(800000) As Byte
    ''' <summary>
    ''' Holds the offset of every byte equal to 69 in the current resource, in ascending order;
    ''' btnSend_Click resizes it to exactly that count before each download.
    ''' </summary>
    Private data_index(100000) As Integer
    ''' <summary>
    ''' Device handle filled by FT_Open and passed on to FT_GetComPortNumber and FT_Close.
    ''' </summary>
    Protected m_hPort As Integer
    ''' <summary>
    ''' In btnSend_Click, 0 selects the Main resource and 1 selects the Sensor resource; it is reset
    ''' to 0 after each recursive send or timeout.
    ''' </summary>
    Private file_check_num As Int16 = 0
    ''' <summary>
    ''' True only during the recursive btnSend_Click call, where it skips the handshake and uses a
    ''' canned passing reply instead.
    ''' </summary>
    Private flg_sure As Boolean = False
    ''' <summary>
    ''' Wizard state for btn_yes_Click, 0 through 5; Open_com sets it to -1 on failure, and step 1
    ''' turns that into program exit.
    ''' </summary>
    Private my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick when it accepts a version reply; the wait loop in step 2 polls it and
    ''' clears it afterwards.
    ''' </summary>
    Private flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts completed downloads modulo 2. A value of 0 shows the first step-2 picture and 1 shows
    ''' the second, and a success while it is 1 ends the program.
    ''' </summary>
    Private send_step As Integer = 0



    ''' <summary>
    ''' Hides the manual controls, runs CDM20600.exe once (guarded by a flag kept in log.txt), then
    ''' starts the wizard at step 0.
    ''' </summary>
    Private Sub Form_PL_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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

        Dim tm_log As String
        tm_log = File.ReadAllText("C:\My_setting\Heli_sys\log.txt")
        ' After the Shell call the file is rewritten as 1, so later loads skip the call.
        If tm_log = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide, False)
            File.WriteAllText("C:\My_setting\Heli_sys\log.txt", 1)
        End If

        Call btn_yes_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Opens device 0 only to look up its COM port number and closes that handle. It then opens the
    ''' port as a SerialPort at 57600 baud with 8 data bits, no parity and one stop bit. Any failure
    ''' sets my_step to -1, so step 1 of btn_yes_Click exits the program.
    ''' </summary>
    Private Sub Open_com()
        Dim portNum As Int16
        Dim Status As FT_STATUS

        Status = FT_Open(0, m_hPort)
        ' Only a status whose name prints as FT_OK lets the method continue.
        If Status.ToString = "FT_OK" Then
        Else
            MsgBox("Błąd aktualizacji 3G... Spróbuj ponownie")
            my_step = -1
            Exit Sub
        End If

        FT_GetComPortNumber(m_hPort, portNum)

        mPortName = "COM" & portNum.ToString
        FT_Close(m_hPort)

        Try
            mBaudRate = 57600
            mParity = Parity.None
            mDataBit = 8
            mStopbit = StopBits.One

            RS232 = New SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
            RS232.Encoding = Encoding.ASCII

            ' The timer is enabled before the open so that Timer1_Tick starts polling for the
            ' version reply; each tick checks IsOpen first.
            Timer1.Enabled = True

            If Not RS232.IsOpen = True Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text &= "3G Updater Opened." + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                ' If the port is already open here, the program ends whichever button is pressed.
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try
    End Sub
    ''' <summary>
    ''' Waits DT milliseconds by comparing Environment.TickCount against the start value, and pumps
    ''' messages meanwhile so timer ticks and clicks still run. For example, TimeDelay(500) returns
    ''' once 500 ms have passed.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim iStartT As Integer
        iStartT = System.Environment.TickCount
        Do While System.Environment.TickCount - iStartT < DT
            Application.DoEvents()
        Loop
    End Sub

#End Region

    ''' <summary>
    ''' Loads the selected resource, indexes its delimiter bytes, does a handshake and streams the
    ''' resource to the device. It is called from step 4, and again from itself once the device
    ''' names the resource it wants. Failure paths re-enable Timer1 and leave send_step unchanged,
    ''' so the next pass shows the same step-2 picture.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim modechk_send As Int16
        Dim reply As String
        Dim chkstr As String
        Dim file_byte() As Byte = New Byte() {0}
        Dim file_ReadAll() As Byte = New Byte(800000) {}
        Dim i As Int32 = 0
        Dim count As Int32 = 0
        Dim code_pass As Boolean = False
        Dim j As Int32 = 0
        Dim idx As Int32 = 0
        Dim n As Long = 0
        Timer1.Enabled = False
        Dim data_pack As String

        Try
            If file_check_num = 0 Then
                file_ReadAll = My.Resources._3G_FL760_Main_V2_FF_100519
            ElseIf file_check_num = 1 Then
                file_ReadAll = My.Resources._3G_FL760_Sensor_V2_FF_100519
            End If
            ' Makes two passes: the first counts bytes equal to 69 to size data_index, and the
            ' second records their offsets. For example, 69 at offsets 40, 100 and 250 gives
            ' data_index = {40, 100, 250}.
            For i = 0 To file_ReadAll.Length - 1
                If file_ReadAll(i) = 69 Then
                    j += 1
                End If
            Next i
            ReDim data_index(j - 1)
            j = 0
            For i = 0 To file_ReadAll.Length - 1
                If file_ReadAll(i) = 69 Then
                    data_index(j) = i
                    j += 1
                End If
            Next i

        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try
        Try
            ' Handshake: sends "U" followed by the resource's first 12 bytes one at a time, gives
            ' the device 500 ms to answer, then takes whatever has arrived.
            If flg_sure = False Then
                RS232.Write("U")
                For idx = 0 To 11
                    RS232.Write(file_ReadAll, idx, 1)
                Next idx
                TimeDelay(500)
                reply = RS232.ReadExisting
            ElseIf flg_sure = True Then
                ' This canned reply has "P" as its 9th character and "M" as its 14th, so it passes
                ' the check below; the M/S branch is skipped because flg_sure is True.
                reply = " G_Code Pass MBOOT"
            End If

            ' Mid is 1-based, so the reply must carry "P" as its 9th character; otherwise the port
            ' is closed and the attempt is abandoned.
            If Mid(reply, 9, 1) <> "P" Then
                RS232.Close()
                TextBox1.Text &= mPortName & "  Closed" + vbCrLf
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

            ' Character 14 names the resource the device wants: "S" re-enters with file_check_num
            ' 1 and "M" re-enters with 0. After the inner call the outer call restores both flags
            ' and returns without downloading anything itself. Any other letter falls through and
            ' downloads the resource that is already loaded.
            If flg_sure = False Then
                If Mid(reply, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    Call btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                ElseIf Mid(reply, 14, 1) = "M" Then
                    flg_sure = True
                    file_check_num = 0
                    Call btnSend_Click(sender, e)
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

            ' The header chunk covers offsets 12 through the first delimiter inclusive, so with
            ' data_index(0) = 40 it is 29 bytes. A ReadTimeout of 2000 ms makes ReadChar throw if
            ' nothing arrives, which lands in the timeout handler below.
            Try
                RS232.Write(file_ReadAll, 12, data_index(0) - 12 + 1)
                Do
                    RS232.ReadTimeout = 2000
                    chkstr = RS232.ReadChar
                Loop Until chkstr = &H11
                ' Each later chunk runs from one past a delimiter through the next delimiter
                ' inclusive; with delimiters at 40 and 100 it writes 60 bytes starting at offset
                ' 41. Bytes after the last delimiter are not sent.
                For idx = 0 To data_index.Length - 2
                    RS232.Write(file_ReadAll, data_index(idx) + 1, (data_index(idx + 1) - data_index(idx)))
                    ' For every chunk but the last, the loop keeps reading until &H11 arrives; for
                    ' the last chunk it stops after one character of any value.
                    Do
                        RS232.ReadTimeout = 2000

                        chkstr = RS232.ReadChar
                    Loop Until (chkstr = &H11) Or (idx = data_index.Length - 2)
                    ' Percent of packets sent: with three delimiters, idx 0 gives 2/3*100
                    ' rounded to 67 and idx 1 gives 100.
                    ProgressBar1.Value = (idx + 2) / data_index.Length * 100
                    Application.DoEvents()
                Next idx
            Catch ex As Exception
                ' A read timeout or write error mid-stream resets the progress bar, the button and
                ' both flags, so the next attempt starts again from the handshake.
                MsgBox("Timeout!! " & ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text &= "Try Again." + vbCrLf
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
                code_pass = False
                Exit Sub
            End Try

            ' On success Timer1 is re-armed. If this was the second download (send_step 1), the
            ' final picture is shown for four seconds and the program ends.
            code_pass = True
            TextBox1.Text &= "Success and ENJOY IT!" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()

            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White
            Timer1.Enabled = True
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.PL_05
                Call TimeDelay(4000)
                MsgBox("3G FL 760 został zaktualizowany do wersji 2 !!")
                End
            End If
            ' Otherwise send_step goes from 0 to 1, so the next wizard pass counts as the second
            ' download.
            flg_sure = False
            send_step += 1
            If send_step > 1 Then send_step = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the port whenever a port name has been set, and disables the send button. With the
    ''' port closed, Timer1_Tick skips its work and the step-2 wait loop exits.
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
                TextBox1.Text &= mPortName & "  Closed" + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the open port for a version reply that begins with "A". A reply of 63 or 64 characters
    ''' is accepted. So is a shorter one followed 500 ms later by exactly 26 more characters. An
    ''' accepted reply is shown, enables btnSend and sets flg_code_ok; anything else is discarded.
    ''' The timer is off while a reply is handled, so TimeDelay's message pump cannot start another
    ''' tick.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim g_pos As Integer
        Dim v_pos As Integer
        Dim R_V_time As String
        Dim so_v As Integer
        Dim short_ver As String
        Dim R_V As String
        Try
            If RS232.IsOpen = True Then
                Buf_ver = RS232.ReadExisting
                If Buf_ver <> "" Then
                    If Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                        Timer1.Enabled = False
                        ' Rewrites the text for display: drops "Control Board ", turns every ".0"
                        ' into a line break and shortens "Ver=" to "V".
                        Buf_ver = Replace(Buf_ver, "Control Board ", "")
                        Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                        Buf_ver = Replace(Buf_ver, "Ver=", "V")
                        TextBox1.Text = ""
                        TextBox1.Text &= Buf_ver & vbCrLf
                        ' R_V runs from the first "V" up to two characters before the last "G".
                        ' With V at position 5 and G at position 20, it takes the 14 characters at
                        ' positions 5 to 18.
                        v_pos = InStr(Buf_ver, "V")
                        g_pos = InStrRev(Buf_ver, "G")
                        R_V = Mid(Buf_ver, v_pos, (g_pos - v_pos - 1))
                        TextBox1.SelectionStart = TextBox1.Text.Length
                        TextBox1.ScrollToCaret()

                        btnSend.Enabled = True
                        btnSend.BackgroundImage = My.Resources.download_f
                        btnSend.ForeColor = Color.Black
                        btnSend.BackColor = Color.White
                        btnSend.Focus()

                        Label2.Visible = True
                        Label2.Text = "OK, Bieżąca wersja:" & R_V

                        flg_code_ok = True

                        Timer1.Enabled = True
                    ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                        Timer1.Enabled = False
                        Buf_ver = Replace(Buf_ver, "Control Board ", "")
                        Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                        Buf_ver = Replace(Buf_ver, "Ver=", "V")
                        TextBox1.Text = ""
                        TextBox1.Text &= Buf_ver
                        so_v = InStr(Buf_ver, "V")
                        ' For a short reply only the four characters starting at the first "V" are
                        ' kept as the version.
                        short_ver = Mid(Buf_ver, so_v, 4)
                        Call TimeDelay(500)
                        Buf_ver = RS232.ReadExisting
                        ' The rest of a short reply must be exactly 26 characters; otherwise the
                        ' user is asked to retry and flg_code_ok is cleared.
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
                            Label2.Text = "OK, Bieżąca wersja:" & short_ver
                            flg_code_ok = True
                            Timer1.Enabled = True
                        Else
                            Label2.Visible = True
                            Label2.Text = "Proszę spróbować ponownie"
                            flg_code_ok = False
                            Timer1.Enabled = True
                        End If
                    Else
                        ' A reply that does not start with "A" is dropped, together with anything
                        ' that arrives just after it.
                        Timer1.Enabled = False
                        Buf_ver = RS232.ReadExisting
                        Buf_ver = ""
                        Timer1.Enabled = True
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' On any error the port is closed. That releases the step-2 wait loop in
            ' btn_yes_Click, which then ends the program unless flg_code_ok was already set.
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()

            TextBox1.Text &= mPortName & "  Closed" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try
    End Sub


    ''' <summary>
    ''' Wizard driven by my_step: 0 shows the intro, 1 opens the port, 2 waits for the version, 3
    ''' asks for confirmation, 4 downloads, and 5 closes the port and returns to 0. Steps 1 to 5
    ''' advance by calling this method recursively. So one click at step 1 runs through to step 3's
    ''' prompt and, once confirmed, on to the next pass's step 0.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.PL_01
                btn_yes.Visible = True
                btn_no.Visible = True
                my_step += 1
            Case 1
                Timer1.Enabled = False
                Call Open_com()
                If my_step <> -1 Then
                    my_step += 1
                    Call btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If
            Case 2
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.PL_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.PL_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False
                ' Busy wait that pumps messages so Timer1_Tick can run and set flg_code_ok; there
                ' is no timeout. A port closed by a tick error or a closed window ends the program.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                ' Leaving the loop without a version means the port closed or the form was
                ' disposed, so the program ends.
                If flg_code_ok = False Then End
                flg_code_ok = False
                my_step += 1
                Call btn_yes_Click(sender, e)
                Timer1.Enabled = False
            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim ss As Object
                ' Only an explicit No ends the program here; Yes continues to the download.
                ss = MsgBox("Twój system 3G zostanie zaktualizowany do wersji 2 – czy jesteś pewny?", MsgBoxStyle.YesNo)
                If ss = vbNo Then
                    End
                End If
                Timer1.Enabled = False
                my_step += 1
                Call btn_yes_Click(sender, e)
            Case 4
                PictureBox1.Image = My.Resources.PL_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' Once the download returns, whether it succeeded or hit a handled timeout, the
                ' wizard moves on to step 5.
                Call btnSend_Click(sender, e)
                my_step += 1
                Call btn_yes_Click(sender, e)
            Case 5
                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.PL_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                ' Resetting to 0 and recursing shows the intro again; the port is reopened at step
                ' 1 of the next pass.
                my_step = 0
                RS232.Close()
                Call btn_yes_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Every step asks the same exit question and ends the program on Yes; on No nothing changes.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Select Case my_step
            Case 0
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
            Case 1
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
            Case 2
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
            Case 3
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
            Case 4
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
            Case 5
                Dim ss As Object
                ss = MsgBox("Czy na pewno chcesz opuścić program?", MsgBoxStyle.YesNo)
                If ss = vbYes Then
                    End
                End If
        End Select
    End Sub
End Class
