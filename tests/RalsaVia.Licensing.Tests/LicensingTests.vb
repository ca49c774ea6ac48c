Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports RalsaVia.Licensing
Imports Xunit

' The licence key and IV are hidden in the program and do not load here: every licence file read or
' write stops there, and that refusal is what these tests see. The licence server is the stand-in in
' stubs/LicenceServer, which always refuses.
Public Class LicensingTests
    Private Shared ReadOnly Refusing As LicenceServer.Server
    Private Shared ReadOnly ServiceUrl As String

    Shared Sub New()
        Dim port = FreePort()
        Refusing = New LicenceServer.Server(port)
        Refusing.Start()
        ServiceUrl = "http://127.0.0.1:" & port & "/TP_WS_GarlaZo.asmx"
        [Shared].ServiceRequest(Of GHOD_LicenceInfo).Url = ServiceUrl
        [Shared].ServiceRequest(Of String).Url = ServiceUrl
        [Shared].ServiceRequest.Url = ServiceUrl
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function Asked(method As String) As Boolean
        SyncLock Refusing.Requests
            Return Refusing.Requests.Any(Function(r) r.StartsWith(method & "?"))
        End SyncLock
    End Function

    Private Shared Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(NewFolder)
    End Function

    <Fact>
    Public Sub IsActivatedIsFalseAndSaysWhy()
        Assert.False(Client.IsActivated)
        Assert.Equal("The Licence key '' appears to be invalid", Client.ErrorInfo.Message)

        Dim web As New Client.ClientLicenseManager("[WebService]", "KEY-1")
        Assert.False(web.IsActivated)
        Assert.Contains("The licence server refused GetInfoFromKey", Client.ClientLicenseManager.ErrorInfo.Message)
    End Sub

    <Fact>
    Public Sub LicenceWindowShowsNotLicensed()
        Client.ShowLicenseInfo()
        Dim f = Application.OpenForms.OfType(Of Client.Forms.frmClientLicenseInfo)().Single()
        Try
            Application.DoEvents()
            Assert.Equal("Evaluation", f.Controls("lbl1Text").Text)
            Assert.Equal("Web Licensing", f.Controls("lbl2Text").Text)
            Assert.Equal("RalsaVia Licence Server", f.Controls("lbl3Text").Text)
            Assert.Equal(New DateTime().ToLongDateString(), f.Controls("lbl4Text").Text)
            Assert.Equal("Global Help on Demand is not licensed", f.Controls("lbltitle").Text)
            Assert.True(f.Controls("llblDetails").Visible)
            Assert.Equal("The Licence key '' appears to be invalid", Client.ErrorInfo.Message)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ActivateIsRefusedAndInstallsNothing()
        Dim file = Path.Combine(NewFolder(), "GlobalHelpLicense")
        Dim c As New Client.ClientLicense() With {.LicenseKey = "KEY-3", .Filename = file}
        c.Activate()
        Assert.True(Asked("OnInstallClient"))
        Assert.False(Asked("ActivateClient"))
        Assert.False(c.Installed)
        Assert.Equal(-1, c.ID)
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub ManagerImportAndMovesAreRefused()
        Dim m As New Client.ClientLicenseManager() With {.LicenseKey = "KEY-4"}
        Assert.Equal("Error#0", m.ImportLicensesFromWeb())
        Assert.True(Asked("RemoveClientLicenses"))
        Assert.Empty(m.Clients)

        ' A licence file this machine can't read holds no installed client: the move drops it and
        ' writes nothing, as the new file can't be encrypted either; nothing is sent to the web.
        Dim dir = NewFolder()
        Dim original = Path.Combine(dir, "GlobalHelpLicense"), moved = Path.Combine(dir, "moved")
        File.WriteAllBytes(original, New Byte(15) {})
        Assert.False(Client.ClientLicenseManager.MoveLicenseFile(original, moved))
        Assert.False(File.Exists(moved))
        File.WriteAllBytes(original, New Byte(15) {})
        Assert.False(Client.ClientLicenseManager.MoveLicenseFileToWeb(original))
        Assert.False(Asked("SetClientLicensesFromString"))
    End Sub

    <Fact>
    Public Sub ActivationSiteRefuses()
        ' The site as the build lays it out: pages and web.config, the assemblies in bin/.
        Dim here = Path.GetDirectoryName(GetType(Client).Assembly.Location)
        Dim root = NewFolder()
        For Each f In Directory.GetFiles(Path.Combine(here, "Site"))
            File.Copy(f, Path.Combine(root, Path.GetFileName(f)))
        Next
        File.WriteAllText(Path.Combine(root, "web.config"), File.ReadAllText(Path.Combine(root, "web.config")).Replace("http://127.0.0.1:8091/TP_WS_GarlaZo.asmx", ServiceUrl))
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        For Each f In Directory.GetFiles(here, "*.dll").Where(Function(n) Path.GetFileName(n).StartsWith("RalsaVia.") OrElse Path.GetFileName(n).StartsWith("System."))
            File.Copy(f, Path.Combine(root, "bin", Path.GetFileName(f)))
        Next

        Dim port = FreePort()
        Dim host = Process.Start(New ProcessStartInfo("mono", """" & GetType(AspNetHost.Host).Assembly.Location & """ --root """ & root & """ --port " & port) With {.UseShellExecute = False})
        Try
            Dim site = "http://127.0.0.1:" & port & "/"
            Dim web As New WebClient()
            Dim page As String = Nothing
            For i = 1 To 150
                Try
                    page = web.DownloadString(site & "Activation.aspx")
                    Exit For
                Catch ex As WebException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            ' Without a key the page does nothing.
            Assert.Contains("<p id=""state""></p>", page)
            ' A key can't be read without the hidden key, so it never reaches the licence server.
            page = web.DownloadString(site & "Activation.aspx?key=" & Uri.EscapeDataString(Convert.ToBase64String(New Byte(15) {})))
            Assert.Contains("<p id=""state"">error</p>", page)
            Assert.Contains("<p id=""error"">Invalid data</p>", page)
            Assert.False(Asked("Activate"))
            ' Nothing was activated, so there is nothing to download.
            web.DownloadString(site & "ActivationDownload.aspx")
            Assert.Null(web.ResponseHeaders("Content-Disposition"))
        Finally
            host.Kill()
            host.WaitForExit()
        End Try
    End Sub
End Class
