' Links an assessment run to a learning management system's runtime API that is exposed by an open
' browser page, and reports results back through that API. The constructor looks for the API,
' trying the IE path, then FF, then CH. It keeps what it finds in shared fields that later
' instances reuse: the API handle, the browser tag, the window, the window handle and the
' data-model version. It then initializes the session and reads learner data into InitialData.
' Each GetValue, SetValue, Commit and Finish call builds a script call string and sends it through
' a browser-specific helper, which returns the reply as a string. Finish(Manager) writes time,
' status and score, commits, clears exit, terminates and then closes the page.
Imports System.Runtime.InteropServices

Namespace Classes
    Public Class AssessmentTrackingSCORM
        Inherits AssessmentTrackingManager

        Private _Parameters As String = ""
        ''' <summary>
        ''' Filled only by the constructor, and only when an API was found; otherwise InitialData
        ''' returns Nothing.
        ''' </summary>
        Private _InitialData As Data = Nothing

        Private Declare Function ShowWindow Lib "user32.dll" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
        ''' <summary>
        ''' Win32 show command that minimizes a window even when the thread that owns it is not
        ''' responding.
        ''' </summary>
        Private Const SW_FORCEMINIMIZE As Integer = 11

        ''' <summary>
        ''' Shared by every instance. It holds whatever the successful probe returned: Monitor's
        ''' script-target objects on the script paths, or the page's API object itself on the MSHTML
        ''' path. Each Get and Execute helper passes it back unchanged.
        ''' </summary>
        Private Shared _SCORM_API As Object = Nothing
        ''' <summary>
        ''' Written ByRef by the probes, or set from the browser window's HWND on the MSHTML path;
        ''' only MinimizeWindow reads it.
        ''' </summary>
        Private Shared _SCORM_API_HWND As Integer = 0
        ''' <summary>
        ''' Holds the accessible object that script replies are read from. On the MSHTML path it
        ''' holds the IHTMLWindow2 where the API search started, and IECloseMSHTML closes that
        ''' window.
        ''' </summary>
        <MarshalAs(UnmanagedType.IDispatch)> Private Shared _SCORM_API_WINDOW As Object = Nothing
        ''' <summary>
        ''' Lowercased URL of the last probe; the constructor compares against it to decide whether
        ''' to search again.
        ''' </summary>
        Private Shared _SCORM_API_URL As String = Nothing
        ''' <summary>
        ''' "IE", "FF" or "CH"; every dispatch chain does nothing when the tag matches none of them,
        ''' for example when it is still Nothing.
        ''' </summary>
        Private Shared _SCORM_API_BROWSER As String = Nothing
        ''' <summary>
        ''' True only when the IE fallback found the API by walking COM windows directly. This
        ''' switches IEGet and IEExecute from script injection to reflection calls.
        ''' </summary>
        Private Shared _SCORM_API_MSHTML As Boolean = False
        ''' <summary>
        ''' 0 selects the LMS-prefixed calls and cmi.core names; 1 (API_1484_11 found) selects the
        ''' unprefixed calls and the flat cmi names.
        ''' </summary>
        Private Shared _SCORM_API_Version As Integer = 0
        Public Sub New(ByVal url As String)
            MyBase.New(url)
            Me.Log.Add("SCORM Tracking Manager Started")
            Me.Log.Add("url=" + url)
            ' Searches again when nothing is cached or the URL differs, ignoring case. A second
            ' instance for the same URL reuses the shared handle, and so do the browser tag and
            ' version that Test may already have set.
            If _SCORM_API Is Nothing OrElse _SCORM_API_URL <> url.ToLower() Then
                _SCORM_API = GetAPI()
                _SCORM_API_URL = url.ToLower()
            End If
            If Not _SCORM_API Is Nothing Then
                If _SCORM_API_BROWSER = "FF" Then
                    ' Writes the page's status elements "c" and "c2" while initialization is under
                    ' way.
                    FirefoxExecute("document.getElementById(""c"").innerHTML=""Initalizing.."";document.getElementById(""c2"").innerHTML = ""Initializing content, this window will close automatically.."";")
                ElseIf _SCORM_API_BROWSER = "CH" Then
                    ChromeExecute("document.getElementById(""c"").innerHTML=""Initalizing.."";document.getElementById(""c2"").innerHTML = ""Initializing content, this window will close automatically.."";")
                ElseIf _SCORM_API_BROWSER = "IE" Then
                    IEExecute("document.getElementById(""c"").innerHTML=""Your Live Content is Running!"";document.getElementById(""c2"").innerHTML = ""Please leave this window open throughout the duration of the content. It will close automatically once the content is completed."";")
                End If
                Me.Log.Add("API Found")
                ' Initialize must come before the GetValue reads below, because the API is only
                ' queried after the session has been opened.
                Initialize()
                MinimizeWindow()
                _InitialData = New Data
                ' Version 0 reads the cmi.core and cmi.student_data names; mastery_score is used
                ' as the pass threshold as it stands.
                If _SCORM_API_Version = 0 Then
                    Me.InitialData.student_id = GetValue("cmi.core.student_id")
                    Me.InitialData.student_name = GetValue("cmi.core.student_name")
                    Me.InitialData.lesson_mode = GetValue("cmi.core.lesson_mode")
                    Me.InitialData.credit = GetValue("cmi.core.credit")
                    Me.InitialData.time = GetValue("cmi.core.total_time")
                    Me.InitialData.max_time_allowed = GetValue("cmi.student_data.max_time_allowed")
                    Me.InitialData.time_limit_action = GetValue("cmi.student_data.time_limit_action")
                    Me.InitialData.lesson_location = GetValue("cmi.core.lesson_location")
                    Me.InitialData.score = GetValue("cmi.student_data.mastery_score")
                Else
                    Me.InitialData.student_id = GetValue("cmi.learner_id")
                    Me.InitialData.student_name = GetValue("cmi.learner_name")
                    Me.InitialData.lesson_mode = GetValue("cmi.mode")
                    Me.InitialData.credit = GetValue("cmi.credit")
                    Me.InitialData.time = GetValue("cmi.total_time")
                    Me.InitialData.time_limit_action = GetValue("cmi.time_limit_action")
                    If Me.Mode = AssessmentTracking.eMode.Quiz Then
                        Me.InitialData.max_time_allowed = GetValue("cmi.max_time_allowed")
                        Dim scor As Double = 0
                        ' The scaled passing score is a fraction, so "0.8" parses to 0.8 and is
                        ' stored as "80". A failed parse leaves score untouched.
                        If Double.TryParse(GetValue("cmi.scaled_passing_score"), scor) Then
                            InitialData.score = CStr(scor * 100)
                        End If
                    End If
                End If
                ' An empty or zero score leaves Pass at the value the base class gave it.
                If Me.InitialData.score <> "" AndAlso CDbl(Me.InitialData.score) > 0 Then
                    Me.Pass = CDbl(Me.InitialData.score)
                End If
                ' Live is False only when lesson_mode is non-empty, does not start with "n", and
                ' credit does not start with "c". Mode "browse" with credit "no-credit" gives
                ' False; mode "normal", mode "review" with credit "credit", or an empty mode all
                ' give True.
                Me.Live = Not (InitialData.lesson_mode <> "" AndAlso Not InitialData.lesson_mode.ToLower().StartsWith("n") AndAlso Not InitialData.credit.ToLower().StartsWith("c"))
                ' Replaces the initializing text with the running message once learner data has
                ' been read.
                If _SCORM_API_BROWSER = "FF" Then
                    FirefoxExecute("document.getElementById(""c"").innerHTML=""Your Live Content is Running!"";document.getElementById(""c2"").innerHTML = ""Please leave this window open throughout the duration of the content. It will close automatically once the content is completed."";")
                ElseIf _SCORM_API_BROWSER = "CH" Then
                    ChromeExecute("document.getElementById(""c"").innerHTML=""Your Live Content is Running!"";document.getElementById(""c2"").innerHTML = ""Please leave this window open throughout the duration of the content. It will close automatically once the content is completed."";")
                ElseIf _SCORM_API_BROWSER = "IE" Then
                    IEExecute("document.getElementById(""c"").innerHTML=""Your Live Content is Running!"";document.getElementById(""c2"").innerHTML = ""Please leave this window open throughout the duration of the content. It will close automatically once the content is completed."";")
                End If
            Else
                Me.Log.Add("API not found")
            End If
            Me.Log.Add("Live=" + Me.Live.ToString())
        End Sub

        ''' <summary>
        ''' Read-only views of the shared probe results, used by Test callers and by the nested Data
        ''' class.
        ''' </summary>
        Public Shared ReadOnly Property SCORM_API() As Object
            Get
                Return _SCORM_API
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_HWND() As Integer
            Get
                Return _SCORM_API_HWND
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_WINDOW() As Object
            Get
                Return _SCORM_API_WINDOW
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_URL() As String
            Get
                Return _SCORM_API_URL
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_BROWSER() As String
            Get
                Return _SCORM_API_BROWSER
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_MSHTML() As Boolean
            Get
                Return _SCORM_API_MSHTML
            End Get
        End Property
        Public Shared ReadOnly Property SCORM_API_Version() As Integer
            Get
                Return _SCORM_API_Version
            End Get
        End Property
        Public Property Parameters() As String
            Get
                Return _Parameters
            End Get
            Set(ByVal value As String)
                _Parameters = value
            End Set
        End Property
        Public Property InitialData() As Data
            Get
                Return _InitialData
            End Get
            Set(ByVal value As Data)
                _InitialData = value
            End Set
        End Property
        ''' <summary>
        ''' Runs the same probe order as GetAPI without an instance, overwriting the shared fields.
        ''' Each failed probe still writes its ByRef outputs, so after a total failure the window
        ''' and handle reflect the CH attempt.
        ''' </summary>
        Public Shared Function Test(ByVal URL As String) As Boolean
            _SCORM_API = IEGetAPI(URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
            If Not _SCORM_API Is Nothing Then
                If Not SCORM_API_WINDOW Is Nothing Then
                    ' Keeps the window reference reachable up to this point.
                    GC.KeepAlive(SCORM_API_WINDOW)
                End If
                _SCORM_API_BROWSER = "IE"
            Else
                ' FF is tried only after IE returns Nothing, and CH only after FF does.
                _SCORM_API = FirefoxGetAPI(URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
                If Not _SCORM_API Is Nothing Then
                    _SCORM_API_BROWSER = "FF"
                Else
                    _SCORM_API = ChromeGetAPI(URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
                    If Not _SCORM_API Is Nothing Then
                        _SCORM_API_BROWSER = "CH"
                    End If
                End If
            End If
            ' The URL is recorded even when nothing was found; the constructor still searches
            ' again because the API is Nothing.
            _SCORM_API_URL = URL.ToLower()
            Return Not SCORM_API Is Nothing
        End Function
        ''' <summary>
        ''' Finds the page's accessible object and window handle, then its script targets. When both
        ''' exist, it injects the API-search script and copies the detected v into the page's "cmd"
        ''' element, then reads that value back to learn the version. s is returned whether or not
        ''' the version was read.
        ''' </summary>
        Private Shared Function FirefoxGetAPI(ByVal URL As String, Optional ByRef v As Integer = 0, Optional ByRef pac As Object = Nothing, Optional ByRef hwnd As Integer = 0) As Object
            pac = Monitor.GetFirefoxObject(URL, hwnd)
            Dim s As Object() = Monitor.GetFirefoxSCORMObjects(pac)
            If Not pac Is Nothing AndAlso Not s Is Nothing Then
                Monitor.ExecFirefoxSCORM(s, GetJavascriptAPI() + "document.getElementById(""cmd"").value=v;")
                Dim v_s As String = Monitor.GetIAccChildValueFromName(pac, "RalsaVia_Live_Content_Command")
                ' An empty reply leaves v unchanged; a reply such as "1" sets v to 1, and a
                ' non-numeric reply is dropped by the empty Catch.
                If v_s <> "" Then
                    Try
                        v = CInt(v_s)
                    Catch
                    End Try
                End If
            End If
            Return s
        End Function
        ''' <summary>
        ''' Same sequence as FirefoxGetAPI, through the Chrome helpers of Monitor.
        ''' </summary>
        Private Shared Function ChromeGetAPI(ByVal URL As String, Optional ByRef v As Integer = 0, Optional ByRef pac As Object = Nothing, Optional ByRef hwnd As Integer = 0) As Object
            pac = Monitor.GetChromeObject(URL, hwnd)
            Dim s As Object() = Monitor.GetChromeSCORMObjects(pac)
            If Not pac Is Nothing AndAlso Not s Is Nothing Then
                Monitor.ExecChromeSCORM(s, GetJavascriptAPI() + "document.getElementById(""cmd"").value=v;")
                Dim v_s As String = Monitor.GetIAccChildValueFromName(pac, "RalsaVia_Live_Content_Command")
                If v_s <> "" Then
                    Try
                        v = CInt(v_s)
                    Catch
                    End Try
                End If
            End If
            Return s
        End Function
        ''' <summary>
        ''' Tries the script-injection route first, in the same way as the FF and CH probes. Only
        ''' when that yields no targets does it fall back to the direct MSHTML walk, whose result
        ''' decides the MSHTML flag.
        ''' </summary>
        Private Shared Function IEGetAPI(ByVal URL As String, Optional ByRef v As Integer = 0, Optional ByRef p As Object = Nothing, Optional ByRef h As Integer = -1) As Object
            Dim s As Object = Nothing
            p = Monitor.GetIEObject(URL, h)
            s = Monitor.GetIESCORMObjects(p)
            If Not p Is Nothing AndAlso Not s Is Nothing Then
                Monitor.ExecIESCORM(s, GetJavascriptAPI() + "document.getElementById(""cmd"").value=v;")
                Dim v_s As String = Monitor.GetIAccChildValueFromName(p, "RalsaVia_Live_Content_Command")
                If v_s <> "" Then
                    Try
                        v = CInt(v_s)
                    Catch
                    End Try
                End If
            End If
            Try
                If s Is Nothing Then
                    s = IEGetAPIMSHTML(URL, v, p, h)
                    _SCORM_API_MSHTML = Not (s Is Nothing)
                End If
            Catch
            End Try
            Return s
        End Function
        ''' <summary>
        ''' Scans the open shell windows for an IE document whose URL matches, looking at the top
        ''' document or one of its frames. From that window it climbs parents, and then openers,
        ''' looking first for "API" and then for "API_1484_11". The first one found decides v. On
        ''' success, h becomes the browser's HWND and p the starting window.
        ''' </summary>
        Private Shared Function IEGetAPIMSHTML(ByVal URL As String, Optional ByRef v As Integer = 0, Optional ByRef p As Object = Nothing, Optional ByRef h As Integer = -1) As Object
            Dim s As Object = Nothing
            Try
                Dim shellWindows As New SHDocVw.ShellWindows()
                Dim sw As New Stopwatch()
                sw.Start()
                For Each ie As SHDocVw.InternetExplorer In shellWindows
                    Try
                        ' ShellWindows also lists file-browser windows, so only IE windows,
                        ' identified by their FullName, are examined.
                        If ie.FullName.ToLower().Contains("iexplore") OrElse ie.FullName.ToLower().Contains("internet explorer") Then
                            Dim document As mshtml.IHTMLDocument2 = CType(ie.Document, mshtml.IHTMLDocument2)
                            Dim docURL As String = document.url
                            If (Not docURL.ToLower().Replace("%20", "") = URL.ToLower().Replace("%20", "")) AndAlso (document.frames.length > 0) Then
                                ' When no frame matches, document ends up as the last frame's
                                ' document, and the search starts from there.
                                For i As Integer = 0 To document.frames.length - 1
                                    Dim win As mshtml.IHTMLWindow2 = CType(CType(ie.Document, mshtml.IHTMLDocument2).frames.item(i), mshtml.IHTMLWindow2)
                                    document = win.document
                                    docURL = document.url
                                    If docURL.ToLower().Replace("%20", "") = URL.ToLower().Replace("%20", "") Then Exit For
                                Next
                            End If
                            ' p receives the starting window; the caller stores it as the shared
                            ' window that IECloseMSHTML later closes.
                            Dim current As Object = document.parentWindow
                            p = current
                            ' Each step reads the member by late binding and ignores failures. A
                            ' window whose parent is itself is the top of its frame tree, so the
                            ' walk moves to its opener. A top window with no opener makes current
                            ' Nothing, which ends the loop.
                            While (current IsNot Nothing AndAlso s Is Nothing)
                                Try
                                    s = current.GetType().InvokeMember("API", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, current, Nothing)
                                Catch
                                End Try
                                Dim o As mshtml.IHTMLWindow2 = current
                                Dim p2 As Object = o.parent
                                If p2 Is current Then
                                    ' Reached top of frames of current window
                                    If o.opener Is p2 Then
                                        ' Reached top of frames of top window
                                        Exit While
                                    End If
                                    current = o.opener
                                Else
                                    current = p2
                                End If
                            End While
                            If Not s Is Nothing Then v = 0
                            ' API_1484_11 is searched only when no "API" was found, so a chain
                            ' exposing both ends up as version 0 here.
                            If s Is Nothing Then
                                current = document.parentWindow
                                While (current IsNot Nothing AndAlso s Is Nothing)
                                    Try
                                        s = current.GetType().InvokeMember("API_1484_11", Reflection.BindingFlags.GetField Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, current, Nothing)
                                    Catch
                                    End Try
                                    Dim o As mshtml.IHTMLWindow2 = current
                                    Dim p2 As Object = o.parent
                                    If p2 Is current Then
                                        ' Reached top of frames of current window
                                        If o.opener Is p2 Then
                                            ' Reached top of frames of top window
                                            Exit While
                                        End If
                                        current = o.opener
                                    Else
                                        current = p2
                                    End If
                                End While
                                If Not s Is Nothing Then v = 1
                            End If
                            ' The first browser window yielding an API ends the scan.
                            If Not s Is Nothing Then
                                h = ie.HWND
                                Exit For
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                sw.[Stop]()
            Catch
            End Try
            Return s
        End Function

        ''' <summary>
        ''' Same probe order as Test, using this instance's URL; the constructor stores the result
        ''' in the shared handle.
        ''' </summary>
        Private Function GetAPI() As Object
            Dim s As Object = IEGetAPI(Me.URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
            If Not s Is Nothing Then
                _SCORM_API_BROWSER = "IE"
            Else
                s = FirefoxGetAPI(Me.URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
                If Not s Is Nothing Then
                    _SCORM_API_BROWSER = "FF"
                Else
                    s = ChromeGetAPI(Me.URL, _SCORM_API_Version, _SCORM_API_WINDOW, _SCORM_API_HWND)
                    If Not s Is Nothing Then
                        _SCORM_API_BROWSER = "CH"
                    End If
                End If
            End If
            Return s
        End Function

        ''' <summary>
        ''' Only the IE path minimizes, using the window handle captured by the probe.
        ''' </summary>
        Private Sub MinimizeWindow()
            If _SCORM_API_BROWSER = "IE" Then
                ShowWindow(_SCORM_API_HWND, SW_FORCEMINIMIZE)
            End If
        End Sub

        ''' <summary>
        ''' Chooses the initialize call by version and browser. It returns the reply string, or ""
        ''' when no API is cached, the tag matches nothing, or the call throws.
        ''' </summary>
        Private Function Initialize() As String
            Dim s As String = ""
            Me.Log.Add("Initialize called")
            If Not _SCORM_API Is Nothing Then
                Try
                    If _SCORM_API_Version = 0 Then
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("LMSInitialize('')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("LMSInitialize('')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("LMSInitialize('')")
                        End If
                    Else
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("Initialize('')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("Initialize('')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("Initialize('')")
                        End If
                    End If
                Catch ex As Exception
                    Me.Log.Add("             Initialize ERROR: " + ex.ToString())
                End Try
            Else
                Me.Log.Add("Initialize - API not found")
            End If
            Me.Log.Add("Initialize returning """ + s + """")
            Return s
        End Function
        ''' <summary>
        ''' Backslashes are escaped before quotes, so the backslashes added in front of quotes are
        ''' not doubled again: O'Brien\x becomes O\'Brien\\x inside the single-quoted script
        ''' argument.
        ''' </summary>
        Private Function Commit(ByVal Value As String) As String
            Dim s As String = ""
            Me.Log.Add("Commit called with arguments: Value = """ + Value + """")
            If Not SCORM_API Is Nothing Then
                Try
                    If _SCORM_API_Version = 0 Then
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("LMSCommit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("LMSCommit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("LMSCommit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    Else
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("Commit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("Commit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("Commit('" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    End If
                Catch ex As Exception
                    Me.Log.Add("             Commit ERROR: " + ex.ToString())
                End Try
            Else
                Me.Log.Add("Commit - API not found")
            End If
            Me.Log.Add("Commit returning """ + s + """")
            Return s
        End Function
        ''' <summary>
        ''' Shows the processing text first, then sends the terminate call for the detected version;
        ''' the reply is returned as a string.
        ''' </summary>
        Private Overloads Function Finish() As String
            Dim s As String = ""
            Me.Log.Add("Finish called")
            If _SCORM_API_BROWSER = "FF" Then
                FirefoxExecute("document.getElementById(""c"").innerHTML=""Processing.."";document.getElementById(""c2"").innerHTML = ""Communicating with server, this window will close automatically.."";")
            ElseIf _SCORM_API_BROWSER = "CH" Then
                ChromeExecute("document.getElementById(""c"").innerHTML=""Processing.."";document.getElementById(""c2"").innerHTML = ""Communicating with server, Do not switch between windows while this window is visible.<br/><br/>This window will close automatically.. "";")
            ElseIf _SCORM_API_BROWSER = "IE" Then
                IEExecute("document.getElementById(""c"").innerHTML=""Processing.."";document.getElementById(""c2"").innerHTML = ""Communicating with server, Do not switch between windows while this window is visible.<br/><br/>This window will close automatically.. "";")
            End If
            If Not SCORM_API Is Nothing Then
                Try
                    If _SCORM_API_Version = 0 Then
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("LMSFinish('')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("LMSFinish('')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("LMSFinish('')")
                        End If
                    Else
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("Terminate('')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("Terminate('')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("Terminate('')")
                        End If
                    End If
                Catch ex As Exception
                    Me.Log.Add("             Finish ERROR: " + ex.ToString())
                End Try
            Else
                Me.Log.Add("Finish - API not found")
            End If
            Me.Log.Add("Finish returning """ + s + """")
            Return s
        End Function

        ''' <summary>
        ''' Escapes both name and value the same way as Commit, then sends the set call matching the
        ''' version and browser.
        ''' </summary>
        Private Function SetValue(ByVal Name As String, ByVal Value As String) As String
            Dim s As String = ""
            Me.Log.Add("SetValue called with arguments: Name = """ + Name + """ Value = """ + Value + """")
            If Not SCORM_API Is Nothing Then
                Try
                    If _SCORM_API_Version = 0 Then
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("LMSSetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("LMSSetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("LMSSetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    Else
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("SetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("SetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("SetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "','" + Value.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    End If
                Catch ex As Exception
                    Me.Log.Add("             SetValue ERROR: " + ex.ToString())
                End Try
            Else
                Me.Log.Add("SetValue - API not found")
            End If
            Me.Log.Add("SetValue returning """ + s + """")
            Return s
        End Function
        ''' <summary>
        ''' Script prefix that defines p, api and v in the page. It starts with window.API, then
        ''' climbs parents until the top. At each parent it reads API, and API_1484_11 overrides it
        ''' with v=1. If nothing is found, it climbs the opener chain the same way. Callers append a
        ''' statement that uses api or v.
        ''' </summary>
        Private Shared Function GetJavascriptAPI() As String
            Return "var p=window;var api=p.API;;var v=0;while(p&&!(p==p.parent)&&!api){p=p.parent;api=p.API;if(p.API_1484_11){api=p.API_1484_11;v=1}}if (!api){p=window;while(p&&!(p==p.opener)&&!api){p=p.opener;api=p.API;if(p.API_1484_11){api=p.API_1484_11;v=1}}};"
        End Function
        ''' <summary>
        ''' f is appended as it stands after "api.", so it must already be a complete call whose
        ''' arguments have been escaped, as the callers build them.
        ''' </summary>
        Private Function FirefoxGet(ByVal f As String) As String
            ' The call's result is written into the page's "cmd" element and read back through the
            ' accessible child named RalsaVia_Live_Content_Command. That is the only return
            ' channel on this path, so every reply arrives as a string.
            Monitor.ExecFirefoxSCORM(_SCORM_API, GetJavascriptAPI() + "document.getElementById(""cmd"").value=api." + f + ";")
            Return Monitor.GetIAccChildValueFromName(_SCORM_API_WINDOW, "RalsaVia_Live_Content_Command")
        End Function
        ''' <summary>
        ''' Runs raw script on the FF path; nothing is read back.
        ''' </summary>
        Private Sub FirefoxExecute(ByVal f As String)
            Monitor.ExecFirefoxSCORM(_SCORM_API, f)
        End Sub
        ''' <summary>
        ''' Same round trip as FirefoxGet, through the Chrome helpers.
        ''' </summary>
        Private Function ChromeGet(ByVal f As String) As String
            Monitor.ExecChromeSCORM(_SCORM_API, GetJavascriptAPI() + "document.getElementById(""cmd"").value=api." + f + ";")
            Return Monitor.GetIAccChildValueFromName(_SCORM_API_WINDOW, "RalsaVia_Live_Content_Command")
        End Function
        Private Sub ChromeExecute(ByVal f As String)
            ' Each raw CH script waits 500 ms first, so status updates and the close on this path
            ' each add that delay.
            System.Threading.Thread.Sleep(500)
            Monitor.ExecChromeSCORM(_SCORM_API, f)
        End Sub
        ''' <summary>
        ''' On the MSHTML path, f is parsed back into a name and arguments. The name is the text
        ''' before the first "(", and the arguments are the pieces between single quotes. For
        ''' example, "LMSSetValue('cmi.core.exit','')" splits on the quote into five parts; indexes
        ''' 1 and 3 give {"cmi.core.exit", ""}.
        ''' </summary>
        Private Function IEGet(ByVal f As String) As String
            If _SCORM_API_MSHTML Then
                Dim e As String() = f.Split("("c)
                Dim fn As String = e(0)
                e = f.Split("'"c)
                Dim op As Object() = {}
                ' Odd indexes up to Length-2 are the quoted pieces; "Initialize('')" splits into
                ' three parts and yields the single argument "".
                For Idx As Integer = 1 To e.Length - 2 Step 2
                    ' The array grows by one slot for each argument kept.
                    ReDim Preserve op(op.Length)
                    op(op.Length - 1) = e(Idx)
                Next
                Dim s As Object = Nothing
                Try
                    s = IEGetMSHTML(fn, op)
                Catch
                End Try
                ' A Nothing reply or a thrown call both come back as "".
                If Not s Is Nothing Then Return s.ToString()
                Return ""
            Else
                Monitor.ExecIESCORM(_SCORM_API, GetJavascriptAPI() + "document.getElementById(""cmd"").value=api." + f + ";")
                Return Monitor.GetIAccChildValueFromName(_SCORM_API_WINDOW, "RalsaVia_Live_Content_Command")
            End If
        End Function
        ''' <summary>
        ''' On the MSHTML path, status text is ignored and only "c();" has an effect, running
        ''' IECloseMSHTML. The script path sends f after a 500 ms wait.
        ''' </summary>
        Private Sub IEExecute(ByVal f As String)
            If _SCORM_API_MSHTML Then
                Try
                    If f = "c();" Then
                        IECloseMSHTML()
                    End If
                Catch
                End Try
            Else
                System.Threading.Thread.Sleep(500)
                Monitor.ExecIESCORM(_SCORM_API, f)
            End If
        End Sub
        ''' <summary>
        ''' Invokes the named method on the API object by late binding with the parsed string
        ''' arguments.
        ''' </summary>
        Private Function IEGetMSHTML(ByVal fn As String, ByVal args As Object()) As Object
            Return _SCORM_API.GetType().InvokeMember(fn, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic, Nothing, _SCORM_API, args)
        End Function
        ''' <summary>
        ''' Schedules the window to close itself, then waits 100 ms and pumps messages so the close
        ''' can take effect. If the window is still open and it, or its parent, has an opener, the
        ''' parent is closed instead. Otherwise the status elements are rewritten to say the content
        ''' has ended.
        ''' </summary>
        Private Sub IECloseMSHTML()
            CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).setTimeout("window.open("""", ""_self"","""");window.close();", 0)
            Try
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
                If Not CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).closed Then
                    If Not CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).opener Is Nothing OrElse _
                    (Not CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).parent Is Nothing AndAlso _
                    Not CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).parent.opener Is Nothing) Then
                        CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).setTimeout("window.parent.open("""", ""_self"","""");window.parent.close();", 0)
                    Else
                        CType(CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).document, mshtml.IHTMLDocument3).getElementById("c").innerHTML = "<br/>Your Live Content has Ended!"
                        CType(CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).document, mshtml.IHTMLDocument3).getElementById("c2").innerHTML = "You may now close or navigate away from this window."
                        CType(CType(_SCORM_API_WINDOW, mshtml.IHTMLWindow2).document, mshtml.IHTMLDocument3).getElementById("c3").innerHTML = ""
                    End If
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Escapes the name, sends the get call for the version and browser, and returns the reply
        ''' string, or "" when no API is cached, the tag matches nothing, or the call throws.
        ''' </summary>
        Private Function GetValue(ByVal Name As String) As String
            Dim s As String = ""
            Me.Log.Add("GetValue called with arguments: Name = """ + Name + """")
            If Not SCORM_API Is Nothing Then
                Try
                    If _SCORM_API_Version = 0 Then
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("LMSGetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("LMSGetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("LMSGetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    Else
                        If _SCORM_API_BROWSER = "IE" Then
                            s = IEGet("GetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "FF" Then
                            s = FirefoxGet("GetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        ElseIf _SCORM_API_BROWSER = "CH" Then
                            s = ChromeGet("GetValue('" + Name.Replace("\", "\\").Replace("'", "\'") + "')")
                        End If
                    End If
                Catch ex As Exception
                    Me.Log.Add("             GetValue ERROR: " + ex.ToString())
                End Try
            Else
                Me.Log.Add("GetValue - API not found")
            End If
            Me.Log.Add("GetValue returning """ + s + """")
            Return s
        End Function

        ''' <summary>
        ''' Sends the page's close call "c();" through the matching browser path; errors are ignored
        ''' and the result is always False.
        ''' </summary>
        Private Function Close() As Object
            Try
                If _SCORM_API_BROWSER = "IE" Then
                    IEExecute("c();")
                ElseIf _SCORM_API_BROWSER = "FF" Then
                    FirefoxExecute("c();")
                ElseIf _SCORM_API_BROWSER = "CH" Then
                    ChromeExecute("c();")
                End If
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Runs the base Finish first, then builds the report. Lesson mode reports Progress as the
        ''' score and is completed only at 100. Quiz mode reports Score and passes when Score &gt;=
        ''' Pass; Score 75 with Pass 80 gives "failed".
        ''' </summary>
        Public Overrides Sub Finish(ByVal Manager As AssessmentManager)
            MyBase.Finish(Manager)
            Dim d As New Data()
            d.SetTime(Me.SessionTime.Elapsed)
            If Me.Mode = AssessmentTracking.eMode.Lesson Then
                d.score = Me.Progress.ToString()
                If Me.Progress = 100 Then
                    d.lesson_status = "completed"
                Else
                    d.lesson_status = "incomplete"
                End If
            ElseIf Me.Mode = AssessmentTracking.eMode.Quiz Then
                d.score = Me.Score.ToString()
                d.SetScoringInfo(Manager)
                If Me.Score >= Me.Pass Then
                    d.lesson_status = "passed"
                Else
                    d.lesson_status = "failed"
                End If
            End If

            ' Version 0 sends session time, status, a 0 to 100 score range and the raw score.
            If _SCORM_API_Version = 0 Then
                SetValue("cmi.core.session_time", d.time)
                SetValue("cmi.core.lesson_status", d.lesson_status)
                SetValue("cmi.core.score.min", "0")
                SetValue("cmi.core.score.max", "100")
                SetValue("cmi.core.score.raw", d.score)
            Else
                SetValue("cmi.session_time", d.time)
                If Me.Mode = AssessmentTracking.eMode.Lesson Then
                    ' Progress 45 is sent as "0.45", and 100 as "1.00".
                    Me.SetValue("cmi.progress_measure", (Me.Progress / 100).ToString("0.00"))
                Else
                    ' The scaled score is rounded to two places: Score 87.5 becomes 0.875, sent as
                    ' "0.88".
                    Me.SetValue("cmi.score.scaled", (Me.Score / 100).ToString("0.00"))
                    ' Success status is reported only when Progress reaches 100; otherwise it is
                    ' "unknown".
                    If Me.Progress = 100 Then
                        SetValue("cmi.success_status", d.lesson_status)
                    Else
                        SetValue("cmi.success_status", "unknown")
                    End If
                    SetValue("cmi.score.min", "0")
                    SetValue("cmi.score.max", "100")
                    SetValue("cmi.score.raw", d.score)
                End If
                ' Completion status is written in both modes for version 1.
                If Me.Progress = 100 Then
                    SetValue("cmi.completion_status", "completed")
                Else
                    SetValue("cmi.completion_status", "incomplete")
                End If
            End If
            ' Values are committed before exit is cleared; the terminate call that follows closes
            ' the session, and Close then shuts the page.
            Commit("")
            If _SCORM_API_Version = 0 Then
                SetValue("cmi.core.exit", "")
            Else
                SetValue("cmi.exit", "")
            End If
            Finish()
            Close()
        End Sub

        ''' <summary>
        ''' Report record sent to the API. It adds a learner constructor, setters for four base
        ''' properties, and a time format for version 1.
        ''' </summary>
        Public Class Data
            Inherits AssessmentManager.Data

            Public Sub New()
            End Sub
            Public Sub New(ByVal StudentID As String, ByVal StudentName As String)
                _student_id = StudentID
                _student_name = StudentName
            End Sub

            ''' <summary>
            ''' Each shadowing property reads through the base property but writes the base backing
            ''' field directly.
            ''' </summary>
            Public Shadows Property student_id() As String
                Get
                    Return MyBase.student_id
                End Get
                Set(ByVal value As String)
                    _student_id = value
                End Set
            End Property
            Public Shadows Property student_name() As String
                Get
                    Return MyBase.student_name
                End Get
                Set(ByVal value As String)
                    _student_name = value
                End Set
            End Property
            Public Shadows Property lesson_mode() As String
                Get
                    Return MyBase.lesson_mode
                End Get
                Set(ByVal value As String)
                    _lesson_mode = value
                End Set
            End Property
            Public Shadows Property credit() As String
                Get
                    Return MyBase.credit
                End Get
                Set(ByVal value As String)
                    _credit = value
                End Set
            End Property

            ''' <summary>
            ''' Version 1 writes a duration string and drops milliseconds: 1 h 5 min becomes
            ''' "PT1H5M", and 2 days 3 s becomes "P2DT3S". Any other version uses the base format.
            ''' </summary>
            Public Overrides Sub SetTime(ByVal t As System.TimeSpan)
                If SCORM_API_Version = 1 Then
                    Dim s As String = "P"
                    If t.Days > 0 Then
                        s += t.Days.ToString() + "D"
                    End If
                    s += "T"
                    If t.Hours > 0 Then
                        s += t.Hours.ToString() + "H"
                    End If
                    If t.Minutes > 0 Then
                        s += t.Minutes.ToString() + "M"
                    End If
                    If t.Seconds > 0 Then
                        s += t.Seconds.ToString() + "S"
                    End If
                    ' A span with no whole seconds, such as 0.9 s, would leave "PT", so it is
                    ' reported as one second.
                    If s = "PT" Then s += "1S"
                    time = s
                Else
                    MyBase.SetTime(t)
                End If
            End Sub

        End Class
    End Class


End Namespace
