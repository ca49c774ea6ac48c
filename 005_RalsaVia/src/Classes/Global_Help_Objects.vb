' Defines four standalone data holders that share no state. The first is a keyboard shortcut with
' modifier flags, which renders itself as a pipe-terminated code string or as a readable label.
' The second is a list of WindowInformation that remembers where its last lookup matched. The
' third is a help entry with title, page, z-order, bounds, an optional condition delegate and
' child entries. The last is a usage record that stamps user, machine, time and an ID at
' construction and serializes everything into one XML element.
Imports System.Collections.Generic
Namespace Classes
#Region "Window Information"
''' <summary>
''' Serializable applies to the private fields, so those fields, not the properties, make up the
''' stored form.
''' </summary>
<Serializable()>
Public Class KeyInformation
    Private _v As Int32 = 0
    Private _c As Boolean = False
    Private _s As Boolean = False
    Private _a As Boolean = False
    Private _vk As Int32 = 0
    Sub New()

    End Sub
    ''' <summary>
    ''' Sets only v and the modifiers, so vk stays 0 until assigned. Such an instance compares by v
    ''' in Equals and writes "0|" as its last ToString field.
    ''' </summary>
    Sub New(ByVal v As Int32, ByVal c As Boolean, ByVal s As Boolean, ByVal a As Boolean)
        Me.v = v
        Me.c = c
        Me.s = s
        Me.a = a
    End Sub
    Public Property v As Int32
        Get
            Return Me._v
        End Get
        Set(value As Int32)
            Me._v = value
        End Set
    End Property
    Public Property c As Boolean
        Get
            Return Me._c
        End Get
        Set(value As Boolean)
            Me._c = value
        End Set
    End Property
    Public Property s As Boolean
        Get
            Return Me._s
        End Get
        Set(value As Boolean)
            Me._s = value
        End Set
    End Property
    Public Property a As Boolean
        Get
            Return Me._a
        End Get
        Set(value As Boolean)
            Me._a = value
        End Set
    End Property
    Public Property vk As Int32
        Get
            Return Me._vk
        End Get
        Set(value As Int32)
            Me._vk = value
        End Set
    End Property
    ''' <summary>
    ''' Modifier flags are ignored. vk must match, and v is compared only when this vk is 0.
    ''' Example: vk 65 vs vk 65 with v 97 and 98 gives True. vk 0/v 65 vs vk 0/v 65 gives True, but
    ''' vk 0/v 66 against it gives False.
    ''' </summary>
    Overrides Function Equals(ByVal x As Object) As Boolean
        If x Is Nothing OrElse TypeOf x IsNot KeyInformation Then Return False
        Dim KI As KeyInformation = CType(x, KeyInformation)
        Dim tmpBool As Boolean = (KI.vk = Me.vk)
        If Me.vk = 0 Then tmpBool = (tmpBool AndAlso Me.v = KI.v)
        Return tmpBool
    End Function
    ''' <summary>
    ''' Emits integer codes, each followed by "|", in the order Alt, Ctrl, Shift, then vk. Alt uses
    ''' Keys.LMenu (164), not the Alt modifier flag. Example: c and s set with vk 65 gives
    ''' "131072|65536|65|".
    ''' </summary>
    Overrides Function ToString() As String
        Dim strRet As String = ""
        If Me.a Then strRet &= CInt(Keys.LMenu).ToString & "|"
        If Me.c Then strRet &= CInt(Keys.Control).ToString & "|"
        If Me.s Then strRet &= CInt(Keys.Shift).ToString & "|"
        strRet &= Me.vk.ToString & "|"
        Return strRet
    End Function
    ''' <summary>
    ''' Prefixes appear as Ctrl+, Shift+, Alt+, which differs from ToString's order. A bracketed key
    ''' name is used when v is 0, when Chr(vk) is whitespace, or for Escape and Backspace. Otherwise
    ''' Chr(v) is shown. Example: c set, v 0, vk Keys.F5 gives "Ctrl+[F5]". vk 32 gives "[Space]".
    ''' Chr needs vk within -32768..65535 or it throws.
    ''' </summary>
    Function KeyDisplayString() As String
        Dim tmpKDS As String = ""
        If Me.c Then tmpKDS = "Ctrl+"
        If Me.s Then tmpKDS &= "Shift+"
        If Me.a Then tmpKDS &= "Alt+"
        If Me.v = 0 OrElse Char.IsWhiteSpace(Chr(Me.vk)) OrElse _
            Me.vk = Keys.Escape OrElse Me.vk = Keys.Back Then
            Dim tmpKSTR As String
            Select Case Me.vk
                Case Keys.Escape
                    tmpKSTR = "Esc"
                    ' Side effect: showing Escape clears v, so a later Equals on this instance
                    ' (when vk is 0) and later displays see v as 0.
                    Me.v = 0
                Case Keys.Back
                    tmpKSTR = "Backspace"
                Case Else
                    tmpKSTR = CType(Me.vk, Keys).ToString
            End Select
            tmpKDS &= "[" & tmpKSTR & "]"
        Else
            tmpKDS &= Chr(Me.v)
        End If
        Return tmpKDS
    End Function
