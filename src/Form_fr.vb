' Drives a step-by-step form that writes one of two embedded images to a device over a serial
' port. The yes button advances my_step through these stages: a greeting, opening the port,
' waiting for Timer1 to read a version reply, a confirmation, and the transfer. btnSend_Click
' sends a 12-byte header and reads the device's reply, which can make it call itself once with the
' other image. It then cuts the image after every byte of value 69 and waits for a 0x11 reply
' after each piece. The fields my_step, send_step, flg_sure, file_check_num and flg_code_ok carry
' the state between these handlers.
Imports System.IO.Ports
Imports System.Threading
Imports System.Text
Imports System.IO

Public Class Form_fr

    ''' <summary>
    ''' Created in Open_com. Before that it is Nothing, so the send routine, the timer poll and the
    ''' later wizard steps all rely on Open_com having run first.
    ''' </summary>
    Private WithEvents RS232 As System.IO.Ports.SerialPort
    'My Serial Port Settings
    Private mBaudRate As Integer
    Private mParity As System.IO.Ports.Parity
    Private mDataBit As Integer
    Private mStopbit As System.IO.Ports.StopBits
    Private mPortName As String

    Private fName As String
    Private Buf_ver As String
    Private intByte() As Integer, bteRead() As Byte = {0}
    Private dataByte(800000) As Byte
    ''' <summary>
    ''' Resized in btnSend_Click to hold, in ascending order, the position of each byte of value 69
    ''' in the current image.
    ''' </summary>
    Private data_index(100000) As Integer
    ''' <summary>
    ''' Filled by FT_Open and used only to look up the COM number before it is closed again.
    ''' </summary>
    Protected m_hPort As Integer
    ''' <summary>
    ''' Chooses the image btnSend_Click loads: 0 for the main resource, 1 for the sensor resource.
    ''' </summary>
    Private file_check_num As Int16 = 0
    ''' <summary>
    ''' When True, btnSend_Click skips the header exchange and acts on a fixed pass reply. It is set
    ''' only around the nested call.
    ''' </summary>
    Private flg_sure As Boolean = False
    ''' <summary>
    ''' Wizard state for btn_yes_Click, from 0 to 5. Open_com sets it to -1 when the port cannot be
    ''' opened.
    ''' </summary>
    Private my_step As Integer = 0
    ''' <summary>
    ''' Set True by Timer1_Tick once a version reply is accepted. Case 2 of btn_yes_Click waits on
    ''' it and then clears it.
    ''' </summary>
    Private flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts completed downloads. It is 0 before the first and 1 before the second, and the second
    ''' success ends the program.
    ''' </summary>
    Private send_step As Integer = 0

    ''' <summary>
    ''' Hides the controls, runs the one-time external step and then starts the wizard.
    ''' </summary>
    Private Sub Form_fr_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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

        Dim log As String

        ' The text file acts as a flag: while it reads 0, the external program is run hidden and 1
        ' is written, so later starts skip that step.
        log = System.IO.File.ReadAllText("C:\My_setting\MiteTor\log.txt")
        If log = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide)
            System.IO.File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)
        End If

        ' Runs step 0 at once, so the first picture appears without a click.
        btn_yes_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Opens device 0 only to read its COM number, then closes that handle and opens the same
    ''' device as a SerialPort at 57600 baud, 8 data bits, no parity and one stop bit. For example,
    ''' usbN 4 gives "COM4". Any failure sets my_step to -1, which btn_yes_Click Case 1 treats as a
    ''' reason to exit.
    ''' </summary>
    Private Sub Open_com()
        Dim usbN As Short

        If D2XX_mod.FT_Open(0, m_hPort).ToString = "FT_OK" Then
        Else
            MsgBox("Mise à jour 3G avortée. Essayez de nouveau.")
            my_step = -1
            Exit Sub
        End If

        Call D2XX_mod.FT_GetComPortNumber(m_hPort, usbN)
        mPortName = "COM" & usbN.ToString
        ' Closes the D2XX handle before the SerialPort opens the same device.
        Call D2XX_mod.FT_Close(m_hPort)

        Try
            mBaudRate = 57600
            mParity = System.IO.Ports.Parity.None
            mDataBit = 8
            mStopbit = System.IO.Ports.StopBits.One

            'Initialize RS232
            RS232 = New System.IO.Ports.SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
            RS232.Encoding = System.Text.Encoding.ASCII

            ' Polling starts here. Timer1_Tick simply returns while the port is still closed.
            Timer1.Enabled = True
            'Open RS232
            If RS232.IsOpen = False Then
                RS232.Open()
                TextBox1.Text = ""
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text = (TextBox1.Text & "3G Updater Opened." & vbCrLf)
                TextBox1.SelectionStart() = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            Else
                ' The program ends after this message whichever button is pressed.
                MsgBox("~~Port has been opened~~", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                End
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try
    End Sub

    ''' <summary>
    ''' Waits DT milliseconds by comparing TickCount values while pumping messages. The UI and
    ''' Timer1 keep running, so other handlers can run during the wait.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim Tmr As Integer
        Tmr = Environment.TickCount
        While (Environment.TickCount - Tmr < DT)
            Application.DoEvents()
        End While
    End Sub

    'Sending data related
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' Sends the selected image. It loads the image, finds the marker positions, checks the
        ' header reply and then streams the pieces, each one gated by a 0x11 acknowledgement or a
        ' 2-second timeout.
        Dim ack As String
        Dim file_g_code As Integer = 0
        Dim flg_complete As Boolean = False

        ' Stops the poll so its ReadExisting cannot consume the device's replies during the
        ' transfer.
        Timer1.Enabled = False

        Dim num_ent, incount As Integer
        Dim g_code_ck As String
        Dim stCharaters() As Byte = {0}
        Dim r_size As Long
        Dim imageByte(800000) As Byte
        Dim index, mark_count As Integer

        index = 0
        mark_count = 0

        Try

            If file_check_num = 0 Then

                imageByte = My.Resources._3G_FL760_Main_V2_FF_100519

            ElseIf file_check_num = 1 Then

                imageByte = My.Resources._3G_FL760_Sensor_V2_FF_100519

            End If


            ' The first pass counts the bytes of value 69 so the array can be sized; the second
            ' pass stores their positions. For example, bytes of 69 at 20, 55 and 90 give
            ' data_index = {20, 55, 90}. If there are none, the array ends up empty and
            ' data_index(0) below raises an exception.
            For index = 0 To imageByte.Length - 1
                If imageByte(index) = 69 Then
                    mark_count = mark_count + 1
                End If
            Next

            ReDim data_index(mark_count - 1)
            mark_count = 0

            For index = 0 To imageByte.Length - 1
                If imageByte(index) = 69 Then
                    data_index(mark_count) = index
                    mark_count = mark_count + 1
                End If
            Next

        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try

        Try

            If flg_sure = False Then

                ' The handshake is "U" followed by image bytes 0 to 11, sent one at a time, then a
                ' 500 ms wait before reading the reply.
                RS232.Write("U")

                For num_ent = 0 To 11
                    RS232.Write(imageByte, num_ent, 1)
                Next

                TimeDelay(500)
                g_code_ck = RS232.ReadExisting

            ElseIf flg_sure = True Then
                g_code_ck = " G_Code Pass MBOOT"
            End If

            ' Mid is 1-based. In the fixed reply " G_Code Pass MBOOT", position 9 holds "P" and
            ' position 14 holds "M". A reply without "P" at position 9 closes the port and aborts
            ' the send.
            If Mid(g_code_ck, 9, 1) <> "P" Then
                RS232.Close()
                TextBox1.Text = (TextBox1.Text & mPortName & "  Closed" & vbCrLf)
                TextBox1.SelectionStart() = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                MsgBox("G code Error!")
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                Exit Sub
            ElseIf flg_sure = False Then
                ' A reply with "S" at position 14 re-runs the send with the second image, and "M"
                ' re-runs it with the first. Because flg_sure is True in that nested call, it uses
                ' the fixed reply and goes straight to the download. Afterwards the flags are
                ' restored and this outer call exits. Any other character downloads the current
                ' image without a nested call.
                If Mid(g_code_ck, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                ElseIf Mid(g_code_ck, 14, 1) = "M" Then
                    flg_sure = True
                    file_check_num = 0
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                End If

            End If

            TextBox1.Text = (TextBox1.Text & "G _Code PASS" & vbCrLf & "Download...Please wait" & vbCrLf)
            TextBox1.SelectionStart() = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False

            Openfile.Focus()

            Try

                ' Sends bytes 12 through data_index(0) inclusive. For example, data_index(0) = 20
                ' sends 9 bytes, positions 12 to 20.
                RS232.Write(imageByte, 12, data_index(0) - 12 + 1)

                '=====waiting for 0x11===========
                Do

                    ' ReadChar throws once 2000 ms pass without a byte. The outer Catch turns that
                    ' into the timeout message and a reset.
                    RS232.ReadTimeout = 2000
                    ack = RS232.ReadChar

                Loop Until ack = &H11

                '============================================
                For incount = 0 To data_index.Length - 2

                    ' Each piece runs from the byte after one marker through the next marker
                    ' inclusive. For markers at 20 and 55, that is bytes 21 to 55, 35 bytes. Bytes
                    ' after the last marker are not sent.
                    RS232.Write(imageByte, data_index(incount) + 1, data_index(incount + 1) - data_index(incount))

                    '=====waiting for 0x11===========

                    Do

                        RS232.ReadTimeout = 2000
                        ack = RS232.ReadChar

                    Loop Until ((ack = &H11) Or incount = data_index.Length - 2)

                    '============================================

                    ProgressBar1.Value = ((incount + 2) / data_index.Length) * 100
                    ' The value set just above is (incount + 2) / count × 100. With three markers
                    ' it gives 67, then 100 on the last piece. DoEvents lets the bar repaint.
                    Application.DoEvents()

                Next

            Catch ex As Exception
                ' Every failure lands here. It resets flg_sure and file_check_num so the next
                ' attempt starts again with the header exchange and the main image.
                MsgBox("Timeout!! " & ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text = (TextBox1.Text & "Try Again." & vbCrLf)
                TextBox1.SelectionStart() = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                Openfile.Focus()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                Timer1.Enabled = True
                flg_sure = False
                file_check_num = 0
                flg_complete = False
                Exit Sub
            End Try
            flg_complete = True

            TextBox1.Text = (TextBox1.Text & "Success and ENJOY IT!" & vbCrLf)
            TextBox1.SelectionStart() = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()
            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White
            Timer1.Enabled = True


            ' send_step 1 means this was the second successful download: the final picture and
            ' message are shown, then the program ends. Otherwise the counter steps from 0 to 1.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.FR_05
                TimeDelay(4000)
                MsgBox("3G FL 760 mise à jour en V2!!")
                End
            End If
            flg_sure = False
            send_step = send_step + 1
            If send_step > 1 Then send_step = 0


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    'when click on combobox
    Private Sub cmbCOM_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbCOM.MouseClick

        Try
            ' An empty port name means Open_com never reached its lookup, so there is no port to
            ' close.
            If mPortName <> "" Then
                RS232.Close()
                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text = ""
                TextBox1.Text = (TextBox1.Text & mPortName & "  Closed" & vbCrLf)
                TextBox1.SelectionStart() = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads whatever the device has sent. A reply starting with "A" is treated as a version
    ''' report; anything else is read and thrown away. The timer is stopped while a reply is
    ''' handled, so TimeDelay's DoEvents cannot re-enter this handler.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            Dim v_pos As Integer
            Dim short_ver As String

            If RS232.IsOpen = False Then
                Exit Sub
            End If

            Buf_ver = RS232.ReadExisting

            If Buf_ver = "" Then
                Exit Sub
            End If

            ' A 63- or 64-character reply holds the full version. Board text is removed, ".0"
            ' becomes a line break and "Ver=" becomes "V".
            If Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                Timer1.Enabled = False
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text = TextBox1.Text & Buf_ver & vbCrLf
                v_pos = InStr(Buf_ver, "V")
                Dim g_pos As Integer = InStrRev(Buf_ver, "G")
                ' Takes the text from the first "V" up to two characters before the last "G". For
                ' example, v_pos 5 and g_pos 12 give 6 characters, positions 5 to 10.
                Dim ver As String = Mid(Buf_ver, v_pos, g_pos - v_pos - 1)
                TextBox1.SelectionStart() = TextBox1.Text.Length
                TextBox1.ScrollToCaret()
                btnSend.Enabled = True
                btnSend.BackgroundImage = My.Resources.download_f
                btnSend.ForeColor = Color.Black
                btnSend.BackColor = Color.White
                btnSend.Focus()
                Label2.Visible = True
                Label2.Text = "OK, Version actuelle :" & ver
                flg_code_ok = True
                Timer1.Enabled = True
            ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                Timer1.Enabled = False
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text = TextBox1.Text & Buf_ver
                v_pos = InStr(Buf_ver, "V")
                short_ver = Mid(Buf_ver, v_pos, 4)
                TimeDelay(500)
                Buf_ver = RS232.ReadExisting
                If Buf_ver.Length = 26 Then
                    TextBox1.Text = TextBox1.Text & Buf_ver & vbCrLf
                    TextBox1.SelectionStart() = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()
                    btnSend.Enabled = True
                    btnSend.BackgroundImage = My.Resources.download_f
                    btnSend.ForeColor = Color.Black
                    btnSend.BackColor = Color.White
                    btnSend.Focus()
                    Label2.Visible = True
                    Label2.Text = "OK, Version actuelle :" & short_ver
                    flg_code_ok = True
                    Timer1.Enabled = True
                Else
                    Label2.Visible = True
                    Label2.Text = "Essayez encore"
                    flg_code_ok = False
                    Timer1.Enabled = True
                End If
            Else
                Timer1.Enabled = False
                Buf_ver = RS232.ReadExisting
                Buf_ver = ""
                Timer1.Enabled = True
            End If

        Catch ex As Exception
            ' On any error the port is closed. The wait loop in btn_yes_Click Case 2 sees IsOpen
            ' False and ends the program.
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text = (TextBox1.Text & mPortName & "  Closed" & vbCrLf)
            TextBox1.SelectionStart() = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Each case advances my_step and calls this handler again, so one click can run several steps
    ''' as nested calls. Case 1 opens the port, Case 2 waits with DoEvents until Timer1 accepts a
    ''' version, Case 3 asks for confirmation, and Case 4 runs the send synchronously. Case 5 closes
    ''' the port and returns to Case 0, which leaves my_step at 1 to wait for the next click.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step

            Case 0

                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.FR_01
                btn_yes.Visible = True
                btn_no.Visible = True
                my_step = my_step + 1

            Case 1

                Timer1.Enabled = False

                Open_com()

                ' Exits when Open_com has set my_step to -1.
                If my_step <> -1 Then
                    my_step = my_step + 1
                    btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If

            Case 2

                ' send_step picks the picture: FR_02 before the first download and FR_03 before
                ' the second.
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.FR_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.FR_03
                End If

                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False

                Do

                    Application.DoEvents()

                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                ' Leaving the loop without an accepted version, because the port closed or the
                ' form was disposed, ends the program.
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

                ' Choosing No ends the program; choosing Yes goes on to the transfer.
                Dim result = MsgBox("Votre 3G peut être mis à jour en V2–Etes vous sur ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.No Then
                    End
                End If

                Timer1.Enabled = False
                my_step = my_step + 1
                btn_yes_Click(sender, e)


            Case 4

                PictureBox1.Image = My.Resources.FR_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' Returns only once the transfer finishes or fails, or after the program has
                ' already ended on the second success.
                btnSend_Click(sender, e)
                my_step = my_step + 1
                btn_yes_Click(sender, e)


            Case 5

                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True
                PictureBox1.Image = My.Resources.FR_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                ' Resetting to 0 and calling again shows the greeting. The next click then reopens
                ' the port for the next download.
                my_step = 0
                RS232.Close()
                btn_yes_Click(sender, e)

        End Select
    End Sub

    ''' <summary>
    ''' In every step, Yes ends the program and No leaves my_step unchanged.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_no.Click

        Select Case my_step

            Case 0

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If

            Case 1

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If

            Case 2

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If

            Case 3

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If

            Case 4

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If
            Case 5

                Dim result = MsgBox("Etes-vous sur de vouloir quiter ce programme ?", MsgBoxStyle.YesNo)

                If result = MsgBoxResult.Yes Then
                    End
                End If

        End Select

    End Sub

End Class
