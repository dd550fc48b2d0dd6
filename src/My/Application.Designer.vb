Option Strict On
Option Explicit On


Namespace My

    Partial Friend Class MyApplication

        ' The first command-line argument picks the language's form; none (or another) gives Form1.
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Select Case If(Me.CommandLineArgs.Count > 0, Me.CommandLineArgs(0), "")
                Case "cn" : Me.MainForm = Global.SYTATEC.Form_cn
                Case "en" : Me.MainForm = Global.SYTATEC.Form_en
                Case "fr" : Me.MainForm = Global.SYTATEC.Form_fr
                Case "ge" : Me.MainForm = Global.SYTATEC.Form_ge
                Case "ja" : Me.MainForm = Global.SYTATEC.Form_ja
                Case "ko" : Me.MainForm = Global.SYTATEC.Form_ko
                Case "PL" : Me.MainForm = Global.SYTATEC.Form_PL
                Case Else : Me.MainForm = Global.SYTATEC.Form1
            End Select
        End Sub
    End Class
End Namespace
