Imports System.Windows.Forms
Imports RalsaVia.Licensing

''' <summary>
''' RalsaVia.Licensing on this machine: the licence check, then the licence window (closed after
''' the seconds given, default 10). The licence server is the one WebServiceURL in the .config names:
''' the always-refusing stand-in in stubs/LicenceServer.
'''   RalsaVia.Licensing.Example.exe [seconds]
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim seconds As Integer = If(args.Length > 0, CInt(args(0)), 10)

        ' The check: no licence file here, and a web licence the licence server refuses.
        Console.WriteLine("Licensed: {0} ({1})", Client.IsActivated, Client.ErrorInfo.Message)
        Dim web As New Client.ClientLicenseManager("[WebService]", "EXAMPLE-KEY")
        Console.WriteLine("Web licence 'EXAMPLE-KEY' valid: {0} ({1})", web.IsActivated, Client.ClientLicenseManager.ErrorInfo.Message)

        ' The licence window, until it is closed or the time is up.
        Client.ShowLicenseInfo()
        Dim window As Form = Application.OpenForms(0)
        Console.WriteLine("Licence window: {0}", String.Join(" | ", window.Controls.Cast(Of Control)().Where(Function(c) TypeOf c Is Label AndAlso c.Visible).OrderBy(Function(c) c.Top).ThenBy(Function(c) c.Left).Select(Function(c) c.Text)))
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do While window.Visible AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        window.Close()
    End Sub
End Module
