' Stand-in for xsp4, Mono's ASP.NET web server. Debian's mono-xsp4 (4.2) cannot start on Debian's
' Mono 6.8: its server class needs Mono.Security TLS types that Mono 6 no longer has (mono/mono
' issue 18500). Like xsp4, this serves one ASP.NET application folder (its pages, web.config and
' bin/) through Mono's own System.Web runtime, plain HTTP on 127.0.0.1 only:
'   AspNetHost.exe --root <folder> --port <port>
Imports System.Web.Hosting

Public Module Program
    Public Sub Main(ByVal args As String())
        Dim root As String = Path.GetFullPath(Arg(args, "--root", "."))
        Dim port As Integer = CInt(Arg(args, "--port", "8090"))
        ' ApplicationHost loads the Host class in the application's own domain, from its bin/.
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        File.Copy(GetType(Host).Assembly.Location, Path.Combine(root, "bin", Path.GetFileName(GetType(Host).Assembly.Location)), True)
        Dim h As Host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", root), Host)
        h.Listen(port)
        Console.WriteLine("Serving " & root & " on http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Function Arg(ByVal args As String(), ByVal name As String, ByVal [default] As String) As String
        Dim i As Integer = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), [default])
    End Function
End Module

''' <summary>Lives in the application's domain and hands each HTTP request to ASP.NET.</summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Sub Listen(ByVal Port As Integer)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                While listener.IsListening
                                    Dim c As HttpListenerContext = listener.GetContext()
                                    ThreadPool.QueueUserWorkItem(Sub(o) System.Web.HttpRuntime.ProcessRequest(New Request(c)))
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

''' <summary>One HTTP request as ASP.NET reads it, and its answer written back to the listener.</summary>
Public Class Request
    Inherits SimpleWorkerRequest

    Private _Context As HttpListenerContext

    Public Sub New(ByVal Context As HttpListenerContext)
        MyBase.New(Context.Request.Url.AbsolutePath.TrimStart("/"c), Context.Request.Url.Query.TrimStart("?"c), Nothing)
        _Context = Context
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return _Context.Request.HttpMethod
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return _Context.Request.Headers(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return _Context.Request.Headers(name)
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return _Context.Request.RemoteEndPoint.Address.ToString()
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        _Context.Response.StatusCode = statusCode
        _Context.Response.StatusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Select Case name.ToLowerInvariant()
            Case "content-length" : _Context.Response.ContentLength64 = CLng(value)
            Case "content-type" : _Context.Response.ContentType = value
            Case "connection", "transfer-encoding", "keep-alive"
            Case Else : _Context.Response.AddHeader(name, value)
        End Select
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        _Context.Response.OutputStream.Write(data, 0, length)
    End Sub

    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        _Context.Response.OutputStream.Flush()
    End Sub

    Public Overrides Sub EndOfRequest()
        _Context.Response.Close()
    End Sub
End Class
