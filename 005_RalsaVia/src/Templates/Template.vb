Imports System.Windows.Forms
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports RalsaVia.Classes
Imports System.Drawing
Imports System.Web
Imports System.Reflection

Namespace Templates
    ''' <summary>The base of the lesson content templates.</summary>
    <Serializable()> _
    Public Class Template
        ''' <summary>
        ''' Name starts as an empty string rather than Nothing, so string comparisons on a new
        ''' template need no null check.
        ''' </summary>
        Public Property Name As String = ""
    End Class

    ''' <summary>
    ''' Holds one form control as an XML snapshot in Value, together with its name, scoring and
    ''' results settings and its events. The live control is rebuilt from Value only when asked for
    ''' and then cached, and ToXML and FromXML carry the whole record as a single XML string.
    ''' </summary>
    <Serializable()> _
    Public Class FormTemplateControl
        Private _Name As String = ""
        Private _Value As String = ""
        Private _AutoEnable As Boolean = False
        Private _ResultsInclusion As eFormTemplateControlResultsInclusion = eFormTemplateControlResultsInclusion.None
        Private _ScoringInclusion As eFormTemplateControlScoringInclusion = eFormTemplateControlScoringInclusion.Check
        Private _Events As New FormTemplateControlEventCollection
        ''' <summary>
        ''' Each construction gets a fresh Guid. FromXML overwrites it with the stored ID whenever
        ''' that attribute parses.
        ''' </summary>
        Private _ID As Guid = Guid.NewGuid

        ''' <summary>
        ''' The cache fields: the control last built from Value, the Value it was built from, and a
        ''' flag that is set while a rebuild runs. They are NonSerialized, so a binary copy carries
        ''' only Value and the cache is rebuilt on first use.
        ''' </summary>
        <NonSerialized()> Private _GetControl As Control = Nothing
        <NonSerialized()> Private _GetControlValue As String = ""
        <NonSerialized()> Private _GettingControl As Boolean = False
        ''' <summary>
        ''' Caches the type name returned by the shadowed GetType. It is serialized, unlike the
        ''' fields above.
        ''' </summary>
        Private _GetType As String = ""

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Captures a live control: its name plus an XML snapshot built from the default property
        ''' list. The shared GetControlValue may clear a PictureBox's Image on the control passed
        ''' in, so the caller's control can change.
        ''' </summary>
        Public Sub New(ByVal c As Control)

            Name = c.Name
            Value = GetControlValue(c)

        End Sub

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal value As String)
                _Value = value
            End Set
        End Property

        Public Property AutoEnable() As Boolean
            Get
                Return _AutoEnable
            End Get
            Set(ByVal value As Boolean)
                _AutoEnable = value
            End Set
        End Property


        Public Property ResultsInclusion() As eFormTemplateControlResultsInclusion
            Get
                Return _ResultsInclusion
            End Get
            Set(ByVal value As eFormTemplateControlResultsInclusion)
                _ResultsInclusion = value
            End Set
        End Property

        Public Property ScoringInclusion() As eFormTemplateControlScoringInclusion
            Get
                Return _ScoringInclusion
            End Get
            Set(ByVal value As eFormTemplateControlScoringInclusion)
                _ScoringInclusion = value
            End Set
        End Property

        ''' <summary>
        ''' The getter never returns Nothing. If the field is ever Nothing, it creates and keeps an
        ''' empty collection first.
        ''' </summary>
        Public ReadOnly Property Events() As FormTemplateControlEventCollection
            Get
                If Not _Events Is Nothing Then
                    Return _Events
                Else
                    _Events = New FormTemplateControlEventCollection
                    Return _Events
                End If
            End Get
        End Property

        ''' <summary>
        ''' Names are stored in lower case. Lookups use IgnoreCase, and these lowercase spellings
        ''' become the element names in the XML, which GetControl reads back case-insensitively.
        ''' Entries are written in list order.
        ''' </summary>
        <NonSerialized()> Private Shared _Properties As List(Of String) = Nothing
        Public Shared ReadOnly Property Properties() As List(Of String)
            Get
                If _Properties Is Nothing Then
                    _Properties = New List(Of String)
                    _Properties.Add("AutoSize".ToLower)
                    _Properties.Add("Enabled".ToLower)
                    _Properties.Add("Left".ToLower)
                    _Properties.Add("Top".ToLower)
                    _Properties.Add("Width".ToLower)
                    _Properties.Add("Height".ToLower)
                    _Properties.Add("Text".ToLower)
                    _Properties.Add("TextAlign".ToLower)
                    _Properties.Add("TextImageRelation".ToLower)
                    _Properties.Add("Checked".ToLower)
                    _Properties.Add("CheckAlign".ToLower)
                    _Properties.Add("Font".ToLower) 'Used by Label, Button, CheckBox, ComboBox, RadioButton, ListBox
                    _Properties.Add("ForeColor".ToLower) 'Used by Label, Button, CheckBox, ComboBox, RadioButton, ListBox
                    _Properties.Add("BackColor".ToLower) 'used by most
                    _Properties.Add("BorderStyle".ToLower) 'used by TextBox, PictureBox
                    _Properties.Add("BackgroundImage".ToLower) 'used by most
                    _Properties.Add("BackgroundImageLayout".ToLower) 'used by most
                    _Properties.Add("Items".ToLower) 'Used by ComboBox, ListBox
                    _Properties.Add("Value".ToLower) 'Used by DateTimePicker
                    _Properties.Add("Image".ToLower) 'Used by Button, PictureBox
                    _Properties.Add("ImageAlign".ToLower) 'Used by Button, PictureBox
                    _Properties.Add("BackgroundImage".ToLower) 'Used by PictureBox
                    _Properties.Add("BackgroundImageLayout".ToLower) 'Used by PictureBox
                    _Properties.Add("RightToLeft".ToLower)
                    _Properties.Add("TabIndex".ToLower)
                    _Properties.Add("TabStop".ToLower)
                    _Properties.Add("Margin".ToLower)
                    _Properties.Add("Padding".ToLower)
                    _Properties.Add("Visible".ToLower)
                    _Properties.Add("Dock".ToLower)
                    _Properties.Add("Anchor".ToLower)
                    _Properties.Add("Cursor".ToLower)
                    _Properties.Add("Minimum".ToLower)
                    _Properties.Add("Maximum".ToLower)
                    _Properties.Add("DropDownStyle".ToLower)
                    _Properties.Add("DropDownHeight".ToLower)
                    _Properties.Add("DropDownWidth".ToLower)
                    _Properties.Add("ImageLocation".ToLower)
                    _Properties.Add("SizeMode".ToLower)
                    _Properties.Add("WaitOnLoad".ToLower)
                    _Properties.Add("ErrorImage".ToLower)
                    _Properties.Add("InitialImage".ToLower)
                    _Properties.Add("SelectedItem".ToLower)
                    _Properties.Add("PasswordChar".ToLower)
                    _Properties.Add("Size".ToLower)
                    _Properties.Add("Location".ToLower)
                    _Properties.Add("MultiLine".ToLower)
                    _Properties.Add("Scrollbars".ToLower)
                End If
                Return _Properties
            End Get
        End Property

        ''' <summary>
        ''' Full type names whose values are written as plain encoded text with an s attribute
        ''' instead of going through XMLSerialize. Enums are treated as simple by separate type
        ''' checks.
        ''' </summary>
        <NonSerialized()> Private Shared _SimpleSerialization As List(Of String) = Nothing
        Public Shared ReadOnly Property SimpleSerialization() As List(Of String)
            Get
                If _SimpleSerialization Is Nothing Then
                    _SimpleSerialization = New List(Of String)
                    _SimpleSerialization.Add(GetType(String).FullName)
                    _SimpleSerialization.Add(GetType(Integer).FullName)
                    _SimpleSerialization.Add(GetType(Short).FullName)
                    _SimpleSerialization.Add(GetType(Long).FullName)
                    _SimpleSerialization.Add(GetType(Boolean).FullName)
                    _SimpleSerialization.Add(GetType(Double).FullName)
                    _SimpleSerialization.Add(GetType(Single).FullName)
                End If
                Return _SimpleSerialization
            End Get
        End Property

        Public Property ID() As Guid
            Get
                Return _ID
            End Get
            Set(ByVal value As Guid)
                _ID = value
            End Set
        End Property

        'Creates XML based on the control and properties
        Public Shared Function GetControlValue(ByVal c As Control, Optional ByVal Properties As List(Of String) = Nothing) As String

            'Clear the image when an image location is set so the image data is not serialized to the template
            If TypeOf c Is PictureBox AndAlso DirectCast(c, PictureBox).ImageLocation <> "" Then
                ' Because the picture comes back from ImageLocation on rebuild, the image bytes
                ' are left out of the XML.
                DirectCast(c, PictureBox).Image = Nothing
            End If

            ' With no list given, the shared Properties list is used, so every caller gets the
            ' same property set by default.
            If Properties Is Nothing Then Properties = FormTemplateControl.Properties
            Dim mXML As New System.Text.StringBuilder
            ' The root element takes the type's short name. Its q attribute holds the encoded
            ' assembly-qualified name, which GetControl passes to Type.GetType to recreate the
            ' same control type.
            mXML.Append("<" & c.GetType.Name & " q=""" & XmlConvert.EncodeName(c.GetType.AssemblyQualifiedName) & """>")

            ' A fresh default instance gives a baseline, so only properties that differ from a new
            ' control are written. If it can't be created (it needs a public parameterless
            ' constructor), NewC stays Nothing and every readable property is written.
            Dim NewC As Control = Nothing
            Try
                NewC = Activator.CreateInstance(c.GetType, False)
            Catch
            End Try

            For Each s As String In Properties
                ' Names this control type lacks give Nothing and are skipped silently, which lets
                ' one list serve every kind of control.
                Dim pi As PropertyInfo = c.GetType.GetProperty(s, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If Not pi Is Nothing AndAlso pi.CanRead Then
                    ' Items has no setter on ComboBox or ListBox, so it is let through anyway. Its
                    ' contents are written one by one and later restored through the collection's
                    ' Add method.
                    If pi.CanWrite OrElse s.ToLower = "items" Then
                        Try
                            Dim Value As Object = pi.GetValue(c, Nothing)
                            Dim NewValue As Object = Nothing
                            Try
                                If Not NewC Is Nothing Then
                                    NewValue = pi.GetValue(NewC, Nothing)
                                End If
                            Catch
                            End Try
                            ' A Nothing value is written as the literal text "Nothing" with no s
                            ' attribute. GetControl reads that combination back as Nothing.
                            If Value Is Nothing Then
                                mXML.Append("<" & s & ">Nothing</" & s & ">")
                                Continue For
                            End If
                            If s.ToLower = "items" Then
                                mXML.Append("<" & s & ">")
                                If TypeOf Value Is IEnumerable Then
                                    ' Items are named Item1, Item2 and so on. The counter also
                                    ' advances when an item fails and is skipped, so numbers can
                                    ' have gaps. GetControl ignores the names and adds the items
                                    ' in document order.
                                    Dim iCount As Integer = 1
                                    For Each oValue As Object In CType(Value, IEnumerable)
                                        Value = oValue
                                        Try
                                            ' Simple items carry their own assembly-qualified type
                                            ' name in s, so a list mixing strings and integers
                                            ' converts each item back to its own type. Other items
                                            ' are embedded as the output of [Shared].XMLSerialize.
                                            If SimpleSerialization.Contains(Value.GetType.FullName) OrElse TypeOf Value Is [Enum] Then
                                                'Simple
                                                mXML.Append("<Item" & iCount.ToString & " s=""" & XmlConvert.EncodeName(Value.GetType.AssemblyQualifiedName) & """>" & XmlConvert.EncodeName(Value.ToString) & "</Item" & iCount.ToString & ">")
                                            Else
                                                'Complex
                                                mXML.Append("<Item" & iCount.ToString & ">" & [Shared].XMLSerialize(Value) & "</Item" & iCount.ToString & ">")
                                            End If
                                        Catch
                                        End Try
                                        iCount += 1
                                    Next
                                End If
                                mXML.Append("</" & s & ">")
                            ElseIf NewValue Is Nothing OrElse Not NewValue.Equals(Value) Then
                                ' The text is XmlConvert.EncodeName of ToString: "Hello World"
                                ' becomes "Hello_x0020_World", and an enum gives its member name.
                                ' The s="true" marker lets a real string value "Nothing" still be
                                ' read back as text.
                                If SimpleSerialization.Contains(Value.GetType.FullName) OrElse TypeOf Value Is [Enum] Then
                                    mXML.Append("<" & s & " s=""true"">" & XmlConvert.EncodeName(Value.ToString) & "</" & s & ">")
                                Else
                                    'Complex
                                    mXML.Append("<" & s & ">" & [Shared].XMLSerialize(Value) & "</" & s & ">")
                                End If
                            End If
                        Catch
                            ' Any failure while reading or writing the property records it as
                            ' "Nothing". On rebuild, GetControl tries to set Nothing on it.
                            Try
                                mXML.Append("<" & s & ">Nothing</" & s & ">")
                            Catch
                            End Try
                        End Try

                    End If

                End If
            Next
            mXML.Append("</" & c.GetType.Name & ">")
            Return mXML.ToString
        End Function

        ''' <summary>
        ''' Returns the cached control and rebuilds it from Value when there is no cache, Value has
        ''' changed since the last build, the cached control reports InvokeRequired, or Force is
        ''' True. While a rebuild is running, a re-entrant call returns the current cache, which may
        ''' be Nothing, instead of starting another.
        ''' </summary>
        Public Function GetControl(Optional ByVal Force As Boolean = False) As Control
            If Not _GetControl Is Nothing AndAlso (_GetControl.InvokeRequired OrElse Value <> _GetControlValue OrElse Force = True) Then
                If Not _GettingControl Then
                    _GettingControl = True
                    _GetControl = FormTemplateControl.GetControl(Value)
                    _GetControlValue = Value
                    _GettingControl = False
                End If
            ElseIf _GetControl Is Nothing Then
                If Not _GettingControl Then
                    _GettingControl = True
                    _GetControl = FormTemplateControl.GetControl(Value)
                    _GetControlValue = Value
                    _GettingControl = False
                End If
            End If
            Return _GetControl
        End Function

        ''' <summary>
        ''' Rebuilds a control from XML made by the shared GetControlValue. An empty string, a q
        ''' type that is missing or not a Control, or malformed XML gives Nothing. Each child
        ''' element is applied in its own Try, so one bad property is skipped without stopping the
        ''' rest.
        ''' </summary>
        Public Shared Function GetControl(ByVal v As String) As Control
            Dim xD As New XmlDocument
            Dim c As Control = Nothing
            Try
                If v <> "" Then
                    xD.LoadXml(v)
                End If
                If Not xD.DocumentElement Is Nothing Then
                    Dim t As Type = Type.GetType(XmlConvert.DecodeName(xD.DocumentElement.Attributes("q").Value))
                    If t Is Nothing OrElse Not GetType(Control).IsAssignableFrom(t) Then Return c
                    ' Needs a public parameterless constructor. Any exception here lands in the
                    ' outer Catch and returns Nothing.
                    c = t.GetConstructor(System.Type.EmptyTypes).Invoke(Nothing) ' Call constructor explicitly 
                    For Each xN As XmlNode In xD.DocumentElement.ChildNodes
                        Try
                            Dim s As String = xN.Name
                            If s.ToLower = "items" Then
                                ' Items are added to the new control's existing collection. Items
                                ' with an s attribute are parsed as enums or converted with
                                ' Convert.ChangeType from the decoded text. Items without it go
                                ' through [Shared].XMLDeserialize.
                                Dim pi As PropertyInfo = c.GetType.GetProperty(s, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                                Dim items As Object = pi.GetValue(c, Nothing)
                                For Each xN2 As XmlNode In xN.ChildNodes
                                    Try
                                        Dim Value As Object = Nothing
                                        If Not xN2.Attributes("s") Is Nothing Then
                                            Dim ct As Type = Type.GetType(XmlConvert.DecodeName(xN2.Attributes("s").Value))
                                            If ct.IsSubclassOf(GetType([Enum])) Then 'Check to see if ENUM
                                                Value = [Enum].Parse(ct, XmlConvert.DecodeName(xN2.InnerXml))
                                            Else
                                                Value = Convert.ChangeType(XmlConvert.DecodeName(xN2.InnerXml), ct)
                                            End If
                                        Else
                                            Value = [Shared].XMLDeserialize(xN2.InnerXml)
                                        End If
                                        items.GetType.InvokeMember("Add", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.InvokeMethod, Nothing, items, New Object() {Value})
                                    Catch
                                    End Try
                                Next
                            Else
                                Dim pi As PropertyInfo = c.GetType.GetProperty(s, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                                Dim Value As Object = Nothing
                                ' For "Nothing" text without an s attribute, Value stays Nothing
                                ' and is still passed to SetValue. Otherwise the enum check comes
                                ' first. For example, <text s="true">Hello_x0020_World</text>
                                ' decodes to "Hello World" and converts to String, while a
                                ' non-simple type with no s attribute is deserialized from the
                                ' inner XML.
                                If xN.InnerXml <> "Nothing" OrElse Not xN.Attributes("s") Is Nothing Then
                                    If SimpleSerialization.Contains(pi.PropertyType.FullName) OrElse _
                                        pi.PropertyType.IsSubclassOf(GetType([Enum])) OrElse _
                                        Not xN.Attributes("s") Is Nothing Then
                                        'Simple or Enum
                                        If pi.PropertyType.IsSubclassOf(GetType([Enum])) Then 'Check to see if ENUM
                                            Value = [Enum].Parse(pi.PropertyType, XmlConvert.DecodeName(xN.InnerXml))
                                        Else
                                            Value = Convert.ChangeType(XmlConvert.DecodeName(xN.InnerXml), pi.PropertyType)
                                        End If
                                    Else
                                        'Complex
                                        Value = [Shared].XMLDeserialize(xN.InnerXml)
                                    End If
                                End If
                                pi.SetValue(c, Value, Nothing)
                            End If
                        Catch
                        End Try
                    Next
                End If
            Catch
            Finally
                xD = Nothing
                ' Runs after every call, on success as well as failure.
                GC.Collect()
            End Try
            Return c
        End Function

        ''' <summary>
        ''' Reads the answer from the rebuilt or cached control. The result type depends on the
        ''' control: Text for TextBox or Label, Checked as the string "True" or "False" for
        ''' RadioButton, Checked as a Boolean for CheckBox, SelectedItem for ComboBox or ListBox, a
        ''' Decimal for NumericUpDown, and Nothing for any other type. Changes made to the cached
        ''' control are seen here until Value changes and triggers a rebuild.
        ''' </summary>
        Public Function GetControlValue() As Object
            Dim force As Boolean = False
            If Not GetControl(False) Is Nothing Then
                force = GetControl(False).InvokeRequired()
            End If
            Dim c As Control = GetControl(force)
            If TypeOf c Is TextBox OrElse TypeOf c Is Label Then Return c.Text
            If TypeOf c Is RadioButton Then Return CType(c, RadioButton).Checked.ToString
            If TypeOf c Is CheckBox Then Return CType(c, CheckBox).Checked
            If TypeOf c Is ComboBox Then Return CType(c, ComboBox).SelectedItem
            If TypeOf c Is ListBox Then Return CType(c, ListBox).SelectedItem
            If TypeOf c Is NumericUpDown Then Return CType(c, NumericUpDown).Value
            Return Nothing
        End Function

        ''' <summary>
        ''' Shadows Object.GetType and returns a String. Once the name is cached it is kept, even if
        ''' Value later holds a different control type.
        ''' </summary>
        Public Shadows Function [GetType]() As String
            If _GetType = "" Then _GetType = GetControl(False).GetType.ToString
            Return _GetType
        End Function

        ''' <summary>
        ''' Called through a FormTemplateControl reference, c.GetType is this shadowed version, so
        ''' both controls must have the same type name. The property to compare comes from the
        ''' control's DefaultPropertyAttribute, except that ComboBox and ListBox use SelectedIndex,
        ''' and the two values are compared as strings. For example, two ComboBoxes both at index 2
        ''' give "2" = "2", so True. Any exception or a type with no default property gives False.
        ''' </summary>
        Public Function ScoringCompare(ByVal c As RalsaVia.Templates.FormTemplateControl) As Boolean
            Try
                If c Is Nothing OrElse c.GetType <> Me.GetType Then Return False
                Dim Property_ As String = ""
                Dim Attributes() As Object = c.GetControl(False).GetType.GetCustomAttributes(GetType(System.ComponentModel.DefaultPropertyAttribute), True)
                If Attributes.Length > 0 Then Property_ = CType(Attributes(0), System.ComponentModel.DefaultPropertyAttribute).Name
                If TypeOf c.GetControl(False) Is ComboBox OrElse TypeOf c.GetControl(False) Is ListBox Then
                    Property_ = "SelectedIndex" 'Override to use index as there can be multiples with the same text
                End If
                If Property_ <> "" Then Return c.GetControl(False).GetType.GetProperty(Property_).GetValue(c.GetControl(False), Nothing).ToString = Me.GetControl(False).GetType.GetProperty(Property_).GetValue(Me.GetControl(False), Nothing).ToString
            Catch
            End Try
            Return False
        End Function

        Public Function ToXML() As String
            ' Enum settings are stored as integers, and ID and Name are name-encoded. FromXML
            ' reads these same attributes back, decoding the strings and turning the integers back
            ' into enums.
            Dim x As String = "<FormTemplateControl ID=""" & XmlConvert.EncodeName(ID.ToString) & """ Name=""" & XmlConvert.EncodeName(Name) & """ ResultsInclusion=""" & CInt(ResultsInclusion).ToString & """ ScoringInclusion=""" & CInt(ScoringInclusion).ToString & """ AutoEnable=""" & AutoEnable.ToString & """>"

            'Serialize events
            x &= "<Events>"
            ' Events are binary-serialized and stored as Base64 text inside the XML. The Events
            ' getter never returns Nothing, so the serialization always runs.
            Dim MS As New MemoryStream
            Dim BF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            If Not Events Is Nothing Then
                BF.Serialize(MS, Events)
            End If
            MS.Seek(0, SeekOrigin.Begin)
            x &= Convert.ToBase64String(MS.GetBuffer)
            x &= "</Events>"


            'Save value
            x &= "<Value>" & Value & "</Value>"

            ' Value is inserted without escaping, so the control's XML becomes child elements.
            ' FromXML takes it back out through InnerXml.
            x &= "</FormTemplateControl>"
            Try
                MS.Flush()
                MS.Dispose()
                GC.Collect()
            Catch
            End Try
            Return x
        End Function

        ''' <summary>
        ''' Rebuilds a record from ToXML output. Each field is read in its own Try, so a missing or
        ''' bad attribute keeps the constructor's default, such as a fresh Guid or an empty Name.
        ''' Only XML that fails to load returns Nothing.
        ''' </summary>
        Public Shared Function FromXML(ByVal x As String) As FormTemplateControl
            Dim xD As New XmlDocument
            Try
                xD.LoadXml(x)

                Dim uFTC As New FormTemplateControl

                'Load general
                Try
                    uFTC.ID = New Guid(XmlConvert.DecodeName(xD.DocumentElement.Attributes("ID").Value))
                Catch
                End Try
                Try
                    uFTC.Name = XmlConvert.DecodeName(xD.DocumentElement.Attributes("Name").Value)
                Catch
                End Try
                Try
                    ' The integer converts implicitly to the enum. A non-numeric value throws and
                    ' leaves the default in place.
                    uFTC.ResultsInclusion = CInt(xD.DocumentElement.Attributes("ResultsInclusion").Value)
                Catch
                End Try
                Try
                    uFTC.ScoringInclusion = CInt(xD.DocumentElement.Attributes("ScoringInclusion").Value)
                Catch
                End Try

                'Load auto enable
                Try
                    ' AutoEnable is optional. Without the attribute the field stays False.
                    If Not xD.DocumentElement.Attributes("AutoEnable") Is Nothing Then
                        uFTC.AutoEnable = CBool(xD.DocumentElement.Attributes("AutoEnable").Value)
                    End If
                Catch
                End Try

                'Deserialize events
                Try
                    Dim D() As Byte
                    Dim M As New MemoryStream
                    D = Convert.FromBase64String(xD.DocumentElement.SelectSingleNode("Events").InnerText)
                    M.Write(D, 0, D.Length)
                    M.Seek(0, SeekOrigin.Begin)
                    Dim BF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    ' The binder is assigned before Deserialize, so it handles type resolution
                    ' during that call. If anything here fails, _Events keeps the empty collection
                    ' made in the field initializer.
                    BF.Binder = New XMLSerializerBinder
                    uFTC._Events = BF.Deserialize(M)
                Catch
                End Try

                'Load Value
                Try
                    ' Takes the inner XML, which is the control snapshot that ToXML embedded, so
                    ' GetControl can rebuild from it directly.
                    uFTC.Value = xD.DocumentElement.SelectSingleNode("Value").InnerXml
                Catch
                End Try


                Return uFTC
            Catch
            Finally
                xD = Nothing
                GC.Collect()
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' One named event with a behaviour and free-form Data. It is Serializable because ToXML runs
    ''' event collections through BinaryFormatter, which also needs whatever Data holds to be
    ''' serializable.
    ''' </summary>
    <Serializable()> _
    Public Class FormTemplateControlEvent
        Private _Name As String = ""
        Private _Behaviour As eFormTemplateControlEventBehviour = eFormTemplateControlEventBehviour.None
        Private _Data As Object = Nothing

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Data starts as Nothing here and is set only through the Data property.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Behaviour As eFormTemplateControlEventBehviour)

            _Name = Name
            _Behaviour = Behaviour

        End Sub

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Public Property Behaviour() As eFormTemplateControlEventBehviour
            Get
                Return _Behaviour
            End Get
            Set(ByVal value As eFormTemplateControlEventBehviour)
                _Behaviour = value
            End Set
        End Property

        Public Property Data() As Object
            Get
                Return _Data
            End Get
            Set(ByVal value As Object)
                _Data = value
            End Set
        End Property
    End Class

End Namespace
