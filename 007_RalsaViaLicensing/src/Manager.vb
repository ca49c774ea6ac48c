Imports System.Xml

''' <summary>
''' The licence manager's state that the client licence reads: whether the manager works online
''' with the licence server, and the licence it holds for working offline.
''' </summary>
Public Class Manager

    Private Shared _LicenseInformation As New LicenseInfo

    ''' <summary>
    ''' The licence server is always asked directly: no offline manager exists here.
    ''' </summary>
    Public Shared ReadOnly Property IsConnected() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Shared ReadOnly Property LicenseInformation() As LicenseInfo
        Get
            Return _LicenseInformation
        End Get
    End Property

    ''' <summary>
    ''' A licence as the activation site hands it out: the key, the serial number of the machine it
    ''' was activated for, and the licence server's information about the key.
    ''' </summary>
    Public Class LicenseInfo

        Private _LicenseKey As String = ""
        Private _SerialNumber As String = ""
        Private _WebLicenseInfo As GHOD_LicenceInfo = Nothing

        Public Property LicenseKey() As String
            Get
                Return _LicenseKey
            End Get
            Set(ByVal value As String)
                _LicenseKey = value
            End Set
        End Property

        Public Property SerialNumber() As String
            Get
                Return _SerialNumber
            End Get
            Set(ByVal value As String)
                _SerialNumber = value
            End Set
        End Property

        Public Property WebLicenseInfo() As GHOD_LicenceInfo
            Get
                Return _WebLicenseInfo
            End Get
            Set(ByVal value As GHOD_LicenceInfo)
                _WebLicenseInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the licence file's document: &lt;LicenseInfo&gt; holding the &lt;ClientLicense&gt; that
        ''' Client.ClientLicense reads. The licence is web based and not yet installed; its empty
        ''' machine and user name are filled in on the client's first load.
        ''' </summary>
        Public Function SaveToXML() As XmlDocument
            Dim client As New Client.ClientLicense()
            client.LicenseKey = _LicenseKey
            client.SerialNumber = _SerialNumber
            client.LicenseFilePath = "[WebService]"
            client.FirstLoad = True

            Dim XMLDoc As New XmlDocument
            XMLDoc.InnerXml = "<LicenseInfo />"
            XMLDoc.DocumentElement.AppendChild(XMLDoc.ImportNode(client.SaveToXML(), True))
            Return XMLDoc
        End Function

    End Class

End Class
