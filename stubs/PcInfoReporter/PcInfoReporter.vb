' Plain stand-in for PcInfoReporter.exe, the reporter that the service runs: it prints one line naming itself and its arguments.
Module PcInfoReporter
    Sub Main(args As String())
        Console.WriteLine("PcInfoReporter.exe " & String.Join(" ", args))
    End Sub
End Module
