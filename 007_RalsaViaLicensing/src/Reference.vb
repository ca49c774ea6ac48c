' Defines plain data classes that XmlSerializer maps to and from XML elements in one shared
' service namespace, plus a set of completion-argument classes for asynchronous web service calls.
' The data classes are field-backed properties with no validation, so whatever the XML carries
' lands unchanged in the fields, and missing elements leave fields at their type defaults.
' GHOD_LicenceInfo is the aggregate record: it nests a ResellerDetails object and arrays of
' GHOD_ManagerLicenceKey, GHOD_ClientLicence and further GHOD_LicenceInfo records. Each completion
' class keeps the results array handed to its Friend constructor and exposes only element 0
' through Result, after RaiseExceptionIfNecessary has confirmed that the call neither failed nor
' was cancelled.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' Flat company record with an integer identifier, a name and a reseller flag. XmlType places it in
''' the service namespace for XmlSerializer. Serializable lets runtime formatters store its three
''' private fields directly. DebuggerStepThrough keeps the debugger from stepping into its
''' accessors, and DesignerCategory "code" opens the file in code view rather than a designer.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ralsavia.com/")>  _
Public Class TP_GH_Company
    
    ''' <summary>
    ''' Backing store for CompanyID. It holds 0 until set, and XmlSerializer leaves it at 0 when the
    ''' element is absent from the XML.
    ''' </summary>
    Private companyIDField As Integer
    
    ''' <summary>
    ''' Backing store for CompanyName. It is Nothing until set, so readers of CompanyName must allow
    ''' for a missing name.
    ''' </summary>
    Private companyNameField As String
    
    ''' <summary>
    ''' Backing store for IsReseller. It defaults to False, so an absent element reads as not a
    ''' reseller.
    ''' </summary>
    Private isResellerField As Boolean
    
    '''<remarks/>
    Public Property CompanyID() As Integer
        Get
            Return Me.companyIDField
        End Get
        Set
            ' Setters store the value exactly as given. XmlSerializer calls them while reading
            ' XML, and no range or format rule is applied at this point.
            Me.companyIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CompanyName() As String
        Get
            Return Me.companyNameField
        End Get
        Set
            Me.companyNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IsReseller() As Boolean
        Get
            Return Me.isResellerField
        End Get
        Set
            Me.isResellerField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ralsavia.com/")>  _
