Imports RalsaVia.Classes
Imports Xunit

''' <summary>
''' LMS tracking of content launched from an LMS, through the player's AssessmentManager. The LMS
''' is stubs/AiccLms: AICC, or SCORM through the browser windows it holds, which stubs/SHDocVw
''' shows the player (started as a user does).
''' </summary>
<Collection("Forms")>
Public Class TrackingTests

    ''' <summary>
    ''' Plays content of one step (one click worth 8, of 10) launched from Url: the learner
    ''' clicks, the run ends and its tracking is told the result.
    ''' </summary>
    Private Shared Function Play(ByVal Url As String, ByVal Mode As AssessmentTracking.eMode) As AssessmentManager
        Dim a As New Assessment With {.MaximumScore = 10}
        a.Tracking.TrackingMode = Mode
        Dim s As New Assessment.Step
        s.Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Score = 8})
        a.Steps.Add(s)
        a.Instructions.Add(New Assessment.Instruction With {.Position = 0})
        Dim m As New AssessmentManager(a) With {.LaunchURL = Url}
        m.Start(0)
        Assert.True(m.Perform(s.Actions(0)))
        Assert.Equal(AssessmentManager.eMode.Stopped, m.Mode)
        Return m
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Saves content of one step (one click worth 8, of 10) in Mode in a new folder; its one
    ''' instruction moves on by itself after 2 seconds, so with no click the run ends there, the
    ''' instruction seen and the step not done.
    ''' </summary>
    Private Shared Function Content(ByVal Mode As AssessmentTracking.eMode) As String
        Dim a As New Assessment With {.MaximumScore = 10}
        a.Tracking.TrackingMode = Mode
        Dim s As New Assessment.Step
        s.Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Score = 8})
        a.Steps.Add(s)
        Dim i As New Assessment.Instruction({"Text", "{\rtf1 Wait.}"}) With {.Position = 0, .SectionTimer = 2}
        i.InstructionOptions.Size = New Drawing.Size(200, 60)
        a.Instructions.Add(i)
        Content = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "Content.tlc")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Content))
        Assert.True(a.Save(Content))
    End Function

    ''' <summary>
    ''' Starts the player as a user does, /a naming Content, with SCORM_LMS naming Lms, and waits
    ''' for it to end by itself; returns the seconds it ran.
    ''' </summary>
    Private Shared Function RunPlayer(ByVal Content As String, ByVal Lms As String) As Double
        Dim psi As New ProcessStartInfo("mono", """" & GetType(Client).Assembly.Location & """ /a \""" & Content & "\""") With {.UseShellExecute = False}
        psi.EnvironmentVariables("SCORM_LMS") = Lms
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = IO.Path.Combine(IO.Path.GetDirectoryName(Content), "cfg")
        Dim w = Stopwatch.StartNew()
        Using p = Process.Start(psi)
            Dim Ended = p.WaitForExit(60000)
            If Not Ended Then p.Kill()
            Assert.True(Ended)
        End Using
        Return w.Elapsed.TotalSeconds
    End Function

    <Fact>
    Public Sub AiccReadsLearnerThenPutsScoreStatusTimeAndExits()
        Dim Server As New AiccLms.Server(FreePort())
        Dim Sid = Server.AddSession("[Core]" & vbLf & "Student_ID=s1" & vbLf & "Student_Name=Doe, Jo" & vbLf & "Lesson_Mode=Normal" & vbLf & "Credit=Credit" & vbLf & "[Student_Data]" & vbLf & "Mastery_Score=90" & vbLf)
        Server.Start()
        Try
            Dim t = Assert.IsType(Of AssessmentTrackingAICC)(Play("http://127.0.0.1/course/launch.html?aicc_sid=" & Sid & "&aicc_url=" & Uri.EscapeDataString(Server.Url), AssessmentTracking.eMode.Percentage).Tracking)
            Assert.Equal("Doe, Jo", t.InitialData.student_name)
            Dim Put = Server.Sessions(Sid).Puts.Single()
            Assert.Contains("lesson_status=Failed", Put)
            Assert.Contains("score=80,100,0", Put)
            Assert.Matches("time=00:00:\d\d", Put)
            Assert.True(Server.Sessions(Sid).Ended)
        Finally
            Server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Two learners, each in the LMS's browser (stubs/AiccLms) with the content as a frame
    ''' of the LMS page; each starts the player on it: a completed lesson, then a failed quiz.
    ''' </summary>
    <Fact>
    Public Sub Scorm12FromThePlayersStartStoresEachLearnersStatusScoreAndTime()
        Dim Server As New AiccLms.Server(FreePort())
        Dim Lesson = Server.AddScormSession("1.2", Content(AssessmentTracking.eMode.Lesson), New Dictionary(Of String, String) From {{"cmi.core.student_name", "Doe, Jo"}, {"cmi.core.lesson_mode", "normal"}, {"cmi.core.credit", "credit"}})
        Dim Quiz = Server.AddScormSession("1.2", Content(AssessmentTracking.eMode.Quiz), New Dictionary(Of String, String) From {{"cmi.core.student_name", "Roe, Al"}, {"cmi.student_data.mastery_score", "90"}})
        Server.Start()
        Try
            For Each s In {Lesson, Quiz}
                Dim Seconds = RunPlayer(s.LaunchUrl, Server.Root)
                Assert.Equal(AiccLms.ScormSession.eState.Terminated, s.State)
                Assert.InRange(TimeSpan.Parse(s.Stored("cmi.core.session_time")).TotalSeconds, 2, Seconds)
            Next
            Assert.Equal({"completed", "100"}, {Lesson.Stored("cmi.core.lesson_status"), Lesson.Stored("cmi.core.score.raw")})
            Assert.Equal({"failed", "0"}, {Quiz.Stored("cmi.core.lesson_status"), Quiz.Stored("cmi.core.score.raw")})
        Finally
            Server.Stop()
        End Try
    End Sub

    ''' <summary>SCORM 2004, the content in a pop-up window the LMS page opened.</summary>
    <Fact>
    Public Sub Scorm2004FromThePlayersStartStoresCompletionSuccessScoreTimeAndTerminates()
        Dim Server As New AiccLms.Server(FreePort())
        Dim Quiz = Server.AddScormSession("2004", Content(AssessmentTracking.eMode.Quiz), New Dictionary(Of String, String) From {{"cmi.learner_name", "Doe, Jo"}, {"cmi.mode", "normal"}, {"cmi.credit", "credit"}})
        Server.Start()
        Try
            Dim Seconds = RunPlayer(Quiz.LaunchUrl, Server.Root)
            Assert.Equal("completed", Quiz.Stored("cmi.completion_status"))
            Assert.Equal("failed", Quiz.Stored("cmi.success_status"))
            Assert.Equal("0.00", Quiz.Stored("cmi.score.scaled"))
            Assert.InRange(Xml.XmlConvert.ToTimeSpan(Quiz.Stored("cmi.session_time")).TotalSeconds, 2, Seconds)
            Assert.Equal(AiccLms.ScormSession.eState.Terminated, Quiz.State)
        Finally
            Server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OtherUrlRunsUntrackedAndUnreachableLmsGivesNoTracking()
        Dim m = Play("http://127.0.0.1/course/content.tlc", AssessmentTracking.eMode.Percentage)
        Assert.Equal(GetType(AssessmentTrackingManager), m.Tracking.GetType())
        Assert.Equal(80.0, m.Tracking.Score)
        Dim t = AssessmentTrackingManager.GetCompatibleType("http://127.0.0.1/c.html?aicc_sid=1&aicc_url=http://127.0.0.1:" & FreePort() & "/aicc/")
        Assert.Equal(GetType(AssessmentTrackingManager), t.GetType())
    End Sub

    ''' <summary>SCORM_LMS names a stand-in that is not running: the run plays to its end untracked.</summary>
    <Fact>
    Public Sub ScormLmsNamedButNotRunningPlaysUntracked()
        Dim Lesson = Content(AssessmentTracking.eMode.Lesson)
        RunPlayer(Lesson, "http://127.0.0.1:" & FreePort() & "/")
        Dim Backup = IO.Directory.GetFiles(IO.Path.Combine(IO.Path.GetDirectoryName(Lesson), "cfg"), "Backup.xml", IO.SearchOption.AllDirectories).Single()
        Assert.Equal(Assessment.History.HistoryItem.eHistoryType.Completed, Assessment.History.FromXML(IO.File.ReadAllText(Backup)).Last().Type)
    End Sub
End Class
