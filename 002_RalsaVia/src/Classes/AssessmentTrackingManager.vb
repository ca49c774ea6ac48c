Imports RalsaVia.Classes.AssessmentManager

Namespace Classes
    Public Class AssessmentTrackingManager
        Private _URLSensitive As String = ""
        Public ReadOnly Property URLSensitive As String
            Get
                Return _URLSensitive
            End Get
        End Property
        Private _URL As String = ""
        Public Property URL As String
            Get
                Return _URL
            End Get
            Set(ByVal value As String)
                _URL = value
            End Set
        End Property
        Private _Live As Boolean = False
        Public Property Live As Boolean
            Get
                Return _Live
            End Get
            Set(ByVal value As Boolean)
                _Live = value
            End Set
        End Property
        Private _Mode As AssessmentTracking.eMode = AssessmentTracking.eMode.Percentage
        Public Property Mode As AssessmentTracking.eMode
            Get
                Return _Mode
            End Get
            Set(ByVal value As AssessmentTracking.eMode)
                _Mode = value
            End Set
        End Property
        Private _Score As Double = 0
        Public Property Score As Double
            Get
                Return _Score
            End Get
            Set(ByVal value As Double)
                _Score = value
            End Set
        End Property
        Private _Pass As Double = 75
        Public Property Pass As Double
            Get
                Return _Pass
            End Get
            Set(ByVal value As Double)
                _Pass = value
            End Set
        End Property
        Private _Progress As Double = 0
        Public Property Progress As Double
            Get
                Return _Progress
            End Get
            Set(ByVal value As Double)
                _Progress = value
            End Set
        End Property
        Private _SessionTime As New Stopwatch
        Public ReadOnly Property SessionTime As Stopwatch
            Get
                Return _SessionTime
            End Get
        End Property
        Private _Log As New Log
        Public ReadOnly Property Log As Log
            Get
                Return _Log
            End Get
        End Property

        Public Sub New(ByVal url As String)
            _URLSensitive = url
            _URL = url.ToLower
            SessionTime.Start()
        End Sub
        Public Shared Function GetCompatibleType(ByVal url As String) As AssessmentTrackingManager
            If url = Nothing Then url = ""
            If url.ToLower.Contains("aicc_url=") AndAlso url.ToLower.Contains("aicc_sid=") Then
                Try
                    Return New AssessmentTrackingAICC(url)
                Catch ex As Exception
                    Return New AssessmentTrackingManager(url)
                End Try
            End If
            Try
                If AssessmentTrackingSCORM.Test(url) Then
                    Return New AssessmentTrackingSCORM(url)
                End If
            Catch ex As Exception
                Return New AssessmentTrackingManager(url)
            End Try
            Return New AssessmentTrackingManager(url)
        End Function
        Public Overridable Sub Finish(ByVal Manager As AssessmentManager)
            SessionTime.Stop()
            If Manager IsNot Nothing Then
                Log.Add("Finish")
                Dim Position As Integer = Manager.CurrentStep
                Dim TotalSteps = Manager.Assessment.Steps.Count
                If Position > TotalSteps Then Position = TotalSteps
                Log.Add("Step: " & Position.ToString & "/" & TotalSteps.ToString)
                If Manager.CurrentInstructions IsNot Nothing Then
                    Try
                        Position = Manager.Assessment.Instructions.IndexOf(Manager.CurrentInstructions(Manager.CurrentInstruction)) + 1
                        TotalSteps = Manager.Assessment.Instructions.Count
                        Log.Add("Instruction: " & Position.ToString & "/" & TotalSteps.ToString)
                    Catch
                    End Try
                End If
                Progress = Position / TotalSteps * 100
                Mode = Manager.Assessment.Tracking.TrackingMode
                Log.Add("Mode=" & AssessmentTracking.eMode.GetName(GetType(AssessmentTracking.eMode), Mode).ToString)
                If Mode = AssessmentTracking.eMode.Percentage Then
                    AutoScore(Manager.History, Manager.Assessment, Log)
                    Log.Add(Manager.History.Score.ToString & "/" & Manager.History.MaximumScore.ToString)
                    Score = Manager.History.Score / Manager.History.MaximumScore * 100
                End If
            End If
        End Sub

    End Class


    Public Class AssessmentTrackingAICC
        Inherits AssessmentTrackingManager
        Private _aicc_url As String = ""

        Public Property aicc_url As String
            Get
                Return _aicc_url
            End Get
            Set(ByVal value As String)
                _aicc_url = value
            End Set
        End Property
        Private _aicc_sid As String = ""

        Public Property aicc_sid As String
            Get
                Return _aicc_sid
            End Get
            Set(ByVal value As String)
                _aicc_sid = value
            End Set
        End Property

        Private _Parameters As String = ""
        Public Property Parameters As String
            Get
                Return _Parameters
            End Get
            Set(ByVal value As String)
                _Parameters = value
            End Set
        End Property
        Private _InitialData As Data = Nothing
        Public Property InitialData As Data
            Get
                Return _InitialData
            End Get
            Set(ByVal value As Data)
                _InitialData = value
            End Set
        End Property
        Public Sub New(ByVal url As String)
            MyBase.New(url)
            Log.Add("AICC Tracking Manager Started")
            Log.Add("url=" & url)
            If URL.Contains("aicc_url=") Then aicc_url = System.Web.HttpUtility.UrlDecode(URLSensitive.Substring(URL.IndexOf("aicc_url=") + "aicc_url=".Length).Split("&".ToCharArray)(0))
            If URL.Contains("aicc_sid=") Then aicc_sid = System.Web.HttpUtility.UrlDecode(URLSensitive.Substring(URL.IndexOf("aicc_sid=") + "aicc_url=".Length).Split("&".ToCharArray)(0))
            Log.Add("aicc_url=" & aicc_url)
            Log.Add("aicc_sid=" & aicc_sid)
            InitialData = New Data(GetParam)
            Live = InitialData.lesson_mode = "" OrElse InitialData.lesson_mode.ToLower.StartsWith("n") OrElse InitialData.credit.ToLower.StartsWith("c")
            If InitialData.score > 0 Then
                Pass = CDbl(InitialData.score)
            End If
            Log.Add("Live=" & Live.ToString)
            Log.Add("Initial Data:" & vbCrLf & vbCrLf & InitialData.ToString)
        End Sub
        Private Function [Get](ByVal c As String) As String
            Return [Post]("command=" & c & "&version=4.0&session_id=" & aicc_sid & Parameters)
        End Function
        Private Function Put(ByVal c As String, ByVal d As String) As String
            Return [Post]("command=" & c & "&version=4.0&session_id=" & aicc_sid & Parameters & "&aicc_data=" & System.Web.HttpUtility.UrlEncode(d))
        End Function
        Private Function [Post](ByVal c As String)
            Dim req As Net.HttpWebRequest = Net.WebRequest.Create(aicc_url)
            req.Proxy = Net.WebRequest.GetSystemWebProxy
            req.Proxy.Credentials = Net.CredentialCache.DefaultCredentials
            req.Credentials = Net.CredentialCache.DefaultCredentials
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytedata = System.Text.Encoding.UTF8.GetBytes(c)
            req.ContentLength = bytedata.Length

            Dim postreqstream As IO.Stream = req.GetRequestStream()
            postreqstream.Write(bytedata, 0, bytedata.Length)
            postreqstream.Close()

            Dim res As String = ""
            Dim webresp As Net.HttpWebResponse = Nothing
            Try
                webresp = req.GetResponse()
                Dim reader = New IO.StreamReader(webresp.GetResponseStream)
                res = reader.ReadToEnd
                webresp.Close()
            Catch
                Dim web = New WebBrowser
                web.Navigate(New Uri("about:blank"))
                Dim query As String = "<html><head/><body><form method=""post"" action=""" & aicc_url & """>"
                Dim nvc = System.Web.HttpUtility.ParseQueryString("?" & c)
                For Each k In nvc.AllKeys
                    query &= "<input type=""hidden"" name=""" & k & """ value=""" & nvc(k) & """ />"
                Next
                query &= "</form></body></html>"
                web.Document.Write(query)
                web.Document.Forms(0).InvokeMember("submit")
                Do While web.Document.Url.ToString = "about:blank"
                    Application.DoEvents()
                Loop
                res = web.DocumentText
            End Try
            webresp = Nothing : req = Nothing
            Return res
        End Function
        Private Function GetParam() As String
            Return [Get]("getparam").Trim
        End Function
        Private Function PutParam(ByVal d As String) As String
            Return Put("putparam", d)
        End Function
        Private Function PutComments(ByVal d As String) As String
            Return Put("putcomments", System.Web.HttpUtility.UrlEncode(d))
        End Function
        Private Function ExitAU() As String
            Return [Get]("exitau")
        End Function
        Public Overrides Sub Finish(ByVal Manager As AssessmentManager)
            MyBase.Finish(Manager)
            Dim UpdateData As New AssessmentTrackingAICC.Data
            UpdateData.SetTime(SessionTime.Elapsed)
            If Mode = AssessmentTracking.eMode.Progress Then
                UpdateData.score = Progress.ToString & ",100,0"
                If Progress = 100 Then
                    UpdateData.lesson_status = "Complete"
                Else
                    UpdateData.lesson_status = "Incomplete"
                End If
            ElseIf Mode = AssessmentTracking.eMode.Percentage Then
                UpdateData.score = Score.ToString & ",100,0"
                UpdateData.SetScoringInfo(Manager)
                If Score >= Pass Then
                    UpdateData.lesson_status = "Passed"
                Else
                    UpdateData.lesson_status = "Failed"
                End If
            End If
            Log.Add("PutParam:" & vbCrLf & vbCrLf & UpdateData.ToString(Mode))
            Dim response As String = PutParam(UpdateData.ToString(Mode))
            Log.Add("Returned:" & vbCrLf & vbCrLf & response.Trim & vbCrLf)
            If response = "" Then
                Log.Add("ReAttempting PutParam")
                response = PutParam(UpdateData.ToString(Mode))
                Log.Add("Returned:" & vbCrLf & vbCrLf & response.Trim & vbCrLf)
            End If
            Log.Add("ExitAU")
            response = ExitAU()
            Log.Add("Returned:" & vbCrLf & vbCrLf & response.Trim & vbCrLf)
        End Sub
        Public Class Data
            Inherits AssessmentManager.Data
            Public Sub New()

            End Sub
            Public Sub New(ByVal d As String)
                For Each row As String In d.Split(vbCrLf.ToCharArray)
                    If row.Contains("=") Then
                        Try
                            Dim fn As String = "_" & row.Split("=")(0).ToLower.Replace(vbLf, "")
                            Dim f As System.Reflection.FieldInfo = Me.GetType.GetField(fn, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetField Or System.Reflection.BindingFlags.Instance)
                            If f IsNot Nothing Then
                                f.SetValue(Me, row.Split("=")(1))
                            ElseIf fn = "_mastery_score" Then
                                score = CInt(row.Split("=")(1))
                            End If
                        Catch
                        End Try
                    End If
                Next
            End Sub
            Public Overloads Function ToString(ByVal Mode As AssessmentTracking.eMode) As String
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("[CORE]")
                If Mode = AssessmentTracking.eMode.Progress Then
                    sb.AppendLine("lesson_location=" & lesson_location)
                    sb.AppendLine("lesson_status=" & lesson_status)
                    sb.AppendLine("score=" & score)
                ElseIf Mode = AssessmentTracking.eMode.Percentage Then
                    sb.AppendLine("lesson_location=" & lesson_location)
                    sb.AppendLine("lesson_status=" & lesson_status)
                    sb.AppendLine("score=" & score)
                End If
                sb.AppendLine("time=" & time)
                sb.AppendLine("[CORE_LESSON]")
                If Mode = AssessmentTracking.eMode.Percentage Then
                    sb.AppendLine("scoreinfo=" & scoreinfo)
                End If
                Return sb.ToString
            End Function
            Public Overrides Function ToString() As String
                Dim sb As New System.Text.StringBuilder
                For Each p As System.Reflection.PropertyInfo In Me.GetType.GetProperties
                    Try
                        Dim v = p.GetValue(Me, Nothing)
                        If v Is Nothing Then v = "Nothing"
                        sb.AppendLine(p.Name & "=" & v.ToString)
                    Catch
                        'unable to get values of some properties
                    End Try
                Next
                Return sb.ToString
            End Function
        End Class
    End Class
End Namespace
