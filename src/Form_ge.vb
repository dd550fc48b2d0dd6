' Runs a step-by-step wizard that sends one of two embedded firmware images to a device over a
' serial port. btn_yes_Click advances the shared my_step counter and calls itself for each
' following step. Open_com opens the port and Timer1_Tick reads the device's version reply, which
' sets flg_code_ok. btnSend_Click then does a handshake and sends the image in chunks. send_step
' counts finished downloads: after the first one the wizard returns to step 0, and the second one
' ends the application.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Text

Public Class Form_ge

    ''' <summary>
    ''' Created by Open_com and shared by the timer, the download code and the wizard. Timer1_Tick
    ''' does nothing while this port is not open.
    ''' </summary>
    Private WithEvents RS232 As SerialPort

    ''' <summary>
    ''' Serial settings that Open_com fills in just before it builds RS232.
    ''' </summary>
    Dim mBaudRate As Integer
    Dim mParity As Parity
    Dim mDataBit As Integer
    Dim mStopbit As StopBits
    Dim mPortName As String

    Dim fName As String
    Dim Buf_ver As String
    Dim intByte() As Integer
    Dim bteRead() As Byte = {0}
    Dim dataByte(800000) As Byte
    ''' <summary>
    ''' Holds the position of every byte equal to 69 in the selected image. btnSend_Click
    ''' re-dimensions it to fit the count it finds.
    ''' </summary>
    Dim data_index(100000) As Integer
    Protected m_hPort As Integer
    ''' <summary>
    ''' Selects the image for btnSend_Click: 0 loads the first resource and 1 loads the second.
    ''' </summary>
    Dim file_check_num As Int16 = 0
    ''' <summary>
    ''' True only during the recursive btnSend_Click call, so that call skips the handshake and goes
    ''' straight to the download.
    ''' </summary>
    Dim flg_sure As Boolean = False
    ''' <summary>
    ''' Wizard state for btn_yes_Click, from 0 to 5. Open_com sets -1 to make step 1 end the
    ''' application.
    ''' </summary>
    Dim my_step As Integer = 0
    ''' <summary>
    ''' Set by Timer1_Tick once a valid version reply has arrived; step 2 of the wizard waits on it.
    ''' </summary>
    Dim flg_code_ok As Boolean = False
    ''' <summary>
    ''' Counts successful downloads, 0 or 1. It picks the step-2 picture and decides whether a
    ''' success ends the program.
    ''' </summary>
    Dim send_step As Integer = 0

    ''' <summary>
    ''' Hides the setup controls and stops the timer, then starts the wizard by running step 0 of
    ''' btn_yes_Click.
    ''' </summary>
    Private Sub Form_ge_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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
        log = File.ReadAllText("C:\My_setting\MiteTor\log.txt")
        ' The file text is compared as a number. Writing 1 afterwards means the hidden executable
        ' runs only while the file still holds 0.
        If log = 0 Then
            Shell("CDM20600.exe", AppWinStyle.Hide)
            System.IO.File.WriteAllText("C:\My_setting\MiteTor\log.txt", 1)
        End If

        btn_yes_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Asks the FT_ functions for device 0's COM port number and closes that handle, so that a
    ''' SerialPort can then open the same port at 57600 baud, 8 data bits, no parity and 1 stop bit.
    ''' Any failure sets my_step to -1.
    ''' </summary>
    Private Sub Open_com()
        Dim ftStatus As FT_STATUS
        Dim portNum As Short
        ftStatus = FT_Open(0, m_hPort)
        ' The status is checked by its enum name; anything other than FT_OK is treated as failure.
        If ftStatus.ToString = "FT_OK" Then

        Else
            MsgBox("3G Aktualisierung fehlgeschlagen. Nochmals versuchen", , )
            my_step = -1
            Exit Sub
        End If
        FT_GetComPortNumber(m_hPort, portNum)
        mPortName = "COM" & portNum.ToString
        ' The device handle is closed before the SerialPort opens the same COM port.
        FT_Close(m_hPort)

        Try
            mBaudRate = 57600
            mParity = Parity.None
            mDataBit = 8
            mStopbit = StopBits.One   '停止位數（故定:’1’ 位）
            RS232 = New SerialPort(mPortName, mBaudRate, mParity, mDataBit, mStopbit)
            RS232.Encoding = Encoding.ASCII

            ' Enabled before the port opens; Timer1_Tick exits early on every tick until
            ' RS232.IsOpen is true.
            Timer1.Enabled = True

            If RS232.IsOpen = False Then
                RS232.Open()

                TextBox1.Text = ""

                btnSend.Enabled = False
                btnSend.BackgroundImage = My.Resources.download_g
                btnSend.ForeColor = Color.White
                btnSend.BackColor = Color.White
                TextBox1.Text += "3G Updater Opened." & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

            Else
                MsgBox("~~Port has been opened~~", vbOKCancel + vbCritical)
                End
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            my_step = -1
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits for DT milliseconds while still pumping window messages, so 500 pauses for about
    ''' half a second without freezing the form.
    ''' </summary>
    Private Sub TimeDelay(ByVal DT As Integer)
        Dim StartTime As Integer = System.Environment.TickCount
        Do While (System.Environment.TickCount - StartTime < DT)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Loads an image, finds its 69-valued bytes, checks a handshake reply, then sends the image in
    ''' chunks that end at those bytes. Each chunk except the last must be answered by a character
    ''' with code 17.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim bteRead() As Byte = {0}
        Dim Bufread As Integer = 0
        Dim flg_end As Boolean = False
        Timer1.Enabled = False
        Dim buf As String
        Dim xx As Long = 0
        Dim dataByte(800000) As Byte
        Dim bytefile_x As Integer = 0
        Dim data_index_x As Integer = 0
        Dim gcode_index As Integer = 0

        Try
            ' When file_check_num is anything other than 0 or 1, the local dataByte keeps its
            ' empty 800001-byte array.
            If file_check_num = 0 Then
                dataByte = My.Resources._3G_FL760_Main_V2_FF_100519
            ElseIf file_check_num = 1 Then
                dataByte = My.Resources._3G_FL760_Sensor_V2_FF_100519
            End If

            ' First pass counts the marker bytes to size data_index, and the second pass records
            ' where they are. If markers sit at offsets 40, 100 and 150, data_index becomes {40,
            ' 100, 150}.
            For bytefile_x = 0 To dataByte.Length - 1
                If dataByte(bytefile_x) = 69 Then
                    data_index_x += 1
                End If
            Next
            ReDim data_index(data_index_x - 1)
            data_index_x = 0
            For bytefile_x = 0 To dataByte.Length - 1
                If dataByte(bytefile_x) = 69 Then
                    data_index(data_index_x) = bytefile_x
                    data_index_x += 1
                End If
            Next
        Catch ex As IO.IOException
            MessageBox.Show(ex.Message)
        End Try
        Try
            ' Sends "U" and the first 12 image bytes, waits 500 ms and reads the reply. In the
            ' recursive call a fixed string takes the place of the reply so that both checks below
            ' pass.
            If flg_sure = False Then
                RS232.Write("U")
                For mm = 0 To 11
                    RS232.Write(dataByte, mm, 1)
                Next
                TimeDelay(500)
                buf = RS232.ReadExisting
            ElseIf flg_sure = True Then
                buf = " G_Code Pass MBOOT"
            End If

            ' Mid counts from 1. In " G_Code Pass MBOOT", character 9 is "P" and character 14 is
            ' "M".
            If Mid(buf, 9, 1) = "P" Then

            Else
                RS232.Close()
                TextBox1.Text += mPortName & "  Closed" & vbCrLf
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


            ' Character 14 of the reply picks the image: "S" reloads with file_check_num 1 and "M"
            ' with 0. The nested call does the whole download, then the flags are reset here. Any
            ' other character falls through and sends the image already loaded.
            If flg_sure = False Then
                If Mid(buf, 14, 1) = "S" Then
                    flg_sure = True
                    file_check_num = 1
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                ElseIf Mid(buf, 14, 1) = "M" Then
                    flg_sure = True
                    file_check_num = 0
                    btnSend_Click(sender, e)
                    Timer1.Enabled = True
                    flg_sure = False
                    file_check_num = 0
                    Exit Sub
                End If
            End If


            TextBox1.Text += "G _Code PASS" & vbCrLf & "Download...Please wait" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            btnSend.Enabled = False
            Openfile.Focus()

            Try
                ' The first chunk runs from offset 12 through the first marker inclusive. With
                ' data_index(0) = 40 that is 29 bytes, offsets 12 to 40.
                RS232.Write(dataByte, 12, data_index(0) - 12 + 1)

                ' ReadChar waits up to 2000 ms for each character. A timeout throws, which the
                ' Catch below reports as a timeout.
                Do
                    RS232.ReadTimeout = 2000
                    buf = RS232.ReadChar
                Loop Until buf = 17

                For mm = 0 To data_index.Length - 2

                    ' Chunk mm starts just after marker mm and ends on marker mm+1. For markers at
                    ' 40 and 100 it sends offsets 41 to 100, which is 60 bytes.
                    RS232.Write(dataByte, data_index(mm) + 1, data_index(mm + 1) - data_index(mm))

                    Do
                        RS232.ReadTimeout = 2000
                        buf = RS232.ReadChar
                    Loop Until buf = 17 Or mm = data_index.Length - 2
                    ' With 5 markers, mm runs from 0 to 3 and the bar goes 40, 60, 80, 100.
                    ProgressBar1.Value = ((mm + 2) / data_index.Length) * 100
                    Application.DoEvents()
                Next
            Catch ex As Exception
                MsgBox("Timeout!! " & ex.Message, MsgBoxStyle.Critical, "System Message")
                TextBox1.Text = ""
                ProgressBar1.Value = 0
                TextBox1.Text += "Try Again." & vbCrLf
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
                flg_end = False
                Exit Sub
            End Try
            flg_end = True
            TextBox1.Text += "Success and ENJOY IT!" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Openfile.Focus()

            btnSend.Enabled = False
            btnSend.BackgroundImage = My.Resources.download_g
            btnSend.ForeColor = Color.White
            btnSend.BackColor = Color.White

            Timer1.Enabled = True

            ' On the second success (send_step = 1) the program shows the final picture, waits 4
            ' seconds, reports success and ends. On the first success it only advances send_step,
            ' and the wizard then restarts.
            If send_step = 1 Then
                PictureBox1.Image = My.Resources.GE_05
                TimeDelay(4000)
                MsgBox("3G-FL 760 V2 Aktualisierung erfolgreich!", , )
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
    ''' Clicking the port list closes the open port whenever a port name has been set.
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
                TextBox1.Text += mPortName & "  Closed" & vbCrLf
                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the open port for the device's version text. A reply that starts with "A" and is 63 or
    ''' 64 characters long is complete. A shorter reply starting with "A" must be followed by a
    ''' 26-character second read. Success enables the send button and sets flg_code_ok.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            If RS232.IsOpen = False Then Exit Sub
            Buf_ver = RS232.ReadExisting
            If Buf_ver = "" Then Exit Sub

            If Strings.Left(Buf_ver, 1) = "A" And (Buf_ver.Length = 63 Or Buf_ver.Length = 64) Then
                Timer1.Enabled = False
                ' Removes "Control Board ", turns each ".0" into a line break and shortens "Ver="
                ' to "V" before the text is shown.
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text += Buf_ver & vbCrLf

                Dim i As Integer
                Dim j As Integer
                Dim ss As String
                j = InStr(Buf_ver, "V")
                i = InStrRev(Buf_ver, "G")
                ' Takes the text from the first "V" up to two characters before the last "G". With
                ' j = 5 and i = 20 that is 14 characters, positions 5 to 18.
                ss = Mid(Buf_ver, j, i - j - 1)

                TextBox1.SelectionStart = TextBox1.Text.Length
                TextBox1.ScrollToCaret()

                btnSend.Enabled = True
                btnSend.BackgroundImage = My.Resources.download_f
                btnSend.ForeColor = Color.Black
                btnSend.BackColor = Color.White
                btnSend.Focus()

                Label2.Visible = True

                Label2.Text = "OK, Aktuelle Version:" & ss
                flg_code_ok = True
                Timer1.Enabled = True

            ElseIf Strings.Left(Buf_ver, 1) = "A" And Buf_ver.Length < 63 Then
                Timer1.Enabled = False
                Buf_ver = Replace(Buf_ver, "Control Board ", "")
                Buf_ver = Replace(Buf_ver, ".0", vbCrLf)
                Buf_ver = Replace(Buf_ver, "Ver=", "V")
                TextBox1.Text = ""
                TextBox1.Text += Buf_ver

                Dim j As Integer
                Dim ss As String
                j = InStr(Buf_ver, "V")
                ' For the short reply the version is just the 4 characters that start at the first
                ' "V".
                ss = Mid(Buf_ver, j, 4)
                TimeDelay(500)

                Buf_ver = RS232.ReadExisting

                If Buf_ver.Length = 26 Then
                    TextBox1.Text += Buf_ver & vbCrLf
                    TextBox1.SelectionStart = TextBox1.Text.Length
                    TextBox1.ScrollToCaret()

                    btnSend.Enabled = True
                    btnSend.BackgroundImage = My.Resources.download_f
                    btnSend.ForeColor = Color.Black
                    btnSend.BackColor = Color.White
                    btnSend.Focus()

                    Label2.Visible = True

                    Label2.Text = "OK, Aktuelle Version:" & ss
                    flg_code_ok = True
                    Timer1.Enabled = True
                Else
                    Label2.Visible = True
                    Label2.Text = "Nochmals versuchen"
                    flg_code_ok = False
                    Timer1.Enabled = True
                End If


            Else

                ' Input that does not start with "A" is read and thrown away, so it never builds
                ' up.
                Timer1.Enabled = False
                Buf_ver = RS232.ReadExisting
                Buf_ver = ""
                Timer1.Enabled = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            RS232.DiscardInBuffer()
            RS232.DiscardOutBuffer()
            RS232.Close()
            TextBox1.Text += mPortName & "  Closed" & vbCrLf
            TextBox1.SelectionStart = TextBox1.Text.Length
            TextBox1.ScrollToCaret()
            Timer1.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Step 0 shows the start picture and waits for a click. Every later step increments my_step
    ''' and calls this handler again, so one click runs steps 1 to 5 back to back.
    ''' </summary>
    Private Sub btn_yes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_yes.Click
        Select Case my_step
            Case 0
                Timer1.Enabled = False
                PictureBox1.Image = My.Resources.GE_01
                btn_yes.Visible = True
                btn_no.Visible = True

                my_step += 1
            Case 1
                '開啟com port
                Timer1.Enabled = False
                Call Open_com()

                If my_step <> -1 Then

                    my_step += 1
                    btn_yes_Click(sender, e)
                ElseIf my_step = -1 Then
                    End
                End If

            Case 2
                '開始比對code
                If send_step = 0 Then
                    PictureBox1.Image = My.Resources.GE_02
                End If
                If send_step = 1 Then
                    PictureBox1.Image = My.Resources.GE_03
                End If
                Timer1.Enabled = True
                btn_yes.Visible = False
                btn_no.Visible = False
                ' Pumps messages so the timer can run. The loop stops when a version is accepted,
                ' the port closes or the form is disposed.
                Do
                    Application.DoEvents()
                Loop Until flg_code_ok = True Or RS232.IsOpen = False Or IsDisposed
                If flg_code_ok = False Then End
                flg_code_ok = False

                my_step += 1
                btn_yes_Click(sender, e)
                ' Runs only after the nested steps 3 to 5 have returned.
                Timer1.Enabled = False
            Case 3
                TimeDelay(1000)
                Label2.Visible = False
                btn_yes.Visible = False
                btn_no.Visible = False
                Dim result = MsgBox("Ihre 3G kann auf die Version V2 aktualisiert werden - sind Sie sicher?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.No Then
                    End
                End If

                Timer1.Enabled = False

                my_step += 1
                btn_yes_Click(sender, e)
            Case 4
                '開始下載
                PictureBox1.Image = My.Resources.GE_04
                btn_yes.Visible = False
                btn_no.Visible = False
                ProgressBar1.Visible = True
                ' The download runs to completion here, and step 5 follows whatever the result
                ' was.
                btnSend_Click(sender, e)
                my_step += 1
                btn_yes_Click(sender, e)
            Case 5
                '結束寫入
                ProgressBar1.Visible = False
                btn_no.Visible = False
                btn_yes.Visible = True

                PictureBox1.Image = My.Resources.GE_01
                ProgressBar1.Value = 0
                Timer1.Enabled = False
                my_step = 0
                ' Step 5 closes the port and goes back to step 0, so the next Yes click reopens
                ' the port in step 1. Step 2 then shows the picture that matches send_step.
                RS232.Close()
                btn_yes_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Every step asks the same yes/no question. Yes ends the application and No leaves the wizard
    ''' where it was.
    ''' </summary>
    Private Sub btn_no_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_no.Click
        Select Case my_step
            Case 0
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If

            Case 1
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If

            Case 2
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If

            Case 3
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If

            Case 4
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If

            Case 5
                Dim result = MsgBox("Sind Sie sicher dass Sie das Programm abschließen möchte?", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    End
                Else
                End If
        End Select
    End Sub

End Class
