Imports System.Reflection
Imports System.Threading

''' <summary>
''' Plays the user inside the program's own process: starts the program by its entry point with the
''' language argument, then clicks the wizard's buttons and answers its dialogs in the order given,
''' and prints what the user is shown (dialog texts, Label2, TextBox1), one line each, as it shows.
''' Actions: "yes" or "no" click that button; "Yes", "No" or "OK" answer the next dialog; "label"
''' waits for Label2 to show; "pause" waits two seconds; "close" closes the wizard's window; "stop"
''' ends the process with code 99.
''' </summary>
Module Driver
    Private actions As String()
    Private lastLabel, lastText As String

    Function Run(ByVal language As String, ByVal steps As String()) As Integer
        actions = steps
        Dim user As New Thread(AddressOf Play) With {.IsBackground = True}
        user.Start()
        Dim start As MethodInfo = GetType(Form1).Assembly.EntryPoint
        start.Invoke(Nothing, New Object() {If(language = "", New String() {}, New String() {language})})
        Return 0
    End Function

    Private Sub Play()
        Try
            For Each action As String In actions
                Select Case action
                    Case "yes", "no"
                        Dim button As Button = Nothing
                        WaitUntil("the " & action & " button", Function()
                                                                    Dim form As Form = Wizard()
                                                                    If form Is Nothing Then Return False
                                                                    button = CType(form.Controls("btn_" & action), Button)
                                                                    Return CBool(form.Invoke(Function() button.Visible))
                                                                End Function)
                        button.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
                    Case "Yes", "No", "OK"
                        Dim dialog As Form = Nothing
                        WaitUntil("a dialog", Function()
                                                  dialog = OpenForms().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                                                  Return dialog IsNot Nothing
                                              End Function)
                        Report("dialog: " & CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
                        Dim answer As DialogResult = CType([Enum].Parse(GetType(DialogResult), action), DialogResult)
                        dialog.BeginInvoke(New MethodInvoker(Sub() dialog.DialogResult = answer))
                        WaitUntil("the dialog to close", Function() Not OpenForms().Contains(dialog))
                    Case "label"
                        WaitUntil("Label2", Function() lastLabel IsNot Nothing)
                    Case "pause"
                        Dim begun As Integer = Environment.TickCount
                        WaitUntil("two seconds", Function() Environment.TickCount - begun >= 2000)
                    Case "close"
                        Dim form As Form = Wizard()
                        form.BeginInvoke(New MethodInvoker(AddressOf form.Close))
                    Case "stop"
                        Report("stopped")
                        Environment.Exit(99)
                End Select
            Next
            WaitUntil("end of the program", Function() False)
        Catch ex As Exception
            Report("driver: " & ex.Message)
            Environment.Exit(98)
        End Try
    End Sub

    ''' <summary>Waits for the condition, reporting what the wizard shows meanwhile.</summary>
    Private Sub WaitUntil(ByVal what As String, ByVal condition As Func(Of Boolean))
        Dim begun As Integer = Environment.TickCount
        Do
            Watch()
            If condition() Then Return
            Thread.Sleep(20)
        Loop While Environment.TickCount - begun < 30000
        Throw New TimeoutException("no " & what & " within 30 s")
    End Sub

    Private Sub Watch()
        Dim form As Form = Wizard()
        If form Is Nothing Then Return
        Dim seen As String() = CType(form.Invoke(Function() New String() {
            If(form.Controls("Label2").Visible, form.Controls("Label2").Text, Nothing), form.Controls("TextBox1").Text}), String())
        If seen(0) IsNot Nothing AndAlso seen(0) <> lastLabel Then Report("label: " & seen(0))
        If seen(1) <> lastText AndAlso seen(1) <> "" Then Report("text: " & seen(1).Replace(vbCrLf, " | "))
        If seen(0) IsNot Nothing Then lastLabel = seen(0)
        lastText = seen(1)
    End Sub

    Private Function OpenForms() As List(Of Form)
        SyncLock Application.OpenForms
            Return Application.OpenForms.Cast(Of Form)().ToList()
        End SyncLock
    End Function

    Private Function Wizard() As Form
        Return OpenForms().FirstOrDefault(Function(f) f.Text = "V2 Update" AndAlso f.IsHandleCreated)
    End Function

    Private Sub Report(ByVal line As String)
        Console.WriteLine(line)
        Console.Out.Flush()
    End Sub
End Module
