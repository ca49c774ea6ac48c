Imports System.IO
Imports RalsaVia.Classes
Imports RalsaVia.Virtualization
Imports RalsaVia.Virtualization.Citrix
Imports Xunit

Public Class VirtualizationTests

    <Fact>
    Public Sub IsCitrix_KnowsIcaClientProcesses()
        Assert.True(Client.IsCitrix("wfica32.exe"))
        Assert.True(Client.IsCitrix("CDViewer.exe"))
        Assert.False(Client.IsCitrix("notepad.exe"))
        Assert.False(Client.IsCitrix(""))
    End Sub

    <Fact>
    Public Sub Call_GoesThroughTheIcaEnds_OrFailsWithoutThem()
        SyncLock GetType(Client)
            Client.PipeName = "rvv" & Guid.NewGuid.ToString("N").Substring(0, 12)
            Assert.False(Client.Supported)
            Assert.Null(Client.Call(New Object() {CitrixIca.Program.DesktopWindow, False}))
            Assert.IsType(Of IOException)(Client.LastError)

            Dim t As New Threading.Thread(Sub() CitrixIca.Program.Serve(Client.PipeName, New Size(800, 600)))
            t.IsBackground = True
            t.Start()
            Threading.SpinWait.SpinUntil(Function() Client.Supported, 5000)
            Assert.Equal(New Rectangle(0, 0, 800, 600), Client.Call(New Object() {CitrixIca.Program.DesktopWindow, False}))
            Assert.Null(Client.LastError)
            Assert.Null(Client.Call(New Object() {New Point(5, 5), True}))
            Assert.Null(Client.LastError)
        End SyncLock
    End Sub

    <Fact>
    Public Sub Log_WritesByLevelAndOn()
        Dim d As String = Path.Combine(Path.GetTempPath(), "rvlog" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Try
            Dim l As New Log With {.Directory = d, .Name = "test"}
            Dim seen As New List(Of eLog)
            AddHandler l.Added, Sub(s, e) seen.Add(e.Level)
            l.Add("normal", eLog.Normal)
            l.Add("verbose", eLog.Verbose)
            l.On = False
            l.Add("off")
            Assert.StartsWith(d, l.Filename)
            Dim text As String = File.ReadAllText(l.Filename)
            Assert.Contains("normal", text)
            Assert.DoesNotContain("verbose", text)
            Assert.DoesNotContain("off", text)
            Assert.Equal(New eLog() {eLog.Normal}, seen.ToArray())
        Finally
            Directory.Delete(d, True)
        End Try
    End Sub
End Class
