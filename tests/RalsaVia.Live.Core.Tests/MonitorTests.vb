Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports RalsaVia.Classes

''' <summary>
''' Monitor and EventWorker. The Windows stand-in has no
''' windows, so each lookup runs to the code's own fallback; the screen capture uses a form on
''' the display, and the SCORM calls an accessible tree built here.
''' </summary>
<Collection("Forms")>
Public Class MonitorTests

    ' An accessible object (VB cannot implement IAccessible, so a proxy answers its calls).
    Private Class FakeAccessible
        Inherits RealProxy
        Public Name As String, Value As String, DefaultActions As Integer
        Public Children As New List(Of Object)
        Public Sub New(ByVal name As String, ByVal value As String, ParamArray children() As FakeAccessible)
            MyBase.New(GetType(Accessibility.IAccessible))
            Me.Name = name
            Me.Value = value
            For Each c In children
                Me.Children.Add(c.GetTransparentProxy)
            Next
        End Sub
        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim m = CType(msg, IMethodCallMessage)
            Dim r As Object = Nothing
            Select Case m.MethodName
                Case "get_accName" : r = Name
                Case "get_accValue" : r = Value
                Case "set_accValue" : Value = CStr(m.Args(1))
                Case "accDoDefaultAction" : DefaultActions += 1
                Case "get_accChildCount" : r = Children.Count
                Case "get_accChild" : r = Children(CInt(m.Args(0)) - 1)
            End Select
            Return New ReturnMessage(r, Nothing, 0, Nothing, m)
        End Function
    End Class

    Private Class CountingEvent
        Inherits EventWorker.EventWorkerThreadEvent
        Public Runs As New List(Of Date), Limit As Integer
        Public Sub New(ByVal limit As Integer)
            MyBase.New(0, Nothing)
            Me.Limit = limit
        End Sub
        ' Asks to run again after 100 ms until its limit of runs, then is done.
        Public Overrides Function Process(ByVal msg As EventWorker.EventWorkerThreadEvent, Optional ByRef blnShutdown As Boolean = False) As Integer
            Runs.Add(Now)
            Return If(Runs.Count < Limit, 100, 0)
        End Function
    End Class

    <Fact>
    Public Sub WindowInformationFromPointFallsBackToThePoint()
        Using m As New Monitor
            Dim wi = m.WindowInformationFromPoint(New Point(30, 40), True)
            Assert.Equal(New Rectangle(30, 40, 0, 0), wi.AdjustedBounds)
            Assert.Equal(Rectangle.Empty, wi.Bounds)
            Assert.Equal(-1, wi.ControlWindowIndex)
            Assert.Equal(-1, wi.ControlIndex)
            Assert.Null(wi.Parent)
            Assert.Equal("", wi.ProccessName)
        End Using
    End Sub

    <Fact>
    Public Sub CapturesTheScreenAroundEvents()
        Using m As New Monitor, f As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(60, 70, 120, 90), .FormBorderStyle = FormBorderStyle.None, .BackColor = Color.Red}
            f.Show()
            For i = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next
            Dim events As New List(Of String)
            AddHandler m.BeforeCaptureImage, Sub() events.Add("before")
            AddHandler m.AfterCaptureImage, Sub() events.Add("after")
            Dim b = m.GetImage(f.Bounds)
            Assert.Equal(New Size(120, 90), b.Size)
            Assert.Equal(Color.Red.ToArgb, b.GetPixel(60, 45).ToArgb)
            Assert.Equal({"before", "after"}, events)
            ' No window under the cursor: nothing to capture, no events.
            Dim w As Integer = -1
            Assert.Null(m.CaptureImageForCursorLocation(w:=w))
            Assert.Equal(0, w)
            Assert.Equal(2, events.Count)
            Assert.Equal(CInt(AccessibleRole.Window), m.WindowInformatonForImageAtPoint(New Point(100, 100)).Role)
        End Using
    End Sub

    <Fact>
    Public Sub GetRectFromWIFindsNothingWithoutWindows()
        Using m As New Monitor
            Dim wi As New WindowInformation With {.ProccessName = Process.GetCurrentProcess.ProcessName & ".exe", .ControlName = "OK", .Role = AccessibleRole.PushButton}
            Dim h As Integer = 0, citrix As Boolean = True
            Assert.Equal(Rectangle.Empty, m.GetRectFromWI(wi, h, False, citrix, 0))
            Assert.Equal(0, h)
            Assert.False(citrix)
            Assert.Equal(Rectangle.Empty, m.GetRectFromWI(Nothing, h))
            Assert.True(m.GetRectDelay() > 0)
            ' A recorded control and its window: two elements. In window mode the window takes the
            ' control's process.
            Dim c As New WindowInformation With {.Parent = New WindowInformation, .Bounds = New Rectangle(1, 2, 3, 4), .ProccessName = "notepad.exe", .ProccessDescription = "Notepad"}
            Assert.Equal(2, c.TreeCount)
            Assert.Equal("Notepad", c.GetWindowMode2.ProccessDescription)
        End Using
    End Sub

    <Fact>
    Public Sub WindowAndProcessUtilities()
        Using m As New Monitor, f As New Form
            f.Show()
            Dim h = CInt(f.Handle)
            Assert.Equal(Rectangle.Empty, m.GetWindowRectangle(h, True))
            Assert.False(m.IsVisible(h))
            ' A point over no window belongs to explorer.exe only.
            Assert.True(m.IsSameProcess(New Point(5, 5), New WindowInformation With {.ProccessName = "explorer.exe"}))
            Assert.False(m.IsSameProcess(New Point(5, 5), New WindowInformation With {.ProccessName = "notepad.exe"}))
            Assert.Equal("", Monitor.GetExecutablePath(h))
            ' The player's window icon: none from the window, none from its class.
            Dim icon As Integer = -1
            Monitor.SendMessageTimeout(h, &H7F, 0, 0, 2, 1000, icon)
            Assert.Equal(0, icon)
            Assert.Equal(0, Monitor.GetClassLong(h, -34))
            m.BringProcessToFront(Process.GetCurrentProcess.ProcessName)
            m.BringWindowToFront(h)
        End Using
    End Sub

    <Fact>
    Public Sub SCORMWritesScriptAndReadsTheAnswer()
        Dim cmd As New FakeAccessible("RalsaVia_Live_Content_Command", "1")
        Dim page = New FakeAccessible("page", "http://127.0.0.1/lesson.htm", New FakeAccessible("c", ""), New FakeAccessible("frame", "", cmd)).GetTransparentProxy
        Assert.Equal("1", Monitor.GetIAccChildValueFromName(page, "RalsaVia_Live_Content_Command"))
        Assert.Equal("", Monitor.GetIAccChildValueFromName(page, "missing"))
        Dim s = Monitor.GetChromeSCORMObjects(page)
        Monitor.ExecChromeSCORM(s, "document.getElementById(""cmd"").value=v;")
        Assert.Equal("document.getElementById(""cmd"").value=v;", cmd.Value)
        Assert.Equal(1, cmd.DefaultActions)
        Dim h As Integer = 0
        Assert.Null(Monitor.GetIEObject("http://127.0.0.1/lesson.htm", h))
        Assert.Null(Monitor.GetFirefoxSCORMObjects(New FakeAccessible("empty", "").GetTransparentProxy))
    End Sub

    <Fact>
    Public Sub EventWorkerRepeatsEventsAndTerminates()
        Dim w As New EventWorker
        w.StartWorkerThread()
        Dim other As New CountingEvent(6), e As New CountingEvent(3)
        w.PostMonitorMessage(other)
        w.PostMonitorMessage(e)
        ' Still repeating: the wait times out.
        Assert.False(e.WaitForCompletion(1))
        Dim t = Now
        While other.Runs.Count < 6 AndAlso Now.Subtract(t).TotalSeconds < 5
            Threading.Thread.Sleep(10)
        End While
        Threading.Thread.Sleep(200)
        Assert.Equal(3, e.Runs.Count)
        Assert.Equal(6, other.Runs.Count)
        ' Sharing passes (and e finishing in one), other still waits its 100 ms each time; only
        ' its second run may come at once, when the second post wakes the worker again.
        For i = 2 To 5
            Assert.InRange(other.Runs(i).Subtract(other.Runs(i - 1)).TotalMilliseconds, 50, 1000)
        Next
        Assert.True(w.TerminateWorkerThread())
        w.Dispose()
    End Sub

End Class
