Imports System.IO
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports RalsaVia.Classes
Imports Xunit

''' <summary>
''' The overlay (frmTooltip), each test playing a .tlc built with 005's Assessment. Paths that end
''' the player run in a child process (Driver scenarios below).
''' </summary>
<Collection("Forms")>
Public Class PlayerTests
    Private Shared ReadOnly Player As String = GetType(Client).Assembly.Location
    Private Shared ReadOnly Tests As String = GetType(PlayerTests).Assembly.Location

    Private Shared Function Wi(ByVal Control As String) As WindowInformation
        Return New WindowInformation("notepad", "Notepad", "Untitled - Notepad", "Untitled - Notepad", "", "", "", Control, Control, "", "", 43, 43, 0, 0)
    End Function

    ''' <summary>A text instruction at Position, 200x60, with the Next button.</summary>
    Private Shared Function Text(ByVal Position As Integer, ByVal Optional SectionTimer As Integer = 0) As Assessment.Instruction
        Dim i As New Assessment.Instruction({"Text", "{\rtf1 Instruction " & Position & "}"}) With {.Position = Position, .SectionTimer = SectionTimer}
        i.InstructionOptions.Size = New Size(200, 60)
        i.InstructionOptions.ShowNextButton = True
        Return i
    End Function

    ''' <summary>One step (click OK) with the instructions, saved as Dir\Content.tlc.</summary>
    Private Shared Function Tlc(ByVal Dir As String, ByVal ParamArray Instructions() As Assessment.Instruction) As Assessment
        Dim a As New Assessment With {.Name = "Play"}
        a.Steps.Add(New Assessment.Step)
        a.Steps(0).Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Data = Wi("OK")})
        For Each i In Instructions
            a.Instructions.Add(i)
        Next
        Directory.CreateDirectory(Dir)
        a.Save(Path.Combine(Dir, "Content.tlc"))
        Return a
    End Function

    Private Shared Function NewDir() As String
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    End Function

    Private Shared Function Play(ByVal Scenario As String, ByVal Dir As String, ByVal Args As String, ByRef Ended As Boolean) As String
        Return ClientTests.Run(Tests, Scenario & " " & Args, 60, Ended, Path.Combine(Dir, "cfg"))
    End Function

    <Fact>
    Public Sub PlaysInstructionsToTheEndAndRecordsTheRun()
        Dim Dir = NewDir()
        Tlc(Dir, Text(0), Text(1, 1), Text(2))
        Dim Ended As Boolean
        Dim Output = Play("play", Dir, "/a \""" & Path.Combine(Dir, "Content.tlc") & "\""", Ended)
        Assert.True(Ended)
        Assert.Contains("callout True True", Output)
        Assert.Contains("keyword OK", Output)
        Assert.Contains("history Instruction,ActionPerformed,Instruction,AutoAdvanced,Instruction,NextButtonClicked,Completed", Output)
        Assert.Single(Directory.GetFiles(Path.Combine(Dir, "cfg"), "Backup.xml", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub BrokenContentWritesLaunchLogShowsTheMessageAndEnds()
        Dim Dir = NewDir()
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "Content.tlc"), "Not content")
        Dim Ended As Boolean
        Dim Output = Play("launch", Dir, "/a \""" & Path.Combine(Dir, "Content.tlc") & "\""", Ended)
        Assert.True(Ended)
        Assert.Contains("message Assessment Failure", Output)
        Dim Log = File.ReadAllText(Directory.GetFiles(Path.Combine(Dir, "cfg"), "Launch.log", SearchOption.AllDirectories).Single())
        Assert.StartsWith("Downloaded Data:", Log)
        Assert.Contains("Not content", Log)
        Assert.Contains("Exception", Log)
    End Sub

    <Fact>
    Public Sub HistoryArgumentShowsTheHistory()
        Dim Dir = NewDir()
        Directory.CreateDirectory(Dir)
        Dim h As New Assessment.History(Guid.NewGuid)
        h.Add(New Assessment.History.HistoryItem(Assessment.History.HistoryItem.eHistoryType.Instruction, 0))
        h.Add(New Assessment.History.HistoryItem(Assessment.History.HistoryItem.eHistoryType.Completed, 1))
        File.WriteAllText(Path.Combine(Dir, "history.xml"), h.ToXML)
        Dim Ended As Boolean
        Dim Output = Play("history", Dir, "/h \""" & Path.Combine(Dir, "history.xml") & "\""", Ended)
        Assert.Contains("shown True: Instruction  0|Completed  1", Output)
    End Sub

    ''' <summary>
    ''' The test is the authoring tool: it creates the exchange file, waits for the instruction, asks
    ''' for its size (SetSize), then stops the preview.
    ''' </summary>
    <Fact>
    Public Sub PreviewFromAuthoringToolExchangesMessagesThroughTheSharedFile()
        Dim Dir = NewDir()
        Tlc(Dir, Text(0), Text(1))
        Dim x = Path.Combine(Dir, "exchange")
        Client.PreviewManager.Filename = x
        Call New Client.PreviewManager().Create()
        Dim psi As New ProcessStartInfo("mono", """" & Player & """ /pf \""" & Path.Combine(Dir, "Content.tlc") & "\"" /pmf \""" & x & "\"" /pci \""1\"" /pqe \""True\""") With {.UseShellExecute = False}
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Dir, "cfg")
        Dim WaitFor = Function(Name As String) As String
                        Dim Message = ""
                        For n = 1 To 300
                            Message = File.ReadAllText(x)
                            If Message.Contains("<Name>" & Name & "</Name>") Then Exit For
                            Threading.Thread.Sleep(100)
                        Next
                        Return Message
                    End Function
        Dim Send = Sub(Name As String, Params As String) File.WriteAllText(x, "<RalsaVia.Live.Content.PreviewManager Type=""1""><Name>" & Name & "</Name><Params>" & Params & "</Params></RalsaVia.Live.Content.PreviewManager>")
        Using p = Process.Start(psi)
            Assert.Contains("<Name>i</Name><Value>1</Value>", WaitFor("AssessmentPreviewInstructionChanged"))
            Send("SetSize", "")
            Assert.Contains("<Name>i</Name><Value>1</Value></Param><Param><Name>Size</Name><Value>200,60</Value>", WaitFor("AssessmentPreviewSizeClicked"))
            Send("StopAssessment", "<Param><Name>Force</Name><Value>True</Value></Param>")
            Assert.True(p.WaitForExit(30000))
        End Using
        Assert.Contains("<Name>AssessmentPreview_Exiting</Name>", File.ReadAllText(x))
    End Sub

    ''' <summary>Started with quick exit, the toolbar's Close ends the preview without asking.</summary>
    <Fact>
    Public Sub InProcessPreviewStartsAtTheInstructionAndTellsTheManagerOnExit()
        Dim Dir = NewDir()
        Tlc(Dir, Text(0), Text(1))
        Dim Ended As Boolean
        Dim Output = Play("preview", Dir, """" & Path.Combine(Dir, "Content.tlc") & """", Ended)
        Assert.True(Ended)
        Assert.Contains("instruction 1" & vbLf & "exiting", Output.Replace(vbCr, ""))
    End Sub

    ''' <summary>
    ''' A text call-out drawn from its RTF at grid position 8 (bottom right), with the toolbar's list
    ''' of the step's instructions; then one anchored to a control that is not found, which ends up
    ''' above the toolbar; then an HTML one at grid position 0 (top left).
    ''' </summary>
    <Fact>
    Public Sub InstructionShowsAsCalloutOnTheGridOrAtItsControl()
        Dim Dir = NewDir()
        Dim i0 = Text(0), i1 = Text(0), i2 = Text(0)
        i0.InstructionOptions.Location = 8
        i1.InstructionOptions.LocationControl = Wi("Missing")
        i2.Data = {"HTML", "{\rtf1 <b>Instruction</b>}"}
        Tlc(Dir, i0, i1, i2)
        Dim Ended As Boolean
        Dim Output = Play("callout", Dir, """" & Path.Combine(Dir, "Content.tlc") & """", Ended)
        Dim wa = Screen.PrimaryScreen.WorkingArea
        Assert.Contains("grid {X=" & (wa.Right - 20) & ",Y=" & (wa.Bottom - 30) & "} text True", Output)
        Assert.Contains("listed 3, readable True", Output)
        Assert.Contains("above the toolbar True, centred True", Output)
        Assert.Contains("html True at " & wa.Location.ToString, Output)
    End Sub

#Region " Driver scenarios (run in the child process) "

    Friend Shared Sub RunScenario(ByVal Name As String)
        Dim c As Client = Nothing
        Dim Steps As New Queue(Of Action)
        Select Case Name
            Case "play"
                ' The learner clicks the step's control, as the Monitor reports it; the second
                ' instruction moves on by itself; the third is left with the toolbar's Next.
                Steps.Enqueue(Sub()
                                  Dim h = Member(Child(c), "_Highlight")
                                  Console.WriteLine("callout " & h.Visible & " " & (Member(h.Child, "_RTFi") IsNot Nothing))
                                  Dim m As Monitor = Child(c).Manager.Monitor
                                  CType(GetType(Monitor).GetField("EventEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m), [Delegate]).DynamicInvoke(Wi("OK"), Monitor.eFrom.Mouse)
                              End Sub)
                AddHandler Client.KeywordSelected, Sub(w) Console.WriteLine("keyword " & w.ControlName)
                Steps.Enqueue(Sub() Console.WriteLine("auto-advancing"))
                Steps.Enqueue(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Member(Child(c), "_Buttons")(1), {EventArgs.Empty}))
                AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Console.WriteLine("history " & String.Join(",", CType(Child(c).History, Assessment.History).Select(Function(hi) hi.Type.ToString)))
            Case "launch"
                Dim Answer As New Timer With {.Interval = 500, .Enabled = True}
                AddHandler Answer.Tick, Sub()
                                            For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text.Replace("&", "") = "No")
                                                If b IsNot Nothing Then Console.WriteLine("message " & f.Text) : b.PerformClick()
                                            Next
                                        End Sub
            Case "history"
                Steps.Enqueue(Sub()
                                  Dim l As ListBox = Member(Child(c), "_HistoryList")
                                  Console.WriteLine("shown " & (c._ToolTipForm.Visible AndAlso l.Visible) & ": " & String.Join("|", l.Items.Cast(Of String).Select(Function(s) s.Substring(10))))
                                  c.Exit()
                              End Sub)
            Case "callout"
                c = New Client()
                c._ToolTipForm.StartAssessment(Assessment.Load(Environment.GetCommandLineArgs()(2)), 0)
                Dim h As Form = Member(Child(c), "_Highlight")
                Steps.Enqueue(Sub()
                                  Console.WriteLine("grid " & New Point(h.Right, h.Bottom).ToString & " text " & (Member(Member(h, "Child"), "_RTFi").Height >= 10))
                                  Press(c, "Instructions")
                                  Dim l As ListBox = Member(Child(c), "_InstructionList")
                                  Console.WriteLine("listed " & l.Items.Count & ", readable " & (l.Font.Height >= 10))
                                  Press(c, "Next")
                              End Sub)
                For n = 1 To 20
                    Steps.Enqueue(Sub()
                                      Dim tb As Form = Child(c).Toolbar
                                      If h.Visible AndAlso h.Bottom = tb.Top OrElse Steps.Count = 0 Then
                                          Console.WriteLine("above the toolbar " & (h.Bottom = tb.Top) & ", centred " & (Math.Abs(h.Left + h.Width \ 2 - tb.Left - tb.Width \ 2) <= 1))
                                          Steps.Clear()
                                          Press(c, "Next")
                                          Console.WriteLine("html " & CType(Member(Member(h, "Child"), "webMessage"), Control).Visible & " at " & h.Location.ToString)
                                          c.Exit()
                                      End If
                                  End Sub)
                Next
            Case "preview"
                Dim a = Assessment.Load(Environment.GetCommandLineArgs()(2))
                c = New Client(a, New AuthoringTool, 1, True, -1)
                Steps.Enqueue(Sub()
                                  Console.WriteLine("instruction " & a.Instructions.IndexOf(Child(c).CurrentInstruction))
                                  Press(c, "Close")
                              End Sub)
        End Select
        If c Is Nothing Then c = New Client()
        Dim t As New Timer With {.Interval = 1000, .Enabled = True}
        AddHandler t.Tick, Sub()
                               If Steps.Count > 0 Then Steps.Dequeue()()
                           End Sub
        Application.Run()
    End Sub

    Private Shared Function Child(ByVal c As Client) As Object
        Return Member(c._ToolTipForm, "_AssessmentChild")
    End Function

    ''' <summary>Clicks the toolbar's button of that name.</summary>
    Private Shared Sub Press(ByVal c As Client, ByVal Name As String)
        Dim b = CType(Member(Child(c), "_Buttons"), List(Of ClientButton)).Single(Function(x) CStr(x.Tag) = Name)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b, {EventArgs.Empty})
    End Sub

    ''' <summary>The in-process preview's host: the player calls its private method by name on exit.</summary>
    Private Class AuthoringTool
        Private Sub AssessmentPreview_Exiting()
            Console.WriteLine("exiting")
            Console.Out.Flush()
        End Sub
    End Class

#End Region
End Class
