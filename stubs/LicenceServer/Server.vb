' Stand-in for the licence web service (TP_WS_GarlaZo.asmx) that RalsaVia.Licensing calls by HTTP
' GET as <url>/<Method>?<parameter>=<value>&… and whose replies it reads with XmlSerializer in the
' namespace http://www.ralsavia.com/. Loopback only. It ALWAYS REFUSES: it holds no licence, knows
' no key and accepts nothing.
'   GetInfoFromKey                  a GHOD_LicenceInfo whose CompanyName is "Error#…", TotalDays 0
'   Activate                        "InvalidKey"
'   RemoveClientLicenses            403 Forbidden with "Error#…": a removal is never accepted
'   any other method                "Error#…"
Imports System.Threading

Public Class Server
    Public Const [Namespace] As String = "http://www.ralsavia.com/"
    Private _Listener As New HttpListener
    ''' <summary>One line per request, added before it is answered: "Method?query".</summary>
    Public ReadOnly Requests As New List(Of String)

    Public Sub New(ByVal Port As Integer)
        _Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    Public Sub Start()
        _Listener.Start()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Serve()
        While _Listener.IsListening
            Dim c As HttpListenerContext
            Try
                c = _Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim method As String = c.Request.Url.Segments.Last().Trim("/"c)
            Dim refusal As String = Security.SecurityElement.Escape("Error#The licence server refused " & method)
            Dim body As String = "<string xmlns=""" & [Namespace] & """>" & refusal & "</string>"
            Select Case method
                Case "GetInfoFromKey"
                    body = "<GHOD_LicenceInfo xmlns=""" & [Namespace] & """><CompanyName>" & refusal & "</CompanyName><TotalDays>0</TotalDays></GHOD_LicenceInfo>"
                Case "Activate"
                    body = "<string xmlns=""" & [Namespace] & """>InvalidKey</string>"
                Case "RemoveClientLicenses"
                    c.Response.StatusCode = 403
            End Select
            SyncLock Requests
                Requests.Add(method & c.Request.Url.Query)
            End SyncLock
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & body)
            Try
                c.Response.ContentType = "text/xml; charset=utf-8"
                c.Response.OutputStream.Write(data, 0, data.Length)
                c.Response.Close()
            Catch
            End Try
        End While
    End Sub
End Class
