' Turns an encrypted activation key from the query string into an encrypted licence payload ready
' for download. Page_Load decodes the key with decodeKey and hands the fields to activate.
' activate calls the remote Activate operation and, on success, serializes and encrypts the
' licence details. Page_Load then stores the bytes under the session key that
' ActivationDownloadPage serves. Failures travel as exception text through _LastError and are
' mapped to user messages in session state. The logging and folder helpers match those of
' ActivationDownloadPage.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports RalsaVia.Classes

Public Class ActivationPage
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
                _Log.On = Logging
            End If
            Return _Log
        End Get
    End Property

    ''' <summary>
    ''' Expects Base64 of encrypted comma-separated text; e.g. a decrypted K,R,M,C,S yields five
    ''' string elements. Any decode or decrypt failure is kept in _LastError, and Nothing is
    ''' returned.
    ''' </summary>
    Private Function decodeKey(ByVal key As String) As Object()
        Dim b() As Byte
        Dim s As String
        Dim a() As Object

        Try
            b = Convert.FromBase64String(key)
            s = Classes.[Shared].DecryptData(b)
            a = s.Split(","c)
        Catch ex As Exception
            _LastError = ex
            Return Nothing
        End Try
        Return a
    End Function

    ''' <summary>
    ''' Reverse of decodeKey: it encrypts the text and returns it as Base64, or returns Nothing with
    ''' _LastError set on failure.
    ''' </summary>
    Private Function encodeKey(ByVal key As String) As String
        Dim b() As Byte
        Dim s As String
        Try
            b = Classes.[Shared].EncryptData(key)
            s = Convert.ToBase64String(b)
        Catch ex As Exception
            _LastError = ex
            Return Nothing
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Reads five fields by position, so an array shorter than five fails at the first missing
    ''' index and is reported under the first step name. Step0 names the current stage so the stored
    ''' error says where processing stopped. Returns Nothing whenever any step fails.
    ''' </summary>
    Private Function activate(ByVal a() As Object) As Byte()
        Dim ed As Byte() = Nothing
        Dim Step0 As String = "Retrieving activation parameters"

        Try
            Dim ActKey As String = CStr(a(0))
            Dim ResellerKey As String = CStr(a(1))
            Dim MachineID As String = CStr(a(2))
            Dim ComputerName As String = CStr(a(3))
            Dim SerialNumber As String = CStr(a(4))
            Step0 = "Executing activation request"
            ' The serial number is not sent to Activate; it goes only into the licence record
            ' built below.
            Dim result As String = [Shared].ServiceRequest1(Of String).Return("Activate", ActKey, ResellerKey, MachineID, ComputerName)

            'Valid
            'InvalidKey
            'AlreadyUsed
            'TimedOut
            If result = "Valid" Then
                Step0 = "Setting LicenseInfo"
                Dim li As New Manager.LicenseInfo
                li.LicenseKey = ActKey
                li.SerialNumber = SerialNumber
                'To produce the GlobalHelpLicense file 
                Step0 = "Retrieving LicenseInfo"
                li.WebLicenseInfo = [Shared].ServiceRequest1(Of GHOD_LicenceInfo).Return("GetInfoFromKey", ActKey)

                Step0 = "Saving LicenseInfo"
                Dim x As XmlDocument = li.SaveToXML
                Step0 = "Encoding LicenseInfo"
                ed = Classes.[Shared].EncryptData(x.OuterXml)
            Else
                Dim e As String = ""
                If [Shared].ErrorInfo IsNot Nothing Then e = [Shared].ErrorInfo.Message
                ' Any result other than Valid becomes an exception whose message starts with that
                ' result, e.g. AlreadyUsed (reason), so the status word survives into the wrapped
                ' error that Page_Load inspects.
                Throw New Exception(result & " (" & e & ")")
            End If
        Catch ex As Exception
            ' ToString keeps the original message text, so status words remain searchable after
            ' wrapping.
            _LastError = New Exception(ex.ToString & ", when " & Step0)
        End Try
        Return ed
    End Function

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Without a key parameter the page leaves all session entries unchanged.
            If Request.QueryString("key") IsNot Nothing Then
                Dim a() As Object = decodeKey(Request.QueryString("key"))
                ' A key that decodes to one field or none is rejected here; arrays of two to four
                ' fields pass this check and fail inside activate.
                If a Is Nothing OrElse a.Length <= 1 Then Throw New Exception("Invalid data")

                Dim ed() As Byte = activate(a)
                ' LastError holds the wrapped failure from activate, so this message carries both
                ' the service status and the failed step.
                If ed Is Nothing OrElse ed.Length = 0 Then Throw New Exception("Activation failed with message """ & LastError.Message & """")
                Session("download") = ed
                Session("state") = "ok"
            End If
        Catch ex As Exception
            Session("state") = "error"
            ' Matching is by substring on the whole wrapped text, in this order, so e.g. TimedOut
            ' anywhere in it selects the expiry message; unrecognised failures show the raw
            ' exception message.
            If ex.Message.Contains("InvalidKey") Then
                Session("error") = "The Licence key specified is invalid. Please check the Licence key and try again."
            ElseIf ex.Message.Contains("AlreadyUsed") Then
                Session("error") = "The Licence key specified is already in use. Please contact RalsaVia Support (support@helpdesk.example) to obtain another Licence key."
            ElseIf ex.Message.Contains("TimedOut") Then
                Session("error") = "The maintenance agreement period has expired for the Licence key specified. Please contact RalsaVia Support (support@helpdesk.example) to obtain another Licence."
            Else
                Session("error") = ex.Message
            End If
        End Try
    End Sub
End Class
