Imports System.IO
Imports System.Xml
Imports RalsaVia.Classes
Imports Action = RalsaVia.Classes.Assessment.Action
Imports HistoryItem = RalsaVia.Classes.Assessment.History.HistoryItem

''' <summary>Assessment content: steps, actions, instructions, history and the action editor.</summary>
Public Class ContentTests
    Implements IDisposable

    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "content-" & Guid.NewGuid.ToString)).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Shared Function Key(ByVal v As Integer, ByVal vk As Integer, Optional ByVal c As Boolean = False) As KeyInformation
        Return New KeyInformation(v, c, False, False) With {.vk = vk}
    End Function

    <Fact>
    Public Sub AssessmentSavesAndLoadsFromFilePageAndUrl()
        Dim a As New Assessment With {.Name = "Café"}
        Dim s As New Assessment.Step
        s.Actions.Add(New Action(Action.eType.KeyPress) With {.Data = Key(97, 65)})
        a.Steps.Add(s)
        a.Instructions.Add(New Assessment.Instruction({"Press a"}))
        Dim f As String = Path.Combine(Dir, "a.tlc")
        Assert.True(a.Save(f))
        File.WriteAllText(Path.Combine(Dir, "a.html"), "<html><body><!--" & File.ReadAllText(f) & "--></body></html>")

        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim server As New ResultsServer.Server(Dir, port)
        server.Start()
        Try
            For Each source In {f, Path.Combine(Dir, "a.html"), "http://127.0.0.1:" & port & "/a.tlc"}
                Dim b As Assessment = Assessment.Load(source)
                Assert.Equal(a.ID, b.ID)
                Assert.Equal("Café", b.Name)
                Assert.Equal("Press a", b.Instructions(0).Data(0))
                Assert.Same(b.Steps(0), b.Steps(0).Actions(0).Owner)
                Assert.True(b.Steps(0).Actions(0) = s.Actions(0))
                Dim added As New Action
                b.Steps(0).Actions.Add(added)
                Assert.Same(b.Steps(0), added.Owner)
            Next
        Finally
            server.Stop()
        End Try
        ' A corrupt payload that fails to parse is kept for the launch log.
        Dim bad As String = "<Assessment ID=""x""><![CDATA[ not*base64 ]]></Assessment>"
        File.WriteAllText(Path.Combine(Dir, "bad.tlc"), bad)
        Assert.ThrowsAny(Of Exception)(Function() Assessment.Load(Path.Combine(Dir, "bad.tlc")))
        Assert.Equal(bad, Assessment.LastData)
        Dim c As Assessment = a.Clone
        Assert.Equal(a.ID, c.ID)
        Assert.Equal(a.Revision, c.Revision)
        Assert.NotSame(a.Steps(0), c.Steps(0))
    End Sub

    <Fact>
    Public Sub LicenceStampFailsClosedWithoutTheKey()
        Dim f As String = Path.Combine(Dir, "l.tlc")
        Dim a As New Assessment With {.License = "Licensed"}
        Assert.False(a.Save(f))
        a.License = ""
        Assert.True(a.Save(f))
        Assert.Equal("Invalid", Assessment.Load(f).License)
    End Sub

    <Fact>
    Public Sub ActionsMatchAndDisplay()
        Dim w As New WindowInformation With {.Role = AccessibleRole.PushButton, .ControlName = "OK", .ProccessName = "app.exe"}
        Dim a As New Action With {.Data = w}
        Dim b As New Action With {.Data = w.Clone}
        Assert.True(a = b)
        CType(b.Data, WindowInformation).ControlName = "Cancel"
        Assert.False(a = b)
        b.Data = w
        b.Type = Action.eType.DoubleClick
        Assert.True(a <> b)

        Dim typed As New Action(Action.eType.Type) With {.Data = New List(Of Object) From {Key(104, 72), Key(105, 73), Key(8, 8), Key(121, 89)}}
        Assert.Equal("hy", typed.KeyActionDisplayString(""))
        Assert.Equal("Ctrl+[A]", New Action(Action.eType.KeyPress) With {.Data = Key(0, 65, True)}.KeyActionDisplayString(""))
        Assert.Equal("Double Click", b.MultiActionDisplayString(True))

        Dim s As New Assessment.Step
        s.Alternatives.Add(New Assessment.Step)
        s.Alternatives.Add(New Assessment.Step)
        Assert.Equal("Preferred", s.Type)
        Assert.Equal("2nd Alternative", s.Alternatives(1).Type)
    End Sub

    <Fact>
    Public Sub ActionEditorCapturesKeysOnAForm()
        Dim k As KeyInformation = Key(0, 65, True)
        Dim a As New Action(Action.eType.KeyPress) With {.Data = k}
        Dim c As Control() = a.GetEditControls(Point.Empty)
        Assert.Equal("Ctrl+[A]", c(1).Text)
        Using f As New Form
            f.Controls.AddRange(c)
            f.Show()
            Dim m As Message = Message.Create(c(1).Handle, RalsaVia.Enums.WindowsMessages.WM_KEYDOWN, New IntPtr(66), IntPtr.Zero)
            GetType(Action.EditBox).GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c(1), New Object() {m, Keys.B Or Keys.Shift Or Keys.Alt})
            Assert.Equal("Shift+Alt+[B]", c(1).Text)
            a.SetEditControls(c)
        End Using
        Assert.Equal(66, k.vk)
        Assert.Equal({False, True, True}, {k.c, k.s, k.a})
    End Sub

    <Fact>
    Public Sub InstructionsCompressFindAndScore()
        Dim i As New Assessment.Instruction
        Dim text As String = "café £5 " & ChrW(&H201C)
        Assert.Equal(text, i.Decompress(i.Compress(text)))

        Dim list As New Assessment.InstructionCollection
        For Each p In {5, 0, 2, 2}
            list.Add(New Assessment.Instruction With {.Position = p})
        Next
        list(1).InstructionOptions.DontAutoProgress = True
        Assert.Equal({2, 2}, list.FromPosition(2, False).Select(Function(x) x.Position))
        Assert.Equal(2, list.FromPosition(3, False).Single.Position)
        Assert.Equal({0, 2, 2}, list.FromPositionExact(2, True).Select(Function(x) x.Position))
        Assert.Equal(2, list.FromPositionExact(2).Count)

        Dim o As Assessment.InstructionOptions = i.InstructionOptions
        o.ToolbarShow = False
        o.ShowCloseButton = False
        o.ToolbarLocation = 0
        Assert.False(o.ToolbarShow)
        Assert.False(o.ShowCloseButton)
        Assert.Equal(0, o.ToolbarLocation)
        Assert.True(o.ShowPauseButton)

        Dim a As New Assessment
        Dim s As New Assessment.Step
        s.Alternatives.Add(New Assessment.Step)
        s.Alternatives.Add(New Assessment.Step)
        Assert.Equal(6.0, a.AutoScoring(s.Alternatives(1).Type))
        Assert.Equal({10.0, 4.0}, {a.HighScore, a.LowScore})
    End Sub

    <Fact>
    Public Sub HistoryRoundTripsAndOrders()
        Dim h As New Assessment.History(Guid.NewGuid)
        h.Add(New HistoryItem(HistoryItem.eHistoryType.Instruction, 1))
        h.Add(New HistoryItem(New Action, 1))
        h.Add(New HistoryItem(New Action, 2))
        Dim item As New HistoryItem(HistoryItem.eHistoryType.Instruction, 1)
        Assert.Equal("café £5", item.Decompress(item.Compress("café £5")))
        Dim back As Assessment.History = Assessment.History.FromXML(h.ToXML)
        Assert.Equal(h.Assessment, back.Assessment)
        Assert.Single(back.ForStep(1))
        Assert.Equal(2, back.AnyForStep(1).Count)

        Dim older As New Assessment.History With {.Time = Now.AddHours(-1)}
        Dim newer As New Assessment.History With {.Time = Now}
        Dim done As New Assessment.History With {.Time = Now.AddHours(1)}
        done.Add(New HistoryItem(HistoryItem.eHistoryType.Completed))
        Dim all As New List(Of Assessment.History) From {done, older, newer}
        all.Sort(AddressOf Assessment.History.Compare)
        Assert.Equal({newer.Time, older.Time, done.Time}, all.Select(Function(y) y.Time))

        Dim x As New XmlDocument
        x.LoadXml(New Assessment.HistoryLogEntry(3, 1).ToXML)
        Assert.Equal(3, Assessment.HistoryLogEntry.FromXML(x.OuterXml).History)
    End Sub
End Class
