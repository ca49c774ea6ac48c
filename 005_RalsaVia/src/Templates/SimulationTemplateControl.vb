' Captures a Windows Forms control as an XML string and rebuilds a live control from that string.
' GetControlValue uses reflection to read a fixed list of property names. It writes only the
' values that differ from a newly built control of the same type, and it records the
' assembly-qualified type so the shared GetControl can recreate the control and set each property
' back. An instance holds a Name, an ID and that XML in Value. The instance GetControl caches the
' rebuilt control until Value changes, and ToXML/FromXML wrap the three fields in an outer
' element.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports System.Reflection
Imports RalsaVia.Classes

Namespace Templates
   <Serializable()> _
    Public Class SimulationTemplateControl
        Private _Name As String = ""
        Private _Value As String = ""
        Private _ID As Guid = Guid.NewGuid
        ''' <summary>
        ''' These cache fields are left out of serialization, so a deserialized instance rebuilds
        ''' its control on its first GetControl call.
        ''' </summary>
        <NonSerialized()> Private _GetControl As Control = Nothing
        <NonSerialized()> Private _GetControlValue As String = ""
        <NonSerialized()> Private _GettingControl As Boolean = False
        ''' <summary>
        ''' Filled on the first [GetType] call and kept from then on, even if Value later changes.
        ''' </summary>
        Private _GetType As String = "" 'use this to store the type

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Takes a snapshot using the default property list; reading c.Name means c must not be
        ''' Nothing.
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

        ''' <summary>
        ''' Built once on first access. The names are lowercase and become the XML element names,
        ''' and their order is the order in which properties are written and later applied on
        ''' rebuild.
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
                    _Properties.Add("Font".ToLower)
                    _Properties.Add("ForeColor".ToLower)
                    _Properties.Add("BackColor".ToLower)
                    _Properties.Add("BorderStyle".ToLower)
                    _Properties.Add("BackgroundImage".ToLower)
                    _Properties.Add("BackgroundImageLayout".ToLower)
                    _Properties.Add("Items".ToLower)
                    _Properties.Add("Value".ToLower)
                    _Properties.Add("Image".ToLower)
                    _Properties.Add("ImageAlign".ToLower)
                    _Properties.Add("BackgroundImage".ToLower)
                    _Properties.Add("BackgroundImageLayout".ToLower)

                    _Properties.Add("RightToLeft".ToLower)
                    _Properties.Add("TabIndex".ToLower)
                    _Properties.Add("TabStop".ToLower)
                    _Properties.Add("Margin".ToLower)
                    _Properties.Add("Padding".ToLower)
                    _Properties.Add("Visible".ToLower)
                    _Properties.Add("Dock".ToLower())
                    _Properties.Add("Anchor".ToLower)
                    _Properties.Add("Cursor".ToLower)

                    'numericupdown
                    _Properties.Add("Minimum".ToLower)
                    _Properties.Add("Maximum".ToLower)

                    'listbox
                    _Properties.Add("DropDownStyle".ToLower)
                    _Properties.Add("DropDownHeight".ToLower)
                    _Properties.Add("DropDownWidth".ToLower)


                    'picturebox
                    _Properties.Add("ImageLocation".ToLower)
                    _Properties.Add("SizeMode".ToLower)
                    _Properties.Add("WaitOnLoad".ToLower)
                    _Properties.Add("ErrorImage".ToLower)
                    _Properties.Add("InitialImage".ToLower)

                    'combo
                    _Properties.Add("SelectedItem".ToLower)

                    'textbox
                    _Properties.Add("PasswordChar".ToLower)

                    'all
                    _Properties.Add("Size".ToLower)
                    _Properties.Add("Location".ToLower)

                    'container / slideshow
                    _Properties.Add("MultiLine".ToLower)
                    _Properties.Add("Scrollbars".ToLower)

                    _Properties.Add("Tag".ToLower)
                End If
                Return _Properties
            End Get
        End Property
        ''' <summary>
        ''' Full names of primitive types that are stored as plain text and restored with
        ''' Convert.ChangeType; any other non-enum value goes through the Classes.Shared XML
        ''' serializer instead.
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

        Public Shared Function GetControlValue(ByVal c As Control, Optional ByVal Properties As List(Of String) = Nothing) As String
            ' Clearing Image changes the caller's control, so a picture loaded from ImageLocation
            ' is written as Nothing and only its location is kept.
            If TypeOf c Is PictureBox Then
                If CType(c, PictureBox).ImageLocation <> "" Then
                    CType(c, PictureBox).Image = Nothing
                End If
            End If
            If Properties Is Nothing Then
                Properties = SimulationTemplateControl.Properties
            End If
            Dim s As New System.Text.StringBuilder()
            ' The root element is the short type name; attribute q carries the encoded
            ' assembly-qualified name that the shared GetControl decodes to recreate the type.
            s.Append("<" & c.GetType.Name & " q=""" & XmlConvert.EncodeName(c.GetType.AssemblyQualifiedName) & """>")

            'used to compare an objects property to a default object of the same type - the
            'point is, if the property is NOT different from a "default" object of the same type
            'there is no reason to bother storing the value
            Dim NewControl As Control = Nothing
            ' If the type cannot be built this way, NewControl stays Nothing and every non-null
            ' property is written, because there is no default to compare against.
            Try
                NewControl = Activator.CreateInstance(c.GetType(), False)
            Catch
            End Try

            For Each p As String In Properties
                ' IgnoreCase lets the lowercase names match properties such as Text or BackColor;
                ' names the type lacks are skipped, so one list serves every control type.
                Dim pI As PropertyInfo = c.GetType.GetProperty(p, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If Not pI Is Nothing Then
                    ' Items passes this check even though it is read-only, because its collection
                    ' is filled item by item rather than assigned.
                    If pI.CanRead = True AndAlso (pI.CanWrite = True _
                     OrElse p.ToLower = "items") Then

                        Try
                            Dim oV As Object = pI.GetValue(c, Nothing)
                            Dim defaultV As Object = Nothing
                            Try
                                If Not NewControl Is Nothing Then defaultV = pI.GetValue(NewControl, Nothing)
                            Catch
                            End Try

                            ' A null value is written as the literal text Nothing, which the
                            ' rebuild reads as "set to Nothing".
                            If oV Is Nothing Then
                                s.Append("<" & p & ">Nothing</" & p & ">")
                                Continue For
                            ElseIf p.ToLower = "items" Then
                                s.Append("<" & p & ">")
                                If TypeOf oV Is IEnumerable Then
                                    ' Each item gets its own ItemN element, numbered from 1; the
                                    ' rebuild ignores these names and adds items in document
                                    ' order.
                                    Dim itemNumber = 1
                                    For Each o In CType(oV, IEnumerable)

                                        oV = o
                                        Try
                                            ' A simple item carries its encoded type name in s and
                                            ' its encoded text, so the string "Red apple" becomes
                                            ' Red_x0020_apple. An item that throws is dropped, but
                                            ' its number is still used up.
                                            If SimpleSerialization.Contains(oV.GetType.FullName) OrElse TypeOf oV Is [Enum] Then
                                                s.Append("<Item" & itemNumber.ToString & " s=""" & XmlConvert.EncodeName(oV.GetType.AssemblyQualifiedName) & """>" & XmlConvert.EncodeName(oV.ToString) & "</Item" & itemNumber.ToString & ">")

                                            Else
                                                s.Append("<Item" & itemNumber.ToString & ">" & Classes.[Shared].XMLSerialize(oV) & "</Item" & itemNumber.ToString & ">")
                                            End If

                                        Catch
                                        End Try
                                        itemNumber = itemNumber + 1
                                    Next
                                End If
                                s.Append("</" & p & ">")
                            ElseIf defaultV Is Nothing OrElse Not defaultV.Equals(oV) Then


                                ' Values equal to the default control's are skipped, so a Button
                                ' whose Enabled is still True writes no enabled element. For a
                                ' property, s="true" only marks the plain-text form, and the
                                ' rebuild converts the text using the property's own type.
                                If SimpleSerialization.Contains(oV.GetType.FullName) OrElse TypeOf oV Is [Enum] Then
                                    s.Append("<" & p & " s=""true"">" & XmlConvert.EncodeName(oV.ToString) & "</" & p & ">")
                                Else
                                    s.Append("<" & p & ">" & Classes.[Shared].XMLSerialize(oV) & "</" & p & ">")
                                End If
                            End If
                        Catch
                            ' Any failure while reading or serializing records the property as
                            ' Nothing, so the rebuild sets it to Nothing instead of leaving the
                            ' default.
                            Try
                                s.Append("<" & p & ">Nothing</" & p & ">")
                            Catch
                            End Try
                        End Try
                    End If
                End If
            Next
            s.Append("</" & c.GetType.Name & ">")

            Return s.ToString
        End Function


        ''' <summary>
        ''' if you call get repeatedly, the answer should be cached unless force is true
        ''' </summary>
        Public Function GetControl(Optional ByVal Force As Boolean = False) As System.Windows.Forms.Control
            ' The cached control is reused only when it was built for the current Value, the
            ' caller is on the thread that owns it, and Force is False; otherwise it is rebuilt.
            If Not _GetControl Is Nothing Then
                'if control's value matches the cached value and we are not forced
                'return the cached control
                If Not _GetControl.InvokeRequired AndAlso Value = _GetControlValue Then
                    If Force = True Then

                    Else
                        Return _GetControl
                    End If
                End If
            End If

            ' Guards against a re-entrant call during the rebuild; such a call skips building and
            ' returns whatever control is cached at that moment.
            If _GettingControl = False Then
                _GettingControl = True
                ' Passing a String resolves to the shared overload, which builds a new control
                ' from the XML.
                _GetControl = GetControl(Value)

                ' Keeping the XML the control was built from is what lets the next call detect a
                ' changed Value.
                _GetControlValue = Value
                _GettingControl = False
            End If
            Return _GetControl
        End Function

        Public Shared Function GetControl(ByVal v As String) As System.Windows.Forms.Control
            Dim x As New XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities.
            x.XmlResolver = Nothing
            Dim c As System.Windows.Forms.Control = Nothing
            Try
                ' An empty string leaves DocumentElement as Nothing, so the function returns
                ' Nothing.
                If Not v = "" Then
                    x.LoadXml(v)
                End If
                If Not x.DocumentElement Is Nothing Then
                    Dim controlType As Type = Type.GetType(XmlConvert.DecodeName(x.DocumentElement.Attributes("q").Value))
                    ' A type that cannot be resolved, or that is not a control, produces Nothing
                    ' instead of an instance.
                    If controlType Is Nothing OrElse Not GetType(System.Windows.Forms.Control).IsAssignableFrom(controlType) Then
                        Return c
                    End If
                    ' Needs a public parameterless constructor; without one the Invoke call throws
                    ' and the outer Catch leads to returning Nothing.
                    c = controlType.GetConstructor(Type.EmptyTypes).Invoke(Nothing)

                    ' Each child element has its own Try, so a property that fails to convert or
                    ' set is skipped and the rest are still applied.
                    For Each d As XmlNode In x.DocumentElement.ChildNodes()
                        Try
                            Dim pN As String = d.Name
                            If pN.ToLower = "items" Then
                                Dim itemsProperty As PropertyInfo = c.GetType.GetProperty(pN, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)
                                ' The existing collection is filled in place through its Add
                                ' method; a type with no Items property throws here, and the
                                ' element is skipped.
                                Dim items As Object = itemsProperty.GetValue(c, Nothing)
                                For Each item As XmlNode In d.ChildNodes

                                    Try
                                        Dim itemValue As Object = Nothing
                                        If Not item.Attributes("s") Is Nothing Then
                                            Dim itemType As Type = Type.GetType(XmlConvert.DecodeName(item.Attributes("s").Value))
                                            ' Only primitive and enum types named in s are
                                            ' rebuilt; an item naming any other type is skipped.
                                            If itemType Is Nothing OrElse Not (SimpleSerialization.Contains(itemType.FullName) OrElse itemType.IsEnum) Then
                                                Continue For
                                            End If
                                            If itemType.IsSubclassOf(GetType(System.Enum)) Then
                                                itemValue = [Enum].Parse(itemType, XmlConvert.DecodeName(item.InnerXml))
                                            Else
                                                itemValue = Convert.ChangeType(XmlConvert.DecodeName(item.InnerXml), itemType)
                                            End If
                                        Else
                                            ' An item without an s attribute is passed back to the
                                            ' Classes.Shared deserializer that matches the
                                            ' serializer used to write it.
                                            itemValue = Classes.[Shared].XMLDeserialize(item.InnerXml)
                                        End If


                                        items.GetType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, items, New Object() {itemValue})
                                    Catch

                                    End Try

                                Next


                                Continue For
                            End If

                            Dim pI As PropertyInfo = c.GetType.GetProperty(pN, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase)
                            Dim propertyValue As Object = Nothing

                            ' Without s, the text Nothing leaves propertyValue as Nothing, so the
                            ' property is set to Nothing.
                            If Not d.InnerXml = "Nothing" OrElse Not d.Attributes("s") Is Nothing Then

                                ' Either the s flag or a primitive or enum property type selects
                                ' text conversion, so <text s="true">Hello_x0020_World</text>
                                ' decodes to "Hello World" and converts to String.
                                If (SimpleSerialization.Contains(pI.PropertyType.FullName) OrElse pI.PropertyType.IsSubclassOf(GetType([Enum]))) OrElse Not d.Attributes("s") Is Nothing Then
                                    'this is a simple value
                                    If pI.PropertyType.IsSubclassOf(GetType([Enum])) Then
                                        propertyValue = [Enum].Parse(pI.PropertyType, XmlConvert.DecodeName(d.InnerXml))
                                    Else
                                        propertyValue = Convert.ChangeType(XmlConvert.DecodeName(d.InnerXml), pI.PropertyType)
                                    End If
                                Else
                                    propertyValue = Classes.[Shared].XMLDeserialize(d.InnerXml)
                                End If
                            End If


                            ' Properties are set in document order, which follows the order of the
                            ' Properties list used when writing.
                            pI.SetValue(c, propertyValue, Nothing)
                        Catch
                        End Try
                    Next
                End If

            Catch
            Finally
                ' The Finally block runs on every path, including the early return for a
                ' non-control type.
                x = Nothing
                GC.Collect()
            End Try

            Return c
        End Function

        ''' <summary>
        ''' Returns the full type name of the rebuilt control; the name is found once by building
        ''' the control and then cached.
        ''' </summary>
        Public Overloads Function [GetType]() As String
            If _GetType = "" Then
                _GetType = GetControl.GetType.ToString
            End If
            Return _GetType
        End Function

        Public Function ToXML() As String
            ' ID and Name are name-encoded so they can be stored as attribute values; FromXML
            ' decodes them.
            Dim xS As String = "<SimulationTemplateControl ID=""" & XmlConvert.EncodeName(ID.ToString) & """ Name=""" & XmlConvert.EncodeName(Name) & """>"
            ' Value is inserted as raw markup, so the control XML becomes a child element, and
            ' FromXML recovers it from InnerXml.
            xS = xS & "<Value>" & Value & "</Value>"
            xS = xS & "</SimulationTemplateControl>"
            Return xS
        End Function

        Public Shared Function FromXML(ByVal x As String) As SimulationTemplateControl
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            Try
                doc.LoadXml(x)

                Dim c As New SimulationTemplateControl
                ' Each field is read in its own Try, so a missing or malformed attribute leaves
                ' that field at its default, such as a new random ID.
                Try
                    c.ID = New Guid(XmlConvert.DecodeName(doc.DocumentElement.Attributes("ID").Value))
                Catch ex As Exception
                End Try
                Try
                    c.Name = XmlConvert.DecodeName(doc.DocumentElement.Attributes("Name").Value)
                Catch ex As Exception
                End Try

                Try
                    c.Value = doc.DocumentElement.SelectSingleNode("Value").InnerXml
                Catch ex As Exception
                End Try

                Return c
            Catch

            Finally
                doc = Nothing
                GC.Collect()
            End Try

            ' Reached only when the input cannot be loaded as XML or a later step escapes to the
            ' outer Catch.
            Return Nothing
        End Function
    End Class
End Namespace
