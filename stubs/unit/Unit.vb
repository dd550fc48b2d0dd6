' Stand-in for the "3G" unit behind the USB-serial adapter (a device). It owns a pty and links the
' pty's slave as COM5 in the working folder, where the driver stand-in finds it and SerialPort
' opens it. On the master side it plays the unit:
'  - each time the program opens the port (seen as the line set to 57600 baud) it sends its version
'    banner once, as the unit does when switched on; the first connection is the main board, the
'    next ones the sensor board;
'  - "U" and 12 bytes equal to the board's image header get " G_Code Pass MBOOT" (SBOOT for the
'    sensor board), other bytes a reply without "P" at character 9;
'  - each block that ends on a byte 0x45 gets one byte 0x11;
'  - what each board received goes to <board>.received in the working folder, and unit.log says
'    whether it equals that board's image.
' Options: --two-part (the banner in two parts, the second exactly 26 characters, sent once the
' first has been read), --bad-remainder (the second part one character short), --no-ack (blocks
' are not answered), --reject (every header is rejected), --bad-version (the whole banner with "Rev="
' for "Ver=", so that no "V" is in it).
Imports System.Runtime.InteropServices
Imports System.Threading

Module Unit
    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, TCSANOW As Integer = 0
    Private Const B9600 As UInteger = 13, B57600 As UInteger = 4097, FIONREAD As ULong = &H541B
    Private Const Banner As String = "A3G FL760 Control Board HW1.0 Ver=2.1.4 Gyro sensor ready, OK." & vbCrLf

    <DllImport("libc")> Private Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function read(ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function write(ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function ioctl(ByVal fd As Integer, ByVal request As ULong, ByRef value As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function symlink(ByVal target As String, ByVal linkPath As String) As Integer
    End Function
    ' termios is handled as an opaque buffer, larger than the C library's struct.
    <DllImport("libc")> Private Function tcgetattr(ByVal fd As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Function tcsetattr(ByVal fd As Integer, ByVal action As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(ByVal termios As Byte())
    End Sub
    <DllImport("libc")> Private Function cfgetospeed(ByVal termios As Byte()) As UInteger
    End Function
    <DllImport("libc")> Private Function cfsetspeed(ByVal termios As Byte(), ByVal speed As UInteger) As Integer
    End Function

    Private master, slave As Integer
    Private options As String()
    Private ReadOnly images As New Dictionary(Of String, Byte())
    Private ReadOnly received As New Dictionary(Of String, List(Of Byte))
    Private board As String
    Private ReadOnly header As New List(Of Byte)
    Private accepted As Boolean

    Sub Main(ByVal args As String())
        options = args
        Const port As String = "COM5"
        Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "images")
        images("main") = IO.File.ReadAllBytes(IO.Path.Combine(folder, "3G_FL760_Main_V2_FF_100519.bin"))
        images("sensor") = IO.File.ReadAllBytes(IO.Path.Combine(folder, "3G_FL760_Sensor_V2_FF_100519.bin"))

        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IO.IOException("no pty")
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(master))
        ' The unit keeps the slave open too: to watch its settings and its input queue, never to read.
        slave = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        cfsetspeed(termios, B9600)
        tcsetattr(slave, TCSANOW, termios)
        IO.File.Delete(port)
        If symlink(slavePath, port) <> 0 Then Throw New IO.IOException("cannot link " & port)
        Console.WriteLine(port & " -> " & slavePath)

        Dim reader As New Thread(AddressOf Listen) With {.IsBackground = True}
        reader.Start()
        Dim connections As Integer = 0
        Do
            tcgetattr(slave, termios)
            If cfgetospeed(termios) = B57600 Then
                ' The program opened the port: set the speed back, so that the next opening shows.
                cfsetspeed(termios, B9600)
                tcsetattr(slave, TCSANOW, termios)
                connections += 1
                SyncLock received
                    board = If(connections = 1, "main", "sensor")
                    header.Clear()
                    accepted = False
                End SyncLock
                SendBanner()
            End If
            Thread.Sleep(20)
        Loop
    End Sub

    Private Sub SendBanner()
        If Not options.Contains("--two-part") AndAlso Not options.Contains("--bad-remainder") Then
            Send(Text.Encoding.ASCII.GetBytes(If(options.Contains("--bad-version"), Banner.Replace("Ver=", "Rev="), Banner)))
            Return
        End If
        Dim first As String = Banner.Substring(0, Banner.Length - 26)
        Send(Text.Encoding.ASCII.GetBytes(first))
        ' The second part goes out once the program has read the first, inside its 500 ms wait.
        Dim waiting As Integer = 1
        Do While waiting > 0
            Thread.Sleep(5)
            ioctl(slave, FIONREAD, waiting)
        Loop
        Dim rest As String = Banner.Substring(first.Length, If(options.Contains("--bad-remainder"), 25, 26))
        Send(Text.Encoding.ASCII.GetBytes(rest))
    End Sub

    Private Sub Send(ByVal bytes As Byte())
        write(master, bytes, New IntPtr(bytes.Length))
    End Sub

    Private Sub Listen()
        Dim buffer(4095) As Byte
        Do
            Dim count As Integer = read(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then
                Thread.Sleep(10)
                Continue Do
            End If
            SyncLock received
                For i As Integer = 0 To count - 1
                    Take(buffer(i))
                Next
            End SyncLock
        Loop
    End Sub

    Private Sub Take(ByVal value As Byte)
        If board Is Nothing Then Return
        If accepted Then
            received(board).Add(value)
            If value <> &H45 Then Return
            Record()
            If Not options.Contains("--no-ack") Then Send(New Byte() {&H11})
            Return
        End If
        If header.Count = 0 AndAlso value <> AscW("U") Then Return
        header.Add(value)
        If header.Count < 13 Then Return
        Dim bytes As Byte() = header.GetRange(1, 12).ToArray()
        header.Clear()
        accepted = Not options.Contains("--reject") AndAlso bytes.SequenceEqual(images(board).Take(12))
        If accepted Then
            received(board) = New List(Of Byte)(bytes)
            Record()
        End If
        Send(Text.Encoding.ASCII.GetBytes(If(accepted, " G_Code Pass " & If(board = "main", "M", "S") & "BOOT", " G_Code Fail")))
    End Sub

    Private Sub Record()
        IO.File.WriteAllBytes(board & ".received", received(board).ToArray())
        Dim lines As New List(Of String)
        For Each name As String In received.Keys
            lines.Add(name & ": " & received(name).Count & " bytes, equal to the " & name & " image: " &
                      If(received(name).SequenceEqual(images(name)), "yes", "no"))
        Next
        IO.File.WriteAllLines("unit.log", lines)
    End Sub

End Module
