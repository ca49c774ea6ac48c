Imports System.ComponentModel
Imports System.IO
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports RalsaVia.Classes
Imports Xunit

''' <summary>
''' The player starts, its tray menu, exit, crash log, COM start, options. Forms share one
''' display, so these run one at a time.
''' </summary>
<Collection("Forms")>
Public Class ClientTests
    Private Shared ReadOnly Player As String = GetType(Client).Assembly.Location
    Private Shared ReadOnly Tests As String = GetType(ClientTests).Assembly.Location

    ''' <summary>
    ''' Starts mono on an exe and returns what it wrote, once it has ended or Seconds passed.
    ''' </summary>
    Friend Shared Function Run(ByVal Exe As String, ByVal Args As String, ByVal Seconds As Integer, ByRef Ended As Boolean, Optional ByVal Config As String = Nothing) As String
        Dim psi As New ProcessStartInfo("mono", """" & Exe & """ " & Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        If Config IsNot Nothing Then psi.EnvironmentVariables("XDG_CONFIG_HOME") = Config
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEndAsync()
            Ended = p.WaitForExit(Seconds * 1000)
            If Not Ended Then p.Kill() : p.WaitForExit()
            Return output.Result
        End Using
    End Function

    Private Shared Sub Pump(ByVal Until As Func(Of Boolean))
        For i = 1 To 100
            Application.DoEvents()
            If Until() Then Exit Sub
            Threading.Thread.Sleep(50)
        Next
    End Sub

    <Fact>
    Public Sub StartsWithoutArgumentsAndKeepsRunning()
        Dim Ended As Boolean
        Run(Player, "", 8, Ended)
        Assert.False(Ended)
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(Player), "GHOD.log")))
    End Sub

    <Fact>
    Public Sub RightClickShowsDropMenuAtBottomRight()
        Dim c As New Client()
        Assert.NotNull(c.Icon)
        Member(c, "NotifyIcon_MouseClick", c, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Dim m As Forms.frmBase.DropMenu = c._ToolTipForm.Menu
        Assert.True(m.Visible)
        Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
        Assert.Equal(wa.Bottom + 5, m.Bottom)
        Assert.InRange(m.Right, wa.Right, wa.Right + 5 + 6)
        Assert.Equal({"Show History", "Exit"}, m.Items.Select(Function(i) i.Text).ToArray())
        m.Hide()
        ' A left click shows the hidden window above the bottom right corner.
        Member(c, "NotifyIcon_MouseClick", c, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Pump(Function() c._ToolTipForm.Alpha = 255 AndAlso c._ToolTipForm.TopChild.Visible)
        Assert.True(c._ToolTipForm.Visible)
        Assert.Equal(New Rectangle(wa.Right - 380, wa.Bottom - 320, 360, 300), c._ToolTipForm.Bounds)
        c._ToolTipForm.Hide(Forms.frmBase.eAnimation.None)
    End Sub

    <Fact>
    Public Sub TrayMenuShowsHistoryAndExitEndsAfterCleanUp()
        Dim c As New Client()
        Dim ShowHistory As ToolStripMenuItem = Client.cmsNotify.Items("tsmiShowHistory")
        Assert.False(Client.cmsNotify.Items("tsmiSetInstrucitonSize").Available)
        ShowHistory.PerformClick()
        Pump(Function() c._ToolTipForm.Alpha = 255 AndAlso c._ToolTipForm.TopChild.Visible)
        Assert.True(ShowHistory.Checked)
        Assert.True(c._ToolTipForm.Visible)
        ShowHistory.PerformClick()
        Assert.False(ShowHistory.Checked)
        Assert.False(c._ToolTipForm.Visible)

        Dim Ended As Boolean
        Dim Output = Run(Tests, "exit", 60, Ended)
        Assert.True(Ended)
        Assert.Contains("tray False, form disposed True", Output)
    End Sub

    <Fact>
    Public Sub CrashesAreLoggedBesideExeWithBackupAndAssembliesResolve()
        Dim Dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(Dir, "ext"))
        For Each f In Directory.GetFiles(Path.GetDirectoryName(Tests))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim Plugin = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Plugin"), Emit.AssemblyBuilderAccess.Save, Path.Combine(Dir, "ext"))
        Plugin.DefineDynamicModule("Plugin", "Plugin.dll")
        Plugin.Save("Plugin.dll")
        Dim Content = Path.Combine(Dir, "Content.tlc")
        ' A step to do keeps the content running: at its end the player stops.
        Dim Crash As New Assessment With {.Name = "Crash"}
        Crash.Steps.Add(New Assessment.Step)
        Assert.True(Crash.Save(Content))

        Dim Ended As Boolean
        Dim Output = Run(Path.Combine(Dir, Path.GetFileName(Tests)), "crash /a \""" & Content & "\""", 60, Ended, Path.Combine(Dir, "cfg"))
        Assert.True(Ended)
        Assert.Contains("Plugin.dll, RalsaVia.Live.Core", Output.Replace("\", "/").Replace(Path.Combine(Dir, "ext/"), ""))
        Dim Log As New XmlDocument
        Log.Load(Path.Combine(Dir, "GHOD.log"))
        Dim Entries = Log.SelectNodes("/Root/Exception")
        Assert.Equal(2, Entries.Count)
        Assert.Contains("crash on the UI thread", Entries(0).InnerText)
        Assert.Contains("crash on a worker thread", Entries(1).InnerText)
        Assert.All(Entries.Cast(Of XmlNode), Sub(e) Assert.Equal(XmlConvert.EncodeName(Environment.UserDomainName & "\" & Environment.UserName), e.Attributes("User").Value))
        Assert.NotEmpty(Entries(1).Attributes("Time").Value)
        Dim Backup = Directory.GetFiles(Path.Combine(Dir, "cfg"), "Backup.xml", SearchOption.AllDirectories).Single()
        Assert.NotNull(Assessment.History.FromXML(File.ReadAllText(Backup)))
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub ComStartRunsClientOnItsThreadWithTrayHiddenAndComClassRaisesPageEvents()
        Dim Before = Client.cmsNotify
        Dim c As Client = Nothing
        Try
            Call New GHODComClass().Initialize(New Object)
            For i = 1 To 200
                Dim m = GetType(Client).GetProperty("_cmsNotify", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
                If m IsNot Before AndAlso m IsNot Nothing Then c = ClientOf(m)
                If c IsNot Nothing AndAlso c._ToolTipForm IsNot Nothing Then Exit For
                Threading.Thread.Sleep(50)
            Next
            Assert.True(c._ToolTipForm.InvokeRequired)
            Assert.False(CType(Member(c, "NotifyIcon"), NotifyIcon).Visible)
        Finally
            If c IsNot Nothing Then c._ToolTipForm.Invoke(New MethodInvoker(Sub() Threading.Thread.CurrentThread.IsBackground = True))
            GetType(GHODComClass).GetField("_GHODObject", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try

        Dim Page As New ComClass
        Dim Raised As New List(Of String)
        AddHandler Page.PageLoadComplete, Sub() Raised.Add("loaded")
        AddHandler Page.SearchLinkClicked, Sub(u, n) Raised.Add(u & " " & n)
        AddHandler Page.ContentUpdated, Sub(id, t, cat, sc, u, sid, g) Raised.Add(id & t & g)
        AddHandler Page.RecordCountRecieved, Sub(n) Raised.Add(n.ToString)
        Page.PageLoaded()
        Page.LinkClicked("http://127.0.0.1/a", "A")
        Page.Update("1", "T", "", "", "", "", "G")
        Page.UpdateRecordCount("7")
        Page.IsDisposed = True
        Page.PageLoaded()
        Assert.Equal({"loaded", "http://127.0.0.1/a A", "1TG", "7"}, Raised.ToArray())
        Assert.True(GetType(ComClass).GetCustomAttribute(Of Runtime.InteropServices.ComVisibleAttribute)().Value)
    End Sub

    <Fact>
    Public Sub OptionsReturnOkAndRendererAndButtonDraw()
        Using f As New Forms.frmClientOptions
            Dim t As New Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   CType(Member(f, "tsbOK"), ToolStripButton).PerformClick()
                               End Sub
            t.Start()
            Assert.Equal(DialogResult.OK, f.ShowDialog())
            Assert.IsType(Of Renderers.MenuRenderer)(CType(Member(f, "tsOK"), ToolStrip).Renderer)
        End Using

        Using s As New ToolStrip With {.Renderer = New Renderers.MenuRenderer, .Size = New Size(120, 30)}, b As New ClientButton With {.Size = New Size(40, 30)}
            s.Items.Add(New ToolStripButton("OK"))
            For Each ctl As Control In {s, b}
                Using bmp As New Bitmap(ctl.Width, ctl.Height)
                    ctl.DrawToBitmap(bmp, New Rectangle(Point.Empty, ctl.Size))
                    Assert.NotEqual(0, bmp.GetPixel(ctl.Width \ 2, ctl.Height \ 2).A)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The Client whose tray item Exit the menu holds (the target of its Click handler).
    ''' </summary>
    Private Shared Function ClientOf(ByVal Menu As ContextMenuStrip) As Client
        Dim Item = Menu.Items("tsmiExit")
        Dim Key = GetType(ToolStripItem).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).First(Function(f) f.Name.Replace("Event", "") = "Click")
        Dim Events = CType(GetType(Component).GetProperty("Events", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Item), EventHandlerList)
        Dim d = Events(Key.GetValue(Nothing))
        Return If(d Is Nothing, Nothing, TryCast(d.GetInvocationList()(0).Target, Client))
    End Function
End Class
