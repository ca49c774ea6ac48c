' Calls remote web service methods over HTTP and turns their XML replies into typed values, and
' also supplies machine and license helpers: the license file path, version strings read from
' executables beside this one, a hardware serial number, and encrypted tokens. The generic request
' classes build a GET query from the named method's reflected parameters on the type held in Type,
' download the reply, and deserialize it as T with XmlSerializer. On failure they retry once
' without a proxy before recording the exception in ErrorInfo and rethrowing it. ServiceRequest2
' posts form data instead and makes no retry. Settings are shared static state, so changing Url or
' Type affects every later call.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports RalsaVia.Classes

Public Class [Shared]

    ''' <summary>
    ''' Generic GET request whose reply is deserialized as T. Shared fields of a generic class exist
    ''' once per closed type, so ServiceRequest(Of String) and ServiceRequest(Of Integer) each keep
    ''' their own Url, Type, Namespace and ErrorInfo.
    ''' </summary>
    Class ServiceRequest(Of T)
        ''' <summary>
        ''' Type names the class whose method signatures define the query parameter names, Url is
        ''' the service base address, and Namespace is the XML namespace expected on the reply's
        ''' root element.
        ''' </summary>
        Shared _ErrorInfo As Exception = Nothing, _Type As Type = GetType(TP_WS_GarlaZo), _Url As String = RalsaVia.Classes.[Shared].WebServiceURL, _Namespace As String = "http://www.ralsavia.com/"
        Shared ReadOnly Property ErrorInfo() As Exception
            Get
                Return _ErrorInfo
            End Get
        End Property
        Shared Property Type() As Type
            Get
                Return _Type
            End Get
            Set(ByVal Value As Type)
                _Type = Value
            End Set
        End Property
        Shared Property Url() As String
            Get
                Return _Url
            End Get
            Set(ByVal Value As String)
                _Url = Value
            End Set
        End Property
        Shared Property [Namespace]() As String
            Get
                Return _Namespace
            End Get
            Set(ByVal Value As String)
                _Namespace = Value
            End Set
        End Property
        ''' <summary>
        ''' Parameters are matched to the reflected method by position, so the caller must pass them
        ''' in declaration order. Passing fewer than the method declares throws while the query is
        ''' being built, and that counts as a failed attempt.
        ''' </summary>
        Shared Function [Return](ByVal Name As String, ByVal ParamArray Parameters As Object()) As T
            Dim iAttempts As Integer = 0
            Dim oRetValue As T
            Do While True
                Try
                    Dim sURL As String = Url
                    ' For example, with method parameters (a, b) and arguments ("x y", Nothing),
                    ' the query becomes Url/Name?a=x+y&b=, because UrlEncode turns the space into
                    ' a plus sign.
                    sURL &= "/" & Name & "?"
                    ' If Name is not a method on Type, oMethod is Nothing and the next line
                    ' throws; that error also goes through the retry path below.
                    Dim oMethod As Reflection.MethodInfo = Type.GetMethod(Name)
                    Dim oParameters As Reflection.ParameterInfo() = oMethod.GetParameters()
                    For Each oParameter As Reflection.ParameterInfo In oParameters
                        If Not sURL.EndsWith("?") Then sURL &= "&"
                        Dim sValue As String = ""
                        ' A Nothing argument is sent as an empty value rather than being dropped,
                        ' so every declared parameter name always appears in the query.
                        If Not Parameters(oParameter.Position) Is Nothing Then sValue = System.Web.HttpUtility.UrlEncode(Parameters(oParameter.Position).ToString())
                        sURL &= oParameter.Name & "=" & sValue
                    Next
                    Dim oWeb As New System.Net.WebClient()
                    oWeb.UseDefaultCredentials = True
                    ' The proxy gets the process's Windows credentials, so the request can pass an
                    ' authenticating proxy.
                    If Not oWeb.Proxy Is Nothing Then oWeb.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                    ' The retry connects directly, in case the configured proxy caused the first
                    ' failure.
                    If iAttempts = 1 Then oWeb.Proxy = Nothing
                    Dim aData As Byte() = oWeb.DownloadData(sURL)
                    ' The downloaded bytes are wrapped in a stream and rewound to the start,
                    ' because XmlSerializer reads from a stream.
                    Dim oStream As New MemoryStream
                    oStream.Write(aData, 0, aData.Length)
                    oStream.Seek(0, SeekOrigin.Begin)
                    Dim oSerializer As New Xml.Serialization.XmlSerializer(GetType(T), [Namespace])
                    ' Deserialize returns Object, and the assignment converts it implicitly to T;
                    ' a reply of another type throws here and triggers the retry.
                    oRetValue = oSerializer.Deserialize(oStream)
                Catch exError As Exception
                    ' Only the first failure is retried, whether it came from the network,
                    ' reflection or deserialization. A second failure is stored and propagated.
                    If iAttempts = 0 Then
                        iAttempts = 1
                        Continue Do
                    End If
                    _ErrorInfo = exError
                    Throw exError
                End Try
                Exit Do
            Loop
            Return oRetValue
        End Function
    End Class

    ''' <summary>
    ''' Behaves exactly like ServiceRequest(Of T) but has separate shared settings, so it can point
    ''' at a different Url or Type without disturbing that class.
    ''' </summary>
    Class ServiceRequest1(Of T)
        Shared _ErrorInfo As Exception = Nothing, _Type As Type = GetType(TP_WS_GarlaZo), _Url As String = RalsaVia.Classes.[Shared].WebServiceURL, _Namespace As String = "http://www.ralsavia.com/"
        Shared ReadOnly Property ErrorInfo() As Exception
            Get
                Return _ErrorInfo
            End Get
        End Property
        Shared Property Type() As Type
            Get
                Return _Type
            End Get
            Set(ByVal Value As Type)
                _Type = Value
            End Set
        End Property
        Shared Property Url() As String
            Get
                Return _Url
            End Get
            Set(ByVal Value As String)
                _Url = Value
            End Set
        End Property
        Shared Property [Namespace]() As String
            Get
                Return _Namespace
            End Get
            Set(ByVal Value As String)
                _Namespace = Value
            End Set
        End Property
        Shared Function [Return](ByVal Name As String, ByVal ParamArray Parameters As Object()) As T
            Dim iAttempts As Integer = 0
            Dim oRetValue As T
            Do While True
                Try
                    Dim sURL As String = Url
                    sURL &= "/" & Name & "?"
                    Dim oMethod As Reflection.MethodInfo = Type.GetMethod(Name)
                    Dim oParameters As Reflection.ParameterInfo() = oMethod.GetParameters()
                    For Each oParameter As Reflection.ParameterInfo In oParameters
                        If Not sURL.EndsWith("?") Then sURL &= "&"
                        Dim sValue As String = ""
                        If Not Parameters(oParameter.Position) Is Nothing Then sValue = System.Web.HttpUtility.UrlEncode(Parameters(oParameter.Position).ToString())
                        sURL &= oParameter.Name & "=" & sValue
                    Next
                    Dim oWeb As New System.Net.WebClient()
                    oWeb.UseDefaultCredentials = True
                    If Not oWeb.Proxy Is Nothing Then oWeb.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                    If iAttempts = 1 Then oWeb.Proxy = Nothing
                    Dim aData As Byte() = oWeb.DownloadData(sURL)
                    Dim oStream As New MemoryStream
                    oStream.Write(aData, 0, aData.Length)
                    oStream.Seek(0, SeekOrigin.Begin)
                    Dim oSerializer As New Xml.Serialization.XmlSerializer(GetType(T), [Namespace])
                    oRetValue = oSerializer.Deserialize(oStream)
                Catch exError As Exception
                    If iAttempts = 0 Then
                        iAttempts = 1
                        Continue Do
                    End If
                    _ErrorInfo = exError
                    Throw exError
                End Try
                Exit Do
            Loop
            Return oRetValue
        End Function
    End Class

    ''' <summary>
    ''' POST-based variant. The default Url is fixed here rather than read from shared
    ''' configuration, and Type is not consulted, because parameter names come from the caller.
    ''' </summary>
    Class ServiceRequest2(Of T)
        Shared _ErrorInfo As Exception = Nothing, _Type As Type = Nothing, _Url As String = "http://license.vendor.example/licensing.service.asmx", _Namespace As String = "http://www.ralsavia.com/"
        Shared ReadOnly Property ErrorInfo() As Exception
            Get
                Return _ErrorInfo
            End Get
        End Property
        Shared Property Type() As Type
            Get
                Return _Type
            End Get
            Set(ByVal Value As Type)
                _Type = Value
            End Set
        End Property
        Shared Property Url() As String
            Get
                Return _Url
            End Get
            Set(ByVal Value As String)
                _Url = Value
            End Set
        End Property
        Shared Property [Namespace]() As String
            Get
                Return _Namespace
            End Get
            Set(ByVal Value As String)
                _Namespace = Value
            End Set
        End Property
        ''' <summary>
        ''' Each key/value pair becomes one form field, in array order. There is no retry and no
        ''' proxy bypass, and any failure reaches the caller straight away.
        ''' </summary>
        Shared Function [Return](ByVal Name As String, ByVal Parameters As System.Collections.Generic.KeyValuePair(Of String, String)()) As T
            Try
                Dim sURL As String = Url
                sURL &= "/" & Name
                Dim oRequest As System.Net.WebRequest = System.Net.WebRequest.Create(sURL)
                oRequest.ContentType = "application/x-www-form-urlencoded"
                oRequest.Method = "POST"
                oRequest.UseDefaultCredentials = True
                If Not oRequest.Proxy Is Nothing Then oRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                Dim sContent As String = ""
                For Each oParameter As System.Collections.Generic.KeyValuePair(Of String, String) In Parameters
                    If sContent <> "" Then sContent &= "&"
                    ' Only values are URL-encoded, so keys must already be valid form field names.
                    ' A Nothing value gives an empty field, such as key=.
                    sContent &= oParameter.Key & "=" & System.Web.HttpUtility.UrlEncode(oParameter.Value)
                Next
                Dim aData As Byte() = System.Text.Encoding.UTF8.GetBytes(sContent)
                ' ContentLength is set from the UTF-8 byte count, not the character count, before
                ' the request stream is opened. Non-ASCII text after encoding can make the two
                ' differ.
                oRequest.ContentLength = aData.Length
                oRequest.GetRequestStream().Write(aData, 0, aData.Length)
                Dim oStream As Stream = oRequest.GetResponse().GetResponseStream()
                Dim oSerializer As New Xml.Serialization.XmlSerializer(GetType(T), [Namespace])
                ' The response stream is read directly, without buffering, and is closed only
                ' after deserialization succeeds.
                Dim oRetValue As T = oSerializer.Deserialize(oStream)
                oStream.Close()
                Return oRetValue
            Catch exError As Exception
                Throw exError
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Non-generic GET variant for service methods whose reply does not need to be parsed. It
    ''' builds its query the same way as ServiceRequest(Of T) but sends no Namespace.
    ''' </summary>
    Class ServiceRequest
        Shared _ErrorInfo As Exception = Nothing, _Type As Type = GetType(TP_WS_GarlaZo), _Url As String = RalsaVia.Classes.[Shared].WebServiceURL
        Shared ReadOnly Property ErrorInfo() As Exception
            Get
                Return _ErrorInfo
            End Get
        End Property
        Shared Property Type() As Type
            Get
                Return _Type
            End Get
            Set(ByVal Value As Type)
                _Type = Value
            End Set
        End Property
        Shared Property Url() As String
            Get
                Return _Url
            End Get
            Set(ByVal Value As String)
                _Url = Value
            End Set
        End Property
        ''' <summary>
        ''' Makes a single attempt with no proxy-bypass retry. A failure is stored in ErrorInfo and
        ''' rethrown, so callers learn of success only through the absence of an exception.
        ''' </summary>
        Shared Sub [Call](ByVal Name As String, ByVal ParamArray Parameters As Object())
            Try
                Dim sURL As String = Url
                sURL &= "/" & Name & "?"
                Dim oMethod As Reflection.MethodInfo = Type.GetMethod(Name)
                Dim oParameters As Reflection.ParameterInfo() = oMethod.GetParameters()
                For Each oParameter As Reflection.ParameterInfo In oParameters
                    If Not sURL.EndsWith("?") Then sURL &= "&"
                    Dim sValue As String = ""
                    If Not Parameters(oParameter.Position) Is Nothing Then sValue = System.Web.HttpUtility.UrlEncode(Parameters(oParameter.Position).ToString())
                    sURL &= oParameter.Name & "=" & sValue
                Next
                Dim oWeb As New System.Net.WebClient()
                oWeb.UseDefaultCredentials = True
                If Not oWeb.Proxy Is Nothing Then oWeb.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                ' The reply body is downloaded but not parsed or returned. A transport or HTTP
                ' error status still raises an exception.
                Dim aData As Byte() = oWeb.DownloadData(sURL)
            Catch exError As Exception
                _ErrorInfo = exError
                Throw exError
            End Try
        End Sub
    End Class

#Region "Properties"
    ''' <summary>
    ''' Backing field for the outer class's public ErrorInfo property. It is separate from the
    ''' ErrorInfo fields of the nested request classes.
    ''' </summary>
    Private Shared _ErrorInfo As Exception = Nothing
#End Region
#Region "Constants"

    ''' <summary>
    ''' Computed once, when the class is first used, from the running executable's folder. Because
    ''' it is a public mutable field, any code can redirect the path that LicenseFilePath returns.
    ''' </summary>
    Public Shared _AppDirLicenseFilePath As String = IO.Path.Combine( _
        IO.Path.GetDirectoryName(Application.ExecutablePath) _
        , "GlobalHelpLicense")

#End Region

#Region "Public Shared Properties"
    ''' <summary>
    ''' Gets the file version of the main interface executable
    ''' </summary>
    Public Shared ReadOnly Property MainInterfaceFileVersion() As String
        Get
            ' Any exception and a missing file both fall through to an empty string, so callers
            ' must treat an empty result as "unknown version" rather than as an error.
            Try
                Dim sAppPath As String = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
                Dim sFilePath As String = System.IO.Path.Combine(sAppPath, "RalsaVia Live Content Studio.exe")
                If System.IO.File.Exists(sFilePath) Then
                    Return System.Diagnostics.FileVersionInfo.GetVersionInfo(sFilePath).FileVersion
                End If
            Catch
            End Try
            Return "" 'return empty string
        End Get
    End Property

    ''' <summary>
    ''' Gets the file version of the client executable
    ''' </summary>
    Public Shared ReadOnly Property ClientFileVersion() As String
        Get
            ' Looks for a different executable in the same folder, using the same empty-string
            ' fallback as MainInterfaceFileVersion.
            Try
                Dim sAppPath As String = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
                Dim sFilePath As String = System.IO.Path.Combine(sAppPath, "RalsaVia.Live.Content.exe")
                If System.IO.File.Exists(sFilePath) Then
                    Return System.Diagnostics.FileVersionInfo.GetVersionInfo(sFilePath).FileVersion
                End If
            Catch
            End Try
            Return "" 'return empty string
        End Get
    End Property

    ''' <summary>
    ''' Unlike the nested classes' read-only ErrorInfo, this one is writable, so callers set and
    ''' clear it themselves.
    ''' </summary>
    Public Shared Property ErrorInfo() As Exception
        Get
            Return _ErrorInfo
        End Get
        Set(ByVal Value As Exception)
            _ErrorInfo = Value
        End Set
    End Property

#End Region

#Region "Public Shared Functions"

    ''' <summary>
    ''' Returns the current value of _AppDirLicenseFilePath at each read, so it reflects any
    ''' reassignment of that field.
    ''' </summary>
    Public Shared ReadOnly Property LicenseFilePath() As String
        Get
            Return _AppDirLicenseFilePath
        End Get
    End Property
    ''' <summary>
    ''' The Mono check comes first because the WMI query below depends on Windows Management.
    ''' </summary>
    Public Shared Function GetSerialNumber() As String
        ' Mono has no WMI: there this machine's own stable id stands in for the BIOS serial.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return MachineId()
        Dim oMBOSSearcher As New Management.ManagementObjectSearcher( _
          "select * from Win32_BIOS")
        Dim oMBServers As Management.ManagementObjectCollection = oMBOSSearcher.Get()

        ' Returns the first BIOS entry with a non-null SerialNumber. If there are no entries, or
        ' all serials are null, the result is an empty string, not an exception.
        If oMBServers.Count > 0 Then
            For Each oMBServer As Management.ManagementObject In oMBServers
                If Not oMBServer("SerialNumber") Is Nothing Then
                    Return oMBServer("SerialNumber").ToString
                End If
            Next
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Stand-in for WMI Win32_BIOS on Mono: the machine id of systemd/D-Bus, never empty.
    ''' </summary>
    Private Shared Function MachineId() As String
        ' The systemd path is tried before the D-Bus path, and file contents are trimmed, so a
        ' trailing newline does not become part of the id.
        For Each f As String In New String() {"/etc/machine-id", "/var/lib/dbus/machine-id"}
            If IO.File.Exists(f) AndAlso IO.File.ReadAllText(f).Trim() <> "" Then Return IO.File.ReadAllText(f).Trim()
        Next
        ' Reached only when neither file exists with non-blank content. On Mono, GetSerialNumber
        ' therefore throws instead of returning an empty string.
        Throw New PlatformNotSupportedException("This machine has no machine id to stand in for its BIOS serial number")
    End Function

    ''' <summary>
    ''' Each read encrypts a freshly generated GUID string, so two reads give different Base64 text.
    ''' </summary>
    Public Shared ReadOnly Property A() As String
        Get
            Return Convert.ToBase64String(E(Guid.NewGuid.ToString))
        End Get
    End Property
    ''' <summary>
    ''' The bytes are decoded as UTF-8 into a string before encryption. Input that is not valid
    ''' UTF-8 is altered by that decoding before it is encrypted.
    ''' </summary>
    Public Shared Function E(ByVal Data As Byte()) As Byte()
        Return Classes.[Shared].EncryptData(Encoding.UTF8.GetString(Data))
    End Function

    ''' <summary>
    ''' The Overloaded argument's value is never read; it only lets this String-returning overload
    ''' sit beside E(String), which returns bytes.
    ''' </summary>
    Public Shared Function E(ByVal Data As String, ByVal Overloaded As Boolean) As String
        Return Convert.ToBase64String(E(Data))
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 and passes it to the byte overload, which decodes it straight
    ''' back, so the string reaching EncryptData matches Data.
    ''' </summary>
    Public Shared Function E(ByVal Data As String) As Byte()
        Return E(Encoding.UTF8.GetBytes(Data))
    End Function


#End Region

End Class
