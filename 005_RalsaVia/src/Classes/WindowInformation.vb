' Describes one element of a user interface window, captured through accessibility: its process,
' window, parent, control text, names, indices, role and bounds. Records link into a single
' parent-to-child chain through Parent and Child. A record is built either from a full set of
' values or from a Monitor.AccessibleObject, and GetID then names it by falling back from control
' name to description to text to role. Equals is a layered matcher that checks fields in a fixed
' order and counts the stages passed in Similarity, with per-process Ignore helpers and "[Any]"
' wildcards relaxing single checks. Other methods pick and recolor role icons, clone a record with
' its ancestors, and dump properties as text.
Imports System.Reflection
Imports System.Text

Namespace Classes
''' <summary>
''' Marked serializable, so serializing one record also takes in every record reachable through
''' Parent and Child, along with the Image bitmap.
''' </summary>
<Serializable()> _
Public Class WindowInformation


    'Parameterized constructor
    Public Sub New(ByVal ProccessName As String, ByVal ProcessDescription As String, ByVal WindowText As String, ByVal WindowName As String, ByVal WindowDescription As String, ByVal ParentName As String, ByVal ParentDescription As String, ByVal ControlName As String, ByVal ControlText As String, ByVal ControlDescription As String, ByVal URL As String, ByVal Role As Integer, ByVal DisplayRole As Integer, ByVal handle As Integer, ByVal ControlIndex As Integer)
        ' Copies each argument into its field, and the handle argument lands in _hwnd.
        ' ControlWindowName, ControlWindowIndex and ParentControlIndex are not among the
        ' arguments, so they keep their defaults of "" and -1.
        MyClass._ProccessName = ProccessName
        MyClass._ProccessDescription = ProcessDescription
        MyClass._WindowText = WindowText
        MyClass._WindowName = WindowName
        MyClass._WindowDescription = WindowDescription
        MyClass._ParentName = ParentName
        MyClass._ParentDescription = ParentDescription
        MyClass._ControlName = ControlName
        MyClass._ControlText = ControlText
        MyClass._ControlDescription = ControlDescription
        MyClass._URL = URL
        MyClass._Role = Role
        MyClass._DisplayRole = DisplayRole
        MyClass._hwnd = handle
        MyClass._ControlIndex = ControlIndex
    End Sub

    ''' <summary>
    ''' Builds a record from an accessible object alone and fills only control-level fields.
    ''' Process, window, parent and URL fields stay "" and ControlIndex stays -1 until a caller sets
    ''' them. ClassName goes into ControlWindowName and WindowIndex into ControlWindowIndex, which
    ''' Equals compares in its window-name and window-index stages.
    ''' </summary>
    Public Sub New(ByVal a As Monitor.AccessibleObject)
        MyClass._ControlText = a.WindowText
        MyClass._ControlWindowName = a.ClassName
        MyClass._ControlName = a.Name
        MyClass._ControlDescription = a.Description
        MyClass._Role = a.Role
        MyClass._DisplayRole = a.DisplayRole
        MyClass._hwnd = a.Hwnd
        MyClass._ControlWindowIndex = a.WindowIndex
    End Sub

    'Default Constructor
    Public Sub New()

    End Sub

    'Fields
    ' Holds the bounds of the control that an accessibility event occurs
    ' This will get adjusted if it is detected that the coordinate in this 
    ' window information falls exactly in the middle of the screen.
    ' This is particularly useful for the Microsoft Add Remove programs
    Private _Bounds As New Rectangle
    ''' <summary>
    ''' Screen rectangle of the element. BoundsRelativeToTopLevelWindowInformation and
    ''' GetWindowMode2 read it, while Equals compares only AdjustedBounds.
    ''' </summary>
    Public Property Bounds() As Rectangle
        Get
            Return _Bounds
        End Get
        Set(ByVal value As System.Drawing.Rectangle)
            _Bounds = value
        End Set
    End Property

    ' Holds the adjusted location
    ' This is used for comparing locations and is always snapped to the top left of the screen
    Private _AdjustedBounds As New Rectangle
    ''' <summary>
    ''' Equals uses these bounds, not Bounds, for its intersection tests: in window mode 2 against
    ''' the other record's parent, and in the last stage when either record has WindowMode set.
    ''' </summary>
    Public Property AdjustedBounds() As Rectangle
        Get
            Return _AdjustedBounds
        End Get
        Set(ByVal value As System.Drawing.Rectangle)
            _AdjustedBounds = value
        End Set
    End Property

    'Holds the name of the proccess
    Private _ProccessName As String = ""
    ''' <summary>
    ''' Tagged with the CompareOn marker. Equals compares it ignoring case and a ".exe" suffix, and
    ''' it calls ToLower on this value, so it must not be Nothing when Equals or GetID runs.
    ''' </summary>
    <CompareOn()> _
    Public Property ProccessName() As System.String
        Get
            Return _ProccessName
        End Get
        Set(ByVal value As System.String)
            _ProccessName = value
        End Set
    End Property

    'Holds the description of the proccess
    Private _ProccessDescription As String = ""
    ''' <summary>
    ''' Gives Equals a second way to match processes: descriptions equal ignoring case, or blank on
    ''' either side, let two records with different process names still pass the process check.
    ''' </summary>
    <CompareOn()> _
    Public Property ProccessDescription() As System.String
        Get
            Return _ProccessDescription
        End Get
        Set(ByVal value As System.String)
            _ProccessDescription = value
        End Set
    End Property

    'Holds the text of the window
    Public _WindowText As String = ""
    ''' <summary>
    ''' Set only by the full constructor or a caller; Equals, EqualsExplicit and ShallowEquals never
    ''' compare it.
    ''' </summary>
    Public Property WindowText() As System.String
        Get
            Return _WindowText
        End Get
        Set(ByVal value As System.String)
            _WindowText = value
        End Set
    End Property

    'Holds the name of the window.
    Public _WindowName As String = ""
    ''' <summary>
    ''' Like WindowText, it is not consulted by any of the equality methods.
    ''' </summary>
    Public Property WindowName() As System.String
        Get
            Return _WindowName
        End Get
        Set(ByVal value As System.String)
            _WindowName = value
        End Set
    End Property

    'Holds the description of the window
    Private _WindowDescription As String = ""
    Public Property WindowDescription() As System.String
        Get
            Return _WindowDescription
        End Get
        Set(ByVal value As System.String)
            _WindowDescription = value
        End Set
    End Property

    'Holds the name of the parent window
    Public _ParentName As String = ""
    ''' <summary>
    ''' Equals reads this on the other record: the value "Notification Area" lets the control-index
    ''' stage pass whatever the indices are.
    ''' </summary>
    Public Property ParentName() As System.String
        Get
            Return _ParentName
        End Get
        Set(ByVal value As System.String)
            _ParentName = value
        End Set
    End Property

    'Holds the description of the parent window.
    Private _ParentDescription As String = ""
    ''' <summary>
    ''' Read-only, so it is filled only by the full constructor or copied by Clone through
    ''' reflection. Equals requires it to match unless IgnoreParentDescription lets it go.
    ''' </summary>
    Public ReadOnly Property ParentDescription() As System.String
        Get
            Return _ParentDescription
        End Get
    End Property

    'Holds the text on the control
    Public _ControlText As String = ""
    ''' <summary>
    ''' Equals compares it after swapping non-breaking spaces (Chr(160)) for plain spaces. GetID
    ''' falls back to it when both name and description are blank.
    ''' </summary>
    Public Property ControlText() As System.String
        Get
            Return _ControlText
        End Get
        Set(ByVal value As System.String)
            _ControlText = value
        End Set
    End Property

    'Holds the name of the control
    Private _ControlName As String = ""
    ''' <summary>
    ''' First choice for GetID. Equals compares it trimmed, with non-breaking spaces normalised, and
    ''' the value "[Any]" on this record makes the name stage pass against anything.
    ''' </summary>
    Public Property ControlName() As System.String
        Get
            Return _ControlName
        End Get
        Set(ByVal value As System.String)
            _ControlName = value
        End Set
    End Property

    'Holds the control's description.
    Private _ControlDescription As String = ""
    ''' <summary>
    ''' Second choice for GetID. In Equals, a blank value on either side passes the description
    ''' stage.
    ''' </summary>
    Public Property ControlDescription() As System.String
        Get
            Return _ControlDescription
        End Get
        Set(ByVal value As System.String)
            _ControlDescription = value
        End Set
    End Property

    'holds the index of the control
    Private _ControlIndex As Integer = -1
    ''' <summary>
    ''' -1 means unknown, and Equals treats -1 on either side as matching any index.
    ''' </summary>
    Public Property ControlIndex() As System.Int32
        Get
            Return _ControlIndex
        End Get
        Set(ByVal value As System.Int32)
            _ControlIndex = value
        End Set
    End Property

    'Holds the index of the window
    Private _ControlWindowIndex As Integer = -1
    ''' <summary>
    ''' -1 means unknown. ShallowEquals accepts any value on the other side only when this record's
    ''' own index is -1. Equals skips the check unless the caller sets IgnoreWindowIndex to False.
    ''' </summary>
    Public Property ControlWindowIndex() As System.Int32
        Get
            Return _ControlWindowIndex
        End Get
        Set(ByVal value As System.Int32)
            _ControlWindowIndex = value
        End Set
    End Property

    'Holds the name of the window
    Private _ControlWindowName As String = ""
    ''' <summary>
    ''' Receives the accessible object's ClassName. IgnoreControlIndex looks at it, for the
    ''' "NetUIHWND" case, when deciding whether control indices matter.
    ''' </summary>
    Public Property ControlWindowName() As System.String
        Get
            Return _ControlWindowName
        End Get
        Set(ByVal value As System.String)
            _ControlWindowName = value
        End Set
    End Property

    'holds the parent control index
    Private _ParentControlIndex As Integer = -1
    ''' <summary>
    ''' Matters in Equals only when both records carry a URL and a parent index. In that case,
    ''' differing parent indices fail the match unless the process is exempt.
    ''' </summary>
    Public Property ParentControlIndex() As System.Int32
        Get
            Return _ParentControlIndex
        End Get
        Set(ByVal value As System.Int32)
            _ParentControlIndex = value
        End Set
    End Property

    'Holds the url that pertains to the current program item
    Public _URL As String = ""
    ''' <summary>
    ''' Seen on the other record in Equals, an empty URL together with a control name lets the index
    ''' stage pass. A non-empty URL lets a blank control text pass the text stage.
    ''' </summary>
    Public Property URL() As System.String
        Get
            Return _URL
        End Get
        Set(ByVal value As System.String)
            _URL = value
        End Set
    End Property

    'Holds the role of the program element
    Private _Role As Integer = -1
    ''' <summary>
    ''' Integer form of the accessibility role, -1 when unknown. In Equals, -1 on this record
    ''' matches any role, and the image and ID helpers map -1 to default choices.
    ''' </summary>
    Public Property Role() As System.Int32
        Get
            Return _Role
        End Get
        Set(ByVal value As System.Int32)
            _Role = value
        End Set
    End Property

    'Gets the role of the program element as an accessible role
    Public ReadOnly Property AccessibleRole() As System.Windows.Forms.AccessibleRole
        Get
            ' Casts straight to the enum without validation. -1 becomes AccessibleRole.Default,
            ' and values outside the enum pass through as unnamed members.
            Return CType(Role, System.Windows.Forms.AccessibleRole)
        End Get
    End Property

    ' Holds the role of the program element
    ' This is the same as the above, however, is emulated from anoter source
    ' This is only used when displaying the Role of the WindowInformation to the user.
    Private _DisplayRole As Integer = -1
    ''' <summary>
    ''' Filled by the AccessibleObject constructor and the full constructor and copied by Clone, but
    ''' never compared by the equality methods here.
    ''' </summary>
    Public Property DisplayRole() As System.Int32
        Get
            Return _DisplayRole
        End Get
        Set(ByVal value As System.Int32)
            _DisplayRole = value
        End Set
    End Property

    'Holds the property for enabling emulation across the application
    'This property gets set when the keywords target are set to "Any control in this application"
    Private _ApplyKeywordsAcrossApplication As Boolean = False
    Public Property ApplyKeywordsAcrossApplication() As System.Boolean
        Get
            Return _ApplyKeywordsAcrossApplication
        End Get
        Set(ByVal value As System.Boolean)
            _ApplyKeywordsAcrossApplication = value
        End Set
    End Property

    'Holds the hwnd
    Private _hwnd As Integer = -1
    ''' <summary>
    ''' Window handle held as a 32-bit Integer, -1 when unset; no comparison here uses it.
    ''' </summary>
    Public Property hwnd() As System.Int32
        Get
            Return _hwnd
        End Get
        Set(ByVal value As System.Int32)
            _hwnd = value
        End Set
    End Property

    'Holds the ID of the existing program window since certain window names change
    ' this ID gets set once on creation.
    Private _ID As String = ""
    ''' <summary>
    ''' Filled by SetID from GetID. Equals and EqualsExplicit never look at it, so it serves as a
    ''' label rather than a match key.
    ''' </summary>
    Public Property ID() As System.String
        Get
            Return _ID
        End Get
        Set(ByVal value As System.String)
            _ID = value
        End Set
    End Property


    'Holds the ID of the existing program window since certain window names change
    ' this ID gets set on demand depending on the item's role
    Private _ApplicationSpecificID As String = ""
    ''' <summary>
    ''' Equals requires equal values unless the caller passes IgnoreApplicationSpecific or this
    ''' record's value is "[Any]". EqualsExplicit requires exact equality.
    ''' </summary>
    Public Property ApplicationSpecificID() As System.String
        Get
            Return _ApplicationSpecificID
        End Get
        Set(ByVal value As System.String)
            _ApplicationSpecificID = value
        End Set
    End Property

    'Gets the parent of this window element
    Private _Parent As WindowInformation = Nothing
    Public Property Parent() As RalsaVia.Classes.WindowInformation
        Get
            Return _Parent
        End Get
        Set(ByVal value As RalsaVia.Classes.WindowInformation)
            _Parent = value
            ' Linking works both ways, so attaching this record overwrites any child the parent
            ' already had. Each parent therefore holds at most one child and the structure is a
            ' single chain. Assigning Nothing leaves the former parent's Child still pointing
            ' here.
            If _Parent IsNot Nothing Then
                _Parent.Child = Me
            End If
        End Set
    End Property

    'Gets the child of this window element
    Private _Child As WindowInformation = Nothing
    ''' <summary>
    ''' Normally set through the Parent setter. TreeCount and TreeIndex walk downward along it.
    ''' </summary>
    Public Property Child() As RalsaVia.Classes.WindowInformation
        Get
            Return _Child
        End Get
        Set(ByVal value As RalsaVia.Classes.WindowInformation)
            _Child = value
        End Set
    End Property

    'Returns the top level window information - this works well only
    'if everything is connected - however, our code assumes connectivity
    Public ReadOnly Property TopLevelWindowInformation() As RalsaVia.Classes.WindowInformation
        Get
            ' Recurses up the Parent links until a record has no parent, and a record without a
            ' parent is its own top. The parent chain must end, because a loop of parents would
            ' recurse without limit.
            If _Parent IsNot Nothing Then
                Return _Parent.TopLevelWindowInformation
            Else
                Return Me
            End If
        End Get
    End Property

    'Holds the image of the program element
    Private _Image As Bitmap = Nothing
    Public Property Image() As System.Drawing.Bitmap
        Get
            Return _Image
        End Get
        Set(ByVal value As System.Drawing.Bitmap)
            _Image = value
        End Set
    End Property

    'Holds if this was used in window mode
    Private _WindowMode As Boolean = False
    Public Property WindowMode() As System.Boolean
        Get
            Return _WindowMode
        End Get
        Set(ByVal value As System.Boolean)
            _WindowMode = value
        End Set
    End Property

    'Holds if this was used in window mode for a second approach
    Private _WindowMode2 As Boolean = False
    Public Property WindowMode2() As System.Boolean
        Get
            Return _WindowMode2
        End Get
        Set(ByVal value As System.Boolean)
            _WindowMode2 = value
        End Set
    End Property

    'Gets the count of the elements in the tree
    Public ReadOnly Property TreeCount() As Integer
        Get
            ' Counts nodes from the top down along Child links, including this record. Example:
            ' top → middle → this gives 3. If the top's Child chain leads elsewhere, the count
            ' describes that other chain.
            Dim Current As WindowInformation = TopLevelWindowInformation
            Dim Count As Integer = 0
            While Current IsNot Nothing
                Current = Current.Child
                Count += 1
            End While
            Return Count
        End Get
    End Property

    'Gets the index of this element in the tree
    Public ReadOnly Property TreeIndex() As Integer
        Get
            ' Zero-based position counted from the top: the top itself is 0 and its child is 1. If
            ' this record is not reached by following Child links from the top, the loop runs off
            ' the end and returns the same value as TreeCount.
            Dim Current As WindowInformation = TopLevelWindowInformation
            Dim Count As Integer = 0
            While Current IsNot Nothing
                If Object.ReferenceEquals(Current, Me) Then
                    Exit While
                End If
                Current = Current.Child
                Count += 1
            End While
            Return Count
        End Get
    End Property

    'Gets the bounds relative to the top level window bounds
    Public Function BoundsRelativeToTopLevelWindowInformation() As System.Drawing.Rectangle
        Dim r As System.Drawing.Rectangle = Me.Bounds
        ' TopLevelWindowInformation returns at least Me, so the offset is always applied and the
        ' top record itself ends up at (0,0). Example: bounds at (110,220) under a top at
        ' (100,200) become (10,20), with width and height unchanged.
        If Me.TopLevelWindowInformation IsNot Nothing Then
            Dim T As System.Drawing.Rectangle = Me.TopLevelWindowInformation.Bounds
            r.Offset(0 - T.X, 0 - T.Y)
        End If
        Return r
    End Function

    'Sets the ID of the window information
    Public Sub SetID()
        ' Stores GetID's result. It is not refreshed on its own, so call it again after names or
        ' the parent change.
        Me.ID = GetID(Me)
    End Sub

    'Gets the ID of a window information
    Public Shared Function GetID(ByVal WI As WindowInformation) As String

        ' Falls through in priority order: a non-blank ControlName wins, then ControlDescription,
        ' then ControlText (with a special path for one process), and finally the role name or
        ' "Item" followed by " (No Name)". Blank here means Nothing or only whitespace.
        If (WI.ControlName Is Nothing OrElse WI.ControlName.Trim = "") Then
            If (WI.ControlDescription Is Nothing OrElse WI.ControlDescription.Trim = "") Then

                ' For the one process name checked here, the ID joins the parent's name,
                ' description or role with this record's role, so unnamed elements are told apart
                ' by role. This branch returns its result even when that result is an empty
                ' string, and so never reaches the last-resort text.
                If (WI.ProccessName.ToLower = "java.exe") Then
                    'If the process is java, you should include the parent's description/name
                    'E.G. Frame -> Panel -> Button
                    Dim ID As String = ""
                    If (WI.Parent IsNot Nothing AndAlso WI.Parent.ControlName <> "") Then
                        ID = WI.Parent.ControlName
                    ElseIf (WI.Parent IsNot Nothing AndAlso WI.Parent.ControlDescription <> "") Then
                        ID = WI.Parent.ControlDescription
                    ElseIf (WI.Parent IsNot Nothing AndAlso WI.Parent.Role <> -1) Then
                        ID = [Shared].AccessibleRoles(WI.Parent.Role)
                    End If
                    ' When the parent supplied nothing, the role name is still preceded by a
                    ' single space.
                    If (WI.Role <> -1) Then
                        ID = ID & " " & [Shared].AccessibleRoles(WI.Role).ToString
                    End If
                    ' Control text replaces the ID only when neither the parent nor the role
                    ' contributed anything. If the text is blank as well, "" is returned.
                    If (ID = "" AndAlso WI.ControlText IsNot Nothing AndAlso WI.ControlText.Trim <> "") Then
                        ID = WI.ControlText
                    End If
                    Return ID
                ElseIf (WI.ControlText IsNot Nothing AndAlso WI.ControlText.Trim <> "") Then
                    Return WI.ControlText
                End If
            Else
                Return WI.ControlDescription
            End If
        Else
            Return WI.ControlName
        End If

        'Last Resort
        Return If(WI.Role <> -1, [Shared].AccessibleRoles(WI.Role).ToString, "Item") & _
            " (No Name)"

    End Function

    'Gets the image key that would display the proper image of the window
    Public Function GetImageKey(Optional ByVal ImageList As ImageList = Nothing) As String
        ' Delegates to the shared overload, which looks only at Role.
        Return GetImageKey(Me, ImageList)
    End Function

    'Gets the image key for the specified window information.
    Public Shared Function GetImageKey(ByVal WI As WindowInformation, Optional ByVal ImageList As ImageList = Nothing) As String
        'Return the image based on the role of the current element
        Return GetImageKeyForRole(WI.Role, ImageList)
    End Function

    'Gets the image key given the role
    Public Shared Function GetImageKeyForRole(ByVal Role As Integer, Optional ByVal ImageList As ImageList = Nothing) As String
        ' Returns an image list key for the role and adds a transparent-background icon under that
        ' key the first time the key is requested. Any exception along the way, including one
        ' caused by a missing ImageList, is swallowed and the literal "Key" is returned.
        Try
            Dim ImageKey As String = "Default"
            Dim i As System.Drawing.Image
            ' Role -1 keeps the key "Default". Any other value becomes the text of its
            ' [Shared].AccessibleRoles entry, so roles with the same text share one list entry.
            If (Role <> -1) Then
                ImageKey = [Shared].AccessibleRoles(Role).ToString
            End If

            ' Once a key has been added, later calls return it at once without building a new
            ' bitmap.
            If (ImageList.Images.IndexOfKey(ImageKey) <> -1) Then
                Return ImageKey
            End If

            i = Nothing

            'Select case so we can translate from the window to the java scope.
            'Obviously, not every control is the same, but it should suffice
            'for the time being
            Select Case Role
                ' AccessibleRole.Default is -1, so an unknown role gets the button icon. This
                ' table matches GetImageForRole except that Text maps to the label icon rather
                ' than the text box icon.
                Case AccessibleRole.Application
                    i = My.Resources.Resources.Control_Form
                Case AccessibleRole.ButtonDropDown
                    i = My.Resources.Resources.Control_ComboBox
                Case AccessibleRole.ButtonMenu
                    i = My.Resources.Resources.Control_MainMenu
                Case AccessibleRole.Cell
                    i = My.Resources.Resources.Control_TableLayoutPanel
                Case AccessibleRole.Chart
                    i = My.Resources.Resources.Control_MonthCalendar
                Case AccessibleRole.CheckButton
                    i = My.Resources.Resources.Control_Checkbox
                Case AccessibleRole.Client
                    i = My.Resources.Resources.Control_Panel
                Case AccessibleRole.Clock
                    i = My.Resources.Resources.Control_DateTimePicker
                Case AccessibleRole.Column
                    i = My.Resources.Resources.Control_DataGrid
                Case AccessibleRole.ColumnHeader
                    i = My.Resources.Resources.Control_DataGrid
                Case AccessibleRole.ComboBox
                    i = My.Resources.Resources.Control_ComboBox
                Case AccessibleRole.Default
                    i = My.Resources.Resources.Control_Button
                Case AccessibleRole.Diagram
                    i = My.Resources.Resources.Control_ImageList
                Case AccessibleRole.Dialog
                    i = My.Resources.Resources.Control_Form
                Case AccessibleRole.Document
                    i = My.Resources.Resources.Control_PrintDocument
                Case AccessibleRole.DropList
                    i = My.Resources.Resources.Control_CheckedListBox
                Case AccessibleRole.Graphic
                    i = My.Resources.Resources.Control_ImageList
                Case AccessibleRole.Grouping
                    i = My.Resources.Resources.Control_GroupBox
                Case AccessibleRole.HelpBalloon
                    i = My.Resources.Resources.Control_HelpProvider
                Case AccessibleRole.Link
                    i = My.Resources.Resources.Control_LinkLabel
                Case AccessibleRole.List
                    i = My.Resources.Resources.Control_ListBox
                Case AccessibleRole.ListItem
                    i = My.Resources.Resources.Control_ListView
                Case AccessibleRole.MenuBar
                    i = My.Resources.Resources.Control_MenuStrip
                Case AccessibleRole.MenuItem
                    i = My.Resources.Resources.Control_MenuStrip
                Case AccessibleRole.MenuPopup
                    i = My.Resources.Resources.Control_ContextMenuStrip
                Case AccessibleRole.Outline
                    i = My.Resources.Resources.Control_TreeView
                Case AccessibleRole.OutlineItem
                    i = My.Resources.Resources.Control_TreeView
                Case AccessibleRole.PageTab
                    i = My.Resources.Resources.Control_TabControl
                Case AccessibleRole.PageTabList
                    i = My.Resources.Resources.Control_TabControl
                Case AccessibleRole.Pane
                    i = My.Resources.Resources.Control_Panel
                Case AccessibleRole.ProgressBar
                    i = My.Resources.Resources.Control_ProgressBar
                Case AccessibleRole.PropertyPage
                    i = My.Resources.Resources.Control_Form
                Case AccessibleRole.PushButton
                    i = My.Resources.Resources.Control_Button
                Case AccessibleRole.RadioButton
                    i = My.Resources.Resources.Control_RadioButton
                Case AccessibleRole.Row
                    i = My.Resources.Resources.Control_TableLayoutPanel
                Case AccessibleRole.RowHeader
                    i = My.Resources.Resources.Control_TableLayoutPanel
                Case AccessibleRole.ScrollBar
                    i = My.Resources.Resources.Control_VScrollBar
                Case AccessibleRole.Separator
                    i = My.Resources.Resources.Control_SplitContainer
                Case AccessibleRole.Slider
                    i = My.Resources.Resources.Control_TrackBar
                Case AccessibleRole.SpinButton
                    i = My.Resources.Resources.Control_NumericUpDown
                Case AccessibleRole.SplitButton
                    i = My.Resources.Resources.Control_ComboBox
                Case AccessibleRole.StaticText
                    i = My.Resources.Resources.Control_Label
                Case AccessibleRole.StatusBar
                    i = My.Resources.Resources.Control_StatusBar
                Case AccessibleRole.Table
                    i = My.Resources.Resources.Control_TableLayoutPanel
                Case AccessibleRole.Text
                    i = My.Resources.Resources.Control_Label
                Case AccessibleRole.TitleBar
                    i = My.Resources.Resources.Control_Form
                Case AccessibleRole.ToolBar
                    i = My.Resources.Resources.Control_ToolStrip
                Case AccessibleRole.ToolTip
                    i = My.Resources.Resources.Control_ToolTip
                Case AccessibleRole.Window
                    i = My.Resources.Resources.Control_Form
                Case Else
                    i = My.Resources.Resources.Control_Button
            End Select
            ' Draws the resource into a fresh bitmap of the same size through a color remap, so
            ' magenta pixels in the icon come out transparent in the list.
            Dim bmp As New Bitmap(i.Width, i.Height)

            Dim g As Graphics = System.Drawing.Graphics.FromImage(bmp)
            Dim wrapMode As New System.Drawing.Imaging.ImageAttributes
            Dim colorMap As New System.Drawing.Imaging.ColorMap
            'Make magenta transparent.
            colorMap.OldColor = System.Drawing.Color.Magenta
            colorMap.NewColor = System.Drawing.Color.Transparent
            wrapMode.SetRemapTable(New System.Drawing.Imaging.ColorMap() {colorMap})
            g.DrawImage(i, New Rectangle(0, 0, i.Width, i.Height), 0, 0, i.Width, i.Height, GraphicsUnit.Pixel, wrapMode)
            g.Dispose()
            ' The bitmap is handed to the list under the key computed above and is not disposed
            ' here.
            ImageList.Images.Add(ImageKey, bmp)
            Return ImageKey
        Catch ex As Exception
            Return "Key"
        End Try
    End Function

    'Returns the image of the role of the program element
    Public Function GetImage(Optional ByVal RightPadding As Integer = 0) As System.Drawing.Image
        Return GetImage(Me, RightPadding)
    End Function

    ' Returns the image depicting the role of the program element
    Public Shared Function GetImage(ByVal Wi As WindowInformation, Optional ByVal RightPadding As Integer = 0) As System.Drawing.Image
        Return GetImageForRole(Wi.Role, RightPadding)
    End Function

    'Gets the image for the given role
    Public Shared Function GetImageForRole(ByVal Role As Integer, Optional ByVal RightPadding As Integer = 0) As System.Drawing.Image
        'Instantiate an image to retrieve from the resource file
        Dim i As System.Drawing.Image = Nothing

        'Select case so we can translate from the window to the java scope.
        'Obviously, not every control is the same, but it should suffice
        'for the time being
        Select Case Role
            ' Maps each known accessible role to a control icon from the resources. Role -1 equals
            ' AccessibleRole.Default and gets the button icon.
            Case AccessibleRole.Application
                i = My.Resources.Resources.Control_Form
            Case AccessibleRole.ButtonDropDown
                i = My.Resources.Resources.Control_ComboBox
            Case AccessibleRole.ButtonMenu
                i = My.Resources.Resources.Control_MainMenu
            Case AccessibleRole.Cell
                i = My.Resources.Resources.Control_TableLayoutPanel
            Case AccessibleRole.Chart
                i = My.Resources.Resources.Control_MonthCalendar
            Case AccessibleRole.CheckButton
                i = My.Resources.Resources.Control_Checkbox
            Case AccessibleRole.Client
                i = My.Resources.Resources.Control_Panel
            Case AccessibleRole.Clock
                i = My.Resources.Resources.Control_DateTimePicker
            Case AccessibleRole.Column
                i = My.Resources.Resources.Control_DataGrid
            Case AccessibleRole.ColumnHeader
                i = My.Resources.Resources.Control_DataGrid
            Case AccessibleRole.ComboBox
                i = My.Resources.Resources.Control_ComboBox
            Case AccessibleRole.Default
                i = My.Resources.Resources.Control_Button
            Case AccessibleRole.Diagram
                i = My.Resources.Resources.Control_ImageList
            Case AccessibleRole.Dialog
                i = My.Resources.Resources.Control_Form
            Case AccessibleRole.Document
                i = My.Resources.Resources.Control_PrintDocument
            Case AccessibleRole.DropList
                i = My.Resources.Resources.Control_CheckedListBox
            Case AccessibleRole.Graphic
                i = My.Resources.Resources.Control_ImageList
            Case AccessibleRole.Grouping
                i = My.Resources.Resources.Control_GroupBox
            Case AccessibleRole.HelpBalloon
                i = My.Resources.Resources.Control_HelpProvider
            Case AccessibleRole.Link
                i = My.Resources.Resources.Control_LinkLabel
            Case AccessibleRole.List
                i = My.Resources.Resources.Control_ListBox
            Case AccessibleRole.ListItem
                i = My.Resources.Resources.Control_ListView
            Case AccessibleRole.MenuBar
                i = My.Resources.Resources.Control_MenuStrip
            Case AccessibleRole.MenuItem
                i = My.Resources.Resources.Control_MenuStrip
            Case AccessibleRole.MenuPopup
                i = My.Resources.Resources.Control_ContextMenuStrip
            Case AccessibleRole.Outline
                i = My.Resources.Resources.Control_TreeView
            Case AccessibleRole.OutlineItem
                i = My.Resources.Resources.Control_TreeView
            Case AccessibleRole.PageTab
                i = My.Resources.Resources.Control_TabControl
            Case AccessibleRole.PageTabList
                i = My.Resources.Resources.Control_TabControl
            Case AccessibleRole.Pane
                i = My.Resources.Resources.Control_Panel
            Case AccessibleRole.ProgressBar
                i = My.Resources.Resources.Control_ProgressBar
            Case AccessibleRole.PropertyPage
                i = My.Resources.Resources.Control_Form
            Case AccessibleRole.PushButton
                i = My.Resources.Resources.Control_Button
            Case AccessibleRole.RadioButton
                i = My.Resources.Resources.Control_RadioButton
            Case AccessibleRole.Row
                i = My.Resources.Resources.Control_TableLayoutPanel
            Case AccessibleRole.RowHeader
                i = My.Resources.Resources.Control_TableLayoutPanel
            Case AccessibleRole.ScrollBar
                i = My.Resources.Resources.Control_VScrollBar
            Case AccessibleRole.Separator
                i = My.Resources.Resources.Control_SplitContainer
            Case AccessibleRole.Slider
                i = My.Resources.Resources.Control_TrackBar
            Case AccessibleRole.SpinButton
                i = My.Resources.Resources.Control_NumericUpDown
            Case AccessibleRole.SplitButton
                i = My.Resources.Resources.Control_ComboBox
            Case AccessibleRole.StaticText
                i = My.Resources.Resources.Control_Label
            Case AccessibleRole.StatusBar
                i = My.Resources.Resources.Control_StatusBar
            Case AccessibleRole.Table
                i = My.Resources.Resources.Control_TableLayoutPanel
            Case AccessibleRole.Text
                i = My.Resources.Resources.Control_TextBox
            Case AccessibleRole.TitleBar
                i = My.Resources.Resources.Control_Form
            Case AccessibleRole.ToolBar
                i = My.Resources.Resources.Control_ToolStrip
            Case AccessibleRole.ToolTip
                i = My.Resources.Resources.Control_ToolTip
            Case AccessibleRole.Window
                i = My.Resources.Resources.Control_Form
            Case Else
                i = My.Resources.Resources.Control_Button
                ' Tagging the unmatched case lets callers tell the fallback button icon apart from
                ' a real push button. The tag is copied to the new bitmap just below.
                i.Tag = "Else"
        End Select
        Dim bmp As New Bitmap(i.Width, i.Height)
        bmp.Tag = i.Tag
        Dim g As Graphics = System.Drawing.Graphics.FromImage(bmp)
        Dim wrapMode As New System.Drawing.Imaging.ImageAttributes
        Dim colorMap As New System.Drawing.Imaging.ColorMap
        'Make magenta transparent.
        colorMap.OldColor = System.Drawing.Color.Magenta
        colorMap.NewColor = System.Drawing.Color.Transparent
        wrapMode.SetRemapTable(New System.Drawing.Imaging.ColorMap() {colorMap})
        ' Applies the same magenta-to-transparent remap as GetImageKeyForRole, producing a new
        ' bitmap that the caller owns.
        g.DrawImage(i, New Rectangle(0, 0, i.Width, i.Height), 0, 0, i.Width, i.Height, GraphicsUnit.Pixel, wrapMode)
        g.Dispose()
        i = bmp

        ' With padding, the icon is copied into a wider bitmap at its original size, leaving a
        ' transparent strip on the right. Example: a 16x16 icon with RightPadding 4 becomes 20x16.
        ' The unpadded intermediate is disposed, and the padded bitmap carries no Tag.
        If (RightPadding <> 0) Then

            bmp = New Bitmap(i.Width + RightPadding, i.Height)
            g = System.Drawing.Graphics.FromImage(bmp)
            g.DrawImage(i, New Rectangle(0, 0, i.Width, i.Height))
            g.Dispose()
            i.Dispose()

            Return bmp
        Else
            Return i
        End If
    End Function

    'Gets the copy of this window - no reference is lost
    Public Function Clone() As WindowInformation
        ' Creates an empty record and copies every instance field, public or private, through
        ' reflection, leaving out the _Parent and _Child links.
        Dim WI As New RalsaVia.Classes.WindowInformation()
        Dim FieldData As FieldInfo
        Dim CopyFieldData As FieldInfo
        For Each FieldData In Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' A failure on one field is swallowed, and that field keeps its default in the copy.
            Try
                CopyFieldData = WI.GetType.GetField(FieldData.Name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If CopyFieldData IsNot Nothing AndAlso FieldData.Name <> "_Parent" AndAlso FieldData.Name <> "_Child" Then
                    'Check if the field is cloneable
                    If CopyFieldData.FieldType.GetInterface("ICloneable") IsNot Nothing AndAlso Not FieldData.GetValue(Me) Is Nothing Then
                        ' Values whose field type implements ICloneable are cloned, so the Image
                        ' bitmap is duplicated. Strings also implement ICloneable, but their Clone
                        ' returns the same instance. Value types such as Rectangle are copied by
                        ' assignment.
                        CopyFieldData.SetValue(WI, CType(FieldData.GetValue(Me), ICloneable).Clone)
                    Else
                        CopyFieldData.SetValue(WI, FieldData.GetValue(Me))
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        'Set the parents
        If Me.Parent IsNot Nothing Then
            ' The parent chain is cloned recursively, so the copy gets its own ancestors all the
            ' way to the top, and the Parent setter links each cloned parent's Child back down.
            ' Children of the original are not copied, so the copy's own Child stays Nothing.
            WI.Parent = Me.Parent.Clone
            WI.Parent.Child = WI
        End If
        Return WI
    End Function

    ''' <summary>
    ''' Returns a boolean representing whether two window information equal each other or not.
    ''' </summary>
    Public Function Equals(ByVal x As WindowInformation, Optional ByRef Similarity As Integer = 0, Optional ByVal IgnoreApplicationSpecific As Boolean = False, Optional ByVal ApplicationSpecificDepth As Integer = -1, Optional ByVal IgnoreControlName As Boolean = False, Optional ByVal IgnoreWindowIndex As Boolean = True) As Boolean

        ' Similarity counts how many stages the comparison passed and is returned ByRef, so
        ' callers can rank near misses. In the normal path a full match returns True with
        ' Similarity 12. In window mode 2 a match gives 2.
        Similarity = 0

        'First, if this is a window mode
        If (WindowMode2) Then
            'Check if the names are equal and return if they are
            If (x.ProccessName = Nothing OrElse ProccessName = Nothing OrElse _
                x.ProccessName.ToLower.Replace(".exe", "") = ProccessName.ToLower.Replace(".exe", "") OrElse _
                x.ProccessDescription = Nothing OrElse ProccessDescription = Nothing OrElse _
                x.ProccessDescription.ToLower() = ProccessDescription.ToLower() OrElse _
                ProccessName = "" OrElse x.ProccessName = "" OrElse IgnoreProcessName(ProccessName) OrElse ProcessNameCloseEnough(ProccessName, x.ProccessName)) Then

                'Determine if the parent matches
                Similarity += 1
                ' In window mode 2 only the process check and a bounds test apply. Passing the
                ' process check gives Similarity 1. A match also needs the other record's parent
                ' AdjustedBounds to intersect this record's, which gives 2, so an other record
                ' without a parent yields False.
                If (x.Parent IsNot Nothing) Then
                    If (x.Parent.AdjustedBounds.IntersectsWith(Me.AdjustedBounds)) Then
                        Similarity += 1
                        Return True
                    End If
                End If
            End If
        Else

            'Check if the roles are equal
            If (x.Role = Role OrElse Role = -1) Then
                ' Role stage: -1 on this record acts as a wildcard, but -1 on the other record
                ' does not. Each later stage either returns False at once or, where its If has no
                ' Else, falls through to the final Return False.
                Similarity += 1
                'Check if the names are equal
                If (x.ControlName IsNot Nothing AndAlso _
                    ControlName IsNot Nothing AndAlso _
                        x.ControlName.Trim.Replace(Chr(160), " "c) = ControlName.Trim.Replace(Chr(160), " "c)) _
                OrElse ((x.ControlName Is Nothing OrElse x.ControlName = "") AndAlso (ControlName Is Nothing OrElse ControlName = "")) OrElse IgnoreControName(ProccessName, ControlName) OrElse IgnoreControlName Then
                    ' Name stage passed: the names are equal after trimming and normalising
                    ' non-breaking spaces, both are blank, this name is "[Any]", or the caller set
                    ' IgnoreControlName. A name blank on one side only fails with Similarity 1.
                    Similarity += 1

                    'Check if the indecies are equal
                    ' If in word, ignore the index
                    If (x.ControlName IsNot Nothing AndAlso x.ControlName <> "" AndAlso x.URL = "") OrElse _
                        (x.ControlIndex = ControlIndex OrElse x.ControlIndex = -1 OrElse ControlIndex = -1) OrElse _
                        x.ParentName = "Notification Area" OrElse (x.ControlName IsNot Nothing AndAlso x.ControlName <> "" AndAlso x.URL = "") OrElse _
                        IgnoreControlIndex(ProccessName.ToLower, ControlWindowName) Then
                        ' Index stage passed: the indices are equal, either is -1, the other
                        ' record has a name and an empty URL, its parent is named "Notification
                        ' Area", or IgnoreControlIndex exempts this process and window class.
                        Similarity += 1

                        'Check if the window names are equal
                        If ((x.ControlWindowName IsNot Nothing AndAlso ControlWindowName IsNot Nothing AndAlso _
                             x.ControlWindowName.Replace(Chr(160), " "c) = ControlWindowName.Replace(Chr(160), " "c))) Then

                        ElseIf (x.ControlWindowName Is Nothing OrElse x.ControlWindowName = "" OrElse _
                        ControlWindowName Is Nothing OrElse ControlWindowName = "" OrElse IgnoreControlWindowName(ProccessName, ControlWindowName)) Then

                        Else
                            Return False

                        End If

                        ' Window-name stage passed: the class names are equal after normalising
                        ' non-breaking spaces, either is blank, or IgnoreControlWindowName, which
                        ' returns True for any input, lets them through.
                        Similarity += 1
                        'Check if the window indecies are equal
                        If (x.ControlWindowIndex = ControlWindowIndex OrElse x.ControlWindowIndex = -1 OrElse ControlWindowIndex = -1 OrElse _
                            IgnoreWindowIndex) Then
                            ' Window-index stage passed: the indices are equal, either is -1, or
                            ' IgnoreWindowIndex is set; with its default of True this stage passes
                            ' every time.
                            Similarity += 1
                            'Check the url if the program item has a url in it
                            'Make sure that these use cases work
                            'URL does not equal -> can ignore parent index
                            'Parent Index's do no equal -> can't ignore
                            'Parent Indeces are equal -> can ignore
                            If Not (x.URL <> "" AndAlso Me.URL <> "" AndAlso _
                                Me.ParentControlIndex <> -1 AndAlso x.ParentControlIndex <> -1 AndAlso ((x.URL = "" OrElse Me.URL = "" OrElse x.ParentControlIndex <> ParentControlIndex) AndAlso _
                                Not (IgnoreParentControlIndex(ProccessName)))) Then

                                ' With both URLs required to be non-empty, the inner
                                ' either-URL-empty test is false. This stage therefore fails only
                                ' when both records have URLs, both have parent indices other than
                                ' -1, those indices differ, and the process is not exempt.
                                ' Example: URLs set and parent indices 2 and 3 fall to the final
                                ' Return False with Similarity 5.
                                Similarity += 1
                                'Check if the window texts are equal
                                If ((x.ControlText IsNot Nothing AndAlso ControlText IsNot Nothing AndAlso x.ControlText.Replace(Chr(160), " "c) = ControlText.Replace(Chr(160), " "c))) Then


                                ElseIf ((x.URL IsNot Nothing AndAlso x.URL <> "" AndAlso (x.ControlText Is Nothing OrElse x.ControlText.Trim = "" OrElse ControlText Is Nothing OrElse ControlText.Trim = "")) OrElse (x.ControlText Is ControlText) OrElse (GetDirectoryName(x.ControlText) = GetDirectoryName(ControlText))) Then

                                Else
                                    Return False

                                End If

                                ' Text stage passed: the texts are equal after normalisation, the
                                ' other record has a URL and either text is blank, both are the
                                ' same reference, or Path.GetDirectoryName gives the same result
                                ' for both. Texts without a path separator both reduce to "", so
                                ' "OK" and "Cancel" pass; "C:\a\x.txt" and "C:\a\y.txt" pass via
                                ' "C:\a".
                                Similarity += 1
                                'Check if the parent's descriptions are equal

                                If (x.ParentDescription IsNot Nothing AndAlso ParentDescription IsNot Nothing AndAlso x.ParentDescription.Replace(Chr(160), " "c) = ParentDescription.Replace(Chr(160), " "c)) Then

                                Else
                                    If (IgnoreParentDescription(ProccessName, ParentDescription)) Then

                                    Else
                                        Return False

                                    End If
                                End If
                                ' Parent description stage passed: the descriptions are equal
                                ' after normalisation, or IgnoreParentDescription accepts this
                                ' record's value, either through "[Any]" or the one exempt
                                ' process.
                                Similarity += 1
                                'Check the application specific id
                                If (Not IgnoreApplicationSpecific) Then
                                    If (Me.ApplicationSpecificID = x.ApplicationSpecificID) Then

                                    ElseIf (Not IgnoreApplicatonSpecific(ProccessName, Me.ApplicationSpecificID)) Then
                                        Return False

                                    End If
                                End If

                                ' Application-specific stage passed: IgnoreApplicationSpecific is
                                ' set, the IDs are equal, or this record's ID is "[Any]".
                                Similarity += 1
                                'Check if the description is the same
                                If (x.ControlDescription IsNot Nothing AndAlso ControlDescription IsNot Nothing AndAlso x.ControlDescription.Replace(Chr(160), " "c) = ControlDescription.Replace(Chr(160), " "c)) Then

                                ElseIf ((x.ControlDescription Is Nothing OrElse x.ControlDescription = "" OrElse ControlDescription Is Nothing OrElse ControlDescription = "")) Then
                                ElseIf (Not (Role = AccessibleRole.Link OrElse Role = AccessibleRole.TitleBar OrElse IgnoreControlDescription(ProccessName.ToLower(), ControlDescription, x.ControlDescription))) Then
                                    Return False
                                End If
                                ' Description stage passed: the descriptions are equal after
                                ' normalisation, either is blank, this role is Link or TitleBar,
                                ' or IgnoreControlDescription accepts the pair.
                                Similarity += 1
                                'Make sure that the processes match
                                If (x.ProccessName = Nothing OrElse ProccessName = Nothing OrElse _
                                    x.ProccessName.ToLower.Replace(".exe", "") = ProccessName.ToLower.Replace(".exe", "") OrElse _
                                    x.ProccessDescription = Nothing OrElse ProccessDescription = Nothing OrElse _
                                    x.ProccessDescription.ToLower() = ProccessDescription.ToLower() OrElse _
                                    ProccessName = "" OrElse x.ProccessName = "" OrElse IgnoreProcessName(ProccessName) OrElse ProcessNameCloseEnough(ProccessName, x.ProccessName)) Then

                                Else
                                    Return False
                                End If
                                ' Process stage passed on any of these: either name or description
                                ' is Nothing or empty (VB string = treats Nothing as ""), the
                                ' names match ignoring case and ".exe", the descriptions match
                                ' ignoring case, this name is "[Any]", or the names form the pair
                                ' ProcessNameCloseEnough accepts. Example: "App.EXE" and "app"
                                ' both reduce to "app".
                                Similarity += 1
                                ' Make sure that the bounds intersect
                                If (x.WindowMode OrElse Me.WindowMode) Then
                                    'Make sure that the element is within a windows bounds
                                    If Not x.AdjustedBounds.IntersectsWith(Me.AdjustedBounds) Then
                                        Return False

                                    End If

                                End If
                                ' Bounds stage passed: an intersection of AdjustedBounds is
                                ' demanded only when either record is in window mode.
                                Similarity += 1
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Reached when a stage without an Else fails (role, name, index, window index, URL and
        ' parent index) or the window-mode-2 test fails. Similarity keeps the count reached so
        ' far.
        Return False
    End Function

    ''' <summary>
    ''' Climbs from the parent past every ancestor whose Bounds equal this record's and returns the
    ''' first ancestor with different bounds, or Nothing if there is none. That ancestor is changed
    ''' in place, taking this record's process name and description so that process matching in
    ''' Equals works on it.
    ''' </summary>
    Public Function GetWindowMode2() As WindowInformation
        Dim WorkWindowInformation As WindowInformation = Me.Parent
        While (WorkWindowInformation IsNot Nothing AndAlso WorkWindowInformation.Bounds = Me.Bounds)
            WorkWindowInformation = WorkWindowInformation.Parent
        End While
        If (WorkWindowInformation IsNot Nothing) Then
            WorkWindowInformation.ProccessName = Me.ProccessName
            WorkWindowInformation.ProccessDescription = Me.ProccessDescription
        End If

        Return WorkWindowInformation
    End Function


    ''' <summary>
    ''' Strict comparison of role, name, indices, class name, URL, text, parent description,
    ''' application ID, description and process name, with no wildcards or normalisation. VB's = on
    ''' strings treats Nothing and "" as equal. Bounds, window mode and parents are not compared.
    ''' </summary>
    Public Function EqualsExplicit(ByVal x As WindowInformation) As Boolean

        If (x.Role = Role AndAlso x.ControlName = ControlName AndAlso _
         x.ControlIndex = ControlIndex AndAlso x.ControlWindowName = ControlWindowName AndAlso x.ControlWindowIndex = ControlWindowIndex AndAlso x.URL = URL AndAlso _
              x.ControlText = ControlText AndAlso x.ParentDescription = ParentDescription AndAlso Me.ApplicationSpecificID = x.ApplicationSpecificID AndAlso x.ControlDescription = ControlDescription AndAlso x.ProccessName = ProccessName) Then

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares role, name, description and window index, then requires the parent chains to match
    ''' the same way, recursively up to the top. Both parents being Nothing counts as a match, but a
    ''' parent on one side only does not. The window index is lenient only when this record's own
    ''' index is -1, so a.ShallowEquals(b) can differ from b.ShallowEquals(a).
    ''' </summary>
    Public Function ShallowEquals(ByVal w As WindowInformation) As Boolean
        'First make sure that the role name and description checks
        If (Role = w.Role AndAlso ControlName = w.ControlName AndAlso ControlDescription = w.ControlDescription _
            AndAlso (ControlWindowIndex = w.ControlWindowIndex OrElse ControlWindowIndex = -1)) Then
            If (Parent IsNot Nothing AndAlso w.Parent IsNot Nothing AndAlso Parent.ShallowEquals(w.Parent)) Then
                Return True
            ElseIf (Object.ReferenceEquals(Parent, w.Parent)) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Wraps Path.GetDirectoryName so that an exception yields "" instead of escaping. Text with no
    ''' separator also yields "", and Nothing yields Nothing.
    ''' </summary>
    Private Function GetDirectoryName(ByVal c As String) As String
        Try
            Return System.IO.Path.GetDirectoryName(c)
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Per-process exemption from the index check, with names compared lowercased. The explorer
    ''' process always ignores indices, one other listed process ignores them except for the
    ''' "NetUIHWND" window class, and every other process keeps them.
    ''' </summary>
    Private Function IgnoreControlIndex(ByVal ProcessName As String, ByVal ClassName As String) As Boolean
        Select Case (ProcessName.ToLower)
            Case "explorer.exe"
                Return True
            Case "winword.exe"
                Select Case (ClassName)
                    Case "NetUIHWND"
                        Return False
                    Case Else
                        Return True
                End Select
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only the "[Any]" wildcard returns True, because the per-process Select returns False in both
    ''' of its branches.
    ''' </summary>
    Private Function IgnoreControName(ByVal ProcessName As String, ByVal Name As String) As Boolean
        If (Name = "[Any]") Then
            Return True
        End If
        Select Case ProcessName.ToLower
            Case "winword.exe"
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only one listed process name, compared lowercased, is exempt from the parent-index
    ''' comparison.
    ''' </summary>
    Private Function IgnoreParentControlIndex(ByVal ProcessName As String) As Boolean
        Select Case ProcessName.ToLower
            Case "winword.exe"
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Returns True for every input, which makes the window-name stage of Equals pass whenever the
    ''' class names differ.
    ''' </summary>
    Private Function IgnoreControlWindowName(ByVal ProcessName As String, ByVal Name As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True only for the "[Any]" wildcard. Otherwise the function ends without a Return and
    ''' yields the Boolean default, False.
    ''' </summary>
    Private Function IgnoreProcessName(ByVal ProcessName As String) As Boolean
        If (ProcessName = "[Any]") Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Treats two specific process names as the same program, in either order and ignoring case.
    ''' Every other pair counts as not close enough.
    ''' </summary>
    Private Function ProcessNameCloseEnough(ByVal ProcessName As String, ByVal ProcessName2 As String) As Boolean
        Select Case ProcessName.ToLower
            Case "myob.exe"
                Return ProcessName2.ToLower = "myobp.exe"
            Case "myobp.exe"
                Return ProcessName2.ToLower = "myob.exe"
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Accepts any parent description when this record's is "[Any]" or the process is the one
    ''' listed exempt name.
    ''' </summary>
    Private Function IgnoreParentDescription(ByVal ProcessName As String, ByVal Name As String) As Boolean
        If (Name = "[Any]") Then
            Return True
        End If
        Select Case ProcessName.ToLower
            Case "winword.exe"
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only the "[Any]" wildcard exempts a record from the application-specific ID check.
    ''' </summary>
    Private Function IgnoreApplicatonSpecific(ByVal ProcessName As String, ByVal Name As String) As Boolean
        If (Name = "[Any]") Then
            Return True
        End If
        Return False
    End Function

    'Specifically used for selecting file names in a document
    Private Function IgnoreControlDescription(ByVal ProcessName As String, ByVal Name As String, ByVal Name2 As String) As Boolean
        ' The process name is matched as given, so Equals lowercases it before calling, and the
        ' explorer process accepts any pair. For the other listed process, two descriptions match
        ' when both are set and equal after lowercasing and removing ".dotm". Since Equals calls
        ' this only after the exact comparison failed, that covers differences of case or of that
        ' extension.
        If (Name = "[Any]") Then
            Return True
        End If
        Select Case ProcessName
            Case "explorer.exe"
                Return True
            Case "winword.exe"
                'For word, if it was the save as dialog, you can ignore...
                If (Name = Nothing OrElse Name2 = Nothing OrElse Name.ToLower.Replace(".dotm", "") <> Name2.ToLower.Replace(".dotm", "")) Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return False
        End Select
    End Function

    'Prints
    Public Function Print() As String
        ' Writes every public property as a Name=Value line through reflection, using "NULL" when
        ' the value is Nothing or the property cannot be read. Computed properties such as
        ' TreeCount and TopLevelWindowInformation are evaluated too, and reference values print as
        ' whatever their ToString returns.
        Dim T As New System.Text.StringBuilder
        For Each PI As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            Dim V As String = "NULL"
            If (PI.CanRead) Then
                If (PI.GetValue(Me, Nothing) IsNot Nothing) Then
                    V = PI.GetValue(Me, Nothing).ToString
                End If
            End If
            T.AppendLine(PI.Name & "=" & V)
        Next
        Return T.ToString
    End Function

    'Custom attribute that is used to determine which properties are used when comparing information fields
    Public Class CompareOn
        Inherits System.Attribute

    End Class

End Class
End Namespace
