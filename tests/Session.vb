Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The program run as a user runs it: a working folder of its own (the form's log file, the
''' installer stand-in), the unit stand-in linked there as COM5 unless there is none, and the
''' program in a process of its own under Mono with the serial line's shim, played by Driver.
''' </summary>
Class Session
    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Here, "..", "..", "..", ".."))
    Private Shared ReadOnly Stubs As String = Path.Combine(Root, "stubs", "unit", "bin", New DirectoryInfo(Here).Parent.Name, "net48")
    Public Shared ReadOnly Folders As New List(Of String)

    Public ReadOnly Folder As String
    Public ReadOnly LogPath As String
    Private ReadOnly language, unitOptions As String
    ''' <summary>What the user was shown, in order: "dialog: ...", "label: ...", "text: ...".</summary>
    Public Shown As New List(Of String)
    ''' <summary>True when the program ended by itself.</summary>
    Public Ended As Boolean

    ''' <param name="unit">The unit's options; Nothing for no unit attached.</param>
    Sub New(ByVal language As String, Optional ByVal log As String = "1", Optional ByVal unit As String = "")
        Me.language = language
        unitOptions = unit
        Folder = Path.Combine(Path.GetTempPath(), "sytatec-" & Guid.NewGuid().ToString("N"))
        Folders.Add(Folder)
        Directory.CreateDirectory(Folder)
        LogPath = Path.Combine(Folder, "C:\My_setting\" & If(language = "PL", "Heli_sys", If(language = "ko", "ALIGN_sys", "MiteTor")) & "\log.txt")
        File.WriteAllText(LogPath, log)
        File.Copy(Path.Combine(Root, "stubs", "CDM20600.exe"), Path.Combine(Folder, "CDM20600.exe"))
    End Sub

    Function Run(ByVal ParamArray actions As String()) As Session
        Dim unit As Process = Nothing
        If unitOptions IsNot Nothing Then
            unit = Start(Path.Combine(Stubs, "Unit.exe") & " " & unitOptions)
            Dim begun As Integer = Environment.TickCount
            Do Until File.Exists(Path.Combine(Folder, "COM5")) OrElse Environment.TickCount - begun > 10000
                Threading.Thread.Sleep(50)
            Loop
        End If
        Dim program As Process = Start(GetType(Session).Assembly.Location & " --drive " &
                                       If(language = "", "-", language) & " " & String.Join(" ", actions), True)
        Ended = program.WaitForExit(90000) AndAlso program.ExitCode = 0
        If Not program.HasExited Then program.Kill()
        program.WaitForExit()
        If unit IsNot Nothing Then unit.Kill()
        Return Me
    End Function

    Private Function Start(ByVal arguments As String, Optional ByVal isProgram As Boolean = False) As Process
        Dim info As New ProcessStartInfo("mono", arguments) With {.UseShellExecute = False, .WorkingDirectory = Folder,
            .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        If isProgram Then info.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Stubs, "libtiocm_shim.so")
        Dim started As Process = Process.Start(info)
        AddHandler started.OutputDataReceived, Sub(sender, e)
                                                   If isProgram AndAlso e.Data IsNot Nothing Then SyncLock Shown : Shown.Add(e.Data) : End SyncLock
                                               End Sub
        started.BeginOutputReadLine()
        Return started
    End Function

    Function Dialogs() As List(Of String)
        Return Shown.Where(Function(line) line.StartsWith("dialog: ")).Select(Function(line) line.Substring(8)).ToList()
    End Function

    ''' <summary>The unit's record: one line a board, "main: N bytes, equal to the main image: yes".</summary>
    Function Unit() As String()
        Dim record As String = Path.Combine(Folder, "unit.log")
        Return If(File.Exists(record), File.ReadAllLines(record), New String() {})
    End Function

    ''' <summary>How many times the installer stand-in ran.</summary>
    Function Installs() As Integer
        Dim record As String = Path.Combine(Folder, "CDM20600.log")
        Return If(File.Exists(record), File.ReadAllLines(record).Length, 0)
    End Function
End Class
