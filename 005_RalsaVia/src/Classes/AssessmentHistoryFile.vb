' Loads and saves a set of assessments, their history records and a history log from one source: a
' local file, a plain URL, or an .asp endpoint that may list several result documents. The public
' Load starts the parsing on a worker thread and pumps the UI message loop until that worker sets
' _Loaded. Save runs SaveAs on a worker and pumps until the worker ends, and SaveAs in turn starts
' an upload thread for each upload and waits on _Saved. After a directory load, _LoadedFrom and
' _LoadedFromLog record which objects and log came from which URL, and SaveAs uses that map to
' write each source back on its own. Added assessments are kept in a private cache, or in the
' Owner's collection when an Owner is set.
Option Strict Off
Option Explicit On 

Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Web
Imports System.Windows.Forms

Namespace Classes
Public Class AssessmentHistoryFile
    ''' <summary>
    ''' The public Load raises both events on the calling thread: LoadBegin before the worker
    ''' starts, and LoadEnd after the worker has set _Loaded, whether or not loading succeeded.
    ''' </summary>
    Public Event LoadBegin()
    Public Event LoadEnd()

#Region "Members"
    Private _Filename As String = ""
    Private _Owner As AssessmentHistoryManager = Nothing
    ''' <summary>
    ''' Stores full Assessment objects only while Owner is Nothing. The two handlers below add to it
    ''' and look up in it in that case, so metadata can be resolved by ID without an owner.
    ''' </summary>
    Private WithEvents _AssessmentCache As New AssessmentCollection
    ''' <summary>
    ''' Metadata collection whose AssessmentAdded and GetAssessment events are handled below to
    ''' store and fetch the full Assessment behind each entry.
    ''' </summary>
    Private WithEvents _Assessments As New AssessmentMetaDataCollection
    Private _History As New Assessment.HistoryCollection
    Private _Log As New Assessment.HistoryLog
    ''' <summary>
    ''' Set only in the Finally block of the load worker and polled by the public Load, so the wait
    ''' ends on failure as well as on success.
    ''' </summary>
    Private _Loaded As Boolean = False
    ''' <summary>
    ''' Cleared at the start of Save and SaveAs and set by SaveAs or the upload worker on failure; a
    ''' caller reads it after Save returns.
    ''' </summary>
    Private _LastError As Exception = Nothing
    ''' <summary>
    ''' Raised on the load thread with the directory listing grouped by name. Because the dictionary
    ''' is ByRef, a handler may prune names or URLs, or set it to Nothing, in which case nothing is
    ''' read from the directory.
    ''' </summary>
    Public Event ChooseHistory(ByVal sender As Object, ByRef d As Dictionary(Of String, List(Of String)))
    ''' <summary>
    ''' Keyed by source URL after a directory load; each list holds the AssessmentMetadata and
    ''' History objects read from that URL. A new empty map is made on every load, so a
    ''' single-document load leaves it empty and SaveAs then writes one combined document.
    ''' </summary>
    Private _LoadedFrom As Dictionary(Of String, List(Of Object)) = Nothing
    ''' <summary>
    ''' Per-URL history logs, keyed by the same URLs as _LoadedFrom; SaveAs appends an entry to each
    ''' before uploading its source.
    ''' </summary>
    Private _LoadedFromLog As Dictionary(Of String, Assessment.HistoryLog) = Nothing
