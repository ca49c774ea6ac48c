' Streams a byte array held in session state to the browser as a file download. Page_Load looks
' for bytes under the "download" session key, which ActivationPage stores after a successful
' activation, and passes them to WriteFile. WriteFile replaces all headers with no-cache
' attachment headers and writes the raw bytes. The shared CodeBase, Logging and Log properties
' lazily resolve the site folder, the logging switch from Manifest.xml and a logger. Their values
' are held in shared fields for the whole application.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports RalsaVia.Classes

Public Class ActivationDownloadPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Last error information
    ''' </summary>
    Dim _LastError As Exception = Nothing
    Private ReadOnly Property LastError() As Exception
        Get
            Return _LastError
        End Get
    End Property

    ''' <summary>
    ''' Boolean flag indicating if logging is enabled 
    ''' </summary>
    Dim Shared _Logging As Boolean = False
    Private Shared ReadOnly Property Logging() As Boolean
        Get
            ' Only a true result is cached; while the switch is false or the manifest is absent,
            ' each access re-reads the file. The lazy match takes the first Logging element, even
            ' across lines, and only the text true in any letter case enables logging, so TRUE
            ' does but a value padded with spaces does not.
            If Not _Logging AndAlso File.Exists(Path.Combine(CodeBase, "Manifest.xml")) Then
                Try
                    Dim sText As String = File.ReadAllText(Path.Combine(CodeBase, "Manifest.xml"))
                    'Match Regex
                    Dim R As New System.Text.RegularExpressions.Regex("\<Logging\>(?'u'.+?)\</Logging\>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                    Dim M As System.Text.RegularExpressions.Match = R.Match(sText)
                    If M.Success Then _Logging = (M.Groups("u").Value.ToLower = "true")
                Catch : End Try
            End If
            Return _Logging
        End Get
    End Property

    ''' <summary>
    ''' Get folder CodeBase where executing file and code-behind resides
    ''' </summary>
    ''' <remarks>There can be problems with CodeBase when shadow copying is used</remarks>
    Dim Shared _CodeBase As String = ""
    Public Shared ReadOnly Property CodeBase() As String
        Get
            Try
                If _CodeBase = "" Then _CodeBase = Path.GetDirectoryName(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.CodeBase.Replace("file:///", "").Replace("/", "\")))
            Catch : End Try
            Return _CodeBase
        End Get
    End Property

    ''' <summary>
    ''' Use this to create log entries
    ''' </summary>
    ''' <remarks>This should be used to create a log trace of method and functions executed on the server</remarks>
    Dim Shared _Log As Log = Nothing
    Public Shared ReadOnly Property Log() As Log
        Get
            If _Log Is Nothing Then
                _Log = New Log
                _Log.Directory = Path.Combine(CodeBase, "Log")
                ' The switch is read only when the logger is first built, so later manifest
                ' changes do not reach an existing logger.
                _Log.On = Logging
            End If
            Return _Log
        End Get
    End Property

    Private Sub WriteFile(ByVal b() As Byte)
        Response.Clear()
        Response.ClearHeaders()
        Response.AddHeader("Cache-Control", "no-store, no-cache,must-revalidate")
        Response.AddHeader("X-Content-Type-Options", "nosniff")
        Response.AddHeader("Expires", "0")
        Response.AddHeader("Pragma", "Public")
        ' Clearing first drops any headers already queued, and the attachment disposition makes
        ' the browser save the bytes under a fixed file name instead of displaying them.
        Response.AddHeader("Content-Disposition", "attachment; filename=""GlobalHelpLicense""")
        Response.AddHeader("Content-Transfer-Encoding", "Binary")
        Response.AddHeader("Content-Description", "File Transfer")

        Dim iSent As Integer = 0
        Try
            Response.AddHeader("Content-Length", CStr(b.Length))
        Catch ex As Exception
            Log.Add("           Could not set Content-Length: " & ex.ToString)
        End Try
        If b Is Nothing Then
            Response.Clear()
        Else
            Response.ContentType = "application/octet-stream"
            Response.BinaryWrite(b)
            ' Ending the response keeps the page from rendering its own markup after the bytes.
            Response.End()
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The session entry is not removed here, so each later load in the same session serves
            ' the same bytes again; with no byte array stored, the page renders normally.
            If Session("download") IsNot Nothing AndAlso TypeOf (Session("download")) Is Byte() Then
                WriteFile(CType(Session("download"), Byte()))
            End If
        Catch
        End Try
    End Sub
End Class
