Imports System.IO
Imports System.Windows.Forms
Imports RalsaVia.Classes
Imports Xunit

''' <summary>
''' AssessmentManager runs content saved with 005's Assessment; a TANG instruction hosts the
''' player. The call-out and tracking classes are reached by name, as they build only with the
''' player's other parts.
''' </summary>
<Collection("Forms")>
Public Class AssessmentManagerTests

    Private Shared Function Wi(ByVal Control As String) As WindowInformation
        Return New WindowInformation("notepad", "Notepad", "Untitled - Notepad", "Untitled - Notepad", "", "", "", Control, Control, "", "", 43, 43, 0, 0)
    End Function

    Private Shared Function Create(ByVal Name As String, ByVal ParamArray args() As Object) As Object
        Return Activator.CreateInstance(GetType(Client).Assembly.GetType(Name, True), args)
    End Function

    ''' <summary>Two steps, each with an alternative, and their instructions, saved as a .tlc and loaded back.</summary>
    Private Shared Function Content(ByVal WithInstructions As Boolean) As Assessment
        Dim a As New Assessment With {.Name = "Run"}
        For n As Integer = 0 To 1
            Dim s As New Assessment.Step
            s.Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Data = Wi("OK" & n)})
            Dim alt As New Assessment.Step
            alt.Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Data = Wi("Alt" & n)})
            s.Alternatives.Add(alt)
            a.Steps.Add(s)
            If WithInstructions Then a.Instructions.Add(New Assessment.Instruction({"Text", "{\rtf1 Step " & n & "}"}) With {.Position = n})
        Next
        If WithInstructions Then a.Instructions.Add(New Assessment.Instruction({"Text", "{\rtf1 Done}"}) With {.Position = 2})
        a.UpdateMaxScore()
        Dim tlc As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".tlc")
        a.Save(tlc)
        Return Assessment.Load(tlc)
    End Function

    <Fact>
    Public Sub RunsFromInstructionToInstructionRecordsAndScoresIt()
        Dim m As New AssessmentManager(Content(True))
        Dim Shown As New List(Of Integer), Completed As Boolean = False
        AddHandler m.InstructionChanged, Sub(i) Shown.Add(m.Assessment.Instructions.IndexOf(i))
        AddHandler m.Stopped, Sub(c) Completed = c
        m.Start(0)
        ' Clicks as the Monitor reports them: another control, step 1's preferred one, step 2's alternative.
        For Each c As String In {"Other", "OK0", "Alt1"}
            Member(m, "Monitor_Event", Wi(c), Monitor.eFrom.Mouse)
        Next
        Assert.Equal(2, m.CurrentStep)
        m.NextInstruction()
        Assert.True(Completed)
        Assert.Equal({0, 1, 2}, Shown)
        Assert.Equal(AssessmentManager.eMode.Stopped, m.Mode)
        Assert.Equal(2, m.History.ForStep(0).Count + m.History.ForStep(1).Count)
        Assert.Equal(Assessment.History.HistoryItem.eHistoryType.Completed, m.History.Last.Type)
        Assert.Equal(18.0, m.History.Score)
        Assert.Equal(20.0, m.History.MaximumScore)
        Assert.True(m.History.ReviewRequired)
    End Sub

    ''' <summary>Progress reported to an LMS is the share of all steps done, not always 100%.</summary>
    <Fact>
    Public Sub TrackingProgressCountsAllSteps()
        Dim m As New AssessmentManager(Content(False))
        m.Start(0)
        Member(m, "Monitor_Event", Wi("OK0"), Monitor.eFrom.Mouse)
        m.Stop()
        Dim t As Object = Create("RalsaVia.Classes.AssessmentTrackingManager", "")
        t.Finish(m)
        Assert.Equal(50.0, CDbl(t.Progress))
        Assert.Equal(50.0, CDbl(t.Score))
    End Sub

    <Fact>
    Public Sub TangInstructionHostsThePlayerUntilItsAssessmentFrame()
        Dim x As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".xml")
        File.WriteAllText(x, "<lesson id=""L1"" name=""Lesson"" width=""300"" height=""200""><frame id=""F1"">One</frame></lesson>")
        Dim a As New Assessment
        a.Instructions.Add(New Assessment.Instruction({"TutorAuthor NG Content", "<url>" & x & "</url>"}))
        a.Instructions.Add(New Assessment.Instruction({"TutorAuthor NG Content", "<url>" & x & ".missing</url>"}))
        Dim h As Object = Create("RalsaVia.Forms.frmHighlight", Nothing, New AssessmentManager(a))
        Dim Shown = Function() CType(h.Child, Form).Controls.Cast(Of Control).Where(Function(c) TypeOf c Is Label OrElse c.GetType.Name = "TP_WebPlayer")
        ' A lesson that can't be loaded shows only its message, and the next lesson only itself.
        h.Child.ShowInstruction(a.Instructions(0))
        h.Child.ShowInstruction(a.Instructions(1))
        Assert.StartsWith("Could not load", CType(Shown().Single, Label).Text)
        h.Child.ShowInstruction(a.Instructions(0))
        Dim p As Control = Shown().Single
        Assert.Equal(New Drawing.Size(300, 200), CType(Member(h.Child, "_TANGSize"), Drawing.Size))
        ' Next on the last frame moves to the assessment: the host ends the lesson.
        p.Controls.OfType(Of FlowLayoutPanel).SelectMany(Function(f) f.Controls.OfType(Of Button)).Single(Function(b) b.Text = "Next").PerformClick()
        Assert.True(p.IsDisposed)
        h.Close()
    End Sub
End Class
