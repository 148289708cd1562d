Imports System.Reflection

Module Program
    ''' <summary>
    ''' These counts decide the process exit code.
    ''' </summary>
    Dim Passed, Failed As Integer

    Sub Check(ByVal ok As Boolean, ByVal what As String)
        ' Throwing stops the test at its first failed check; Main reports the message.
        If Not ok Then Throw New Exception(what)
    End Sub

    Sub Main()
        For Each t As Type In GetType(Program).Assembly.GetTypes()
            ' Tests are found by reflection: types whose name ends in "Tests", and their public
            ' Shared methods with no parameters.
            If Not t.Name.EndsWith("Tests") Then Continue For
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If m.GetParameters().Length > 0 Then Continue For
                'A test that hangs the program's window is a failure, not the end of the run
                Dim dog As New Threading.Timer(Sub(o)
                                                   Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": hung")
                                                   Process.GetCurrentProcess().Kill()
                                               End Sub, Nothing, 120000, -1)
                Try
                    ' Each test starts with no sets and empty settings.
                    Reset()
                    m.Invoke(Nothing, Nothing)
                    Passed += 1
                    Console.WriteLine("ok   " & t.Name & "." & m.Name)
                Catch ex As Exception
                    Failed += 1
                    ' Invoke wraps the test's exception in a TargetInvocationException, so the
                    ' inner message is the one printed.
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & If(ex.InnerException, ex).Message)
                End Try
                dog.Dispose()
                ' The forms are copied first, because closing a form changes OpenForms while it is
                ' being enumerated.
                For Each f As Form In New ArrayList(Application.OpenForms)
                    Close(f)
                Next
            Next
        Next
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        ' A nonzero exit code tells the caller that at least one test failed.
        Environment.Exit(If(Failed = 0, 0, 1))
    End Sub
End Module
