' Runs a two-stage firmware download over a USB serial adapter, driven by a step machine that
' advances on button clicks. btn_yes_Click moves my_step forward: it opens the port through
' Open_com, then pumps messages until Timer1_Tick accepts a version reply and sets flg_code_ok,
' then asks for confirmation, then calls btnSend_Click to stream an embedded image, and finally
' closes the port and returns to step 0. btnSend_Click sends a handshake, chooses the image from
' the reply, and writes it in chunks split at marker bytes, waiting for an acknowledgement after
' each chunk. send_step counts completed downloads, and the second completed download ends the
' program.
Imports System.IO
Public Class Form_ko
	''' <summary>
	''' Created by Open_com. Timer1_Tick, btnSend_Click, btn_yes_Click and cmbCOM_MouseClick all
	''' share it, so it must exist before Timer1 fires or step 2 runs.
	''' </summary>
	Private WithEvents RS232 As System.IO.Ports.SerialPort
    Private mBaudRate As Integer
    Private mParity As System.IO.Ports.Parity
    Private mDataBit As Integer
	Private mStopbit As System.IO.Ports.StopBits
	Private mPortName As String
    Private fName As String
    Private Buf_ver As String
    Private intByte As Integer()
    Private bteRead() As Byte = {0}
    Private dataByte(800000) As Byte
    ''' <summary>
    ''' Filled by btnSend_Click with the offsets of every byte equal to 69 in the chosen image. Each
    ''' pair of neighbouring offsets bounds one chunk sent to the device.
    ''' </summary>
    Private data_index(100000) As Integer
	Protected m_hPort As Integer
	''' <summary>
	''' Selects the image that btnSend_Click loads: 0 picks the first embedded resource and 1 picks
	''' the second. The handshake branch sets it, and the code resets it to 0 after each recursive
	''' send.
	''' </summary>
	Dim file_check_num As Int16 = 0
    ''' <summary>
    ''' When True, btnSend_Click skips the handshake and treats the reply as passed. It is set only
    ''' around the recursive call that performs the real download.
    ''' </summary>
    Dim flg_sure As Boolean = False
    ''' <summary>
    ''' Current state of btn_yes_Click, from 0 to 5. Open_com sets it to -1 to signal that the port
    ''' could not be opened, and the program then ends.
    ''' </summary>
    Dim my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick when a version reply is accepted. The wait loop in step 2 watches it.
    ''' </summary>
    Dim flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts successful downloads. It chooses the picture shown in step 2, and when it is 1 at the
    ''' end of a download the program ends.
    ''' </summary>
    Dim send_step As Integer = 0
    Private Sub Form_ko_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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
        ' The file's text is compared with 0. The executable runs only while the file holds 0, and
        ' writing 1 afterwards keeps it from running on later loads.
        If File.ReadAllText("C:\My_setting\ALIGN_sys\log.txt") = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide)
            File.WriteAllText("C:\My_setting\ALIGN_sys\log.txt", 1)
        End If
        ' Starts the step machine at step 0 without a user click.
        btn_yes_Click(sender, e)
    End Sub

	Private Sub Open_com()
		Dim port_num As Short
        Dim m_sts As D2XX_mod.FT_STATUS
		' Opens device index 0 only to look up its COM port number. The handle is closed again
		' before SerialPort opens the same device.
		m_sts = D2XX_mod.FT_Open(0, m_hPort) '打开第一个USB模块
        If m_sts.ToString() = "FT_OK" Then
        Else
            MsgBox("3G 업데이트 실패, 다시 시작해 주세요")

            ' -1 tells step 1 of btn_yes_Click to end the program instead of advancing.
            my_step = -1
            Exit Sub
        End If
		D2XX_mod.FT_GetComPortNumber(m_hPort, port_num)
		mPortName = "COM" & port_num.ToString
		D2XX_mod.FT_Close(m_hPort)
		Try
			mBaudRate = 57600
			mParity = System.IO.Ports.Parity.None
			mDataBit = 8
			mStopbit = System.IO.Ports.StopBits.One
			' Fixed link settings: 57600 baud, 8 data bits, no parity, one stop bit.
			RS232 = New System.IO.Ports.SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
			RS232.Encoding = System.Text.Encoding.ASCII
            ' The timer is enabled before the port opens. Timer1_Tick returns without doing
            ' anything while IsOpen is False.
            Timer1.Enabled = True
            If RS232.IsOpen() = False Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White

                TextBox1.Text += "3G Updater Opened." + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                MsgBox("~~Port has been opened~~", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel)
                End
			End If
		Catch ex As Exception
			MsgBox(ex.Message)
			my_step = -1
		End Try
	End Sub
	''' <summary>
	''' Waits DT milliseconds while pumping the message queue, so timers and clicks still run during
	''' the wait. That is why callers disable Timer1 around it.
	''' </summary>
	Private Sub TimeDelay(ByVal DT As Integer)
		Dim StartTime As Integer
		StartTime = Environment.TickCount
		While Environment.TickCount - StartTime < DT
			System.Windows.Forms.Application.DoEvents()
		End While
	End Sub
	Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        Dim flg_download_ok As Boolean = False

        ' Kept off during the transfer so Timer1_Tick does not read the port and consume the
        ' acknowledgement bytes.
        Timer1.Enabled = False
        Dim fileByte() As Byte = {0}
        Dim reply As String
        Dim filelen As Long = 0

        Dim fileByte2(800000) As Byte
        Dim counter As Integer = 0
        Dim w1 As Integer = 0
        Dim counter2 As Integer = 0
        Try
            If file_check_num = 0 Then
                fileByte2 = My.Resources._3G_FL760_Main_V2_FF_100519
            ElseIf file_check_num = 1 Then
                fileByte2 = My.Resources._3G_FL760_Sensor_V2_FF_100519
            End If
            ' Two passes: the first counts the bytes equal to 69 so data_index can be sized
            ' exactly, and the second records their offsets in ascending order.
            For w1 = 0 To fileByte2.Length - 1
                If fileByte2(w1) = 69 Then
                    counter2 = counter2 + 1
                End If
            Next
            ReDim data_index(0 To counter2 - 1)
            counter2 = 0
            For w1 = 0 To fileByte2.Length - 1
                If fileByte2(w1) = 69 Then
                    data_index(counter2) = w1
                    counter2 = counter2 + 1
                End If

            Next
        Catch ex As IOException
            MessageBox.Show(ex.Message)

        End Try

        Try
            If flg_sure = False Then
                ' Handshake: "U" followed by the first 12 bytes of the image. The reply is read
                ' 500 ms later.
                RS232.Write("U")
                For counter = 0 To 11
                    RS232.Write(fileByte2, counter, 1)
                Next

                TimeDelay(500)
                reply = RS232.ReadExisting()
            ElseIf flg_sure = True Then
                reply = " G_Code Pass MBOOT"
            End If
            ' The 9th character must be "P". For example, the fixed reply " G_Code Pass MBOOT" has
            ' "P" at position 9 and "M" at position 14.
            If Mid(reply, 9, 1) <> "P" Then
                RS232.Close()
                TextBox1.Text += mPortName & "  Closed" + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White
                Timer1.Enabled = True
                Exit Sub
            End If
            If flg_sure = False Then
                ' Character 14 picks the image. "S" loads the second resource and "M" loads the
                ' first, and both call back into this method with flg_sure set so the handshake is
                ' skipped. Any other character falls through and downloads the image already
                ' loaded.
                If Mid(reply, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    ' The recursive call does the whole download. Afterwards the flags are reset
                    ' so the next click starts with a handshake again.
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
            TextBox1.Text += "G _Code PASS" + vbCrLf + "Download...Please wait" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()
            Try

                ' The first chunk runs from offset 12 through the first marker, inclusive. A
                ' marker at 40 gives 40 - 12 + 1 = 29 bytes.
                RS232.Write(fileByte2, 12, data_index(0) - 12 + 1)

                Do
                    RS232.ReadTimeout = 2000
                    ' ReadChar blocks for up to 2 s. A timeout raises an exception, which the
                    ' Catch below reports as a timeout.
                    reply = RS232.ReadChar()
                Loop Until reply = 17


                For counter = 0 To data_index.Length - 2
                    ' Each chunk runs from just after one marker through the next marker,
                    ' inclusive. With markers at 40 and 90, bytes 41 to 90 are sent (50 bytes).
                    RS232.Write(fileByte2, data_index(counter) + 1, data_index(counter + 1) - data_index(counter))
                    Do
                        RS232.ReadTimeout = 2000
                        reply = RS232.ReadChar()

                    Loop Until reply = 17 Or counter = data_index.Length - 2
                    ' With 5 markers, counter goes from 0 to 3 and the bar shows 40, 60, 80 and
                    ' 100.
                    ProgressBar1.Value = (counter + 2) / data_index.Length * 100
                    Application.DoEvents()
                Next

            Catch ex As Exception
                MsgBox("Timeout!! " & ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text += "Try Again." + vbCrLf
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
                flg_download_ok = False
                Exit Sub
            End Try

            flg_download_ok = True
            TextBox1.Text += "Success and ENJOY IT!" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = System.Drawing.Color.White
            btnSend.BackColor = System.Drawing.Color.White
            Timer1.Enabled = True
            ' Only the second successful download reaches this branch, because send_step was
            ' incremented after the first one.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.KO_05
                TimeDelay(4000)
                MsgBox("3G FL760이 V2 로 업데이트 되었습니다.")

                End
            End If
            flg_sure = False
            ' Wraps back to 0 after exceeding 1, so it alternates between 0 and 1.
            send_step = send_step + 1
            If send_step > 1 Then
                send_step = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub cmbCOM_MouseClick(sender As Object, e As MouseEventArgs) Handles cmbCOM.MouseClick
        Try
            ' The port is closed only if Open_com has already set a port name.
            If mPortName <> "" Then
                RS232.Close()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = System.Drawing.Color.White
                btnSend.BackColor = System.Drawing.Color.White
                TextBox1.Text = ""

                TextBox1.Text += mPortName & "  Closed" + vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the port for a version reply. Only a reply starting with "A" is accepted, and its
    ''' length selects how it is parsed. Any other data is read and discarded.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            If RS232.IsOpen Then
                Buf_ver = RS232.ReadExisting()
                If Buf_ver = "" Then
                    Exit Sub
                ElseIf Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then

                    ' Disabled while handling the reply so that TimeDelay's message pumping cannot
                    ' re-enter this handler.
                    Timer1.Enabled = False
                    Buf_ver = Replace(Buf_ver, "Control Board ", "")
                    ' Each ".0" becomes a line break for display. Because v_pos and g_pos are
                    ' found after this replacement, the extracted version is affected by it.
                    Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                    Buf_ver = Replace(Buf_ver, "Ver=", "V")

                    TextBox1.Text = ""
                    TextBox1.Text += Buf_ver + vbCrLf
                    Dim v_pos As Integer = InStr(Buf_ver, "V")
                    Dim g_pos As Integer = InStrRev(Buf_ver, "G")
                    Dim str_ver As String = Mid(Buf_ver, v_pos, g_pos - v_pos - 1)
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()
                    btnSend.Enabled = True
                    btnSend.BackgroundImage = My.Resources.download_f
                    btnSend.ForeColor = System.Drawing.Color.Black
                    btnSend.BackColor = System.Drawing.Color.White
                    btnSend.Focus()
                    Label2.Visible = True
                    Label2.Text = "완료, 현재 버전은 :" + str_ver
                    flg_code_ok = True
                    Timer1.Enabled = True

                    Exit Sub

                ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                    Timer1.Enabled = False
                    Buf_ver = Replace(Buf_ver, "Control Board ", "")
                    Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                    Buf_ver = Replace(Buf_ver, "Ver=", "V")

                    TextBox1.Text = ""
                    TextBox1.Text += Buf_ver

                    Dim v_pos As Integer = InStr(Buf_ver, "V")
                    Dim str_ver As String = Mid(Buf_ver, v_pos, 4)

                    TimeDelay(500)
                    Buf_ver = RS232.ReadExisting()

                    If Buf_ver.Length = 26 Then
                        TextBox1.Text += Buf_ver + vbCrLf
                        TextBox1.SelectionStart = TextBox1.Text.Length
                        TextBox1.ScrollToCaret()
                        btnSend.Enabled = True
                        btnSend.BackgroundImage = My.Resources.download_f
                        btnSend.ForeColor = System.Drawing.Color.Black
                        btnSend.BackColor = System.Drawing.Color.White
                        btnSend.Focus()
                        Label2.Visible = True
                        Label2.Text = "완료, 현재 버전은 :" + str_ver

                        flg_code_ok = True
                        Timer1.Enabled = True
                        Exit Sub
                    Else
                        Label2.Visible = True
                        Label2.Text = "다시 시작해 주세요."
                        ' Leaving flg_code_ok False keeps the step 2 wait loop running, so a later
                        ' valid reply can still be accepted.
                        flg_code_ok = False
                        Timer1.Enabled = True

                        Exit Sub
                    End If
                Else
                    Timer1.Enabled = False
                    Buf_ver = RS232.ReadExisting()
                    Buf_ver = ""
                    Timer1.Enabled = True

                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            ' Closing the port here also ends the step 2 wait loop, because that loop stops when
            ' IsOpen is False.
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text += mPortName & "  Closed" + vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
            Exit Sub
        End Try

    End Sub

    Private Sub btn_yes_Click(sender As Object, e As EventArgs) Handles btn_yes.Click
        ' Each step except 0 increments my_step and calls this method again, so one click can run
        ' several steps in a row. Step 0 shows the first picture and then waits for the user's
        ' click.
        Select Case my_step
            Case 0

                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.KO_01
                btn_yes.Visible = True
                btn_no.Visible = True
                my_step = my_step + 1
            Case 1
                Timer1.Enabled = False
                Call Open_com()
                If my_step <> -1 Then
                    my_step = my_step + 1

                    btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If
            Case 2


                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.KO_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.KO_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False
                ' Blocks here while pumping messages, letting Timer1_Tick read the port, until a
                ' version is accepted, the port closes, or the form is disposed. Without an
                ' accepted version the program ends.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                If flg_code_ok = False Then End
                flg_code_ok = False
                my_step = my_step + 1
                btn_yes_Click(sender, e)
                Timer1.Enabled = False

            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim ret As Object
                ret = MsgBox("3G 시스템이 V2 로 업데이트 됩니다. – 업데이트 하시겠습니까?", MsgBoxStyle.YesNo)
                ' Answering No ends the program. Yes moves on to the download in step 4.
                If ret = MsgBoxResult.No Then
                    End

                End If
                Timer1.Enabled = False
                my_step = my_step + 1

                btn_yes_Click(sender, e)
            Case 4


                PictureBox1.Image = My.Resources.KO_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' Runs synchronously. The step machine advances only after the download returns,
                ' whether or not it succeeded.
                btnSend_Click(sender, e)

                my_step = my_step + 1
                btn_yes_Click(sender, e)
            Case 5

                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.KO_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                my_step = 0
                ' The port is closed so that step 1 can open it again for the next download.
                RS232.Close()


                btn_yes_Click(sender, e)


        End Select
    End Sub

    ''' <summary>
    ''' At every step, the No button asks the same confirmation and ends the program on Yes.
    ''' Otherwise my_step is left unchanged.
    ''' </summary>
    Private Sub btn_no_Click(sender As Object, e As EventArgs) Handles btn_no.Click
        Select Case my_step
            Case 0
                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If
            Case 1
                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If
            Case 2
                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If
            Case 3
                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If
            Case 4

                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If
            Case 5
                Dim ret As Object
                ret = MsgBox("프로그램 종료하시겠습니까?", MsgBoxStyle.YesNo)
                If ret = MsgBoxResult.Yes Then
                    End

                End If

        End Select
    End Sub

End Class