End Class
''' <summary>
''' A list of WindowInformation whose Contains returns the matching element instead of a Boolean and
''' records its position.
''' </summary>
Public Class WindowInformationClasses
    Inherits List(Of WindowInformation)
    ''' <summary>
    ''' Stays -1 until Contains runs, and reflects only the latest call. Add and Remove do not touch
    ''' it, so it no longer matches the list once the list changes.
    ''' </summary>
    Private _CurrentIndex As Integer = -1
    Public ReadOnly Property CurrentIndex As Integer
        Get
            Return _CurrentIndex
        End Get
    End Property
    ''' <summary>
    ''' Scans in order and stops at the first element for which WI.Equals with these fixed arguments
    ''' is true. On no match, including an empty list, it returns Nothing and sets CurrentIndex to
    ''' -1. A Nothing WI throws on the first element.
    ''' </summary>
    Function Contains(ByVal WI As WindowInformation) As WindowInformation
        Dim I As Integer = 0
        For Each cWI As WindowInformation In Me
            If WI.Equals(cWI, 0, False, -1, False, True) Then
                _CurrentIndex = I
                Return cWI
            End If
            I += 1
        Next
        _CurrentIndex = -1
        Return Nothing
    End Function
End Class
#End Region
''' <summary>
''' A help entry that can nest further entries in z. Only instances built with a title and page
''' count as non-empty.
''' </summary>
Public Class Help
    ''' <summary>
    ''' Parameterless predicate type for the optional Condition. It is Nothing unless one of the
    ''' Condition constructors or the setter supplies it.
    ''' </summary>
    Public Delegate Function dCondition() As Boolean
    Private _Title As String = ""
    Private _Page As Integer = 0
    Private _zIndex As Integer = 0
    ''' <summary>
    ''' Cleared only by the Title/Page constructor, which every other titled constructor chains
    ''' into. So Empty stays True only for the zIndex-only constructor.
    ''' </summary>
    Private _Empty As Boolean = True
    ''' <summary>
    ''' A new Rectangle is all zeros. Entries built without bounds keep that zero rectangle.
    ''' </summary>
    Private _RelativeBounds As New Rectangle
    Private _Condition As dCondition = Nothing
    ''' <summary>
    ''' Created per instance and exposed read-only through z. The reference cannot be replaced, but
    ''' callers can add and remove children.
    ''' </summary>
    Private _Help As List(Of Help) = New List(Of Help)
    Sub New(ByVal zIndex As Integer)
        Me.zIndex = zIndex
    End Sub
    Sub New(ByVal Title As String, ByVal Page As Integer)
        Me._Empty = False
        Me.Title = Title
        Me.Page = Page
    End Sub
    Sub New(ByVal Title As String, ByVal Page As Integer, ByVal zIndex As Integer)
        ' Each richer constructor chains to the next smaller one, so Title, Page and the Empty
        ' flag are set in one place before the extra argument is applied.
        Me.New(Title, Page)
        Me.zIndex = zIndex
    End Sub
    Sub New(ByVal Title As String, ByVal Page As Integer, ByVal zIndex As Integer, ByVal RelativeBounds As Rectangle)
        Me.New(Title, Page, zIndex)
        Me.RelativeBounds = RelativeBounds
    End Sub
    Sub New(ByVal Title As String, ByVal Page As Integer, ByVal zIndex As Integer, ByVal Condition As dCondition)
        Me.New(Title, Page, zIndex)
        Me.Condition = Condition
    End Sub
    Sub New(ByVal Title As String, ByVal Page As Integer, ByVal zIndex As Integer, ByVal RelativeBounds As Rectangle, ByVal Condition As dCondition)
        Me.New(Title, Page, zIndex, RelativeBounds)
        Me.Condition = Condition
    End Sub
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property
    Public Property Page() As Integer
        Get
            Return _Page
        End Get
        Set(ByVal Value As Integer)
            _Page = Value
        End Set
    End Property
    Public Property zIndex() As Integer
        Get
            Return _zIndex
        End Get
        Set(ByVal Value As Integer)
            _zIndex = Value
        End Set
    End Property
    Public ReadOnly Property Empty() As Boolean
        Get
            Return _Empty
        End Get
    End Property
    Public Property RelativeBounds() As Rectangle
        Get
            Return _RelativeBounds
        End Get
        Set(ByVal Value As Rectangle)
            _RelativeBounds = Value
        End Set
    End Property
    Public Property Condition() As dCondition
        Get
            Return _Condition
        End Get
        Set(ByVal Value As dCondition)
            _Condition = Value
        End Set
    End Property
    Public ReadOnly Property z() As List(Of Help)
        Get
            Return _Help
        End Get
    End Property
