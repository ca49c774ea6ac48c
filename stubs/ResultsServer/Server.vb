' Stand-in for the results web server (the .asp/.php/.wml scripts beside the results files) that
' RalsaVia.Classes.AssessmentHistoryFile reads and writes over HTTP. Loopback only. It serves the
' files under a root folder and stores what is uploaded there:
'   GET  <path>                          the file <root>/<path> (results .xml, set .xml, .tlc)
'   POST <name>.asp|.php|.wml
'     Mode=Mode                          "directory" when the folder <name>/ exists, else "file"
'     Mode=Get                           <r><set name="S" url="<name>/S/F.xml"/>…</r>, one entry
'                                        for each .xml file F in each set folder <name>/S/
'     Part=<text>&Type=C<code>           keeps one chunk of an upload under its code
'     Update=<xml>                       writes <name>.xml
'     Update=&Code=<code>[&Url=U[&Delete=true]]
'                                        writes the joined chunks to <name>.xml, or to U (beside
'                                        the script) in directory mode; Delete removes U instead
'   any other POST                       405, as a plain file gives (the client then retries)
Imports System.Threading
Imports System.Web

Public Class Server
    Private _Root As String
    Private _Listener As New HttpListener
    Private _Parts As New Dictionary(Of String, System.Text.StringBuilder)
    ''' <summary>One line per request, added once it is handled: "METHOD /path key&key…".</summary>
    Public ReadOnly Requests As New List(Of String)

    Public Sub New(ByVal Root As String, ByVal Port As Integer)
        _Root = Path.GetFullPath(Root)
        Directory.CreateDirectory(_Root)
        _Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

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
            Dim status As Integer = 200
            Dim reply As Byte() = New Byte() {}
            Dim line As String = c.Request.HttpMethod & " " & c.Request.Url.AbsolutePath
            Try
                Dim p As String = Uri.UnescapeDataString(c.Request.Url.AbsolutePath).TrimStart("/"c)
                Dim ext As String = Path.GetExtension(p).ToLower
                If c.Request.HttpMethod = "GET" Then
                    If File.Exists(Local(p)) Then reply = File.ReadAllBytes(Local(p)) Else status = 404
                Else
                    Dim form = HttpUtility.ParseQueryString(New StreamReader(c.Request.InputStream).ReadToEnd)
                    line &= " " & String.Join("&", form.AllKeys)
                    If ext = ".asp" OrElse ext = ".php" OrElse ext = ".wml" Then
                        reply = System.Text.Encoding.UTF8.GetBytes(Script(p, form))
                    Else
                        status = 405
                    End If
                End If
            Catch ex As Exception
                status = 500
                reply = System.Text.Encoding.UTF8.GetBytes(ex.Message)
            End Try
            SyncLock Requests
                Requests.Add(line)
            End SyncLock
            Console.WriteLine(status & " " & line)
            Try
                c.Response.StatusCode = status
                c.Response.ContentLength64 = reply.Length
                c.Response.OutputStream.Write(reply, 0, reply.Length)
                c.Response.Close()
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>The file under the root for a path relative to it; nothing outside the root.</summary>
    Private Function Local(ByVal p As String) As String
        Dim f As String = Path.GetFullPath(Path.Combine(_Root, p))
        If Not f.StartsWith(_Root) Then Throw New UnauthorizedAccessException(p)
        Return f
    End Function

    Private Function Script(ByVal p As String, ByVal form As Specialized.NameValueCollection) As String
        Dim name As String = p.Substring(0, p.Length - Path.GetExtension(p).Length)
        Dim folder As String = Local(name)
        Dim here As String = Path.GetDirectoryName(p)
        If form("Mode") = "Mode" Then
            Return If(Directory.Exists(folder), "directory", "file")
        ElseIf form("Mode") = "Get" Then
            Dim r As New System.Text.StringBuilder("<r>")
            For Each s As String In Directory.GetDirectories(folder)
                For Each f As String In Directory.GetFiles(s, "*.xml")
                    r.AppendFormat("<set name=""{0}"" url=""{1}/{0}/{2}""/>", Path.GetFileName(s), Path.GetFileName(name), Path.GetFileName(f))
                Next
            Next
            Return r.Append("</r>").ToString
        ElseIf form("Part") IsNot Nothing Then
            SyncLock _Parts
                If Not _Parts.ContainsKey(form("Type")) Then _Parts.Add(form("Type"), New System.Text.StringBuilder)
                _Parts(form("Type")).Append(form("Part"))
            End SyncLock
            Return "OK"
        ElseIf form("Update") IsNot Nothing Then
            Dim xml As String = form("Update")
            If form("Code") IsNot Nothing Then
                SyncLock _Parts
                    If Not _Parts.ContainsKey("C" & form("Code")) Then Throw New InvalidDataException("No parts for code " & form("Code"))
                    xml = _Parts("C" & form("Code")).ToString
                    _Parts.Remove("C" & form("Code"))
                End SyncLock
            End If
            Dim target As String = Local(name & ".xml")
            If form("Url") IsNot Nothing Then target = Local(Path.Combine(here, form("Url")))
            If form("Delete") = "true" Then
                File.Delete(target)
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllText(target, xml)
            End If
            Return "OK"
        End If
        Throw New InvalidDataException("Unknown request")
    End Function
End Class