#End Region

    Public Sub New(ByVal Filename As String)
        Me.Filename = Filename
    End Sub

    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(ByVal Value As String)
            _Filename = Value
        End Set
    End Property

    Public Property Owner() As AssessmentHistoryManager
        Get
            Return _Owner
        End Get
        Set(ByVal Value As AssessmentHistoryManager)
            _Owner = Value
        End Set
    End Property

    ''' <summary>
    ''' With no Owner, every added assessment goes to the private cache. With an Owner, assessments
    ''' are deduplicated by ID and the higher Revision wins: if the owner holds revision 3 and
    ''' revision 5 arrives, 3 is removed and 5 added, while an incoming 3 or lower is ignored.
    ''' </summary>
    Private Sub Assessments_AssessmentAdded(ByVal sender As Object, ByVal a As Assessment) Handles _Assessments.AssessmentAdded
        If Owner Is Nothing Then
            _AssessmentCache.Add(a)
        Else
            If Owner.Assessments.FromGuid(a.ID) Is Nothing Then
                Owner.Assessments.Add(a)
            Else
                If Owner.Assessments.FromGuid(a.ID).Revision < a.Revision Then
                    Owner.Assessments.Remove(Owner.Assessments.FromGuid(a.ID), False)
                    Owner.Assessments.Add(a)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves a metadata entry to its full Assessment from the same store the add handler wrote
    ''' to; a is left as Nothing when the ID is not found there.
    ''' </summary>
    Private Sub Assessments_GetAssessment(ByVal sender As AssessmentMetadata, ByRef a As Assessment) Handles _Assessments.GetAssessment
        If Owner Is Nothing Then
            a = _AssessmentCache.FromGuid(sender.ID)
        Else
            a = Owner.Assessments.FromGuid(sender.ID)
        End If
    End Sub

    Public ReadOnly Property Assessments() As AssessmentMetaDataCollection
        Get
            Return _Assessments
        End Get
    End Property
    Public ReadOnly Property History() As Assessment.HistoryCollection
        Get
            Return _History
        End Get
    End Property
    Public ReadOnly Property Log() As Assessment.HistoryLog
        Get
            ' Recreated on demand so callers and SaveAs, which adds an entry to it, always get a
            ' log even if a load left none.
            If _Log Is Nothing Then _Log = New Assessment.HistoryLog
            Return _Log
        End Get
    End Property

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return _Loaded
        End Get
    End Property

    Public ReadOnly Property LastError() As Exception
        Get
            Return _LastError
        End Get
    End Property

    Public Sub Load()
        RaiseEvent LoadBegin()
        _Loaded = False
        Dim ts As New ParameterizedThreadStart(AddressOf Load)
        Dim t As New Thread(ts)
        t.Start(Me.Filename)
        ' The UI thread is not blocked but keeps handling events while waiting, so user actions
        ' can run before the load finishes.
        Do Until _Loaded
            Application.DoEvents()
        Loop
        RaiseEvent LoadEnd()
    End Sub

    ''' <summary>
    ''' Worker body; o is the file name or URL. Any failure is reported in a message box and _Loaded
    ''' is still set in Finally.
    ''' </summary>
    Private Sub Load(ByVal o As Object)
        ' Cleared before the Try, so earlier data is gone even when this load fails.
        History.Clear()
        Assessments.Clear()
        Try
            ' Trims the name and strips embedded null and carriage-return characters before
            ' testing its extension.
            Dim Filename As String = o.ToString.Trim.Replace(vbNullChar, "").Replace(vbCr, "")
            Dim oFilename As String = Filename
            If Not _LoadedFrom Is Nothing Then
                _LoadedFrom.Clear()
            End If
            ' New maps on every load, so SaveAs only ever sees sources from the latest load.
            _LoadedFrom = New Dictionary(Of String, List(Of Object))
            _LoadedFromLog = New Dictionary(Of String, Assessment.HistoryLog)
#Region "ASP"
            If Filename.ToLower().EndsWith(".asp") Then
                Dim httpRequest As HttpWebRequest = Nothing
                Dim requestBytes As Byte() = Nothing
                Dim responseText As String = ""
                Dim responseStream As Stream
                If Filename.ToLower().EndsWith("asp") Then
                    httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                    httpRequest.Method = "POST"
                    ' Probe request; the server's reply text selects directory mode or plain mode.
                    requestBytes = System.Text.Encoding.ASCII.GetBytes("Mode=" & "Mode")
                    httpRequest.ContentLength = requestBytes.Length
                    httpRequest.ContentType = "application/x-www-form-urlencoded"
                    httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                    httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                    httpRequest.Timeout = Integer.MaxValue
                    responseStream = httpRequest.GetResponse().GetResponseStream()
                    responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()
                    ' Directory mode: a second POST with Mode=Get returns an XML listing whose
                    ' child elements carry url and name attributes.
                    If responseText.ToLower.Trim = "directory" Then
                        httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                        httpRequest.Method = "POST"
                        requestBytes = System.Text.Encoding.ASCII.GetBytes("Mode=" & "Get")
                        httpRequest.ContentLength = requestBytes.Length
                        httpRequest.ContentType = "application/x-www-form-urlencoded"
                        httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                        httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                        httpRequest.Timeout = Integer.MaxValue
                        responseStream = httpRequest.GetResponse().GetResponseStream()
                        responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()

                        Dim i As Integer = 0
                        Dim lastException As Exception = Nothing
                        Try
                            Dim x As New XmlDocument
                            x.XmlResolver = Nothing
                            ' Every ampersand is escaped so that bare ones inside URLs do not stop
                            ' LoadXml.
                            responseText = responseText.Replace("&", "&amp;")
                            x.LoadXml(responseText)
                            Dim choices As New Dictionary(Of String, List(Of String))
                            For Each n As XmlNode In x.DocumentElement.ChildNodes
                                ' A child without a url or name attribute throws here, which is
                                ' counted in i and skipped so the other entries still load.
                                ' Entries with an empty url are dropped silently, and several URLs
                                ' may share one name.
                                Try
                                    Dim url As String = n.Attributes("url").Value
                                    Dim name As String = n.Attributes("name").Value
                                    If Not url = "" Then
                                        If Not choices.ContainsKey(name) Then
                                            choices.Add(name, New List(Of String))
                                        End If
                                        choices(name).Add(url)
                                    End If
                                Catch ex As Exception
                                    i += 1
                                End Try
                            Next
                            ' The handler runs on the load thread, not the UI thread.
                            RaiseEvent ChooseHistory(Me, choices)
                            If Not choices Is Nothing Then
                                For Each key As String In choices.Keys
                                    If choices(key).Count > 0 Then
                                        ' Puts a companion .tlc file for each name first, beside
                                        ' its first URL: name "Week1" with first URL
                                        ' "results/a.xml" gives "results/Week1.tlc"; without a
                                        ' slash it is just "Week1.tlc".
                                        If choices(key)(0).Contains("/") Then
                                            choices(key).Insert(0, choices(key)(0).Substring(0, choices(key)(0).LastIndexOf("/")) & "/" & key & ".tlc")
                                        Else
                                            choices(key).Insert(0, key & ".tlc")
                                        End If
                                    End If
                                    For Each url As String In choices(key)
                                        Dim wc As New System.Net.WebClient
                                        Dim data() As Byte = wc.DownloadData(Filename.Substring(0, Filename.LastIndexOf("/")) & "/" & url)
                                        x = New XmlDocument
                                        x.XmlResolver = Nothing
                                        Try
                                            ' Content that does not parse as UTF-8 XML is passed
                                            ' to Shared.DecryptData and parsed again; if that
                                            ' fails too, the outer Catch ends the whole directory
                                            ' load.
                                            x.LoadXml(System.Text.Encoding.UTF8.GetString(data))
                                        Catch ex As Exception
                                            x.LoadXml([Shared].DecryptData(data))
                                        End Try
                                        data = Nothing
                                        wc.Dispose()
                                        ' The URL is registered even when the document holds
                                        ' nothing, so SaveAs still visits it.
                                        If Not _LoadedFrom.ContainsKey(url) Then
                                            _LoadedFrom.Add(url, New List(Of Object))
                                            _LoadedFromLog.Add(url, New Assessment.HistoryLog)
                                        End If
                                        If Not x Is Nothing Then
                                            If Not x.DocumentElement Is Nothing Then
                                                Dim n2 As XmlNode = x.DocumentElement.SelectSingleNode("Assessments")
                                                If Not n2 Is Nothing Then
                                                    For Each n3 As XmlNode In n2.ChildNodes
                                                        Dim a As Assessment = Assessment.FromXML(n3.OuterXml)
                                                        If Not a Is Nothing Then
                                                            Assessments.Add(a)
                                                            ' Records the entry at the end of the collection
                                                            ' after Add, which SaveAs later matches by type as
                                                            ' AssessmentMetadata.
                                                            _LoadedFrom(url).Add(Assessments(Assessments.Count - 1))
                                                        End If
                                                    Next
                                                Else
                                                    ' Queried on the document, not the root, so this
                                                    ' matches only a document whose root element is
                                                    ' itself Assessment.
                                                    n2 = x.SelectSingleNode("Assessment")
                                                    If Not n2 Is Nothing Then
                                                        Dim a As Assessment = Assessment.FromXML(n2.OuterXml)
                                                        If Not a Is Nothing Then
                                                            Assessments.Add(a)
                                                            _LoadedFrom(url).Add(Assessments(Assessments.Count - 1))
                                                        End If
                                                    End If
                                                End If
                                                n2 = x.DocumentElement.SelectSingleNode("History")
                                                If Not n2 Is Nothing Then
                                                    For Each n3 As XmlNode In n2.ChildNodes
                                                        Dim h As Assessment.History = Assessment.History.FromXML(n3.OuterXml)
                                                        If Not h Is Nothing Then
                                                            History.Add(h)
                                                            _LoadedFrom(url).Add(h)
                                                        End If
                                                    Next
                                                End If
                                                n2 = x.DocumentElement.SelectSingleNode("Log")
                                                If Not n2 Is Nothing Then
                                                    ' Each source keeps its own log; the file-level _Log
                                                    ' is not touched in directory mode.
                                                    _LoadedFromLog(url) = Assessment.HistoryLog.FromXML(n2.OuterXml)
                                                End If
                                            End If
                                        End If
                                        System.GC.Collect()
                                    Next
                                Next
                            End If
                        Catch ex As Exception
                            ' An exception here, such as a failed download, stops every remaining
                            ' name and URL; what was added before it stays loaded.
                            i += 1
                            lastException = ex
                        End Try
                        ' One message covers all counted errors and shows only the last
                        ' exception's text, if any.
                        If i > 0 Then
                            Dim m As String = ""
                            If Not lastException Is Nothing Then m = lastException.Message & vbNewLine & vbNewLine
                            MessageBox.Show("Some errors were encountered while opening the results file." & vbNewLine & vbNewLine & m & "Please contact RalsaVia Support (support@ralsavia.example) for further assistance.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        ' Skips the single-document path below; the Finally block still sets
                        ' _Loaded.
                        Return
                    Else
                        ' Plain mode on an .asp endpoint: the data is read from the .xml name
                        ' instead of the script.
                        Filename = Filename.Replace(".asp", ".xml")
                    End If
                End If
            ElseIf Filename.EndsWith(".wml") Then
                Filename = Filename.Replace(".wml", ".xml")
            ElseIf Filename.EndsWith(".php") Then
                Filename = Filename.Replace(".php", ".xml")
            End If
#End Region
            Dim d As XmlDocument = Nothing
            ' Tested on oFilename because Filename may already have been rewritten to .xml; a .php
            ' source is fetched over HTTP with the user's default credentials.
            If Not oFilename.ToLower().EndsWith(".php") Then
                d = [Shared].LoadXmlDocument(Filename)
            Else
                Dim wc As New System.Net.WebClient
                wc.UseDefaultCredentials = True
                Dim data As String = wc.DownloadString(Filename)
                d = New XmlDocument
                d.XmlResolver = Nothing
                ' Turns backslash-escaped double quotes back into plain quotes before parsing.
                data = data.Replace("\""", """")
                d.LoadXml(data)
            End If
            If Not d Is Nothing Then
                If Not d.DocumentElement Is Nothing Then
                    ' Same layout as in directory mode: an Assessments element under the root, or
                    ' a root that is itself an Assessment, then optional History and Log elements.
                    Dim n As XmlNode = d.DocumentElement.SelectSingleNode("Assessments")
                    If Not n Is Nothing Then
                        For Each n2 As XmlNode In n.ChildNodes
                            Dim a As Assessment = Assessment.FromXML(n2.OuterXml)
                            If Not a Is Nothing Then
                                Assessments.Add(a)
                            End If
                        Next
                    Else
                        n = d.SelectSingleNode("Assessment")
                        If Not n Is Nothing Then
                            Dim a As Assessment = Assessment.FromXML(n.OuterXml)
                            If Not a Is Nothing Then
                                Assessments.Add(a)
                            End If
                        End If
                    End If
                    n = d.DocumentElement.SelectSingleNode("History")
                    If Not n Is Nothing Then
                        For Each n2 As XmlNode In n.ChildNodes
                            Dim h As Assessment.History = Assessment.History.FromXML(n2.OuterXml)
                            If Not h Is Nothing Then
                                History.Add(h)
                            End If
                        Next
                    End If
                    n = d.DocumentElement.SelectSingleNode("Log")
                    If Not n Is Nothing Then
                        _Log = Assessment.HistoryLog.FromXML(n.OuterXml)
                    End If
                    ' Falls back to an empty log when the document has no Log element or FromXML
                    ' returns Nothing.
                    If _Log Is Nothing Then _Log = New Assessment.HistoryLog
                End If
            End If
            ' Replaces the parsed tree with a tiny one so its nodes can be collected before the
            ' forced collection.
            d.InnerXml = "<a/>"
            d = Nothing
            System.GC.Collect()
        Catch ex As Exception
            ' Shown from the load thread; whatever was added before the failure stays in
            ' Assessments and History.
            MessageBox.Show("Some results failed to load." & vbNewLine & vbNewLine & ex.Message & vbNewLine & vbNewLine + "If you continue to see this message please contact RalsaVia Support (support@ralsavia.example)", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _Loaded = True
        End Try
    End Sub

    ''' <summary>
    ''' Blocks the caller while keeping the UI responsive; check LastError afterwards, because
    ''' failures are recorded, not thrown.
    ''' </summary>
    Public Sub Save()
        _Saved = False
        _LastError = Nothing
        Dim ts As New ParameterizedThreadStart(AddressOf SaveAs)
        Dim t As New Thread(ts)
        t.Start(Me.Filename)
        ' The wait cursor is set on the calling thread and restored once the save thread has
        ' ended.
        Cursor.Current = Cursors.WaitCursor
        ' SaveAs waits on _Saved for each of its uploads, so this waits for the save thread itself.
        Do While t.IsAlive
            Application.DoEvents()
        Loop
        Cursor.Current = Cursors.Default
    End Sub
    Private _Saved As Boolean
    Private Sub SaveAs(ByVal o As Object)
        Try
            ' Records any exception that escapes SaveAs(String) so Save's caller can see it
            ' through LastError.
            SaveAs(o.ToString)
        Catch ex As Exception
            _LastError = ex
        Finally
            _Saved = True
        End Try
    End Sub
    ''' <summary>
    ''' There are two modes. After a directory load, each source is uploaded back separately;
    ''' otherwise, or to a local file, everything goes into one document.
    ''' </summary>
    Public Sub SaveAs(ByVal Filename As String)
        Dim d As XmlDocument = Nothing
        _LastError = Nothing
        Try
            ' Per-source mode needs both a previous directory load and an http target; a local
            ' path always gets one combined document.
            If Not _LoadedFrom Is Nothing AndAlso _LoadedFrom.Count > 0 AndAlso Filename.ToLower().StartsWith("http") Then
                For Each key As String In _LoadedFrom.Keys
                    d = Create()
                    Dim n As XmlNode = d.DocumentElement.SelectSingleNode("Assessments")
                    Dim n2 As XmlNode = d.DocumentElement.SelectSingleNode("History")
                    Dim c As Integer = 0
                    Dim assessmentCount As Integer = 0
                    Dim historyCount As Integer = 0
                    ' Only objects still present in Assessments or History are written, so
                    ' anything removed since loading drops out of its source. c counts the
                    ' survivors of both kinds.
                    For Each o As Object In _LoadedFrom(key)
                        If TypeOf o Is AssessmentMetadata Then
                            If Assessments.Contains(CType(o, AssessmentMetadata)) Then
                                c += 1
                                assessmentCount += 1
                                Dim a As AssessmentMetadata = o
                                a.Revision -= 1
                                n.InnerXml &= a.ToAssessment.ToXML
                            End If
                        ElseIf TypeOf o Is Assessment.History Then
                            If History.Contains(o) Then
                                c += 1
                                historyCount += 1
                                n2.InnerXml &= CType(o, Assessment.History).ToXML
                            End If
                        End If
                    Next
                    Try
                        ' Appends a log entry with this source's counts; any failure here is
                        ' ignored and the upload goes ahead without the log.
                        _LoadedFromLog(key).Add(New Assessment.HistoryLogEntry(historyCount, assessmentCount))
                        d.DocumentElement.InnerXml &= _LoadedFromLog(key).ToXML
                    Catch ex As Exception

                    End Try

                    System.GC.Collect()
                    ' A companion .tlc source with no assessments left is not uploaded, which also
                    ' means no Delete request is sent for it.
                    If key.EndsWith(".tlc") AndAlso assessmentCount < 1 Then
                        'skip!
                    Else
                        If Filename.ToLower().StartsWith("http") Then
                            _Saved = False
                            Dim ts As New ParameterizedThreadStart(AddressOf Save)
                            Dim t As New Thread(ts)
                            ' Passes c as the fourth element: when no object of a non-.tlc source
                            ' survives (c = 0), Save adds Delete=true to its commit request.
                            t.Start(New Object() {Filename, d.OuterXml, key, c})
                            ' Waits for this upload before building the next source, because all
                            ' uploads share _Saved and _LastError.
                            Do Until _Saved
                                Application.DoEvents()
                                System.Threading.Thread.Sleep(10)
                            Loop
                        Else
                            [Shared].SaveString(Filename, d.OuterXml)
                        End If
                    End If
                    d = Nothing
                    System.GC.Collect()
                Next
            Else
                If Filename.ToLower().StartsWith("http") Then

                    ' Plain http target: the whole set goes up as one document, sent with only two
                    ' elements so Save adds no Url or Delete.
                    d = AssessmentHistoryFile.Create()
                    Dim n As XmlNode = d.DocumentElement.SelectSingleNode("Assessments")
                    Dim n2 As XmlNode = d.DocumentElement.SelectSingleNode("History")
                    For Each a As AssessmentMetadata In Assessments
                        n.InnerXml &= a.ToAssessment.ToXML
                    Next
                    For Each h As Assessment.History In History
                        n2.InnerXml &= h.ToXML
                    Next
                    Try
                        ' The log entry records the counts at the moment of saving; if adding it
                        ' fails, the document is saved without a log.
                        Me.Log.Add(New Assessment.HistoryLogEntry(History.Count, Assessments.Count))
                        d.DocumentElement.InnerXml &= Me.Log.ToXML
                    Catch ex As Exception

                    End Try
                    System.GC.Collect()
                    _Saved = False
                    Dim ts As New ParameterizedThreadStart(AddressOf Save)
                    Dim t As New Thread(ts)
                    t.Start(New Object() {Filename, d.OuterXml})
                    Do Until _Saved
                        Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                    Loop
                Else
                    ' A local file is written piece by piece rather than built as one document.
                    ' The template supplies the XML header and the opening root tag with its
                    ' DateCreated value.
                    d = AssessmentHistoryFile.Create()
                    Dim s As String = d.OuterXml
                    ' Strips the empty children and the closing tag from the template, leaving
                    ' only the opening root element.
                    s = s.Replace("<Assessments /><History /></LiveContentResults>", "")

                    ' Creates or truncates the file before the appends.
                    File.Create(Filename).Close()
                    File.AppendAllText(Filename, s)

                    File.AppendAllText(Filename, "<Assessments>")
                    For Each a As AssessmentMetadata In Assessments
                        ' Entries whose full assessment cannot be resolved are left out of the
                        ' file.
                        If Not a.ToAssessment Is Nothing Then
                            File.AppendAllText(Filename, a.ToAssessment.ToXML)
                        End If
                    Next
                    File.AppendAllText(Filename, "</Assessments>")
                    File.AppendAllText(Filename, "<History>")
                    For Each h As Assessment.History In History
                        File.AppendAllText(Filename, h.ToXML)
                    Next
                    File.AppendAllText(Filename, "</History>")
                    Try
                        Me.Log.Add(New Assessment.HistoryLogEntry(History.Count, Assessments.Count))
                    Catch

                    End Try
                    Try
                        File.AppendAllText(Filename, Me.Log.ToXML)
                    Catch

                    End Try
                    ' The root element is closed last; a failure part-way leaves a file without
                    ' it, and the exception ends up in _LastError.
                    File.AppendAllText(Filename, "</LiveContentResults>")
                    System.GC.Collect()
                End If
            End If
        Catch ex As Exception
            _LastError = ex
        End Try
        d = Nothing
        System.GC.Collect()
    End Sub
    ''' <summary>
    ''' Upload worker. The argument is an array of target URL, XML, optional source URL and optional
    ''' survivor count, with the count defaulting to 1 so nothing is deleted. It always sets _Saved
    ''' when done unless it is running as a retry.
    ''' </summary>
    Private Sub Save(ByVal o As Object)
        If TypeOf (o) Is Object() AndAlso CType(o, Object()).Length >= 2 Then
            Dim Filename As String = CType(o, Object())(0).ToString
            Dim xml As String = CType(o, Object())(1).ToString
            Dim subFilename As String = ""
            If CType(o, Object()).Length > 2 Then
                subFilename = CType(o, Object())(2).ToString
            End If
            Dim delete As Integer = 1
            If CType(o, Object()).Length > 3 Then
                ' Option Strict Off lets the boxed count convert to Integer implicitly.
                delete = CType(o, Object())(3)
            End If
            Try
                Dim httpRequest As System.Net.HttpWebRequest = Nothing
                Dim requestBytes As Byte() = Nothing
                Dim responseText As String = ""
                ' Size of each part of the XML sent to an .asp target, in characters before URL
                ' encoding.
                Dim chunkSize As Integer = 150000

                ' A fresh GUID per upload tags every part and the final commit, so the server can
                ' tie them together.
                Dim nonce As String = System.Guid.NewGuid.ToString
                Dim modeName As String = "file"

                ' .asp protocol: ask the mode, send the XML in parts, then commit with Update.
                If Filename.ToLower().EndsWith("asp") Then
                    httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                    httpRequest.Method = "POST"
                    requestBytes = System.Text.Encoding.ASCII.GetBytes("Mode=" & "Mode")
                    httpRequest.ContentLength = requestBytes.Length
                    httpRequest.ContentType = "application/x-www-form-urlencoded"
                    httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                    httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                    httpRequest.Timeout = Integer.MaxValue
                    Dim responseStream As Stream = httpRequest.GetResponse().GetResponseStream()
                    responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()
                    ' Remembered so the commit carries Url and Delete only when the server reports
                    ' directory mode.
                    modeName = responseText.ToLower.Trim
                    ' For a 320000-character XML, i is 0, 150000 and 300000, and the last part is
                    ' the remaining 20000 characters. A length that is an exact multiple sends a
                    ' final empty part.
                    For i As Integer = 0 To xml.Length Step chunkSize
                        httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                        httpRequest.Method = "POST"
                        Dim t = ""
                        If i + chunkSize > xml.Length Then
                            t = xml.Substring(i)
                        Else
                            t = xml.Substring(i, chunkSize)
                        End If
                        t = System.Web.HttpUtility.UrlEncode(t)
                        ' URL-encoded text is plain ASCII, so encoding it with ASCII loses
                        ' nothing.
                        requestBytes = System.Text.Encoding.ASCII.GetBytes("Part=" & t & "&Type=C" & nonce)
                        httpRequest.ContentLength = requestBytes.Length
                        httpRequest.ContentType = "application/x-www-form-urlencoded"
                        httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                        httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                        httpRequest.Timeout = Integer.MaxValue
                        responseStream = httpRequest.GetResponse().GetResponseStream()
                        responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()
                    Next

                    httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                    httpRequest.Method = "POST"
                    Dim subFile As String = ""
                    If modeName = "directory" Then
                        subFile = "&Url=" & System.Web.HttpUtility.UrlEncode(subFilename)
                        ' Delete is asked for only when no object of the source survived and the
                        ' source is not a .tlc file.
                        If delete = 0 AndAlso Not subFilename.ToLower.EndsWith(".tlc") Then
                            subFile = subFile & "&Delete=true"
                        End If
                    End If
                    requestBytes = System.Text.Encoding.ASCII.GetBytes("Update=" & "&Code=" & nonce & subFile)
                    httpRequest.ContentLength = requestBytes.Length
                    httpRequest.ContentType = "application/x-www-form-urlencoded"
                    httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                    httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                    ' Timeout is in milliseconds: 20000000 is about five and a half hours, where
                    ' the earlier requests use Integer.MaxValue.
                    httpRequest.Timeout = 20000000
                    responseStream = httpRequest.GetResponse().GetResponseStream()
                    responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()

                Else
                    ' Non-.asp targets get the whole XML in one form field, with no mode query and
                    ' no parts.
                    httpRequest = CType(WebRequest.Create(Filename), HttpWebRequest)
                    httpRequest.Method = "POST"
                    requestBytes = System.Text.Encoding.ASCII.GetBytes("Update=" & System.Web.HttpUtility.UrlEncode(xml))
                    httpRequest.ContentLength = requestBytes.Length
                    httpRequest.ContentType = "application/x-www-form-urlencoded"
                    httpRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
                    httpRequest.GetRequestStream().Write(requestBytes, 0, requestBytes.Length)
                    httpRequest.Timeout = 20000000
                    Dim responseStream As Stream = httpRequest.GetResponse.GetResponseStream()
                    responseText = New StreamReader(responseStream).ReadToEnd : responseStream.Close()
                End If
            Catch ex As Exception
                ' When an .xml target fails, the same content is retried against the .asp, .php
                ' and .wml names. These retries pass two elements, so no Url or Delete is sent.
                ' A server holds one of these scripts, so the upload is refused only when all
                ' three fail.
                If Filename.ToLower.EndsWith("xml") Then
                    ' The error from before the retries is kept so it can be put back if any retry
                    ' succeeds.
                    Dim before As Exception = _LastError
                    Dim refused As Boolean = True
                    ' Makes the nested Save calls skip setting _Saved, so the waiting caller
                    ' resumes only after all three retries.
                    _Retrying = True
                    For Each ext As String In {"asp", "php", "wml"}
                        _LastError = Nothing
                        Save(New Object() {Filename.Substring(0, Filename.Length - 3) & ext, xml})
                        refused = refused AndAlso _LastError IsNot Nothing
                    Next
                    _Retrying = False
                    If Not refused Then _LastError = before
                Else
                    _LastError = ex
                End If
            End Try
        End If
        ' This is reached on every path, including a bad argument, so the waiting loops in Save
        ' and SaveAs always end; a retry leaves it to the upload it retries, once all three are done.
        If Not _Retrying Then _Saved = True
    End Sub
    Private _Retrying As Boolean

    ''' <summary>
    ''' Returns the empty results template: a root element stamped with the current time as a UTC
    ''' file time, plus empty Assessments and History children for SaveAs to fill.
    ''' </summary>
    Public Shared Function Create() As XmlDocument
        Dim d As New XmlDocument
        d.InnerXml = "<LiveContentResults DateCreated='" + Now.ToFileTimeUtc.ToString + "' ><Assessments /><History /></LiveContentResults>"
        Return d
    End Function

End Class
End Namespace
