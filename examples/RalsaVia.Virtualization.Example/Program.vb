Imports RalsaVia.Virtualization.Citrix

' Asks the Citrix session for the bounds of its desktop window (handle 65552), through the ICA
' virtual driver's pipe; start stubs/CitrixIca first. Usage: RalsaVia.Virtualization.Example.exe [pipe name]
Module Program
    Sub Main(ByVal args() As String)
        If args.Length > 0 Then Client.PipeName = args(0)
        Console.WriteLine("wfica32.exe is an ICA client: " & Client.IsCitrix("wfica32.exe"))
        Console.WriteLine("Supported: " & Client.Supported)
        Dim r As Object = Client.Call(New Object() {65552, False})
        Console.WriteLine("Desktop window: " & If(r Is Nothing, "Nothing (" & Client.LastError.Message & ")", r.ToString))
    End Sub
End Module
