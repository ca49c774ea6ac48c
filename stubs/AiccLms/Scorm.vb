' Stand-in for an LMS's SCORM side as the learner's browser shows it. Each session is the LMS
' page with its SCORM API object (script global "API" for SCORM 1.2, "API_1484_11" for SCORM 2004)
' and the content's launch page: a frame of the LMS page (1.2) or a pop-up window the LMS page
' opened (2004). The session keeps the cmi data model: the learner's data it was given, the values
' the content sets, and what a commit or the end of the session stores (printed as it is stored).
' Served by Server.vb on 127.0.0.1; stubs/SHDocVw shows these windows to the player and forwards
' the API's calls here:
'   GET  /scorm/windows                      the browser windows of the sessions not ended, one a
'                                            line: id, url, parent frame's id, opener's id, API
'                                            object's name, session (tab-separated, "" for none)
'   POST /scorm/api  session_id=S&command=C&name=N&value=V
'                                            the API call C (LMSInitialize, LMSGetValue,
'                                            LMSSetValue, LMSCommit, LMSFinish; for 2004
'                                            Initialize, GetValue, SetValue, Commit, Terminate),
'                                            answering what it returns
Public Class ScormSession
    Public Enum eState
        NotInitialized
        Running
        Terminated
    End Enum

    Private Shared ReadOnly Calls12 As String() = {"LMSInitialize", "LMSGetValue", "LMSSetValue", "LMSCommit", "LMSFinish"}
    Private Shared ReadOnly Calls2004 As String() = {"Initialize", "GetValue", "SetValue", "Commit", "Terminate"}

    Public ReadOnly Id As String
    ''' <summary>"1.2" or "2004".</summary>
    Public ReadOnly Version As String
    Public ReadOnly LaunchUrl As String
    ''' <summary>The ids of the LMS page's window and of the launch page's.</summary>
    Public ReadOnly LmsWindow, LaunchWindow As Integer
    ''' <summary>The cmi data model as the content sees it: the learner's data, then what it sets.</summary>
    Public ReadOnly Values As Dictionary(Of String, String)
    ''' <summary>What the LMS has stored: the learner's data, then the values at each commit or end.</summary>
    Public ReadOnly Stored As Dictionary(Of String, String)
    Public State As eState = eState.NotInitialized

    Public Sub New(ByVal Id As String, ByVal Version As String, ByVal LaunchUrl As String, ByVal Learner As IDictionary(Of String, String), ByVal Window As Integer)
        Me.Id = Id
        Me.Version = Version
        Me.LaunchUrl = LaunchUrl
        Values = New Dictionary(Of String, String)(Learner)
        Stored = New Dictionary(Of String, String)(Learner)
        LmsWindow = Window
        LaunchWindow = Window + 2
    End Sub

    ''' <summary>Reads the learner's data: one cmi element a line, as name=value.</summary>
    Public Shared Function ReadLearner(ByVal File As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each l As String In IO.File.ReadAllLines(File)
            If l.IndexOf("=") > 0 Then d(l.Substring(0, l.IndexOf("=")).Trim) = l.Substring(l.IndexOf("=") + 1)
        Next
        Return d
    End Function

    ''' <summary>The session's browser windows, as GET /scorm/windows lists them.</summary>
    Public Function Windows(ByVal LmsUrl As String) As String
        Dim Lms As String = LmsWindow & vbTab & LmsUrl & vbTab & vbTab & vbTab & If(Version = "1.2", "API", "API_1484_11") & vbTab & Id & vbLf
        If Version = "1.2" Then Return Lms & LaunchWindow & vbTab & LaunchUrl & vbTab & LmsWindow & vbTab & vbTab & vbTab & vbLf
        Return LaunchWindow & vbTab & LaunchUrl & vbTab & vbTab & LmsWindow & vbTab & vbTab & vbLf & Lms
    End Function

    ''' <summary>Runs the API call Command of this session's version; a name of the other version answers "false".</summary>
    Public Function [Call](ByVal Command As String, ByVal Name As String, ByVal Value As String) As String
        Dim i As Integer = Array.IndexOf(If(Version = "1.2", Calls12, Calls2004), Command)
        SyncLock Values
            Select Case i
                Case 0
                    If State <> eState.NotInitialized Then Return "false"
                    State = eState.Running
                Case 1
                    Return If(State = eState.Running AndAlso Values.ContainsKey(Name), Values(Name), "")
                Case 2
                    If State <> eState.Running Then Return "false"
                    Values(Name) = Value
                Case 3, 4
                    If State <> eState.Running Then Return "false"
                    For Each kv In Values
                        If Not Stored.ContainsKey(kv.Key) OrElse Stored(kv.Key) <> kv.Value Then Console.WriteLine(Command & " " & Id & ": " & kv.Key & "=" & kv.Value)
                        Stored(kv.Key) = kv.Value
                    Next
                    If i = 4 Then
                        State = eState.Terminated
                        Console.WriteLine(Command & " " & Id & ": session ended")
                    End If
                Case Else
                    Return "false"
            End Select
        End SyncLock
        Return "true"
    End Function
End Class
