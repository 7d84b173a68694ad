Module Program
    Function Main(args As String()) As Integer
        Dim result = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Environment.Exit(result)
        Return result
    End Function
End Module
