Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml

Namespace Classes
'=======================================================
<System.Serializable()> Public Class Assessment
    Implements Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Parameterless construction relies on the property initialisers below: a fresh random ID,
    ''' empty strings, DateCreated set to the current time, and empty step and instruction lists.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Function ToMetaData() As AssessmentMetadata
        ' Takes ID and Revision as they are now; ToXML raises Revision on every call, so metadata
        ' taken before a save reports the revision from before that save.
        Return New AssessmentMetadata(ID, Revision)
    End Function
    ''' <summary>
    ''' BinaryFormatter calls this constructor because the class implements ISerializable. It pairs
    ''' with GetObjectData: each stored entry is matched by name to an instance field and written
    ''' back by reflection. Entries with no matching field are ignored. A field with no entry keeps
    ''' its initialiser value, because VB field initialisers also run in this constructor.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        Dim t As Type = Me.GetType
        Dim fi As Reflection.FieldInfo
        Dim sName As String
        Dim obj As Runtime.Serialization.SerializationEntry

        'iterate along the members of this class and fill WITH the stored values
        'For each field
        Do Until t.BaseType Is Nothing
            ' A fresh enumerator is taken at each level, so every stored entry is tried against
            ' the fields of every type in the hierarchy.
            Dim si As Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator

            Do While si.MoveNext
                obj = si.Current

                'get field name
                sName = obj.Name
                ' Only the part after the first plus sign is kept. For example, "X+_Name" is
                ' looked up as "_Name", and "A+B+C" as "B".
                If sName.Contains("+") Then
                    sName = sName.Split(New Char() {"+"c})(1)
                End If

                'Try To get the field matching this name from this type
                fi = t.GetField(sName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                ' SetValue throws ArgumentException when the stored value's type does not fit the
                ' field. The handler below converts only integer drawing types to their
                ' floating-point counterparts.
                Try
                    If fi Is Nothing = False Then
                        fi.SetValue(Me, obj.Value)
                    End If
                Catch arg As System.ArgumentException
                    ' Example: a stored Size(10, 20) meant for a SizeF field is written as
                    ' SizeF(10, 20). Point to PointF and Rectangle to RectangleF are handled the
                    ' same way. Any other mismatch leaves the field at its initial value.
                    If fi.FieldType Is GetType(SizeF) AndAlso TypeOf obj.Value Is Size Then
                        fi.SetValue(Me, New SizeF(CType(obj.Value, Size).Width, CType(obj.Value, Size).Height))
                    ElseIf fi.FieldType Is GetType(PointF) AndAlso TypeOf obj.Value Is Point Then
                        fi.SetValue(Me, New PointF(CType(obj.Value, Point).X, CType(obj.Value, Point).Y))
                    ElseIf fi.FieldType Is GetType(RectangleF) AndAlso TypeOf obj.Value Is Rectangle Then
                        fi.SetValue(Me, New RectangleF(CType(obj.Value, Rectangle).X, CType(obj.Value, Rectangle).Y, CType(obj.Value, Rectangle).Width, CType(obj.Value, Rectangle).Height))
                    End If
                Catch ex As Exception

                End Try
            Loop
            t = t.BaseType
        Loop
    End Sub
    ''' <summary>
    ''' ToXML raises this event with an empty ByRef string. Any text a handler writes into it
    ''' becomes the License attribute as given. If every handler leaves it empty, the stored License
    ''' property is used instead.
    ''' </summary>
    Public Shared Event GetLicenseInformation(ByRef Info As String)
    '----------------------------------------------------------------------------------------------------------------
    Public Property ID As Guid = Guid.NewGuid
    Public Property Name As String = ""
    Public Property Author As String = ""
    Public Property DateCreated As Date = Now
    ''' <summary>
    ''' UpdateMaxScore multiplies the number of entries here by the "Preferred" auto-score.
    ''' </summary>
    Public Property Steps As New List(Of [Step])
    Public ReadOnly Property Instructions As New InstructionCollection
    Private _ScoreSheets As Dictionary(Of Integer, Instruction) = Nothing
    ''' <summary>
    ''' The backing field starts as Nothing, and a stored null is also restored as Nothing. The
    ''' getter creates the dictionary on first read in either case, so callers never see Nothing.
    ''' </summary>
    Public ReadOnly Property ScoreSheets As Dictionary(Of Integer, Instruction)
        Get
            If _ScoreSheets Is Nothing Then _ScoreSheets = New Dictionary(Of Integer, Instruction)
            Return _ScoreSheets
        End Get
    End Property
    Private _Icons As New Dictionary(Of String, Image)
    ''' <summary>
    ''' Guards against a Nothing backing field, which can come back from deserialization when a null
    ''' was stored.
    ''' </summary>
    Public ReadOnly Property Icons As Dictionary(Of String, Image)
        Get
            If _Icons Is Nothing Then _Icons = New Dictionary(Of String, Image)
            Return _Icons
        End Get
    End Property
    Private _Overview As String = ""
    Public Property Overview As String
        Get
            ' In VB, comparing a String with Nothing treats Nothing and "" as equal. This line
            ' therefore turns a null field into "" and leaves an empty one as it is; either way
            ' the getter never returns Nothing.
            If _Overview = Nothing Then _Overview = ""
            Return _Overview
        End Get
        Set(ByVal value As String)
            _Overview = value
        End Set
    End Property
    Private _Objectives As String = ""
    Public Property Objectives As String
        Get
            ' Same null-to-empty normalisation as Overview.
            If _Objectives = Nothing Then _Objectives = ""
            Return _Objectives
        End Get
        Set(ByVal value As String)
            _Objectives = value
        End Set
    End Property
    Public Property CompletionTime As Integer = 0
    Public Property ShowCompletionTime As Boolean = False
    Private _Tracking As New AssessmentTracking
    Public Property Tracking As AssessmentTracking
        Get
            If _Tracking Is Nothing Then _Tracking = New AssessmentTracking
            Return _Tracking
        End Get
        Set(ByVal value As AssessmentTracking)
            _Tracking = value
        End Set
    End Property
    ''' <summary>
    ''' Stays at -1 until something assigns it; UpdateMaxScore is the member here that does so.
    ''' </summary>
    Public Property MaximumScore As Double = -1   'when set, this is the max score to attained for 100% to be met
    Private _AutoScoring As New Dictionary(Of String, Double)
    ''' <summary>
    ''' When the dictionary is Nothing or empty, the getter rebuilds it with four defaults: 10, 8, 6
    ''' and 4 for the preferred step and the first three alternatives. Clearing it therefore
    ''' restores the defaults on the next read. The keys follow the same form as Step.Type, which
    ''' returns "Preferred" or an ordinal suffix followed by " Alternative".
    ''' </summary>
    Public ReadOnly Property AutoScoring As Dictionary(Of String, Double)
        Get
            If _AutoScoring Is Nothing OrElse _AutoScoring.Count = 0 Then
                _AutoScoring = New Dictionary(Of String, Double)
                _AutoScoring.Add("Preferred", 10)
                _AutoScoring.Add("1st Alternative", 8)
                _AutoScoring.Add("2nd Alternative", 6)
                _AutoScoring.Add("3rd Alternative", 4)
            End If
            Return _AutoScoring
        End Get
    End Property
    Private _AutoScoringReverse As Dictionary(Of Double, String) = Nothing
    ''' <summary>
    ''' Built on first read and then cached. Changes made to AutoScoring afterwards are not
    ''' reflected. When two keys share a score, the first key enumerated wins, and later keys with
    ''' that score are skipped.
    ''' </summary>
    Public ReadOnly Property AutoScoringReverse As Dictionary(Of Double, String)
        Get
            If _AutoScoringReverse Is Nothing AndAlso AutoScoring IsNot Nothing Then
                ' The keys are copied into an array so the loop walks a fixed snapshot while the
                ' getter reads AutoScoring(k) for each key.
                Dim _Keys(AutoScoring.Count - 1) As String
                AutoScoring.Keys.CopyTo(_Keys, 0)
                _AutoScoringReverse = New Dictionary(Of Double, String)
                For Each k As String In _Keys
                    If Not _AutoScoringReverse.ContainsKey(AutoScoring(k)) Then _AutoScoringReverse.Add(AutoScoring(k), k)

                Next
                _Keys = Nothing
            End If
            Return _AutoScoringReverse
        End Get
    End Property
    Public ReadOnly Property HighScore As Double
        Get
            ' Returns the first value in the dictionary's enumeration order. With the four
            ' defaults, inserted from highest to lowest, that is 10.
            Dim d(AutoScoring.Count - 1) As Double
            AutoScoring.Values.CopyTo(d, 0)
            If d.Length > 0 Then Return d(0)
            Return 10
        End Get
    End Property
    Public ReadOnly Property LowScore As Double
        Get
            ' Returns the last value in enumeration order. With the defaults that is 4, the third
            ' alternative's score.
            Dim d(AutoScoring.Count - 1) As Double
            AutoScoring.Values.CopyTo(d, 0)
            If d.Length > 0 Then Return d(d.Length - 1)
            Return 4
        End Get
    End Property
    ''' <summary>
    ''' On save, an empty handler result plus a non-empty value here causes this value to be
    ''' encrypted and base64-encoded into the XML. On load, FromXML overwrites it with the decrypted
    ''' text or with "Invalid".
    ''' </summary>
    Public Property License As String = ""          'License the assessment was created with (converted to base64)
    Public Property ShowLicenseAgreement As Boolean = False
    Private _AlternativeCaptureMode As New List(Of String)
    Public ReadOnly Property AlternativeCaptureMode As List(Of String)
        Get
            If _AlternativeCaptureMode Is Nothing Then _AlternativeCaptureMode = New List(Of String)
            Return _AlternativeCaptureMode
        End Get
    End Property
    '----------------------------------------------------------------------------------------------------------------
    Public Shared Property LastData As String = ""                  'contains XML data for the last assessment that failed to parse correctly
    ''' <summary>
    ''' Only Save sets or clears this: it is reset to Nothing at the start of each Save and holds
    ''' the exception when Save returns False.
    ''' </summary>
    Public Shared Property LastError As Exception = Nothing         'the last exception raised
    ''' <summary>
    ''' Raised by one inside ToXML before serialising, so the saved bytes and the Revision attribute
    ''' both carry the new count.
    ''' </summary>
    Public Property Revision As Integer = 0                         'Used to version this assessment
    '----------------------------------------------------------------------------------------------------------------
    Public Function ToXML() As String
        Dim _License As String = ""
        ' Fallback version text, kept when the assembly's file version cannot be read below.
        Dim _Version As String = "4.0.0.0"
        'ask user for their license information
        RaiseEvent GetLicenseInformation(_License)

        ' A license supplied by a handler takes priority. The stored License is encrypted only
        ' when the handler leaves the text empty. If both are empty, the attribute is written
        ' empty.
        If _License = "" AndAlso License <> "" Then     'whilst in dev mode, we save the license used to create this assessment
            _License = Convert.ToBase64String([Shared].EncryptData(License))
        End If

        Try
            _Version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().CodeBase.Replace("file:///", "").Replace("/", "\")).FileVersion
        Catch
        End Try
        ' The increment happens before serialisation, so even Clone, which calls ToXML, raises the
        ' revision of the original object.
        Revision += 1
        Dim ms As New IO.MemoryStream
        Dim xf As New BinaryFormatter
        ' Serialisation goes through GetObjectData below, which writes the private fields by name.
        xf.Serialize(ms, Me)
        ms.Seek(0, IO.SeekOrigin.Begin)

        ' XmlConvert.EncodeName escapes characters that are not valid in an XML name. This covers
        ' the base64 symbols '+', '/' and '=' and a leading digit, which become _xHHHH_ sequences.
        ' FromXML undoes this with DecodeName before base64-decoding.
        Dim Result As String = "<Assessment ID=""" & ID.ToString & """  Version=""" & _Version & """ Revision=""" & Revision.ToString & """ License=""" & XmlConvert.EncodeName(_License) & """><![CDATA[ " & Convert.ToBase64String(ms.GetBuffer) & "]]></Assessment>"
        GC.Collect()
        Return Result
    End Function
    ''' <summary>
    ''' Rebuilding the object is left to XMLSerializer(Of Assessment). The license is then read
    ''' straight from the raw text by string search. Outcomes: decrypted text when the attribute
    ''' decodes; "Invalid" when decoding fails or yields empty text; "Invalid" when a Version
    ''' attribute exists without a License attribute; left as deserialised when neither attribute is
    ''' present.
    ''' </summary>
    Public Shared Function FromXML(ByVal XML As String) As Assessment
        Dim RVal As Assessment = XMLSerializer(Of Assessment).FromXML(XML)
        If RVal Is Nothing = False AndAlso XML.Contains("License=""") Then
            Try
                ' Example: for License="abc", IStart points at 'a' and the next quote lies three
                ' characters on, so "abc" is extracted. IndexOf finds the first occurrence, and
                ' ToXML writes the attributes before the CDATA body.
                Dim IStart As Integer = XML.IndexOf("License=""") + "License=""".Length
                RVal.License = [Shared].DecryptData(Convert.FromBase64String(XmlConvert.DecodeName(XML.Substring(IStart, XML.IndexOf("""", IStart) - IStart))))
                ' An attribute that decrypts to empty text is treated the same as one that fails
                ' to decode.
                If RVal.License = "" Then RVal.License = "Invalid"

            Catch
                RVal.License = "Invalid"
            End Try
        ElseIf RVal Is Nothing = False AndAlso XML.Contains("Version=""") Then
            'we have a version, but no license! Converted from an older version, but now needs a license.
            RVal.License = "Invalid"
        End If

        GC.Collect()
        Return RVal
    End Function
    ''' <summary>
    ''' Writes the ToXML output with File.WriteAllText. Because of that, saving also raises
    ''' GetLicenseInformation and bumps Revision. Failures come back as False with the exception in
    ''' LastError, not as a thrown error.
    ''' </summary>
    Public Function Save(ByVal Filename As String) As Boolean
        Try
            LastError = Nothing
            IO.File.WriteAllText(Filename, ToXML)
            Return True
        Catch ex As Exception
            LastError = ex
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads text through [Shared].DownloadString, locates the Assessment element
    ''' case-insensitively, and passes it to FromXML. The loop runs at most twice. The second pass
    ''' happens only for a filename containing ".html", retried with the terminator
    ''' "&lt;/Assessment&gt;--&gt;". The function returns Nothing when no Assessment element is
    ''' found.
    ''' </summary>
    Public Shared Function Load(ByVal Filename As String) As Assessment
        Dim Result As String
        Dim Terminator As String = ""
        While True
            Result = [Shared].DownloadString(Filename, Terminator)
            ' Strips a fixed three-character prefix from the start of the text before searching
            ' for the element.
            If Result.StartsWith("ï»¿") Then
                Result = Result.Substring("ï»¿".Length)
            End If

            ' Resets the return value on each pass, so a pass that finds nothing leaves Nothing to
            ' return.
            Load = Nothing
            If Result.ToLower.IndexOf("<assessment ") <> -1 Then
                [Shared].ErrorInfo &= vbCrLf & vbCrLf & "Parsing downloaded data"
                ' Drops any wrapper text in front of the element. The search is case-insensitive
                ' because both sides are lower-cased.
                Result = Result.Substring(Result.ToLower.IndexOf("<assessment "))        'trim anything before the start of the assessemnt data
                ' Text with no closing tag gets "]]></Assessment>" appended, which closes both the
                ' CDATA section and the element. Example: "<Assessment ID=...><![CDATA[ QUJD"
                ' becomes "...QUJD]]></Assessment>". Anything after the last closing tag is then
                ' cut.
                If Result.ToLower.LastIndexOf("</assessment>") = -1 Then Result &= "]]></Assessment>"
                Result = Result.Substring(0, Result.ToLower.LastIndexOf("</assessment>") + "</assessment>".Length) 'trim any text after the end of the assessment data

                Dim XDoc As New System.Xml.XmlDocument
                ' With no resolver, the parser does not fetch external resources such as DTDs
                ' referenced by the text.
                XDoc.XmlResolver = Nothing
                Try
                    ' A parse failure is appended to [Shared].ErrorInfo and not rethrown;
                    ' processing continues with the document as it stands.
                    XDoc.LoadXml(Result)

                Catch ex As Exception
                    [Shared].ErrorInfo &= vbCrLf & vbCrLf & ex.ToString
                End Try

                If XDoc Is Nothing AndAlso [Shared].ErrorInfo <> "" Then Throw New Exception([Shared].ErrorInfo)
                If XDoc Is Nothing Then Throw New Exception("The assessment appears to be corrupt")

                ' _LastData is the backing field of the shared LastData property, set here to the
                ' trimmed text about to be parsed.
                _LastData = Result
                ' FromXML receives the document's re-serialised OuterXml, not the raw trimmed
                ' string.
                Load = FromXML(XDoc.OuterXml)
                Try
                    ' Replaces the parsed tree with a one-element document before the reference is
                    ' dropped and a collection is forced.
                    XDoc.InnerXml = "<a/>"
                Catch

                End Try
                XDoc = Nothing
                GC.Collect()
                Exit While
            ElseIf Filename.ToLower.Contains(".html") AndAlso Terminator = "" Then
                [Shared].ErrorInfo &= vbCrLf & vbCrLf & "Initial download of: " & Result
                Terminator = "</Assessment>-->"
            Else
                ' Records the failure together with the previous LastData in the shared error
                ' text; the function then returns Nothing.
                [Shared].ErrorInfo &= vbCrLf & vbCrLf & "Parsing failure: " & _LastData
                Exit While
            End If
        End While

        ' Overwrites LastData with the final downloaded or trimmed text, whatever the outcome.
        _LastData = Result
    End Function
    ''' <summary>
    ''' A deep copy made by a full ToXML/FromXML round trip. Side effects: GetLicenseInformation is
    ''' raised, this object's Revision goes up, and the copy's License becomes decrypted text or
    ''' "Invalid". The copy keeps the same ID, so it is = to the original.
    ''' </summary>
    Public Function Clone() As Assessment
        Return FromXML(ToXML())
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Sub UpdateMaxScore()
        ' Example: 5 steps with a "Preferred" score of 10 give a maximum of 50. If "Preferred" has
        ' been removed while other keys remain, the lookup throws KeyNotFoundException, because
        ' AutoScoring refills only when empty.
        _MaximumScore = Steps.Count * AutoScoring("Preferred")
    End Sub
    Public Shared Operator =(ByVal a As Assessment, ByVal b As Assessment) As Boolean
        ' Two non-null assessments are equal when their IDs match. Otherwise only a reference
        ' check is left: Nothing = Nothing is True, and an instance = Nothing is False.
        If a Is Nothing = False AndAlso b Is Nothing = False Then Return a.ID = b.ID
        Return a Is b
    End Operator
    Public Shared Operator <>(ByVal a As Assessment, ByVal b As Assessment) As Boolean
        ' Mirror of =: differing IDs for two instances, otherwise True unless both sides are the
        ' same reference or both are Nothing.
        If a Is Nothing = False AndAlso b Is Nothing = False Then Return a.ID <> b.ID
        Return Not (a Is b)
    End Operator
    ''' <summary>
    ''' Writes every instance field found on the runtime type under its raw name, which the
    ''' deserialising constructor matches. Skipped: fields marked NonSerialized, and non-null
    ''' reference values whose type lacks SerializableAttribute. Null values and all value types are
    ''' written. A field that throws is left out without stopping the rest.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        Dim o As Object
        For Each f As Reflection.FieldInfo In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If f.GetCustomAttributes(GetType(NonSerializedAttribute), False).Length = 0 Then
                Try
                    o = f.GetValue(Me)
                    'skip reference values that cannot be serialized
                    If o IsNot Nothing AndAlso Not o.GetType.IsValueType AndAlso o.GetType.GetCustomAttributes(GetType(SerializableAttribute), True).Length = 0 Then Continue For
                    info.AddValue(f.Name, o)
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' One step of an assessment. It holds the actions to perform and a collection of alternative
    ''' steps, and each alternative records this step as its Owner. Implementing iAction lets a Step
    ''' own alternatives just as an Action can.
    ''' </summary>
    <Serializable()> Public Class [Step]
        Implements iAction

        ''' <summary>
        ''' WithEvents lets the Handles clauses below stamp Owner on items added through the
        ''' collections' own Add and Insert members.
        ''' </summary>
        Private WithEvents _Actions As New ActionCollection
        Private WithEvents _Alternatives As New StepCollection
        Private _Owner As iAction = Nothing

        Public Sub New()

        End Sub

        Public ReadOnly Property Actions As ActionCollection
            Get
                Return _Actions
            End Get
        End Property
        ''' <summary>
        ''' Exposed through iAction so an alternative can find its position under its owner in the
        ''' Type property.
        ''' </summary>
        Public ReadOnly Property Alternatives As StepCollection Implements iAction.Alternatives
            Get
                Return _Alternatives
            End Get
        End Property

        Public Property Owner As iAction Implements iAction.Owner
            Get
                Return _Owner
            End Get
            Set(ByVal value As iAction)
                _Owner = value
            End Set
        End Property
        ''' <summary>
        ''' Returns "Preferred" when the step has no owner or is not among the owner's alternatives.
        ''' Otherwise it returns GetDateSuffix(index + 1) followed by " Alternative"; the first
        ''' alternative is at index 0, so it passes 1. Steps held directly in Assessment.Steps get
        ''' no Owner from these handlers, so they report "Preferred".
        ''' </summary>
        Public ReadOnly Property Type As String
            Get
                If Owner Is Nothing Then Return "Preferred"
                Dim d = Owner.Alternatives.IndexOf(Me)
                If d <> -1 Then Return [Shared].GetDateSuffix(d + 1) & " Alternative"
                Return "Preferred"
            End Get
        End Property
        ''' <summary>
        ''' Owner is set when an action arrives through ActionCollection.Add or Insert. Removing an
        ''' action does not clear it.
        ''' </summary>
        Private Sub Actions_Added(ByVal sender As Object, ByVal e As ActionEventArgs) Handles _Actions.ActionAdded
            e.Action.Owner = Me
        End Sub
        Private Sub Actions_Inserted(ByVal sender As Object, ByVal e As ActionEventArgs) Handles _Actions.ActionInserted
            e.Action.Owner = Me
        End Sub
        ''' <summary>
        ''' Alternatives added through StepCollection.Add take this step as Owner, which Step.Type
        ''' relies on.
        ''' </summary>
        Private Sub Alternatives_Added(ByVal sender As Object, ByVal e As StepEventArgs) Handles _Alternatives.StepAdded
            e.Step.Owner = Me
        End Sub
        ''' <summary>
        ''' Raised only by StepCollection.Inret, not by the inherited Insert.
        ''' </summary>
        Private Sub Alternatives_Inserted(ByVal sender As Object, ByVal e As StepEventArgs) Handles _Alternatives.StepInserted
            e.Step.Owner = Me
        End Sub
    End Class
    'delegate needed for the instruction properties editing
    Public Class ActionEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Index stays -1 unless the two-argument constructor supplies the insertion position.
        ''' </summary>
        Private _Action As Action = Nothing
        Public Sub New(ByRef a As Action)
            _Action = a
        End Sub
        Public Sub New(ByRef a As Action, ByVal i As Integer)
            Me.New(a)
            _Index = i
        End Sub
        Public ReadOnly Property Action As Action
            Get
                Return _Action
            End Get
        End Property
        Private _Index As Integer = -1
        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A list of actions that announces changes. Only the three members below raise events, and
    ''' each does so after the base list has changed. They shadow rather than override, so a call
    ''' made through a List(Of Action) reference, or through AddRange, RemoveAt or Clear, raises
    ''' nothing.
    ''' </summary>
    <Serializable()> Public Class ActionCollection
        Inherits List(Of Action)

        Public Event ActionAdded(ByVal sender As Object, ByVal e As ActionEventArgs)
        Public Event ActionInserted(ByVal sender As Object, ByVal e As ActionEventArgs)
        Public Event ActionRemoved(ByVal sender As Object, ByVal e As ActionEventArgs)
        Public Overloads Sub Add(ByVal a As Action)
            MyBase.Add(a)
            RaiseEvent ActionAdded(Me, New ActionEventArgs(a))
        End Sub
        Public Overloads Sub Insert(ByVal i As Integer, ByVal a As Action)
            MyBase.Insert(i, a)
            RaiseEvent ActionInserted(Me, New ActionEventArgs(a, i))
        End Sub
        Public Overloads Sub Remove(ByVal a As Action)
            MyBase.Remove(a)
            ' Raised whether or not the action was actually in the list, since the result of
            ' MyBase.Remove is not checked.
            RaiseEvent ActionRemoved(Me, New ActionEventArgs(a))
        End Sub
    End Class

    'delegate needed for the instruction properties editing
    Public Class StepEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Index stays -1 unless the two-argument constructor supplies it.
        ''' </summary>
        Private _Step As [Step] = Nothing
        Public Sub New(ByRef a As [Step])
            _Step = a
        End Sub
        Public Sub New(ByRef a As [Step], ByVal i As Integer)
            Me.New(a)
            _Index = i
        End Sub
        Public ReadOnly Property [Step] As [Step]
            Get
                Return _Step
            End Get
        End Property
        Private _Index As Integer = -1
        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Step counterpart of ActionCollection. Add, Inret and Remove raise events; inherited mutators
    ''' raise none.
    ''' </summary>
    <Serializable()> Public Class StepCollection
        Inherits List(Of [Step])

        Public Event StepAdded(ByVal sender As Object, ByVal e As StepEventArgs)
        Public Event StepInserted(ByVal sender As Object, ByVal e As StepEventArgs)
        Public Event StepRemoved(ByVal sender As Object, ByVal e As StepEventArgs)
        Public Overloads Sub Add(ByVal a As [Step])
            MyBase.Add(a)
            RaiseEvent StepAdded(Me, New StepEventArgs(a))
        End Sub
        ''' <summary>
        ''' Calls the inherited List.Insert and then raises StepInserted with the position. This is
        ''' the only path that notifies the owner's Alternatives_Inserted handlers.
        ''' </summary>
        Public Overloads Sub Inret(ByVal i As Integer, ByVal a As [Step])
            Insert(i, a)
            RaiseEvent StepInserted(Me, New StepEventArgs(a, i))
        End Sub
        Public Overloads Sub Remove(ByVal a As [Step])
            MyBase.Remove(a)
            RaiseEvent StepRemoved(Me, New StepEventArgs(a))
        End Sub
    End Class
    ''' <summary>
    ''' One recorded user input. Its Type decides what Data holds, and the editing, comparison and
    ''' display methods below depend on that: a WindowInformation for clicks and selects, a
    ''' two-element WindowInformation array for drags, a KeyInformation for KeyPress, and a List(Of
    ''' Object) of KeyInformation for Type.
    ''' </summary>
    <Serializable()> Public Class Action
        Implements Runtime.Serialization.ISerializable
        Implements iAction

        Public Enum eType
            Click
            DoubleClick
            RightClick
            RightDoubleClick
            Drag
            RightDrag
            [Select]
            RightSelect
            [Type]
            KeyPress
        End Enum
        Public Sub New()

        End Sub
        Public Sub New(ByVal Type As eType)
            Me.Type = Type
        End Sub
        ''' <summary>
        ''' Sets each stored entry on the field of the same name. An entry with no matching field
        ''' makes GetField return Nothing, and the resulting exception is swallowed along with any
        ''' type mismatch.
        ''' </summary>
        Public Sub New(ByVal si As Runtime.Serialization.SerializationInfo, ByVal sc As Runtime.Serialization.StreamingContext)
            Dim fv As Runtime.Serialization.SerializationEntry
            Dim obj As Runtime.Serialization.SerializationInfoEnumerator = si.GetEnumerator
            While obj.MoveNext
                fv = obj.Current
                Try
                    Me.GetType.GetField(fv.Name, Reflection.BindingFlags.GetField Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).SetValue(Me, fv.Value)
                Catch

                End Try

            End While
        End Sub
        ''' <summary>
        ''' Set while txtKeyPress_KeyDown pushes key values into the panel controls, so the change
        ''' handlers do not write those same values back into the edit box's KeyInformation.
        ''' </summary>
        Private _NoLoop As Boolean = False
        ''' <summary>
        ''' Raised by operator = before comparing two single windows. A handler may set the ByRef
        ''' flag, which is passed as the fifth argument of WindowInformation.Equals.
        ''' </summary>
        Public Shared Event IgnoreControlName(ByVal a As WindowInformation, ByVal b As WindowInformation, ByRef i As Boolean)
        Private _Data As Object = Nothing
        Public Property Data As Object
            Get
                Return _Data
            End Get
            Set(ByVal value As Object)
                _Data = value
            End Set
        End Property
        Public Property Type As eType = eType.Click
        Private WithEvents _Alternatives As New StepCollection
        Public ReadOnly Property Alternatives As StepCollection Implements iAction.Alternatives
            Get
                Return _Alternatives
            End Get
        End Property
        Public ReadOnly Property Content As New List(Of Object)
        ''' <summary>
        ''' Stamped with the current time when the action is created.
        ''' </summary>
        Public Property Time As DateTime = Now
        Private _Owner As iAction = Nothing
        Public Property Owner As iAction Implements iAction.Owner
            Get
                Return _Owner
            End Get
            Set(ByVal value As iAction)
                _Owner = value
            End Set
        End Property
        ''' <summary>
        ''' Starts at -1 until a score is assigned.
        ''' </summary>
        Private _Score As Double = -1
        Public Property Score As Double
            Get
                Return _Score
            End Get
            Set(ByVal value As Double)
                _Score = value
            End Set
        End Property
        ''' <summary>
        ''' Alternatives of an action are owned by the action, so their Type is computed from this
        ''' action's Alternatives list.
        ''' </summary>
        Private Sub Alternatives_Added(ByVal sender As Object, ByVal e As StepEventArgs) Handles _Alternatives.StepAdded
            e.Step.Owner = Me
        End Sub

        Private Sub Alternatives_Inserted(ByVal sender As Object, ByVal e As StepEventArgs) Handles _Alternatives.StepInserted
            e.Step.Owner = Me
        End Sub

        ''' <summary>
        ''' Two non-null actions must share a Type, and Data is then compared according to its
        ''' shape. Data of any other shape, including Nothing on both sides, leaves the Type match
        ''' as the answer. For example, two Click actions with no Data are equal. With a Nothing
        ''' operand, only the reference check remains.
        ''' </summary>
        Public Shared Operator =(ByVal a As Action, ByVal b As Action) As Boolean
            Dim bEqual As Boolean = a Is Nothing = False AndAlso b Is Nothing = False
            If bEqual Then
                bEqual = a.Type = b.Type
                If bEqual Then
                    If TypeOf (a.Data) Is WindowInformation AndAlso TypeOf (b.Data) Is WindowInformation Then
                        Dim ignoreControl As Boolean = False
                        Try
                            ' A handler that throws is ignored; the flag keeps whatever value it
                            ' had at that point.
                            RaiseEvent IgnoreControlName(CType(a.Data, WindowInformation), CType(b.Data, WindowInformation), ignoreControl)
                        Catch

                        End Try
                        If CType(a.Data, WindowInformation).ID.Contains("Accept All Changes") Then

                        End If
                        Return CType(a.Data, WindowInformation).Equals(CType(b.Data, WindowInformation), 0, False, -1, ignoreControl, True)
                    ElseIf TypeOf (a.Data) Is WindowInformation() AndAlso TypeOf (b.Data) Is WindowInformation() Then
                        ' Drag data: the arrays must have the same length and equal elements. The
                        ' fifth Equals argument is always False here, so IgnoreControlName affects
                        ' only single-window comparisons.
                        Dim _a() As WindowInformation = CType(a.Data, WindowInformation())
                        Dim _b() As WindowInformation = CType(b.Data, WindowInformation())
                        bEqual = _a.Length = _b.Length
                        If bEqual Then
                            For n As Integer = 0 To _a.Length - 1
                                ' After the first mismatch, AndAlso skips the remaining Equals
                                ' calls; the loop runs on without comparing.
                                bEqual = bEqual AndAlso _a(n).Equals(_b(n), 0, False, -1, False, True)
                            Next
                        End If
                    ElseIf TypeOf (a.Data) Is KeyInformation AndAlso TypeOf (b.Data) Is KeyInformation Then
                        Return CType(a.Data, KeyInformation).Equals(CType(b.Data, KeyInformation))
                    ElseIf TypeOf (a.Data) Is List(Of Object) AndAlso TypeOf (b.Data) Is List(Of Object) Then
                        Dim _a As List(Of Object) = CType(a.Data, List(Of Object))
                        Dim _b As List(Of Object) = CType(b.Data, List(Of Object))
                        bEqual = _a.Count = _b.Count
                        If bEqual Then
                            For n As Integer = 0 To _a.Count - 1
                                ' Each element's own Equals is used, so elements whose type does
                                ' not override it compare by reference.
                                bEqual = bEqual AndAlso _a(n).Equals(_b(n))
                            Next
                        End If
                    End If
                End If
                Return bEqual
            End If
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As Action, ByVal b As Action) As Boolean
            ' Defined through =, so the Type check, the Data rules and the IgnoreControlName event
            ' all apply here too.
            Return Not (a = b)
        End Operator
        Public Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
            ' Unlike Assessment.GetObjectData, no field is filtered. Owner and Alternatives are
            ' written too, and a field that cannot be added is silently left out.
            For Each f As Reflection.FieldInfo In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
                Try : info.AddValue(f.Name, f.GetValue(Me)) : Catch : End Try
            Next
        End Sub
        ''' <summary>
        ''' Builds the editor for Data as a flat array made of groups of three controls: a bold
        ''' caption label, an input box, and a collapsible "More Properties" panel.
        ''' SetEditControls(c()) reads the same array back by position, with the input box at n*3+1
        ''' and the panel at n*3+2. The caption is renamed to match the action type.
        ''' </summary>
        Public Function GetEditControls(ByVal Offset As Point) As Control()
            Dim RVal(-1) As Control
            Dim y As Integer = Offset.Y
            If Type = eType.Click OrElse Type = eType.Select OrElse Type = eType.RightClick OrElse Type = eType.RightSelect OrElse Type = eType.DoubleClick OrElse Type = eType.RightDoubleClick Then       'Window Information
                If Data Is Nothing = False AndAlso TypeOf (Data) Is WindowInformation Then
                    Dim c() As Control = GetEditControls(Offset, CType(Data, WindowInformation))
                    If Type = eType.Select Then c(0).Text = "Select From"
                    If Type = eType.RightClick Then c(0).Text = "Right Click"
                    If Type = eType.RightSelect Then c(0).Text = "Right Select"
                    If Type = eType.DoubleClick Then c(0).Text = "Double Click"
                    If Type = eType.RightDoubleClick Then c(0).Text = "Right Double Click"
                    ' Grows RVal by the length of c and copies c into the new tail. Example: RVal
                    ' empty and c of length 3 gives RVal length 3, and n runs 0 to 2 reading c(n -
                    ' 0).
                    ReDim Preserve RVal(RVal.Length + c.Length - 1)
                    For n As Integer = RVal.Length - c.Length To RVal.Length - 1
                        RVal(n) = c(n - (RVal.Length - c.Length))
                    Next
                End If
            ElseIf Type = eType.Drag OrElse Type = eType.RightDrag Then
                ' Only a two-element array is edited. Anything else yields no controls, which
                ' SetEditControls then indexes past.
                If Data Is Nothing = False AndAlso TypeOf (Data) Is WindowInformation() AndAlso CType(Data, WindowInformation()).Length = 2 Then
                    Dim c() As Control = GetEditControls(Offset, CType(Data, WindowInformation())(0))       'we are translating the coordinates, so the destinatation click point is not needed
                    If Type = eType.Drag Then c(0).Text = "Drag"
                    If Type = eType.RightDrag Then c(0).Text = "Right Drag"
                    ReDim Preserve RVal(RVal.Length + c.Length - 1)
                    For n As Integer = RVal.Length - c.Length To RVal.Length - 1
                        RVal(n) = c(n - (RVal.Length - c.Length))
                    Next
                    ' The target window's group is placed 80 pixels lower, giving six controls in
                    ' all: source group, then target group.
                    c = GetEditControls(New Point(Offset.X, Offset.Y + 80), CType(Data, WindowInformation())(1)) 'this is the window into which the source is dragged
                    c(0).Text = "To"
                    ReDim Preserve RVal(RVal.Length + c.Length - 1)
                    For n As Integer = RVal.Length - c.Length To RVal.Length - 1
                        RVal(n) = c(n - (RVal.Length - c.Length))
                    Next
                End If
            ElseIf Type = eType.KeyPress Then
                ' Data must be a KeyInformation. Nothing or another type throws, through the cast
                ' or through the helper reading KeyDisplayString.
                Dim c() As Control = GetEditControls(Offset, CType(Data, KeyInformation))
                ReDim Preserve RVal(RVal.Length + c.Length - 1)
                For n As Integer = RVal.Length - c.Length To RVal.Length - 1
                    RVal(n) = c(n - (RVal.Length - c.Length))
                Next
            ElseIf Type = eType.Type Then   'multiple key information
                Dim b As Boolean = False
                ' Data must be a List(Of Object); For Each over Nothing throws. Non-key elements
                ' add no controls but still advance y by 80. SetEditControls indexes the array by
                ' list position, so the two line up only when every element is a KeyInformation.
                For Each o In CType(Data, List(Of Object))
                    If TypeOf (o) Is KeyInformation Then
                        Dim c() As Control = GetEditControls(New Point(Offset.X, y), CType(o, KeyInformation))
                        ' The first key keeps the caption "Press"; later keys read "then Press".
                        If b Then c(0).Text = "then Press"
                        ReDim Preserve RVal(RVal.Length + c.Length - 1)
                        For n As Integer = RVal.Length - c.Length To RVal.Length - 1
                            RVal(n) = c(n - (RVal.Length - c.Length))
                        Next
                        b = True
                    End If
                    y += 80
                Next
            End If
            Return RVal
        End Function
        ''' <summary>
        ''' Copies edited values back into Data, using the array layout from GetEditControls. For
        ''' key actions only the panels are read: the edit box holds a replacement KeyInformation in
        ''' its Tag, and txtKeyPress_KeyDown mirrors its values into the panel, from which they
        ''' reach Data here.
        ''' </summary>
        Public Sub SetEditControls(ByVal c() As Control)
            If Type = eType.KeyPress Then           'single key press
                ' A KeyPress editor must have exactly three controls; any other length leaves Data
                ' untouched.
                If c.Length = 3 Then SetEditControls(c(2), Data)
            ElseIf Type = eType.Type Then
                If Data Is Nothing = False AndAlso TypeOf (Data) Is List(Of Object) Then
                    For n As Integer = 0 To CType(Data, List(Of Object)).Count - 1
                        SetEditControls(c(n * 3 + 2), CType(Data, List(Of Object))(n))
                    Next
                End If
            ElseIf Type = eType.Click OrElse Type = eType.Select OrElse Type = eType.RightClick OrElse Type = eType.RightSelect OrElse Type = eType.DoubleClick OrElse Type = eType.RightDoubleClick Then
                If Data Is Nothing = False AndAlso TypeOf (Data) Is WindowInformation Then
                    If c.Length = 3 Then       'Window Information
                        ' The window ID comes from the plain text box, not from the panel, which
                        ' excludes the ID property.
                        CType(Data, WindowInformation).ID = c(1).Text
                        SetEditControls(c(2), Data)
                    End If
                End If
            ElseIf Type = eType.Drag OrElse Type = eType.RightDrag Then
                If Data Is Nothing = False AndAlso TypeOf (Data) Is WindowInformation() Then
                    For n As Integer = 0 To CType(Data, WindowInformation()).Length - 1
                        ' Window n of a drag takes its ID from c(n*3+1) and its other properties
                        ' from the panel at c(n*3+2).
                        CType(Data, WindowInformation())(n).ID = c(n * 3 + 1).Text
                        SetEditControls(c(n * 3 + 2), CType(Data, WindowInformation())(n))
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Writes each panel input back through the PropertyInfo kept in its Tag. Labels carry no
        ''' Tag, and the expand button's Tag is a Label, so neither matches. A ComboBox gives its
        ''' text, a NumericUpDown its value as Integer, and a CheckBox its Checked state.
        ''' </summary>
        Private Sub SetEditControls(ByVal p As Control, ByVal o As Object)
            For Each c As Control In p.Controls
                If TypeOf (c.Tag) Is Reflection.PropertyInfo Then
                    If TypeOf (c) Is ComboBox Then
                        CType(c.Tag, Reflection.PropertyInfo).SetValue(o, c.Text, Nothing)
                    ElseIf TypeOf (c) Is NumericUpDown Then
                        CType(c.Tag, Reflection.PropertyInfo).SetValue(o, CInt(CType(c, NumericUpDown).Value), Nothing)
                    ElseIf TypeOf (c) Is CheckBox Then
                        CType(c.Tag, Reflection.PropertyInfo).SetValue(o, CType(c, CheckBox).Checked, Nothing)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Builds the three-control group for one key: a "Press" caption, a read-only EditBox
        ''' showing KeyDisplayString with the KeyInformation in its Tag, and a panel with every
        ''' writable KeyInformation property. The change handlers keep the box text in step with
        ''' that panel.
        ''' </summary>
        Private Function GetEditControls(ByVal Offset As Point, ByVal w As KeyInformation) As Control()
            Dim RVal(-1) As Control
            Dim y As Integer = Offset.Y
            Dim l As New Label
            l.AutoSize = False
            ' l.Height is still the label's default height at this point, so only the width is
            ' being fixed to 120.
            l.Size = New Size(120, l.Height)
            l.Font = New Font("Segoe UI", 12, FontStyle.Bold)
            l.ForeColor = Color.FromArgb(50, 100, 150)
            l.Text = "Press"
            l.TextAlign = ContentAlignment.MiddleRight
            l.Location = New Point(Offset.X, y + 2)
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = l
            ' ReadOnly keeps typed characters out of the box. The key itself is captured in
            ' EditBox.ProcessCmdKey and delivered through its KeyDown event.
            Dim t As New EditBox
            t.Font = New Font("Segoe UI", 12)
            t.Text = w.KeyDisplayString
            t.Multiline = True
            t.Width = 250
            t.Height = 29
            t.BackColor = Color.White
            t.Tag = w
            t.Location = New Point(Offset.X + 130, y)
            t.AcceptsTab = True
            t.ReadOnly = True
            AddHandler t.KeyDown, AddressOf txtKeyPress_KeyDown
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = t
            y += 34
            Dim p As Panel = GetAdvancedPanel()
            '== prepare the remap
            Dim Re As New Dictionary(Of String, String)
            Re.Add("v", "ASCII Code")
            Re.Add("c", "Control")
            Re.Add("a", "Alt")
            Re.Add("s", "Shift")
            Re.Add("vk", "Virtual KeyCode")
            ' Panel rows start at y = 35, below the 30-pixel header. Inside the panel, index 0 is
            ' the button and 1 its label, then label/input pairs follow from index 2. The
            ' hard-coded indices 3, 5, 7, 9 and 11 in the key handlers assume this layout and
            ' KeyInformation's property order. A property of any type other than String, Integer
            ' or Boolean adds a label with no input and shifts every later index.
            Dim c() As Control = GetEditControls(New Point(0, 35), w, New String() {}, Re)
            For Each k As Control In c
                If TypeOf (k) Is NumericUpDown Then
                    AddHandler CType(k, NumericUpDown).ValueChanged, AddressOf nudKeyPress_ValueChanged
                ElseIf TypeOf (k) Is CheckBox Then
                    AddHandler CType(k, CheckBox).CheckedChanged, AddressOf chkKeyPress_CheckChanged
                End If
            Next

            p.Controls.AddRange(c)

            p.Location = New Point(Offset.X, y)
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = p
            y += 34

            Return RVal

        End Function
        ''' <summary>
        ''' Same three-control group for one window: a "Click" caption, a text box with the window
        ''' ID, and a panel of the window's other writable properties.
        ''' </summary>
        Private Function GetEditControls(ByVal Offset As Point, ByVal w As WindowInformation) As Control()
            Dim RVal(-1) As Control
            Dim y As Integer = Offset.Y
            Dim l As New Label
            l.AutoSize = False
            l.Size = New Size(120, l.Height)
            l.Font = New Font("Segoe UI", 12, FontStyle.Bold)
            l.ForeColor = Color.FromArgb(50, 100, 150)
            l.Text = "Click"
            l.TextAlign = ContentAlignment.MiddleRight
            l.Location = New Point(Offset.X, y + 2)
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = l
            Dim t As New TextBox
            t.Font = New Font("Segoe UI", 12)
            t.Text = w.ID.ToString
            t.Width = 250
            ' The Tag is looked up on Me.Data's type, not on w's. For a drag, Data is an array, so
            ' no ID property is found and the Tag is Nothing. That causes no harm, because
            ' SetEditControls writes the ID from the text box directly.
            t.Tag = Me.Data.GetType.GetProperty("ID")
            t.Location = New Point(Offset.X + 130, y)
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = t
            y += 34
            Dim p As Panel = GetAdvancedPanel()
            ' ID is already shown in the text box; Bounds and ApplyKeywordsAcrossApplication are
            ' left off the panel.
            p.Controls.AddRange(GetEditControls(New Point(0, 35), w, New String() {"ID", "Bounds", "ApplyKeywordsAcrossApplication"}, New Dictionary(Of String, String)))

            p.Location = New Point(Offset.X, y)
            ReDim Preserve RVal(RVal.Length)
            RVal(RVal.Length - 1) = p
            y += 34

            Return RVal
        End Function
        ''' <summary>
        ''' A panel 30 pixels high is treated as collapsed: cmdAdvanced_Click and cmdAdvanced_Paint
        ''' both test for that exact height. The button's Tag holds the label so clicking can switch
        ''' it between "More Properties" and "Less Properties".
        ''' </summary>
        Private Function GetAdvancedPanel() As Panel
            Dim p As New Panel
            p.Size = New Size(400, 30)

            Dim b As New Button
            b.BackColor = Color.Transparent
            b.Size = New Size(19, 18)
            b.Text = ""
            b.Location = New Point(130, 0)
            AddHandler b.Click, AddressOf cmdAdvanced_Click
            AddHandler b.Paint, AddressOf cmdAdvanced_Paint
            p.Controls.Add(b)
            Dim l As New Label
            l.AutoSize = True
            l.Font = New Font("Segoe UI", 8)
            l.Text = "More Properties"
            l.Location = New Point(b.Right + 3, 3)
            b.Tag = l
            p.Controls.Add(l)
            Return p
        End Function
        ''' <summary>
        ''' One row per public property that can be both read and written and is not listed in
        ''' Exceptions. Each row is 34 pixels high. Its input depends on the property type: String
        ''' gives a ComboBox offering "[Any]", Integer gives a NumericUpDown, and Boolean gives a
        ''' CheckBox. Each input keeps its PropertyInfo in Tag for the private SetEditControls.
        ''' Nothing yields an empty array.
        ''' </summary>
        Private Function GetEditControls(ByVal Offset As Point, ByVal o As Object, ByVal Exceptions() As String, ByVal ReMap As Dictionary(Of String, String)) As Control()
            Dim RVal(-1) As Control
            Dim y As Integer = Offset.Y
            If o Is Nothing = False Then
                For Each p As Reflection.PropertyInfo In o.GetType.GetProperties
                    If p.CanRead = True AndAlso p.CanWrite = True AndAlso Array.IndexOf(Exceptions, p.Name) = -1 Then
                        Dim l As New Label
                        l.AutoSize = False
                        l.AutoEllipsis = True
                        l.Size = New Size(120, l.Height)
                        l.Font = New Font("Segoe UI", 8)
                        l.ForeColor = Color.FromArgb(0, 0, 0)
                        Dim n As String = p.Name
                        If ReMap Is Nothing = False AndAlso ReMap.ContainsKey(n) Then n = ReMap(n)
                        l.Text = n & ":"
                        l.TextAlign = ContentAlignment.MiddleRight
                        l.Location = New Point(Offset.X, y + 6)
                        ReDim Preserve RVal(RVal.Length)
                        RVal(RVal.Length - 1) = l
                        If p.PropertyType Is GetType(String) Then
                            Dim x As New ComboBox
                            x.Font = New Font("Segoe UI", 12)
                            x.Text = CStr(p.GetValue(o, Nothing))
                            x.Width = 250
                            x.Tag = p
                            x.Location = New Point(Offset.X + 130, y)
                            x.Items.Add("[Any]")
                            ReDim Preserve RVal(RVal.Length)
                            RVal(RVal.Length - 1) = x
                        ElseIf p.PropertyType Is GetType(Integer) Then
                            Dim x As New NumericUpDown
                            ' Minimum is set before Value because NumericUpDown.Value throws
                            ' outside its range. Example: a current value of 7 gets the range -1
                            ' to Integer.MaxValue; a value of -3 widens the minimum to
                            ' Integer.MinValue.
                            x.Maximum = Integer.MaxValue
                            x.Minimum = -1
                            If CInt(p.GetValue(o, Nothing)) < 0 Then x.Minimum = Integer.MinValue
                            x.Font = New Font("Segoe UI", 12)
                            x.Value = CInt(p.GetValue(o, Nothing))
                            x.Width = 60
                            x.Tag = p
                            x.Location = New Point(Offset.X + 130, y)
                            ReDim Preserve RVal(RVal.Length)
                            RVal(RVal.Length - 1) = x
                        ElseIf p.PropertyType Is GetType(Boolean) Then
                            Dim x As New CheckBox
                            x.Font = New Font("Segoe UI", 12)
                            x.Checked = CBool(p.GetValue(o, Nothing))
                            x.Tag = p
                            x.Location = New Point(Offset.X + 130, y)
                            x.Width = x.Height
                            ReDim Preserve RVal(RVal.Length)
                            RVal(RVal.Length - 1) = x
                        End If
                        y += 34
                    End If
                Next
            End If
            Return RVal
        End Function
        '==================================================================================================
        '====  Generate XML from this class
        '==================================================================================================
        Public Function ToXML() As String
            Dim xd As New XmlDocument
            xd.InnerXml = "<Action/>"

            Dim ms As New IO.MemoryStream
            Dim xf As New BinaryFormatter
            xf.Serialize(ms, Me)
            ms.Seek(0, IO.SeekOrigin.Begin)

            Dim cds As XmlCDataSection = xd.CreateCDataSection(Convert.ToBase64String(ms.GetBuffer))
            xd.DocumentElement.AppendChild(cds)
            ms.Close()
            Dim Result As String = xd.OuterXml
            xd.InnerXml = "<a/>"
            xd = Nothing
            GC.Collect()
            Return Result
        End Function
        '==================================================================================================
        '====  Generate Action object from XML
        '==================================================================================================
        Public Shared Function FromXML(ByVal XML As String) As Action
            ' Any failure, whether unparsable XML, bad base64 or a failed deserialisation, yields
            ' Nothing rather than an exception. XMLSerializerBinder takes part in resolving types
            ' as the bytes are read back.
            Dim xd As New XmlDocument
            xd.XmlResolver = Nothing
            Try
                xd.LoadXml(XML)

            Catch
            End Try

            Dim RVal As Action = Nothing
            If xd.DocumentElement Is Nothing = False Then

                Try
                    Dim ms As New IO.MemoryStream
                    ' InnerText of the root is the CDATA content, so the base64 text is read
                    ' whole.
                    Dim Data() As Byte = Convert.FromBase64String(xd.DocumentElement.InnerText)
                    ms.Write(Data, 0, Data.Length)
                    ms.Seek(0, IO.SeekOrigin.Begin)

                    Dim xf As New BinaryFormatter
                    xf.Binder = New XMLSerializerBinder
                    RVal = CType(xf.Deserialize(ms), Action)
                Catch
                End Try
            End If
            xd.InnerXml = "<a/>"
            xd = Nothing
            GC.Collect()
            Return RVal
        End Function
        ''' <summary>
        ''' Both the visible text and the Tag are replaced, so the Tag always matches what the box
        ''' shows.
        ''' </summary>
        Private Sub txtKeyPress_Update(ByVal t As EditBox, ByVal k As KeyInformation)
            t.Text = k.KeyDisplayString
            t.Tag = k
        End Sub
        ''' <summary>
        ''' Receives the KeyInformation captured by EditBox and mirrors its v, c, s, a and vk values
        ''' into the advanced panel. The panel is taken as the control right after the edit box in
        ''' the parent, so the returned controls must be added to a container in order. Any failure,
        ''' such as a value outside a NumericUpDown's range, ends the update silently.
        ''' </summary>
        Private Sub txtKeyPress_KeyDown(ByVal sender As Object, ByVal k As KeyInformation)
            txtKeyPress_Update(CType(sender, EditBox), k)
            _NoLoop = True
            Try
                'the advanced panel follows the edit box
                Dim p As Control = CType(sender, Control).Parent.Controls(CType(sender, Control).Parent.Controls.IndexOf(CType(sender, Control)) + 1)
                For n As Integer = 2 To p.Controls.Count - 1
                    If n = 3 Then
                        CType(p.Controls(n), NumericUpDown).Value = k.v
                    ElseIf n = 5 Then
                        CType(p.Controls(n), CheckBox).Checked = k.c
                    ElseIf n = 7 Then
                        CType(p.Controls(n), CheckBox).Checked = k.s
                    ElseIf n = 9 Then
                        CType(p.Controls(n), CheckBox).Checked = k.a
                    ElseIf n = 11 Then
                        CType(p.Controls(n), NumericUpDown).Value = k.vk
                    End If
                Next
            Catch
            End Try
            _NoLoop = False
        End Sub
        ''' <summary>
        ''' Maps a checkbox back to a flag by its index in the panel: 5 is c, 7 is s, 9 is a. The
        ''' edit box is the control just before the panel in the grandparent.
        ''' </summary>
        Private Sub chkKeyPress_CheckChanged(ByVal sender As Object, ByVal e As EventArgs)
            If _NoLoop Then Exit Sub
            Dim t As EditBox
            Dim chk As CheckBox = CType(sender, CheckBox)
            Dim i As Integer = chk.Parent.Controls.IndexOf(chk)
            t = CType(CType(sender, Control).Parent.Parent.Controls(CType(sender, Control).Parent.Parent.Controls.IndexOf(CType(sender, Control).Parent) - 1), EditBox)
            If i = 5 Then
                CType(t.Tag, KeyInformation).c = chk.Checked
            ElseIf i = 7 Then
                CType(t.Tag, KeyInformation).s = chk.Checked
            ElseIf i = 9 Then
                CType(t.Tag, KeyInformation).a = chk.Checked
            End If
            txtKeyPress_Update(t, CType(t.Tag, KeyInformation))
        End Sub
        ''' <summary>
        ''' Same lookup for number boxes: index 3 is v and index 11 is vk. The box text is then
        ''' rebuilt from the changed KeyInformation.
        ''' </summary>
        Private Sub nudKeyPress_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            If _NoLoop Then Exit Sub
            Dim t As EditBox
            Dim nud As NumericUpDown = CType(sender, NumericUpDown)
            Dim i As Integer = nud.Parent.Controls.IndexOf(nud)
            t = CType(CType(sender, Control).Parent.Parent.Controls(CType(sender, Control).Parent.Parent.Controls.IndexOf(CType(sender, Control).Parent) - 1), EditBox)
            If i = 3 Then
                CType(t.Tag, KeyInformation).v = CInt(nud.Value)
            ElseIf i = 11 Then
                CType(t.Tag, KeyInformation).vk = CInt(nud.Value)
            End If
            txtKeyPress_Update(t, CType(t.Tag, KeyInformation))
        End Sub
        ''' <summary>
        ''' Toggles the panel between collapsed (height 30) and expanded (down to the bottom of its
        ''' last child). Every later sibling in the grandparent moves by that bottom value. Example:
        ''' a last child ending at 200 moves later controls down 200 on expand and up 200 on
        ''' collapse, so the two directions cancel.
        ''' </summary>
        Private Sub cmdAdvanced_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim c As Control
            With CType(sender, Control)
                If .Parent.Height = 30 Then
                    .Parent.Height = .Parent.Controls(.Parent.Controls.Count - 1).Bottom
                    If .Tag IsNot Nothing AndAlso TypeOf (.Tag) Is Control Then CType(.Tag, Control).Text = "Less Properties"
                    For n As Integer = .Parent.Parent.Controls.IndexOf(.Parent) + 1 To .Parent.Parent.Controls.Count - 1
                        c = .Parent.Parent.Controls(n)
                        c.Top += .Parent.Controls(.Parent.Controls.Count - 1).Bottom
                    Next
                Else
                    .Parent.Height = 30
                    If .Tag IsNot Nothing AndAlso TypeOf (.Tag) Is Control Then CType(.Tag, Control).Text = "More Properties"
                    For n As Integer = .Parent.Parent.Controls.IndexOf(.Parent) + 1 To .Parent.Parent.Controls.Count - 1
                        c = .Parent.Parent.Controls(n)
                        c.Top -= .Parent.Controls(.Parent.Controls.Count - 1).Bottom
                    Next
                End If
            End With
        End Sub
        ''' <summary>
        ''' Draws "-" when the panel is expanded and "+" when it is collapsed, centred in the
        ''' button.
        ''' </summary>
        Private Sub cmdAdvanced_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim sf As New StringFormat
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Center
            If CType(sender, Control).Parent.Height > 30 Then
                e.Graphics.DrawString("-", New Font("arial", 8), Brushes.Black, CType(sender, Control).ClientRectangle, sf)
            Else
                e.Graphics.DrawString("+", New Font("arial", 8), Brushes.Black, CType(sender, Control).ClientRectangle, sf)
            End If
        End Sub
        ''' <summary>
        ''' A TextBox that reports each key press as a KeyInformation through its own KeyDown event
        ''' instead of the usual KeyEventArgs.
        ''' </summary>
        Public Class EditBox
            Inherits TextBox

            ''' <summary>
            ''' Handlers attached through a variable typed as EditBox, as in GetEditControls, bind
            ''' to this event rather than Control.KeyDown.
            ''' </summary>
            Public Shadows Event KeyDown(ByVal sender As Object, ByVal e As KeyInformation)     'fixes bug where custom control looses keyup event

            ''' <summary>
            ''' Win32 virtual-key codes for the Control, Shift and Alt keys, compared with the key
            ''' code in WParam.
            ''' </summary>
            Const VK_CONTROL As Integer = &H11
            Const VK_SHIFT As Long = &H10
            Const VK_MENU As Long = &H12
            Friend Declare Function ToAsciiEx Lib "user32.dll" (ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByRef lpKeyState As Byte, ByRef lpChar As Short, ByVal uFlags As Integer, ByVal dwhkl As Integer) As Integer
            Friend Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Integer
            Friend Declare Function GetKeyboardState Lib "user32.dll" (ByRef pbKeyState As Byte) As Integer
            Friend Declare Function GetKeyboardLayout Lib "user32.dll" (ByVal dwLayout As Integer) As Integer
            Private Declare Function MapVirtualKey Lib "user32.dll" Alias "MapVirtualKeyA" (ByVal wCode As Integer, ByVal wMapType As Integer) As Integer
            ''' <summary>
            ''' For a key-down message WParam is the virtual-key code. A modifier flag is set only
            ''' when the pressed key is not that modifier: Ctrl alone gives c = False, and Ctrl+A
            ''' gives c = True. The return of Nothing is False for a Boolean, so normal key
            ''' processing continues afterwards.
            ''' </summary>
            Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

                '==========================================================================================================================================================
                '== More detailed key information
                '==========================================================================================================================================================
                Dim key As New KeyInformation
                With key
                    .c = (keyData And Keys.Control) = Keys.Control AndAlso msg.WParam.ToInt32 <> VK_CONTROL
                    .a = (keyData And Keys.Alt) = Keys.Alt AndAlso msg.WParam.ToInt32 <> VK_MENU
                    .s = (keyData And Keys.Shift) = Keys.Shift AndAlso msg.WParam.ToInt32 <> VK_SHIFT
                End With

                Dim code As Short = 0
                ' The key-state buffer is allocated here and never filled, so ToAsciiEx translates
                ' as if no modifier were held. Shift travels separately in .s, and
                ' KeyActionDisplayString applies it afterwards.
                Dim keybdData(254) As Byte
                Dim uKeyboardLayout As Integer
                uKeyboardLayout = GetKeyboardLayout(0) 'get the thread's keyboard layout to use it with ToAsciiEx syntax
                ToAsciiEx(msg.WParam.ToInt32, MapVirtualKey(msg.WParam.ToInt32, 0), keybdData(0), code, 0, uKeyboardLayout)
                With key
                    .vk = CType(msg.WParam, Integer)

                    Select Case code
                        ' These characters are stored as v = 0, leaving vk alone to identify the
                        ' key.
                        Case 9, 13, 8, 27   'tab, return, backspace and escape are non-printable characters
                            code = 0

                    End Select
                End With

                key.v = code
                RaiseEvent KeyDown(Me, key)
                Return Nothing
            End Function
        End Class
        ''' <summary>
        ''' Appends a readable form of the action to str. For typed keys the list is replayed: v = 8
        ''' removes the last character, and Shift flips a character's case. Example: "" with 'h',
        ''' then Shift+'i', gives "hI", and a following backspace leaves "h". A list element that is
        ''' not a KeyInformation throws InvalidCastException.
        ''' </summary>
        Public Function KeyActionDisplayString(ByVal str As String, Optional ByVal blnShowWindowInformation As Boolean = False) As String
            Dim RVal As String = ""
            Dim sbText As New System.Text.StringBuilder
            sbText.Append(str)
            If Type = Action.eType.[Type] Then
                If TypeOf (Data) Is List(Of Object) Then     'List of key information
                    For Each a As KeyInformation In CType(Data, List(Of Object))
                        If a.v = 8 Then     'backspace
                            If sbText.Length > 0 Then
                                RVal = sbText.ToString
                                RVal = RVal.Substring(0, RVal.Length - 1)
                                sbText = New System.Text.StringBuilder(RVal)
                            End If
                        ElseIf Char.IsLower(Chr(a.v)) AndAlso a.s Then
                            sbText.Append(Char.ToUpper(Chr(a.v)))
                        ElseIf a.s Then
                            ' Shift on a character that is not lower case gives its lower-case
                            ' form. For instance, code 65 with Shift appends "a".
                            sbText.Append(Char.ToLower(Chr(a.v)))
                        Else
                            sbText.Append(Chr(a.v))
                        End If
                    Next
                End If
            ElseIf Type = Action.eType.KeyPress Then   'single key press, specified by action data
                If TypeOf (Data) Is KeyInformation Then
                    Dim Key As KeyInformation = CType(Data, KeyInformation)
                    sbText.Append(Key.KeyDisplayString)
                End If
            ElseIf TypeOf (Data) Is WindowInformation And blnShowWindowInformation Then
                sbText.Append(CType(Data, WindowInformation).ID)        'the id is a good way to give a unique name
            End If
            Return sbText.ToString
        End Function
        ''' <summary>
        ''' Returns only the verb for the action type, in past tense by default or present tense
        ''' when asked. Example: a DoubleClick with the flag set gives "Double Click". Click's
        ''' wording is the starting value, so any type not listed also reads as Click.
        ''' </summary>
        Public Function MultiActionDisplayString(Optional ByVal blnPresentTense As Boolean = False) As String
            With Me
                Dim strStoreAction As String = "Clicked"
                If blnPresentTense Then strStoreAction = "Click"
                If .Type = eType.DoubleClick Then
                    strStoreAction = "Double Clicked"
                    If blnPresentTense Then strStoreAction = "Double Click"
                ElseIf .Type = eType.RightClick Then
                    strStoreAction = "Right Clicked"
                    If blnPresentTense Then strStoreAction = "Right Click"
                ElseIf .Type = eType.RightDoubleClick Then
                    strStoreAction = "Right Double Clicked"
                    If blnPresentTense Then strStoreAction = "Right Double Click"
                ElseIf .Type = eType.KeyPress Then
                    strStoreAction = "Pressed"
                    If blnPresentTense Then strStoreAction = "Press"
                ElseIf .Type = eType.Type Then
                    strStoreAction = "Typed"
                    If blnPresentTense Then strStoreAction = "Type"
                ElseIf .Type = eType.Drag Then
                    strStoreAction = "Dragged"
                    If blnPresentTense Then strStoreAction = "Drag"
                ElseIf .Type = eType.RightDrag Then
                    strStoreAction = "Right Dragged"
                    If blnPresentTense Then strStoreAction = "Right Drag"
                ElseIf .Type = eType.Select Then
                    strStoreAction = "Selected from"
                    If blnPresentTense Then strStoreAction = "Select from"
                ElseIf .Type = eType.RightSelect Then
                    strStoreAction = "Right Selected from"
                    If blnPresentTense Then strStoreAction = "Right Select from"
                End If
                Return strStoreAction
            End With
        End Function

    End Class
    '****************************************************************************************************************************************************************
    <Serializable()> Public Class Instruction
        Implements Runtime.Serialization.ISerializable

        Public Sub New()
        End Sub
        Public Sub New(ByVal Data() As String)
            Me.Data = Data
        End Sub
        ''' <summary>
        ''' Sets each stored entry on the field of the same name; names without a field, and type
        ''' mismatches, are skipped silently.
        ''' </summary>
        Public Sub New(ByVal si As Runtime.Serialization.SerializationInfo, ByVal sc As Runtime.Serialization.StreamingContext)
            Dim fv As Runtime.Serialization.SerializationEntry
            Dim obj As Runtime.Serialization.SerializationInfoEnumerator = si.GetEnumerator

            While obj.MoveNext
                fv = obj.Current
                Try
                    Me.GetType.GetField(fv.Name, Reflection.BindingFlags.GetField Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).SetValue(Me, fv.Value)
                Catch

                End Try

            End While
        End Sub
        Private _Data() As String = Nothing
        Private _Compressed As Boolean = False
        Private _Position As Integer = 0
        Private _Options As New InstructionOptions
        Private _Content As New List(Of Content)
        Private _Score As Double = -1

        Public Property Data As String()
            Get
                Return _Data
            End Get
            Set(ByVal value() As String)
                _Data = value
            End Set
        End Property
        Public Property Compressed As Boolean
            Get
                Return _Compressed
            End Get
            Set(ByVal value As Boolean)
                _Compressed = value
            End Set
        End Property
        Public Property Position As Integer
            Get
                Return _Position
            End Get
            Set(ByVal value As Integer)
                _Position = value
            End Set
        End Property
        Public ReadOnly Property InstructionOptions As InstructionOptions
            Get
                Return _Options
            End Get
        End Property
        Public ReadOnly Property Content As List(Of Content)
            Get
                ' Covers a null list restored by deserialization, so callers always get a list.
                If _Content Is Nothing Then
                    _Content = New List(Of Content)
                End If
                Return _Content
            End Get
        End Property
        Public Property Score As Double
            Get
                ' An unset score (-1) becomes 10 on first read when Data's first element equals a
                ' fixed marker string, and the change is written to the field. An explicit score
                ' is never replaced. A non-null Data with no elements makes _Data(0) throw.
                If Data Is Nothing = False AndAlso _Score = -1 AndAlso _Data(0) = "TutorAuthor NG Content" Then _Score = 10
                Return _Score
            End Get
            Set(ByVal value As Double)
                _Score = value
            End Set
        End Property
        Public Property IsSection As Boolean = False
        Public Property SectionTimer As Integer = 0 'time in seconds before we auto move perhaps
        Public Property Name As String = ""
        Public Property CalloutPosition As Integer = 0  'used to position a callout as a percentage of the screen height, usually set to 50%

        Public Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
            For Each f As Reflection.FieldInfo In Me.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
                Try : info.AddValue(f.Name, f.GetValue(Me)) : Catch : End Try
            Next
        End Sub
        ''' <summary>
        ''' The copy is only as complete as the round trip through XMLSerializer(Of Instruction).
        ''' </summary>
        Public Function Clone() As Instruction
            Dim x As New XMLSerializer(Of Instruction)(Me)
            Dim RVal As Instruction = XMLSerializer(Of Instruction).FromXML(x.ToXML)
            x = Nothing
            GC.Collect()
            Return RVal
        End Function
        ''' <summary>
        ''' UTF-8 text, then GZip, then base64. The GZip stream is closed before ToArray, because
        ''' closing writes its final block; reading earlier would give incomplete data.
        ''' </summary>
        Public Function Compress(ByVal Data As String) As String
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Data)
            Dim FullStream As New IO.MemoryStream
            Dim zipstream As New IO.Compression.GZipStream(FullStream, IO.Compression.CompressionMode.Compress)
            zipstream.Write(bytes, 0, bytes.Length)
            zipstream.Close()
            bytes = FullStream.ToArray
            Return Convert.ToBase64String(bytes)
        End Function
        ''' <summary>
        ''' Reverses Compress, reading in 100,000-byte chunks (ReDim to 99999 gives 100,000 slots)
        ''' until Read returns 0. Text that is not valid base64, or not GZip data, comes back
        ''' unchanged, so callers cannot tell plain input from a failed decode.
        ''' </summary>
        Public Function Decompress(ByVal Data As String) As String
            Try
                Dim bytes() As Byte = Convert.FromBase64String(Data)
                Dim CompressedStream As New IO.MemoryStream
                CompressedStream.Write(bytes, 0, bytes.Length)
                CompressedStream.Seek(0, IO.SeekOrigin.Begin)
                Dim DecompressedStream As New IO.MemoryStream
                Dim _Size As Integer
                Dim zipstream As New IO.Compression.GZipStream(CompressedStream, IO.Compression.CompressionMode.Decompress)
                ReDim bytes(99999)
                _Size = zipstream.Read(bytes, 0, bytes.Length)
                Do While _Size > 0
                    DecompressedStream.Write(bytes, 0, _Size)
                    _Size = zipstream.Read(bytes, 0, bytes.Length)
                Loop
                zipstream.Close()
                bytes = DecompressedStream.ToArray
                Return System.Text.Encoding.UTF8.GetString(bytes)
            Catch ex As Exception
                Return Data
            End Try
        End Function
    End Class
    <Serializable()> Public Class InstructionCollection
        Inherits List(Of Instruction)

        ''' <summary>
        ''' Nothing sorts after any instruction, then Position ascends. Ties between distinct items
        ''' are broken by each item's current index in the list. Example: positions 2, 1, 2 at
        ''' indices 0, 1, 2 yield the position-1 item first, then the two position-2 items.
        ''' </summary>
        Private Function SortComparison(ByVal x As Instruction, ByVal y As Instruction) As Integer
            If x Is Nothing AndAlso y Is Nothing Then Return 0
            If x IsNot Nothing AndAlso y Is Nothing Then Return -1
            If x Is Nothing AndAlso y IsNot Nothing Then Return 1
            If x.Position < y.Position Then Return -1
            If x.Position > y.Position Then Return 1

            'same position, so leave order the same
            If x Is y Then Return 0
            If Me.IndexOf(x) > IndexOf(y) Then Return 1 Else Return -1
        End Function
        ''' <summary>
        ''' Shadows List.Sort, so the comparison above applies only when the call is made through an
        ''' InstructionCollection reference.
        ''' </summary>
        Public Shadows Sub Sort()
            MyBase.Sort(AddressOf SortComparison)
        End Sub

        ''' <summary>
        ''' Sorts the collection in place as a side effect. It then returns the items at position p,
        ''' plus all later ones when IncludeGreaterThan is set. Without the flag and with no exact
        ''' match, it returns the last item before p. Example: positions 0, 2, 5 give [2] for p = 2
        ''' or 3, and [5] for p = 3 with the flag.
        ''' </summary>
        Public Function FromPosition(ByVal p As Integer, ByVal IncludeGreaterThan As Boolean) As Instruction()
            'not sure on the value of includegreater than, not sure what TutorEdit uses this for
            With Me
                .Sort()
                Dim RVal(-1) As Instruction
                Dim LastV As Instruction = Nothing
                For Each i As Instruction In Me
                    If i.Position = p OrElse (IncludeGreaterThan AndAlso i.Position > p) Then
                        ReDim Preserve RVal(0 To RVal.Length)
                        RVal(RVal.Length - 1) = i
                    ElseIf i.Position > p Then
                        Exit For
                    Else
                        LastV = i
                    End If
                Next
                If RVal.Length = 0 AndAlso LastV Is Nothing = False AndAlso IncludeGreaterThan = False Then
                    ReDim Preserve RVal(0 To RVal.Length)
                    RVal(RVal.Length - 1) = LastV
                End If
                Return RVal
            End With
        End Function
        ''' <summary>
        ''' Walks the current order without sorting. With bDontAutoProgress set, each item at p is
        ''' preceded in the result by the item just before it when that item has DontAutoProgress.
        ''' Example: [A at 1 with DontAutoProgress, B at 2] and p = 2 give [A, B]. If that
        ''' predecessor is itself at p, it appears twice. Without the flag, only exact matches
        ''' return.
        ''' </summary>
        Public Function FromPositionExact(ByVal p As Integer, Optional ByVal bDontAutoProgress As Boolean = False) As List(Of Instruction)
            'returns instructions that are exactly in the right postion
            'returns directly previous dont auto progress Instruction to those instructions
            With Me
                Dim Last As Instruction = Nothing
                Dim RVal As New List(Of Instruction)
                For Each i As Instruction In Me
                    If i.Position = p Then
                        If Last IsNot Nothing AndAlso Last.InstructionOptions.DontAutoProgress Then RVal.Add(Last)
                        RVal.Add(i)
                    End If
                    If bDontAutoProgress = True Then
                        Last = i
                    End If
                Next
                Return RVal
            End With
        End Function
    End Class
    ''' <summary>
    ''' The record of one run of an assessment: an ordered list of events, plus who ran it, which
    ''' assessment it belongs to (by Guid), when it ran and how it scored.
    ''' </summary>
    <Serializable()> Public Class History
        Inherits List(Of History.HistoryItem)

        Public Enum eScoreState
            NotScored
            Scoring
            AutoScored
            Reviewed
        End Enum
        ''' <summary>
        ''' One event in a run: a performed action, a navigation or pause event, or an instruction
        ''' shown. It records the step it happened on and when.
        ''' </summary>
        <Serializable()> Public Class HistoryItem
            Public Enum eHistoryType
                ActionPerformed
                Stopped
                Paused
                Resumed
                Completed
                Instruction
                NextButtonClicked
                PreviousButtonClicked
                AutoAdvanced
                AutoAdvancedSection
            End Enum

            Public Sub New()

            End Sub
            Public Sub New(ByVal t As eHistoryType)
                Me.Type = t
            End Sub
            ''' <summary>
            ''' Type keeps its ActionPerformed default, which is what ForStep filters on.
            ''' </summary>
            Public Sub New(ByVal Action As Action, ByVal CurrentStep As Integer)
                Me.Action = Action
                Me.CurrentStep = CurrentStep
            End Sub
            Public Sub New(ByVal Type As eHistoryType, ByVal CurrentStep As Integer)
                Me.CurrentStep = CurrentStep
                Me.Type = Type
            End Sub
            Public Sub New(ByVal Type As eHistoryType, ByVal CurrentStep As Integer, ByVal Data As Object)
                Me.CurrentStep = CurrentStep
                Me.Type = Type
                Me.Data = Data
            End Sub
            Private _Action As Action = Nothing
            Public Property Action As Action
                Get
                    Return _Action
                End Get
                Set(ByVal value As Action)
                    _Action = value
                End Set
            End Property
            Public Property CurrentStep As Integer = 0
            Private _CurrentInstruction As Integer = 0
            Private _CurrentInstructionSet As Boolean = True
            Public Property CurrentInstruction As Integer
                Get
                    Return _CurrentInstruction
                End Get
                Set(ByVal value As Integer)
                    _CurrentInstruction = value
                End Set
            End Property
            Public ReadOnly Property CurrentInstructionSet As Boolean
                Get
                    Return _CurrentInstructionSet
                End Get
            End Property
            Public Property Type As eHistoryType = eHistoryType.ActionPerformed
            ''' <summary>
            ''' Stamped at construction, not at the moment the item is added to a History.
            ''' </summary>
            Public Property Time As DateTime = Now
            Private _Data As Object = Nothing
            Public Property Data As Object
                Get
                    Return _Data
                End Get
                Set(ByVal value As Object)
                    _Data = value
                End Set
            End Property
            Public Property Compressed As Boolean = False
            ''' <summary>
            ''' Same UTF-8, GZip and base64 scheme as Instruction.Compress, so output from either
            ''' can be read by the other's Decompress. The Compressed flag is not touched; callers
            ''' set it.
            ''' </summary>
            Public Function Compress(ByVal Data As String) As String
                Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Data)
                Dim FullStream As New IO.MemoryStream
                Dim zipstream As New IO.Compression.GZipStream(FullStream, IO.Compression.CompressionMode.Compress)
                zipstream.Write(bytes, 0, bytes.Length)
                zipstream.Close()
                bytes = FullStream.ToArray
                Return Convert.ToBase64String(bytes)
            End Function
            ''' <summary>
            ''' Returns the input unchanged when it is not base64 GZip data, so plain text passes
            ''' through.
            ''' </summary>
            Public Function Decompress(ByVal Data As String) As String
                Try
                    Dim bytes() As Byte = Convert.FromBase64String(Data)
                    Dim CompressedStream As New IO.MemoryStream
                    CompressedStream.Write(bytes, 0, bytes.Length)
                    CompressedStream.Seek(0, IO.SeekOrigin.Begin)
                    Dim DecompressedStream As New IO.MemoryStream
                    Dim _Size As Integer
                    Dim zipstream As New IO.Compression.GZipStream(CompressedStream, IO.Compression.CompressionMode.Decompress)
                    ReDim bytes(99999)
                    _Size = zipstream.Read(bytes, 0, bytes.Length)
                    Do While _Size > 0
                        DecompressedStream.Write(bytes, 0, _Size)
                        _Size = zipstream.Read(bytes, 0, bytes.Length)
                    Loop
                    zipstream.Close()
                    bytes = DecompressedStream.ToArray
                    Return System.Text.Encoding.UTF8.GetString(bytes)
                Catch ex As Exception
                    Return Data
                End Try
            End Function
        End Class
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Links the run to an assessment by ID; HistoryCollection.FromGuid selects runs on this
        ''' value.
        ''' </summary>
        Public Sub New(ByVal Assessment As Guid)
            Me.Assessment = Assessment
        End Sub
        ''' <summary>
        ''' Captured from [Shared].WindowsUsername when the history is created.
        ''' </summary>
        Public Property UserName As String = [Shared].WindowsUsername
        Public Property Assessment As Guid = Guid.Empty
        Public Property Time As DateTime = Now
        Private _ID As Guid = Guid.NewGuid
        Public Property ID As Guid
            Get
                ' An empty ID, for instance one restored from stored data, is replaced with a new
                ' Guid on first read, and that Guid then persists.
                If _ID = Guid.Empty Then _ID = Guid.NewGuid()
                Return _ID
            End Get
            Set(ByVal value As Guid)
                _ID = value
            End Set
        End Property
        ''' <summary>
        ''' Starts at -1 until a score is assigned.
        ''' </summary>
        Private _Score As Double = -1    'set to min so we can tell if it has been calculated
        Public Property Score As Double      'Assuming -1 is not a score
            Get
                Return _Score
            End Get
            Set(ByVal value As Double)
                _Score = value
            End Set
        End Property
        Private _ScorePerInstruction As New List(Of Double)
        Public Property ScorePerInstruction As List(Of Double)
            Get
                ' Both score lists are recreated when Nothing, including after the setter is given
                ' Nothing.
                If _ScorePerInstruction Is Nothing Then _ScorePerInstruction = New List(Of Double)
                Return _ScorePerInstruction
            End Get
            Set(ByVal value As List(Of Double))
                _ScorePerInstruction = value
            End Set
        End Property
        Private _MaxScorePerInstruction As New List(Of Double)
        Public Property MaxScorePerInstruction As List(Of Double)
            Get
                If _MaxScorePerInstruction Is Nothing Then _MaxScorePerInstruction = New List(Of Double)
                Return _MaxScorePerInstruction
            End Get
            Set(ByVal value As List(Of Double))
                _MaxScorePerInstruction = value
            End Set
        End Property
        Private _Notes As New Dictionary(Of Integer, String)
        Public Property Notes As Dictionary(Of Integer, String)
            Get
                If _Notes Is Nothing Then _Notes = New Dictionary(Of Integer, String)
                Return _Notes
            End Get
            Set(ByVal value As Dictionary(Of Integer, String))
                _Notes = value
            End Set
        End Property
        Public Property ReviewRequired As Boolean = False   'set to true when an alternative is in the history, instructing that a re-scoring is required

        Public Property ScoreState As eScoreState = eScoreState.NotScored
        Private _MaximumScore As Double = 0
        Public Property MaximumScore As Double
            Get
                If _MaximumScore = 0 Then Return 0
                Return _MaximumScore
            End Get
            Set(ByVal value As Double)
                _MaximumScore = value
            End Set
        End Property
        ''' <summary>
        ''' Byte-array form of the GZip and base64 scheme, used by ToXML for the serialised history.
        ''' </summary>
        Public Function Compress(ByVal Data() As Byte) As String
            Dim FullStream As New IO.MemoryStream
            Dim zipstream As New IO.Compression.GZipStream(FullStream, IO.Compression.CompressionMode.Compress)
            zipstream.Write(Data, 0, Data.Length)
            zipstream.Close()
            Data = FullStream.ToArray
            Return Convert.ToBase64String(Data)
        End Function
        ''' <summary>
        ''' Returns Nothing, not the input, when the text is not base64 GZip data.
        ''' </summary>
        Public Shared Function Decompress(ByVal Data As String) As Byte()
            Try
                Dim bytes() As Byte = Convert.FromBase64String(Data)
                Dim CompressedStream As New IO.MemoryStream
                CompressedStream.Write(bytes, 0, bytes.Length)
                CompressedStream.Seek(0, IO.SeekOrigin.Begin)
                Dim DecompressedStream As New IO.MemoryStream
                Dim _Size As Integer
                Dim zipstream As New IO.Compression.GZipStream(CompressedStream, IO.Compression.CompressionMode.Decompress)
                ReDim bytes(99999)
                _Size = zipstream.Read(bytes, 0, bytes.Length)
                Do While _Size > 0
                    DecompressedStream.Write(bytes, 0, _Size)
                    _Size = zipstream.Read(bytes, 0, bytes.Length)
                Loop
                zipstream.Close()
                bytes = DecompressedStream.ToArray
                Return bytes
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Unlike HistoryLogEntry and HistoryLog, the BinaryFormatter bytes are GZip-compressed
        ''' before base64, and the root says Compressed="true". Reading back is left to
        ''' XMLSerializer(Of History).
        ''' </summary>
        Public Function ToXML() As String
            Dim ms As New IO.MemoryStream
            Dim xf As New BinaryFormatter
            xf.Serialize(ms, Me)
            ms.Seek(0, IO.SeekOrigin.Begin)

            Dim Result As String = "<History Compressed=""true""><![CDATA[ " & Compress(ms.GetBuffer) & "]]></History>"
            ms.Close()
            ms.Dispose()
            ms = Nothing

            GC.Collect()
            Return Result
        End Function
        Public Shared Function FromXML(ByVal XML As String) As History
            Return XMLSerializer(Of History).FromXML(XML)
        End Function
        '** option methods
        Public Function ForStep(ByVal i As Integer) As List(Of HistoryItem)
            With Me
                Dim RVal As New List(Of HistoryItem)
                For Each h As HistoryItem In Me
                    If h.CurrentStep = i AndAlso h.Type = HistoryItem.eHistoryType.ActionPerformed Then RVal.Add(h)
                Next
                Return RVal
            End With
        End Function
        Public Function AnyForStep(ByVal i As Integer) As List(Of HistoryItem)
            With Me
                Dim RVal As New List(Of HistoryItem)
                For Each h As HistoryItem In Me
                    If h.CurrentStep = i Then RVal.Add(h)
                Next
                Return RVal
            End With
        End Function

        ''' <summary>
        ''' Sorts Nothing last, then runs whose history is empty or whose last event is not
        ''' Completed before completed runs. Within a group, newer runs come first. Example: two
        ''' unfinished runs started at 10:00 and 11:00 compare so the 11:00 one comes first.
        ''' </summary>
        Public Shared Function Compare(ByVal x As History, ByVal y As History) As Integer
            'sort order is as follows:
            '   1. In Progress
            '   2. Completed
            If x Is y Then Return 0
            If x Is Nothing AndAlso y IsNot Nothing Then Return 1
            If y Is Nothing AndAlso x Is Nothing = False Then Return -1
            If x.Count = 0 OrElse x(x.Count - 1).Type <> HistoryItem.eHistoryType.Completed Then
                If y.Count = 0 OrElse y(y.Count - 1).Type <> HistoryItem.eHistoryType.Completed Then
                    Return DateTime.Compare(y.Time, x.Time)
                Else
                    Return -1
                End If
            ElseIf y.Count = 0 OrElse y(y.Count - 1).Type <> HistoryItem.eHistoryType.Completed Then
                Return 1
            End If
            Return DateTime.Compare(y.Time, x.Time)
        End Function

    End Class
    ''' <summary>
    ''' A list of histories whose Add and Remove first raise a cancellable Before event. A handler
    ''' that sets Cancel to True stops the change and also suppresses the matching after event.
    ''' </summary>
    Public Class HistoryCollection
        Inherits List(Of History)
        Public Event BeforeHistoryRemoved(ByVal a As History, ByRef Cancel As Boolean)
        Public Event HistoryRemoved()
        Public Event BeforeHistoryAdded(ByVal a As History, ByRef Cancel As Boolean)
        Public Event HistoryAdded()

        Public Overloads Sub Add(ByVal a As History)
            Dim bCancel As Boolean = False
            RaiseEvent BeforeHistoryAdded(a, bCancel)
            If bCancel = False Then
                MyBase.Add(a)
                RaiseEvent HistoryAdded()
            End If
        End Sub
        Public Overloads Sub Remove(ByVal a As History)
            Dim bCancel As Boolean = False
            RaiseEvent BeforeHistoryRemoved(a, bCancel)
            If bCancel = False Then
                MyBase.Remove(a)
                RaiseEvent HistoryRemoved()
            End If
        End Sub
        ''' <summary>
        ''' All histories for assessment g, in list order; an empty list when none match.
        ''' </summary>
        Public Function FromGuid(ByVal g As Guid) As List(Of History)
            With Me
                Dim RVal As New List(Of History)
                For Each h As History In Me
                    If h.Assessment = g Then RVal.Add(h)
                Next
                Return RVal
            End With
        End Function
    End Class
    ''' <summary>
    ''' A log line counting histories and assessments, stamped with the time, the Windows user and
    ''' the current process name.
    ''' </summary>
    <Serializable()> Public Class HistoryLogEntry
        Public Sub New()
        End Sub
        Public Sub New(ByVal History As Integer, ByVal Assessments As Integer)
            [Date] = Now
            User = [Shared].WindowsUsername
            Me.History = History
            Me.Assessments = Assessments
            Try
                ' A failed process lookup leaves Process as "".
                Process = System.Diagnostics.Process.GetCurrentProcess.ProcessName
            Catch

            End Try

        End Sub
        Public Property [Date] As DateTime
        Public Property User As String = ""
        Public Property Process As String = ""
        Public Property History As Integer = 0
        Public Property Assessments As Integer = 0

        Public Function ToXML() As String
            Dim ms As New IO.MemoryStream
            Dim xf As New BinaryFormatter
            xf.Serialize(ms, Me)
            ms.Seek(0, IO.SeekOrigin.Begin)

            ' Base64 of the BinaryFormatter bytes with no GZip step, as the Compressed="false"
            ' attribute declares.
            Dim Result As String = "<LogEntry Compressed=""false""><![CDATA[ " & System.Convert.ToBase64String(ms.GetBuffer) & "]]></LogEntry>"
            ms.Close()
            ms.Dispose()
            ms = Nothing

            GC.Collect()
            Return Result
        End Function
        Public Shared Function FromXML(ByVal XML As String) As HistoryLogEntry
            Return XMLSerializer(Of HistoryLogEntry).FromXML(XML)
        End Function
    End Class
    <Serializable()> Public Class HistoryLog
        Inherits List(Of HistoryLogEntry)

        Public Function ToXML() As String
            Dim ms As New IO.MemoryStream
            Dim xf As New BinaryFormatter
            xf.Serialize(ms, Me)
            ms.Seek(0, IO.SeekOrigin.Begin)

            ' Same uncompressed layout as HistoryLogEntry.ToXML, under a Log root.
            Dim Result As String = "<Log Compressed=""false""><![CDATA[ " & System.Convert.ToBase64String(ms.GetBuffer) & "]]></Log>"
            ms.Close()
            ms.Dispose()
            ms = Nothing

            GC.Collect()
            Return Result
        End Function
        Public Shared Function FromXML(ByVal XML As String) As HistoryLog
            Return XMLSerializer(Of HistoryLog).FromXML(XML)
        End Function
    End Class
    ''' <summary>
    ''' A named tree node holding arbitrary Data and a free-form Type string, with child nodes in
    ''' Content.
    ''' </summary>
    <Serializable()> Public Class Content
        Public Sub New()

        End Sub
        Public Sub New(ByVal Name As String, ByVal Data As Object, ByVal Type As String)
            Me.Name = Name
            Me.Data = Data
            Me.Type = Type
        End Sub
        Public Property Name As String = ""
        Private _Data As Object = Nothing
        Public Property Data As Object
            Get
                Return _Data
            End Get
            Set(ByVal value As Object)
                _Data = value
            End Set
        End Property
        Public Property Type As String = ""
        Private _Content As New List(Of Content)
        Public ReadOnly Property Content As List(Of Content)
            Get
                Return _Content
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Display and behaviour settings for one instruction. Several options pair a value field with
    ''' a "Set" flag so a default can differ from the type's zero value. Until the setter runs, a
    ''' getter that finds the zero value substitutes the default and marks it set.
    ''' </summary>
    <Serializable()> Public Class InstructionOptions
        Public Property ShowNextButton As Boolean
        Public Property ShowPreviousButton As Boolean
        Public Property AllowBackOnce As Boolean
        Public Property ShowButtonsAsIcon As Boolean
        Public Property IndicateProgress As Boolean
        Public Property DontAutoProgress As Boolean
        Public Property RecordAudio As String
        Public Property RecordAudioType As Integer
        Public Property RecordAudioControls As Boolean
        Public Property RecordAudioAutoStart As Boolean
        Public Property PlaybackAudio As String
        Public Property PlaybackAudioAutoNavigate As Boolean
        Public Property PlaybackAudioControls As Boolean
        Public Property Size As Size
        Public Property Location As Integer
        Private _ToolbarLocationSet As Boolean
        Private _ToolbarLocation As Integer
        Public Property ToolbarLocation As Integer
            Get
                ' Integer Nothing means 0. An unassigned location therefore reads as -1, while an
                ' explicit 0 set through the setter stays 0.
                If _ToolbarLocation = Nothing AndAlso _ToolbarLocationSet = False Then
                    _ToolbarLocation = -1
                    _ToolbarLocationSet = True
                End If
                Return _ToolbarLocation
            End Get
            Set(ByVal value As Integer)
                _ToolbarLocation = value
                _ToolbarLocationSet = True
            End Set
        End Property
        Private _ToolbarShowSet As Boolean
        Private _ToolbarShow As Boolean
        Public Property ToolbarShow As Boolean
            Get
                ' An unassigned flag reads as True. Once False has been set, the Set flag keeps it
                ' False.
                If _ToolbarShow = Nothing AndAlso _ToolbarShowSet = False Then
                    _ToolbarShow = True
                    _ToolbarShowSet = True
                End If
                Return _ToolbarShow
            End Get
            Set(ByVal value As Boolean)
                _ToolbarShow = value
                _ToolbarShowSet = True
            End Set
        End Property
        Private _ShowPauseButtonSet As Boolean
        Private _ShowPauseButton As Boolean
        Public Property ShowPauseButton As Boolean
            Get
                If _ShowPauseButton = Nothing AndAlso _ShowPauseButtonSet = False Then
                    _ShowPauseButton = True
                    _ShowPauseButtonSet = True
                End If
                Return _ShowPauseButton
            End Get
            Set(ByVal value As Boolean)
                _ShowPauseButton = value
                _ShowPauseButtonSet = True
            End Set
        End Property

        Private _ShowCloseButtonSet As Boolean
        Private _ShowCloseButton As Boolean
        Public Property ShowCloseButton As Boolean
            Get
                If _ShowCloseButton = Nothing AndAlso _ShowCloseButtonSet = False Then
                    _ShowCloseButton = True
                    _ShowCloseButtonSet = True
                End If
                Return _ShowCloseButton
            End Get
            Set(ByVal value As Boolean)
                _ShowCloseButton = value
                _ShowCloseButtonSet = True
            End Set
        End Property
        Public Property ToolbarSnap As Boolean
        Public Property AnchorInstruction As Boolean
        Public Property BackColour As Color
        Public Property BorderColour As Color
        Private _ToolbarColour As Color
        Public Property ToolbarColour As Color
            Get
                ' Comparing a Color with Nothing tests for Color.Empty. An empty colour is
                ' replaced by the fixed toolbar colour on read, including one assigned explicitly,
                ' since there is no Set flag here.
                If _ToolbarColour = Nothing Then
                    _ToolbarColour = Color.FromArgb(50, 52, 54) '50, 52, 54 - metro toolbar colour
                End If
                Return _ToolbarColour

            End Get
            Set(ByVal value As Color)
                _ToolbarColour = value
            End Set
        End Property
        Public Property ToolbarStyle As Integer
        Public Property Title As String
        Public Property LocationControl As WindowInformation
        Private _Theme As Integer
        Public Property Theme As Integer
            Set(ByVal value As Integer)
                _Theme = value
                ' Themes 1 and 3 force a zero text margin. Any other theme restores a margin of 4
                ' only when the margin is currently zero. Example: a margin of 8 survives a switch
                ' to theme 2, while a zero margin becomes 4.
                If value = 1 OrElse value = 3 Then
                    TextMargin = New Padding(0)
                ElseIf TextMargin = New Padding(0) Then
                    TextMargin = New Padding(4)
                End If
            End Set
            Get
                Return _Theme
            End Get
        End Property
        Public Property AutoNavigate As Integer     '0 = no, 1 = yes, set by question handler
        Public Property HighlightOffset As Point
        Public Property HyperlinkBehaviour As Integer
        Public Property HighlightOffsetFrom As Integer
        Private _TextMarginSet As Boolean
        Private _TextMargin As Padding
        Public Property TextMargin As Padding
            Get
                Return _TextMargin
            End Get
            Set(ByVal value As Padding)
                _TextMargin = value
                _TextMarginSet = True
            End Set
        End Property
        Private _AutoSizeSet As Boolean
        Private _AutoSize As Boolean
        Public Property AutoSize As Boolean
            Get
                ' Reads True until AutoSize is assigned; after that any assigned value, including
                ' False, is kept.
                If _AutoSizeSet = False Then _AutoSize = True
                Return _AutoSize
            End Get
            Set(ByVal value As Boolean)
                _AutoSize = value
                _AutoSizeSet = True
            End Set
        End Property
        Public Property SupressBalloonTips As Boolean
        Public Property HideTab As Boolean
    End Class
    ''' <summary>What a hyperlink in an instruction's text does (InstructionOptions.HyperlinkBehaviour).</summary>
    Public Enum HyperlinkBehaviour
        Launch
    End Enum
    ''' <summary>
    ''' Shared by Step and Action so either can own alternative steps. Step.Type looks itself up in
    ''' Owner.Alternatives to find its position.
    ''' </summary>
    Public Interface iAction
        Property Owner As iAction
        ReadOnly Property Alternatives As StepCollection
    End Interface
End Class
End Namespace