End Class
''' <summary>
''' One record of a content launch. ID, user, machine and time are captured when the object is
''' created, and ToXML writes them together with the caller-set fields.
''' </summary>
Public Class Tracking

    ''' <summary>
    ''' A fresh GUID string per instance with no setter, so a record keeps its ID for its lifetime.
    ''' </summary>
    Private _ID As String = Guid.NewGuid.ToString
    Public ReadOnly Property ID As String
        Get
            Return _ID
        End Get
    End Property
    ''' <summary>
    ''' The login name as returned at construction, which may include a domain prefix that the
    ''' getter strips.
    ''' </summary>
    Private _User As String = My.User.Name
    Public Property User() As String
        Get
            If _User = My.User.Name AndAlso _User.Contains("\") Then _User = Split(_User, "\")(1)
            Return _User
        End Get
        Set(ByVal Value As String)
            _User = Value
        End Set
    End Property
    Private _Machine As String = My.Computer.Name
    Public Property Machine() As String
        Get
            Return _Machine
        End Get
        Set(ByVal Value As String)
            _Machine = Value
        End Set
    End Property
    Private _Application As String = ""
    Public Property Application() As String
        Get
            Return _Application
        End Get
        Set(ByVal Value As String)
            _Application = Value
        End Set
    End Property
    Private _Group As String = ""
    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal Value As String)
            _Group = Value
        End Set
    End Property
    Private _ContentName As String = ""
    Public Property ContentName() As String
        Get
            Return _ContentName
        End Get
        Set(ByVal Value As String)
            _ContentName = Value
        End Set
    End Property
    Private _ContentUrl As String = ""
    Public Property ContentUrl() As String
        Get
            Return _ContentUrl
        End Get
        Set(ByVal Value As String)
            _ContentUrl = Value
        End Set
    End Property
    ''' <summary>
    ''' Local time at construction. ToXML converts it to UTC file time.
    ''' </summary>
    Private _Time As DateTime = Now
    Public Property Time() As DateTime
        Get
            Return _Time
        End Get
        Set(ByVal Value As DateTime)
            _Time = Value
        End Set
    End Property
    ''' <summary>
    ''' Written to XML as its integer value: None 0, Client 1, BrowserSearch 2.
    ''' </summary>
    Public Enum eOrigin
        None
        Client
        BrowserSearch
    End Enum
    Private _Origin As eOrigin = eOrigin.None
    Public Property Origin() As eOrigin
        Get
            Return _Origin
        End Get
        Set(ByVal Value As eOrigin)
            _Origin = Value
        End Set
    End Property
    Private _ContentFile As String = ""
    Public Property ContentFile() As String
        Get
            Return _ContentFile
        End Get
        Set(ByVal Value As String)
            _ContentFile = value
        End Set
    End Property
    Private _SearchTerm As String = ""
    Public Property SearchTerm() As String
        Get
            Return _SearchTerm
        End Get
        Set(ByVal Value As String)
            _SearchTerm = Value
        End Set
    End Property
    Private _Control As String = ""
    Public Property Control() As String
        Get
            Return _Control
        End Get
        Set(ByVal Value As String)
            _Control = Value
        End Set
    End Property
    Private _ControlRole As AccessibleRole = AccessibleRole.Default
    Public Property ControlRole() As AccessibleRole
        Get
            Return _ControlRole
        End Get
        Set(ByVal Value As AccessibleRole)
            _ControlRole = Value
        End Set
    End Property
    ''' <summary>
    ''' No constructor sets this, so it reaches ToXML as "0" unless the caller assigns it first.
    ''' </summary>
    Private _SessionTime As Int32 = 0
    Public Property SessionTime() As Int32
        Get
            Return _SessionTime
        End Get
        Set(ByVal Value As Int32)
            _SessionTime = Value
        End Set
    End Property
    Private _RegisteredApplication As String = "Global Help Browser"
    Public Property RegisteredApplication() As String
        Get
            Return _RegisteredApplication
        End Get
        Set(ByVal Value As String)
            _RegisteredApplication = Value
        End Set
    End Property
    Sub New()

    End Sub
    ''' <summary>
    ''' Fills every caller-supplied field. ID, User, Machine, Time and SessionTime keep their field
    ''' defaults.
    ''' </summary>
    Sub New(ByVal ContentFile As String, ByVal ContentName As String, ByVal ContentUrl As String, ByVal Application As String, ByVal Group As String, _
            ByVal Control As String, ByVal ControlRole As AccessibleRole, ByVal Origin As eOrigin, ByVal SearchTerm As String, ByVal RegisteredApplication As String)
        Me.ContentFile = ContentFile
        Me.ContentName = ContentName
        Me.ContentUrl = ContentUrl
        Me.Application = Application
        Me.Group = Group
        Me.Control = Control
        Me.Origin = Origin
        Me.SearchTerm = SearchTerm
        Me.RegisteredApplication = RegisteredApplication
        Me.ControlRole = ControlRole
    End Sub
    ''' <summary>
    ''' Builds a document whose only node is a ContentLaunched element with one attribute per
    ''' property, then returns its OuterXml. Each attribute is appended before its value is set,
    ''' which works because the appended attribute is the same object.
    ''' </summary>
    Function ToXML() As String
        Dim ret As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xnLaunched As Xml.XmlElement
        Dim xaId As Xml.XmlAttribute
        Dim xaUser As Xml.XmlAttribute
        Dim xaMachine As Xml.XmlAttribute
        Dim xaControl As Xml.XmlAttribute
        Dim xaControlRole As Xml.XmlAttribute
        Dim xaContentName As Xml.XmlAttribute
        Dim xaContentUrl As Xml.XmlAttribute
        Dim xaAppName As Xml.XmlAttribute
        Dim xaGroupName As Xml.XmlAttribute
        Dim xaTime As Xml.XmlAttribute
        Dim xaOrigin As Xml.XmlAttribute
        Dim xaContentFile As Xml.XmlAttribute
        Dim xaSearchTerm As Xml.XmlAttribute
        Dim xaSessionTime As Xml.XmlAttribute
        Dim xaRegisteredApp As Xml.XmlAttribute
        xnLaunched = xmlDoc.CreateElement("ContentLaunched")
        xmlDoc.AppendChild(xnLaunched)
        xaId = xmlDoc.CreateAttribute("ID")
        xnLaunched.Attributes.Append(xaId)
        xaId.Value = Me.ID
        xaUser = xmlDoc.CreateAttribute("User")
        xnLaunched.Attributes.Append(xaUser)
        xaUser.Value = Me.User
        xaMachine = xmlDoc.CreateAttribute("Machine")
        xnLaunched.Attributes.Append(xaMachine)
        xaMachine.Value = Me.Machine
        xaContentName = xmlDoc.CreateAttribute("ContentName")
        xnLaunched.Attributes.Append(xaContentName)
        xaContentName.Value = Me.ContentName
        xaContentUrl = xmlDoc.CreateAttribute("ContentURL")
        xnLaunched.Attributes.Append(xaContentUrl)
        xaContentUrl.Value = Me.ContentUrl
        xaAppName = xmlDoc.CreateAttribute("Application")
        xnLaunched.Attributes.Append(xaAppName)
        xaAppName.Value = Me.Application
        xaControl = xmlDoc.CreateAttribute("Control")
        xnLaunched.Attributes.Append(xaControl)
        xaControl.Value = Me.Control
        xaControlRole = xmlDoc.CreateAttribute("ControlRole")
        xnLaunched.Attributes.Append(xaControlRole)
        ' Enum values are stored as integers, so readers must map the numbers back to
        ' AccessibleRole.
        xaControlRole.Value = CType(Me.ControlRole, Int32).ToString
        xaGroupName = xmlDoc.CreateAttribute("Group")
        xnLaunched.Attributes.Append(xaGroupName)
        xaGroupName.Value = Me.Group
        xaTime = xmlDoc.CreateAttribute("Time")
        xnLaunched.Attributes.Append(xaTime)
        ' ToFileTimeUtc gives 100-nanosecond intervals since 1601 UTC and throws for times before
        ' that.
        xaTime.Value = Me.Time.ToFileTimeUtc.ToString
        xaOrigin = xmlDoc.CreateAttribute("Origin")
        xnLaunched.Attributes.Append(xaOrigin)
        xaOrigin.Value = CType(Me.Origin, Int32).ToString
        xaContentFile = xmlDoc.CreateAttribute("ContentFile")
        xnLaunched.Attributes.Append(xaContentFile)
        xaContentFile.Value = Me.ContentFile
        xaSearchTerm = xmlDoc.CreateAttribute("SearchTerm")
        xnLaunched.Attributes.Append(xaSearchTerm)
        ' Only this field is name-encoded, so a space becomes "_x0020_" ("help topic" becomes
        ' "help_x0020_topic"). Readers need XmlConvert.DecodeName to recover it.
        xaSearchTerm.Value = Xml.XmlConvert.EncodeName(Me.SearchTerm)
        xaSessionTime = xmlDoc.CreateAttribute("SessionTime")
        xnLaunched.Attributes.Append(xaSessionTime)
        xaSessionTime.Value = Me.SessionTime.ToString
        xaRegisteredApp = xmlDoc.CreateAttribute("RegisteredApplication")
        xnLaunched.Attributes.Append(xaRegisteredApp)
        xaRegisteredApp.Value = Me.RegisteredApplication
        ret = xmlDoc.OuterXml
        ' ret already holds the string, so dropping the document and forcing a full, blocking
        ' collection does not affect the returned value.
        xmlDoc = Nothing
        GC.Collect()
        Return ret
    End Function

End Class
End Namespace
