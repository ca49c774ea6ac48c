Imports RalsaVia.Classes
Imports Xunit

''' <summary>
''' 002 part 3 (issue 10): LMS tracking of content launched from an LMS, through the player's
''' AssessmentManager; one test per job. The LMS is stubs/AiccLms (AICC) or an API object in a
''' stubs/SHDocVw browser window (SCORM).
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

    Private Shared Function Window(ByVal ie As SHDocVw.InternetExplorer) As mshtml.HTMLWindow2Class
        Return CType(ie.Document, mshtml.IHTMLDocument2).parentWindow
    End Function

    <Fact>
    Public Sub Job1_AiccReadsLearnerThenPutsScoreStatusTimeAndExits()
        Dim Server As New AiccLms.Server(FreePort())
        Dim Sid = Server.AddSession("[Core]" & vbLf & "Student_ID=s1" & vbLf & "Student_Name=Doe, Jo" & vbLf & "Lesson_Mode=Normal" & vbLf & "Credit=Credit" & vbLf & "[Student_Data]" & vbLf & "Mastery_Score=90" & vbLf)
        Server.Start()
        Try
            Dim t = Assert.IsType(Of AssesssmentTrackingAICC)(Play("http://127.0.0.1/course/launch.html?aicc_sid=" & Sid & "&aicc_url=" & Uri.EscapeDataString(Server.Url), AssessmentTracking.eMode.Percentage).Tracking)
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

    <Fact>
    Public Sub Job2_Scorm12FindsApiAboveTheContentFrameSetsCommitsAndFinishes()
        Dim Url = "http://127.0.0.1/lms/content12.htm"
        Dim Api As New Lms.ScormApi12(New Dictionary(Of String, String) From {{"cmi.core.student_name", "Doe, Jo"}, {"cmi.core.lesson_mode", "normal"}, {"cmi.core.credit", "credit"}, {"cmi.student_data.mastery_score", "90"}})
        Dim ie As New SHDocVw.InternetExplorer
        Try
            ie.Navigate("http://127.0.0.1/lms/player.htm")
            Dim Top As mshtml.HTMLDocumentClass = ie.Document
            Top.AddFrame("http://127.0.0.1/lms/menu.htm")
            Dim Content = Top.AddFrame(Url)
            Window(ie).API = Api
            Dim t = Assert.IsType(Of AssesssmentTrackingSCORM)(Play(Url, AssessmentTracking.eMode.Quiz).Tracking)
            Assert.Equal("Doe, Jo", t.InitialData.student_name)
            Assert.Equal("failed", Api.Stored("cmi.core.lesson_status"))
            Assert.Equal("80", Api.Stored("cmi.core.score.raw"))
            Assert.Matches("^00:00:\d\d$", Api.Stored("cmi.core.session_time"))
            Assert.Equal(Lms.ScormSession.eState.Terminated, Api.State)
            Assert.Contains("Ended", Content.getElementById("c").innerHTML)
        Finally
            ie.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub Job3_Scorm2004FindsApiOnTheOpenerSetsCommitsAndTerminates()
        Dim Url = "http://127.0.0.1/lms/content2004.htm"
        Dim Api As New Lms.ScormApi2004(New Dictionary(Of String, String) From {{"cmi.learner_name", "Doe, Jo"}, {"cmi.mode", "normal"}, {"cmi.credit", "credit"}})
        Dim Popup As New SHDocVw.InternetExplorer, Course As New SHDocVw.InternetExplorer
        Try
            Popup.Navigate(Url)
            Course.Navigate("http://127.0.0.1/lms/course.htm")
            Window(Course).API_1484_11 = Api
            Window(Popup).opener = Window(Course)
            Dim t = Assert.IsType(Of AssesssmentTrackingSCORM)(Play(Url, AssessmentTracking.eMode.Lesson).Tracking)
            Assert.Equal("Doe, Jo", t.InitialData.student_name)
            Assert.Equal("completed", Api.Stored("cmi.completion_status"))
            Assert.Equal("1.00", Api.Stored("cmi.progress_measure"))
            Assert.Matches("^PT(\d+M)?\d+S$", Api.Stored("cmi.session_time"))
            Assert.Equal(Lms.ScormSession.eState.Terminated, Api.State)
        Finally
            Popup.Quit()
            Course.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub Job4_OtherUrlRunsUntrackedAndUnreachableLmsGivesNoTracking()
        Dim m = Play("http://127.0.0.1/course/content.tlc", AssessmentTracking.eMode.Percentage)
        Assert.Equal(GetType(AssesssmentTrackingManager), m.Tracking.GetType())
        Assert.Equal(80.0, m.Tracking.Score)
        Dim t = AssesssmentTrackingManager.GetCompatibleType("http://127.0.0.1/c.html?aicc_sid=1&aicc_url=http://127.0.0.1:" & FreePort() & "/aicc/")
        Assert.Equal(GetType(AssesssmentTrackingManager), t.GetType())
    End Sub
End Class
