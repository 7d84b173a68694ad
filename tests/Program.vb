' The tests share one app window, the X display and local server ports: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Program
    ''' <summary>
    ''' Runs the tests; with "--app mode ..." runs a child app instead (ChildApp), for the tests that
    ''' need an app of their own settings in a process of its own.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length > 1 AndAlso args(0) = "--app" Then
            ChildApp.Run(args(1), args.Skip(2).ToArray())
            Return 0
        End If
        Dim result = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Environment.Exit(result)
        Return result
    End Function
End Module
