' Starts the results web server stand-in (see Server.vb): ResultsServer.exe [folder] [port]
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim folder As String = If(args.Length > 0, args(0), "results")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 8085)
        Dim s As New Server(folder, port)
        s.Start()
        Console.WriteLine("Results server on http://127.0.0.1:" & port & "/ storing in " & Path.GetFullPath(folder))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
