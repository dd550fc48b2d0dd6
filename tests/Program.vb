Imports System.Reflection

''' <summary>
''' Runs every test in JobTests (or those named on the command line) and prints "N passed, N
''' failed". With --drive it is instead the program's process, played by Driver.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        If args.Length > 1 AndAlso args(0) = "--drive" Then Return Driver.Run(If(args(1) = "-", "", args(1)), args.Skip(2).ToArray())
        Dim passed, failed As Integer
        For Each test As MethodInfo In GetType(JobTests).GetMethods(BindingFlags.Public Or BindingFlags.Static)
            If args.Length > 0 AndAlso Not args.Contains(test.Name) Then Continue For
            Dim started As Integer = Environment.TickCount
            Try
                test.Invoke(Nothing, Nothing)
                passed += 1
                Console.WriteLine("PASS " & test.Name & " (" & (Environment.TickCount - started) \ 1000 & " s)")
                For Each folder As String In Session.Folders
                    IO.Directory.Delete(folder, True)
                Next
            Catch ex As TargetInvocationException
                failed += 1
                Console.WriteLine("FAIL " & test.Name & ": " & ex.InnerException.Message)
            End Try
            Session.Folders.Clear()
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function
End Module
