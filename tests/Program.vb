''' <summary>
''' The test exe's entry point. xunit's generated one returns while a thread-pool watcher it has
''' just queued starts, and Mono can abort on that at shutdown after a green run.
''' </summary>
Friend Module Program
    Function Main(args As String()) As Integer
        Using runner As New Runner.InProc.SystemConsole.ConsoleRunner(args)
            Return runner.EntryPoint().GetAwaiter().GetResult()
        End Using
    End Function
End Module
