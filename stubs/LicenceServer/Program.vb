' Starts the always-refusing licence server stand-in (see Server.vb): LicenceServer.exe [port]
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8091)
        Dim s As New Server(port)
        s.Start()
        Console.WriteLine("Refusing licence server on http://127.0.0.1:" & port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
