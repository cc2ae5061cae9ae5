Imports System.Threading
Imports Xunit.Runners

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Program
    Function Main() As Integer
        Dim passed As Integer, failed As Integer
        Dim finished As New ManualResetEvent(False)
        Using runner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Program).Assembly.Location)
            ' Callbacks only count results, and failures print their message and stack trace.
            ' Interlocked keeps the counts exact if the callbacks run on runner threads.
            runner.OnTestPassed = Sub(info) Interlocked.Increment(passed)
            runner.OnTestFailed = Sub(info)
                                      Console.WriteLine("FAILED " & info.TestDisplayName & ": " & info.ExceptionMessage & Environment.NewLine & info.ExceptionStackTrace)
                                      Interlocked.Increment(failed)
                                  End Sub
            runner.OnExecutionComplete = Sub(info) finished.Set()
            runner.Start(parallel:=False)
            ' WaitOne blocks until execution completes. Polling then waits for the runner to
            ' report Idle before the Using block disposes it.
            finished.WaitOne()
            Do While runner.Status <> AssemblyRunnerStatus.Idle
                Thread.Sleep(50)
            Loop
        End Using
        Console.WriteLine(String.Format("{0} passed, {1} failed", passed, failed))
        ' Exit code 0 requires no failures and at least one pass, so a run that finds no tests
        ' also returns 1.
        Return If(failed = 0 AndAlso passed > 0, 0, 1)
    End Function
End Module
