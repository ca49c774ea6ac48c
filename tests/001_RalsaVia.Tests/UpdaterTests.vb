Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading.Tasks
Imports Xunit

Public Class UpdaterTests
    Private Shared ReadOnly Launcher As String = Assembly.Load("RalsaVia").Location
    Private Shared ReadOnly StandIn As String = Assembly.Load("TP_WebUpdater").Location

    ' A copy of the launcher in a fresh folder; a site given goes into its .config as the update site.
    Private Shared Function NewFolder(withUpdater As Boolean, Optional site As String = Nothing) As String
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        File.Copy(Launcher, Path.Combine(dir, "RalsaVia.exe"))
        If withUpdater Then File.Copy(StandIn, Path.Combine(dir, "TP_WebUpdater.exe"))
        If site IsNot Nothing Then
            File.WriteAllText(Path.Combine(dir, "RalsaVia.exe.config"), File.ReadAllText(Launcher & ".config").Replace("http://www2.vendor.example:9432/support/webupdate/updater/", site))
        End If
        Using p = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(dir, "RalsaVia.exe") & """ /q") With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
        End Using
        Return dir
    End Function

    ' The command line the stand-in updater recorded, once it has run.
    Private Shared Function Recorded(dir As String) As String
        Dim f = Path.Combine(dir, "TP_WebUpdater.txt")
        For i = 1 To 150
            If File.Exists(f) AndAlso New FileInfo(f).Length > 0 Then Return File.ReadAllText(f)
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub StartsInstalledUpdaterWithProductArguments()
        Dim dir = NewFolder(True)
        Dim cmd = Recorded(dir)
        Assert.Contains("/prodRalsaVia Citrix ICA Server", cmd)
        Assert.Contains(" /fldr" & dir & " ", cmd)
        Assert.Contains("/procCitrix ICA Server", cmd)
        Assert.EndsWith(" /exfoldersAddins /epsRalsaVia.Virtualization /q", cmd)
    End Sub

    <Fact>
    Public Sub DownloadsBothUpdatersFromSiteThenStartsUpdater()
        Dim port = FreePort()
        Dim requested As New List(Of String)
        Using server As New HttpListener()
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            Dim bytes = File.ReadAllBytes(StandIn)
            Task.Run(Sub()
                         While server.IsListening
                             Try
                                 Dim c = server.GetContext()
                                 SyncLock requested
                                     requested.Add(c.Request.Url.AbsolutePath)
                                 End SyncLock
                                 c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                 c.Response.Close()
                             Catch
                             End Try
                         End While
                     End Sub)
            Dim dir = NewFolder(False, "http://127.0.0.1:" & port & "/updater/")
            Assert.Equal({"/updater/TP_WebUpdater.exe", "/updater/TP_UpdateWebUpdater.exe"}, requested)
            Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(dir, "TP_UpdateWebUpdater.exe")))
            Assert.EndsWith(" /q", Recorded(dir))
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadStartsNothing()
        Dim dir = NewFolder(False, "http://127.0.0.1:" & FreePort() & "/updater/")
        Assert.False(File.Exists(Path.Combine(dir, "TP_WebUpdater.exe")))
    End Sub
End Class