Public Class GHOD_ClientLicence
    
    ''' <summary>
    ''' Record for one client installation: an identifier, the ManagerKey it refers to, user, IP
    ''' address and computer name as free text, an Active flag, and install and uninstall
    ''' timestamps. It follows the same field-backed pattern as TP_GH_Company.
    ''' </summary>
    Private idField As Integer
    
    ''' <summary>
    ''' A plain string. Nothing in this class checks that it matches the Key of any
    ''' GHOD_ManagerLicenceKey.
    ''' </summary>
    Private managerKeyField As String
    
    Private userNameField As String
    
    ''' <summary>
    ''' Stored as text rather than an address type, so no parsing or validation happens on
    ''' assignment or deserialization.
    ''' </summary>
    Private iPAddressField As String
    
    Private computerNameField As String
    
    ''' <summary>
    ''' Defaults to False, so a record deserialized without this element reads as inactive.
    ''' </summary>
    Private activeField As Boolean
    
    ''' <summary>
    ''' Date is a value type, so this field can never be Nothing. When it is unset it holds
    ''' Date.MinValue, and XmlSerializer still writes that value out because the class has no
    ''' companion Specified property.
    ''' </summary>
    Private dateInstalledField As Date
    
    ''' <summary>
    ''' Follows the same default rule as DateInstalled. A record whose XML lacks this element
    ''' carries Date.MinValue rather than an empty value, so a test for "no uninstall date" has to
    ''' compare against that minimum.
    ''' </summary>
    Private dateUninstalledField As Date
    
    '''<remarks/>
    Public Property ID() As Integer
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ManagerKey() As String
        Get
            Return Me.managerKeyField
        End Get
        Set
            Me.managerKeyField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property UserName() As String
        Get
            Return Me.userNameField
        End Get
        Set
            Me.userNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IPAddress() As String
        Get
            Return Me.iPAddressField
        End Get
        Set
            Me.iPAddressField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ComputerName() As String
        Get
            Return Me.computerNameField
        End Get
        Set
            Me.computerNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Active() As Boolean
        Get
            Return Me.activeField
        End Get
        Set
            ' Storing True does not touch DateUninstalled or any other field. The two are kept
            ' consistent only by whoever sets them.
            Me.activeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DateInstalled() As Date
        Get
            Return Me.dateInstalledField
        End Get
        Set
            Me.dateInstalledField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DateUninstalled() As Date
        Get
            Return Me.dateUninstalledField
        End Get
        Set
            Me.dateUninstalledField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ralsavia.com/")>  _
Public Class GHOD_ManagerLicenceKey
    
    ''' <summary>
    ''' Record for one key: an identifier, the key text, a user name and computer name, a version
    ''' string, and timestamps for generation, last activation and last deactivation.
    ''' </summary>
    Private idField As Integer
    
    ''' <summary>
    ''' The key text is held verbatim; this class neither formats nor checks it.
    ''' </summary>
    Private keyField As String
    
    Private userNameField As String
    
    Private computerNameField As String
    
    ''' <summary>
    ''' All three Date fields in this class default to Date.MinValue. An element missing from the
    ''' XML therefore cannot be told apart from an explicit minimum date.
    ''' </summary>
    Private dateGeneratedField As Date
    
    Private dateLastActivatedField As Date
    
    ''' <summary>
    ''' The version is an arbitrary string. Comparisons on it are textual unless the caller parses
    ''' it, so "10" sorts before "9".
    ''' </summary>
    Private gHODVersionField As String
    
    ''' <summary>
    ''' Set independently of DateLastActivated. Nothing here orders the two or requires one to be
    ''' later than the other.
    ''' </summary>
    Private dateLastDeActivatedField As Date
    
    '''<remarks/>
    Public Property ID() As Integer
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Key() As String
        Get
            Return Me.keyField
        End Get
        Set
            Me.keyField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property UserName() As String
        Get
            Return Me.userNameField
        End Get
        Set
            Me.userNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ComputerName() As String
        Get
            Return Me.computerNameField
        End Get
        Set
            Me.computerNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DateGenerated() As Date
        Get
            Return Me.dateGeneratedField
        End Get
        Set
            Me.dateGeneratedField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DateLastActivated() As Date
        Get
            Return Me.dateLastActivatedField
        End Get
        Set
            Me.dateLastActivatedField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property GHODVersion() As String
        Get
            Return Me.gHODVersionField
        End Get
        Set
            Me.gHODVersionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DateLastDeActivated() As Date
        Get
            Return Me.dateLastDeActivatedField
        End Get
        Set
            Me.dateLastDeActivatedField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ralsavia.com/")>  _
Public Class ResellerDetails
    
    ''' <summary>
    ''' Minimal reseller reference holding an identifier and a company name. GHOD_LicenceInfo embeds
    ''' one as ResellerDetails next to its own integer ResellerID, and nothing ties the two
    ''' identifiers together.
    ''' </summary>
    Private idField As Integer
    
    Private companyNameField As String
    
    '''<remarks/>
    Public Property ID() As Integer
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CompanyName() As String
        Get
            Return Me.companyNameField
        End Get
        Set
            Me.companyNameField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.ralsavia.com/")>  _
Public Class GHOD_LicenceInfo
    
    ''' <summary>
    ''' Aggregate licence record and the Result type of both GetInfoFromKeyCompletedEventArgs and
    ''' GetInfoFromIDCompletedEventArgs. Like the other data classes it only stores values.
    ''' SeatsLeft and DaysLeft are not derived from TotalSeats, TotalDays or TimeOutDate here; they
    ''' are whatever the XML supplied.
    ''' </summary>
    Private idField As Integer
    
    Private companyNameField As String
    
    ''' <summary>
    ''' TotalSeats and SeatsLeft are independent integers. No check keeps SeatsLeft between 0 and
    ''' TotalSeats, so TotalSeats 5 with SeatsLeft 7 is stored as given.
    ''' </summary>
    Private totalSeatsField As Integer
    
    Private seatsLeftField As Integer
    
    ''' <summary>
    ''' Defaults to Date.MinValue when the element is missing. It is kept separately from TotalDays
    ''' and DaysLeft and is not recomputed from them.
    ''' </summary>
    Private timeOutDateField As Date
    
    Private totalDaysField As Integer
    
    ''' <summary>
    ''' A Single, unlike the Integer TotalDays, so a fractional remainder such as 2.5 days survives
    ''' the round trip. Single carries roughly seven significant digits.
    ''' </summary>
    Private daysLeftField As Single
    
    Private isResellerField As Boolean
    
    ''' <summary>
    ''' An integer reseller reference that sits beside the ResellerDetails object. Either one may be
    ''' set without the other.
    ''' </summary>
    Private resellerIDField As Integer
    
    ''' <summary>
    ''' A nested object that is Nothing until set. When it is Nothing, XmlSerializer omits the
    ''' element, and reading XML without that element leaves it Nothing.
    ''' </summary>
    Private resellerDetailsField As ResellerDetails
    
    ''' <summary>
    ''' The path is kept as text. Nothing here checks that it exists or is well formed.
    ''' </summary>
    Private licencePathField As String
    
    ''' <summary>
    ''' Only a flag. Setting it to True removes nothing from this object or from its nested arrays.
    ''' </summary>
    Private deletedField As Boolean
    
    ''' <summary>
    ''' The three ProductLimitation fields are independent Booleans that default to False. This
    ''' class gives them no combined meaning and no precedence.
    ''' </summary>
    Private productLimitation_AnyContentField As Boolean
    
    Private productLimitation_ScreenCaptureField As Boolean
    
    Private productLimitation_ContentDesignerField As Boolean
    
    ''' <summary>
    ''' False unless it is set directly or supplied in the XML.
    ''' </summary>
    Private ignoreSerialNumberField As Boolean
    
    ''' <summary>
    ''' The array fields are Nothing until assigned, which is different from an empty array.
    ''' XmlSerializer creates an empty array only when the wrapping element is present with no
    ''' items, so code looping over these arrays must check for Nothing first.
    ''' </summary>
    Private managerLicenceKeyInfoField() As GHOD_ManagerLicenceKey
    
    Private clientLicenceInfoField() As GHOD_ClientLicence
    
    ''' <summary>
    ''' This field makes the type recursive, because a GHOD_LicenceInfo can hold further
    ''' GHOD_LicenceInfo records. XmlSerializer handles a tree of them but throws
    ''' InvalidOperationException if an object appears inside its own LinkedCompanies chain, since
    ''' the graph is then circular.
    ''' </summary>
    Private linkedCompaniesField() As GHOD_LicenceInfo
    
    '''<remarks/>
    Public Property ID() As Integer
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CompanyName() As String
        Get
            Return Me.companyNameField
        End Get
        Set
            Me.companyNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalSeats() As Integer
        Get
            Return Me.totalSeatsField
        End Get
        Set
            Me.totalSeatsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SeatsLeft() As Integer
        Get
            Return Me.seatsLeftField
        End Get
        Set
            Me.seatsLeftField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TimeOutDate() As Date
        Get
            Return Me.timeOutDateField
        End Get
        Set
            Me.timeOutDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalDays() As Integer
        Get
            Return Me.totalDaysField
        End Get
        Set
            Me.totalDaysField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DaysLeft() As Single
        Get
            Return Me.daysLeftField
        End Get
        Set
            Me.daysLeftField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IsReseller() As Boolean
        Get
            Return Me.isResellerField
        End Get
        Set
            Me.isResellerField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ResellerID() As Integer
        Get
            Return Me.resellerIDField
        End Get
        Set
            Me.resellerIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ResellerDetails() As ResellerDetails
        Get
            Return Me.resellerDetailsField
        End Get
        Set
            Me.resellerDetailsField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LicencePath() As String
        Get
            Return Me.licencePathField
        End Get
        Set
            Me.licencePathField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Deleted() As Boolean
        Get
            Return Me.deletedField
        End Get
        Set
            Me.deletedField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ProductLimitation_AnyContent() As Boolean
        Get
            Return Me.productLimitation_AnyContentField
        End Get
        Set
            Me.productLimitation_AnyContentField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ProductLimitation_ScreenCapture() As Boolean
        Get
            Return Me.productLimitation_ScreenCaptureField
        End Get
        Set
            Me.productLimitation_ScreenCaptureField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ProductLimitation_ContentDesigner() As Boolean
        Get
            Return Me.productLimitation_ContentDesignerField
        End Get
        Set
            Me.productLimitation_ContentDesignerField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IgnoreSerialNumber() As Boolean
        Get
            Return Me.ignoreSerialNumberField
        End Get
        Set
            Me.ignoreSerialNumberField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
    Public Property ManagerLicenceKeyInfo() As GHOD_ManagerLicenceKey()
        Get
            ' The array items use IsNullable False, so a Nothing entry in this array is skipped
            ' when serializing rather than written as a nil element. For example, a three-element
            ' array with a Nothing in the middle comes back as two elements after a round trip.
            Return Me.managerLicenceKeyInfoField
        End Get
        Set
            ' Stores the caller's array reference itself. Later changes to that array's elements
            ' show through this property.
            Me.managerLicenceKeyInfoField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
    Public Property ClientLicenceInfo() As GHOD_ClientLicence()
        Get
            ' Follows the same item rule as ManagerLicenceKeyInfo: Nothing entries are dropped
            ' when the array is written.
            Return Me.clientLicenceInfoField
        End Get
        Set
            Me.clientLicenceInfoField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LinkedCompanies() As GHOD_LicenceInfo()
        Get
            ' This property has no XmlArrayItem attribute, so its items use the serializer's
            ' default nullable handling instead of the drop-on-Nothing rule of the two arrays
            ' above.
            Return Me.linkedCompaniesField
        End Get
        Set
            Me.linkedCompaniesField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class AddCustomerCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw values of the finished call. Result reads only element 0, and any further elements are
    ''' ignored.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The constructor is Friend, so instances come only from code in this assembly. The base
    ''' constructor records the exception, cancellation flag and caller state that
    ''' RaiseExceptionIfNecessary and the Error, Cancelled and UserState properties later report.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Keeps the array that was passed in, not a copy, so a change to it after construction is
        ' visible through Result.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws a TargetInvocationException wrapping Error when the call failed, or an
            ' InvalidOperationException when it was cancelled. Result is therefore returned only
            ' for a completed call; checking Error and Cancelled first avoids the throw.
            Me.RaiseExceptionIfNecessary
            ' CType to String goes through the Visual Basic runtime conversion. A Nothing element
            ' yields Nothing, and an empty results array throws IndexOutOfRangeException here.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class AddCustomerFromResellerByIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Same layout as AddCustomerCompletedEventArgs: a results array, a Friend constructor, and a
    ''' String Result read from element 0.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base constructor call has to be the first statement in a Visual Basic constructor,
        ' so the completion state is recorded before results is stored.
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Reading Result on a cancelled operation raises InvalidOperationException even when a
            ' results array was stored.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class AddCustomerFromResellerCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' UserState is passed through untouched to the base class. It lets a handler tell apart
    ''' several outstanding calls that finish through the same event.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' A non-String element is converted rather than rejected. For example, results holding
            ' the Integer 42 gives Result "42", while an object with no conversion to String
            ' raises InvalidCastException.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class AddNewKeyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the outcome of one AddNewKey call. Its String Result carries whatever text was
    ''' returned, and this class attaches no meaning to it.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Worked cases: results {"abc"} gives "abc", results {Nothing} gives Nothing, and
            ' results {"abc", "x"} still gives "abc" because only index 0 is read.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetCompaniesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The only completion class here whose Result is an array. Element 0 must be a TP_GH_Company
    ''' array or Nothing.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As TP_GH_Company()
        Get
            ' The exception check comes before the cast, so a failed call reports its own error
            ' instead of a cast failure on missing results.
            Me.RaiseExceptionIfNecessary
            ' A reference cast: a Nothing element gives Nothing rather than an empty array, and an
            ' element of another type throws InvalidCastException. The array returned is the same
            ' one held in results.
            Return CType(Me.results(0),TP_GH_Company())
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetInfoFromKeyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Result is a whole GHOD_LicenceInfo, including its nested key, client and linked-company
    ''' arrays exactly as they were deserialized.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As GHOD_LicenceInfo
        Get
            Me.RaiseExceptionIfNecessary
            ' Nothing passes through this cast, so callers have to handle a Nothing licence record
            ' as well as a thrown exception.
            Return CType(Me.results(0),GHOD_LicenceInfo)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetInfoFromIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Same shape as GetInfoFromKeyCompletedEventArgs, and both yield a GHOD_LicenceInfo, so a
    ''' handler can share its processing between the two events.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As GHOD_LicenceInfo
        Get
            ' Error is tested before Cancelled. A call that both failed and was cancelled
            ' therefore surfaces the failure, as a TargetInvocationException whose InnerException
            ' is the original error.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),GHOD_LicenceInfo)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DeleteCustomerCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' A String results holder. The class only carries the text and gives it no success or failure
    ''' meaning.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Result is recomputed on each read. It checks completion state again and re-reads
            ' element 0, so repeated reads after a failure throw each time.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DeleteKeyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one DeleteKey call. It follows the same layout and rules as the
    ''' other String-returning classes here.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' The Result property is ReadOnly, so after construction the value can change only
            ' through the original results array.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateSeatsByIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateSeatsByID call. A String Result means any seat count the
    ''' service reports arrives as text, and the caller must parse it.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Parsing is left to the caller. For example, a Result of "12" is still the String
            ' "12" and must be converted before any arithmetic.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateSeatsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateSeats call; it has the same layout and rules as the
    ''' UpdateSeatsByID holder.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Throws IndexOutOfRangeException if the constructor was given an empty array, and
            ' NullReferenceException if it was given Nothing.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateTimeOutByIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateTimeOutByID call. The value comes back as a String, not a
    ''' Date, so no date parsing happens here.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Any date text inside the String stays unparsed. The caller chooses the format and
            ' culture when converting it.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateTimeOutCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateTimeOut call; it has the same String-returning shape as
    ''' UpdateTimeOutByIDCompletedEventArgs.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Reading Result is safe to repeat only on success. After an error each read throws
            ' again, because the base state is checked on every read.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateCompanyNameCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateCompanyName call. The returned text is passed through
    ''' without trimming or other changes.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateResellerIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateResellerID call. The identifier-related outcome arrives as
    ''' text, not as an Integer.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class ActivateCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one Activate call. It follows the same pattern of a Friend
    ''' constructor, a stored results array and a guarded Result.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DeActivateCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one DeActivate call. It has a String Result with the same
    ''' cancellation and error checks as Activate.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class OnInstallClientCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one OnInstallClient call. Its String Result is read from element 0
    ''' after the base class confirms success.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class OnUnInstallClientCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one OnUnInstallClient call. It is structurally identical to the
    ''' OnInstallClient holder.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class OnUnInstallClientWithSerialNumberCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one OnUnInstallClientWithSerialNumber call. Its Result, like that of
    ''' OnUnInstallClient, is a single String.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class ActivateClientCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one ActivateClient call. It is kept as its own class so that its
    ''' completion event carries a distinctly typed argument.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UpdateLicenceFilePathCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one UpdateLicenceFilePath call. The String Result is unrelated to
    ''' the LicencePath field of GHOD_LicenceInfo unless the caller links them.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetLicenceFilePathCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one GetLicenceFilePath call. The path arrives as text and is not
    ''' checked against the file system here.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetClientLicensesAsStringCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one GetClientLicensesAsString call. The licences come back packed in
    ''' one String, and any splitting or parsing is up to the caller.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class RemoveClientLicensesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one RemoveClientLicenses call. It has a String Result under the same
    ''' error and cancellation rules as the rest.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class SetClientLicensesFromStringCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the completion of one SetClientLicensesFromString call. Its String Result pairs with
    ''' the text form returned by GetClientLicensesAsStringCompletedEventArgs.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Stores the reference only. A handler that edits the array before reading Result sees its
        ' own edit.
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' The completion state is checked before element 0 is touched, so a cancelled call
            ' never reaches the cast below.
            Me.RaiseExceptionIfNecessary
            ' Nothing converts to Nothing, and an IConvertible value such as a number becomes its
            ' text. Any other object type raises InvalidCastException.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
