' Example: writes each entry given on the command line to the day's log file in a folder,
' echoes it to the console through Trace, and prints the file's path.
'   dotnet run --project example -- <folder> <name> [entry ...]
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: dotnet run --project example -- <folder> <name> [entry ...]")
            Return 2
        End If

        IO.Directory.CreateDirectory(args(0))
        Dim log As New clsDayLog()
        log.FilePath = args(0)
        log.NameBody = args(1)
        Trace.Listeners.Add(New ConsoleTraceListener())
        log.TraceOutput = True
        For Each sEntry As String In args.Skip(2)
            log.WriteLine(sEntry)
        Next
        log.Dispose()

        Console.WriteLine(log.FileName)
        Return 0
    End Function
End Module
