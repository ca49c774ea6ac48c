' Stand-in for an LMS's AICC HACP service (the aicc_url an LMS hands the content at launch), on
' 127.0.0.1 only. Each session holds the learner's data it was given; a POST to any path with
'   command=GetParam&session_id=S            answers error=0 and aicc_data= the learner's data
'   command=PutParam&session_id=S&aicc_data=D  stores D (Puts) and answers error=0
'   command=ExitAU&session_id=S              ends the session and answers error=0
' An unknown or ended session answers error=3, an unknown command error=1 (HACP's codes). Each
' command is printed with its answer, and a PutParam with the data it stored. Paths under /scorm/
' are the learner's browser with the LMS's SCORM API (see Scorm.vb).
Imports System.Threading
Imports System.Web

Public Class Server
    Public Class Session
        Public ReadOnly Learner As String
        ''' <summary>The aicc_data of each PutParam, in order.</summary>
        Public ReadOnly Puts As New List(Of String)
        Public Ended As Boolean = False
        Public Sub New(ByVal Learner As String)
            Me.Learner = Learner
        End Sub
    End Class

    Private _Listener As New HttpListener
    Public ReadOnly Sessions As New Dictionary(Of String, Session)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly ScormSessions As New List(Of ScormSession)
    ''' <summary>The server's address; the AICC service is under it, at Url.</summary>
    Public ReadOnly Root, Url As String

    Public Sub New(ByVal Port As Integer)
        Root = "http://127.0.0.1:" & Port & "/"
        Url = Root & "aicc/"
        _Listener.Prefixes.Add(Root)
    End Sub

    ''' <summary>
    ''' Opens the learner's browser for a SCORM session (Version "1.2" or "2004") whose content's
    ''' launch page is LaunchUrl, with the learner's cmi data, and returns the session.
    ''' </summary>
    Public Function AddScormSession(ByVal Version As String, ByVal LaunchUrl As String, ByVal Learner As IDictionary(Of String, String)) As ScormSession
        SyncLock ScormSessions
            Dim s As New ScormSession(Guid.NewGuid.ToString("N"), Version, LaunchUrl, Learner, &H10010 + 4 * ScormSessions.Count)
            ScormSessions.Add(s)
            Return s
        End SyncLock
    End Function

    ''' <summary>Makes a session for the learner's data (AICC text) and returns its id.</summary>
    Public Function AddSession(ByVal Learner As String) As String
        Dim sid As String = Guid.NewGuid.ToString("N")
        SyncLock Sessions
            Sessions.Add(sid, New Session(Learner))
        End SyncLock
        Return sid
    End Function

    Public Sub Start()
        _Listener.Start()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        _Listener.Close()
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Dim c As HttpListenerContext
            Try
                c = _Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim form = HttpUtility.ParseQueryString(New StreamReader(c.Request.InputStream).ReadToEnd)
            Dim reply As String
            If c.Request.Url.AbsolutePath.StartsWith("/scorm/") Then
                reply = ScormAnswer(c.Request.Url.AbsolutePath, form)
            Else
                reply = Answer(form)
                Console.WriteLine(form("command") & " " & form("session_id") & ": " & reply.Split(ChrW(13))(0))
                If reply.StartsWith("error=0") AndAlso If(form("command"), "").ToLower = "putparam" Then Console.WriteLine(form("aicc_data"))
            End If
            Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(reply)
            Try
                c.Response.ContentType = "text/plain"
                c.Response.ContentLength64 = b.Length
                c.Response.OutputStream.Write(b, 0, b.Length)
                c.Response.Close()
            Catch ex As Exception
            End Try
        End While
    End Sub

    Private Function Answer(ByVal form As Specialized.NameValueCollection) As String
        Dim s As Session = Nothing
        SyncLock Sessions
            Dim sid As String = If(form("session_id"), "")
            If Not Sessions.TryGetValue(sid, s) OrElse s.Ended Then Return "error=3" & vbCrLf & "error_text=Invalid Session ID" & vbCrLf
            Select Case If(form("command"), "").ToLower
                Case "getparam"
                    Return "error=0" & vbCrLf & "error_text=Successful" & vbCrLf & "aicc_data=" & vbCrLf & s.Learner
                Case "putparam"
                    s.Puts.Add(If(form("aicc_data"), ""))
                Case "exitau"
                    s.Ended = True
                Case Else
                    Return "error=1" & vbCrLf & "error_text=Invalid Command" & vbCrLf
            End Select
        End SyncLock
        Return "error=0" & vbCrLf & "error_text=Successful" & vbCrLf
    End Function

    Private Function ScormAnswer(ByVal Path As String, ByVal form As Specialized.NameValueCollection) As String
        Dim Answer As String = ""
        SyncLock ScormSessions
            For Each s As ScormSession In ScormSessions
                If Path = "/scorm/windows" AndAlso s.State <> ScormSession.eState.Terminated Then Answer &= s.Windows(Root & "scorm/lms/" & s.Id)
                If Path = "/scorm/api" AndAlso s.Id = form("session_id") Then Return s.Call(form("command"), If(form("name"), ""), If(form("value"), ""))
            Next
        End SyncLock
        Return Answer
    End Function
End Class
