''' <summary>
''' Runs this assembly's tests in-process, one at a time, so that Application.StartupPath is this
''' folder, where the program's files are copied.
''' </summary>
Module Program
    Function Main() As Integer
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim finished As New ManualResetEvent(False)
        Using runner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(Assembly.GetExecutingAssembly().Location)
            runner.OnTestPassed = Sub(info) passed += 1
            runner.OnTestFailed = Sub(info)
                                      failed += 1
                                      Console.WriteLine("FAILED {0}: {1}{2}{3}", info.TestDisplayName, info.ExceptionMessage, vbLf, info.ExceptionStackTrace)
                                  End Sub
            runner.OnExecutionComplete = Sub(info) finished.Set()
            runner.Start(parallel:=False)
            finished.WaitOne()
            While runner.Status <> AssemblyRunnerStatus.Idle
                Thread.Sleep(50)
            End While
        End Using
        Console.WriteLine("{0} passed, {1} failed", passed, failed)
        Return If(failed = 0 AndAlso passed > 0, 0, 1)
    End Function
End Module
