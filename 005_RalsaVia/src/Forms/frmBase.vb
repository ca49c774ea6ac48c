' Provides the base for a borderless, always-on-top layered window that hosts a set of child
' forms, a toolbar manager and a drop menu, and paints its frame through iPaint using bitmaps from
' GetExpandedBitmap. The constructor creates the toolbar manager and children list, then runs the
' derived class hooks in a fixed order: toolbars, children, child window layout, menu,
' post-construction tasks. Show paints a fully transparent frame and shows the base window, then a
' worker thread marshals back through Invoke to paint the top child opaque and show the main
' toolbar, children and toolbars. While that happens, _NoMouseEvents stops Refresh from painting.
' The round toolbar background bitmaps are cached and redrawn whenever BackColour1 no longer
' matches the colour they were drawn with.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports RalsaVia.Classes.Shared
Imports System.Drawing.Text

Namespace Forms
    Partial Public MustInherit Class frmBase
        Inherits Form


    'Window class procedure 
#Region "Events"
        ''' <summary>
        ''' The window procedure delegate is marshaled as a native function pointer whenever it is
        ''' handed to unmanaged code.
        ''' </summary>
        <MarshalAs(UnmanagedType.FunctionPtr)> _
        Private _wndCallback As WindowProc
        Private _ChildHandle As Integer

    'Mouse Hover
    Delegate Sub dParameterless()
    ''' <summary>
    ''' Hide resets the mouse state to None so that no hover state carries over to the next show.
    ''' </summary>
    Private _MouseState As eMouseState
        Private _MoveState As eMouseState
    Private _MOSector As Integer
        Private _ResizeSector As Integer
    Private _MDPoint As Point
    Private _InWindowDocking As Boolean


    Private _NoLoop As Boolean
    ''' <summary>
    ''' Hide sets this flag to True when it starts and back to False when it finishes.
    ''' </summary>
    Private _Hiding As Boolean

    Protected _CurrentSR As Rectangle

#End Region

#Region "Tooltip"
        Dim _tt As Tooltip
    Private _ShowTooltip As Boolean
    Private _TooltipDelay As Integer
    Private _tTooltip As System.Threading.Thread
#End Region

#Region "Invoke"
    ''' <summary>
    ''' Show sets this to True before showing the window, and _Show clears it once the children and
    ''' toolbars are visible; Refresh does not paint while it is True.
    ''' </summary>
    Private _NoMouseEvents As Boolean

#End Region


#Region "Declarations"

'Window Styles
        Private Const WS_POPUP As Integer = &H80000000
        ''' <summary>
        ''' These are Win32 extended style bits. CreateParams ORs in the topmost, layered and
        ''' no-activate bits, and AllowActivate later sets or clears the no-activate bit.
        ''' </summary>
        Private Const WS_EX_NOACTIVATE As Integer = &H8000000
        Private Const WS_EX_TOOLWINDOW As Integer = &H80
        Private Const WS_EX_TOPMOST As Integer = &H8
        Private Const WS_EX_LAYERED As Integer = &H80000
        ''' <summary>
        ''' These are the standard hit-test codes a window can return in answer to WM_NCHITTEST.
        ''' </summary>
        Private Const HTTOP As Integer = 12
        Private Const HTTOPLEFT As Integer = 13
        Private Const HTTOPRIGHT As Integer = 14
        Private Const HTRIGHT As Integer = 11
        Private Const HTBOTTOM As Integer = 15
        Private Const HTBOTTOMLEFT As Integer = 16
        Private Const HTBOTTOMRIGHT As Integer = 17
        Private Const HTLEFT As Integer = 10
        Private Const HTCAPTION As Integer = 2
        Private Const WM_NCHITTEST As Integer = &H84

        Private Const LWA_COLORKEY As Integer = &H1

        Private Const GWL_EXSTYLE As Integer = -20

        Private Const GWL_STYLE As Integer = -16

        Private Const WS_VISIBLE As Integer = &H10000000
        Private Const WS_CHILD As Int32 = &H40000000
        Private Const SW_SHOWNORMAL = 1
        Private Const SW_HIDE = 0
        Private Const WM_SIZE As Integer = 5
        Private Const WM_MOVING As Integer = &H216
    Private Const WM_MOVE As Integer = &H3
        Private Const WM_NCLBUTTONUP = &HA2
        Private Const WM_NCLBUTTONDOWN = &HA1
    Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_NCMOUSEMOVE As Integer = &HA0
        Private Const SW_PARENTOPENING = 3
        Private Const SW_SHOW As Int32 = 5
        Private Const WS_EX_APPWINDOW As Int32 = &H40000
        Private Const SW_SHOWDEFAULT As Int32 = 10
        Private Const WS_OVERLAPPED As Int32 = &H0&
        Private Const HWND_MESSAGE As Integer = -3
        Private Const SWP_NOACTIVATE As Int32 = &H10
        Private Const SWP_NOOWNERZORDER As Int32 = &H200
        Private Const SWP_NOZORDER As Int32 = &H4
        Private Const WM_PARENTNOTIFY As Integer = &H210
        Private Const WM_ERASEBKGND As Integer = &H14

#End Region

#Region "API"
        ''' <summary>
        ''' The declarations take window handles and other pointers as 32-bit Integers, so callers
        ''' pass Handle.ToInt32.
        ''' </summary>
        Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
        Private Declare Function SetTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As TimerProc) As Integer
        Private Declare Function KillTimer Lib "user32" (ByVal hwnd As Integer, ByVal nIDEvent As Integer) As Integer
        Private Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function WindowFromPoint Lib "user32" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
        Private Declare Function SetLayeredWindowAttributes Lib "user32" (ByVal hwnd As Integer, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As Integer) As Integer
        Private Declare Function RegisterClassEx Lib "user32" Alias "RegisterClassExA" (ByRef pcWndClassEx As WNDCLASSEX) As Short
        Private Declare Function UpdateWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function BeginDeferWindowPos Lib "user32" (ByVal nNumWindows As Integer) As Integer
        Private Declare Function EndDeferWindowPos Lib "user32" (ByVal hWinPosInfo As Integer) As Integer
        Private Declare Function DeferWindowPos Lib "user32" (ByVal hWinPosInfo As Integer, ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
        Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer
        Private Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer
        ''' <summary>
        ''' AllowActivate uses these ANSI entry points to read and rewrite the GWL_EXSTYLE value.
        ''' </summary>
        Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
        Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
#End Region

#Region "Constructor"

        ''' <summary>
        ''' Builds the toolbars first, because choosing the top child fills the switcher toolbar.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            ' The resize sector starts at -1 instead of the default 0.
            _ResizeSector = -1
            _Padding = DefaultPadding
            _Border = DefaultBorder
            ' The toolbar manager and the children list have to exist before the hooks below run,
            ' because those overridable methods fill them.
            _Toolbars = New ToolbarManager
            _Children = New iList(Of frmChildBase)
            CreateToolBars()
            CreateChildren()
            ' Layout of the child windows runs only after CreateChildren, so it sees the finished
            ' child list. The menu and any post-construction tasks come last.
            UpdateChildWindows()
            PopulateMenu()
            PostConstructedTasks()
        End Sub

        ''' <summary>
        ''' This is called from the base constructor. Under VB rules it therefore runs before the
        ''' derived class's field initialisers and constructor body, so overrides must not depend on
        ''' them.
        ''' </summary>
        Protected MustOverride Sub CreateChildren()

        Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'frmBase
            '
            Me.Size = New System.Drawing.Size(59, 58)
            Me.ControlBox = False
            Me.DoubleBuffered = True
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmToolTip"
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.TopMost = True
            Me.ResumeLayout(False)

        End Sub
#End Region

#Region "RequestedSize"

#End Region

#Region "Minimum Size"
        ''' <summary>
        ''' The value is kept in this class's own field, so setting it does not change the minimum
        ''' size the underlying Form enforces.
        ''' </summary>
        Dim _MinimumSize As Size

    Public Property MinimumSize() As Size
        Get
            Return _MinimumSize
        End Get
        Set(ByVal Value As Size)
            _MinimumSize = Value
        End Set
    End Property
#End Region


#Region "Toolbars"
        WithEvents _Toolbars As ToolbarManager
        ''' <summary>
        ''' colletion of toobar related to this form
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Toolbars() As ToolbarManager
            Get
                Return _Toolbars
            End Get
        End Property

        ''' <summary>
        ''' Main toolbar, primarly to hide and show, if null then form has no sub toolbars
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Dim _MainToolbar As Toolbar
        ''' <summary>
        ''' The BackColour1 setter loops over this toolbar's items, so it needs the toolbar to be
        ''' set first.
        ''' </summary>
        Public ReadOnly Property MainToolbar() As Toolbar
            Get
                Return _MainToolbar
            End Get
        End Property
        Dim _ChildWindowToolbar As Toolbar
        Public ReadOnly Property ChildWindowToolbar() As Toolbar
            Get
                Return _ChildWindowToolbar
            End Get
        End Property
#End Region

#Region "Children forms"
        ''' <summary>
        ''' Declared WithEvents so that this class can handle events raised by the child list.
        ''' </summary>
        WithEvents _Children As iList(Of frmChildBase)
        Public ReadOnly Property Children() As iList(Of frmChildBase)
            Get
                Return _Children
        End Get
        End Property

    Dim _Text As String
    ''' <summary>
    ''' The value is stored in its own field rather than in Form.Text, so reading it never touches
    ''' the window caption.
    ''' </summary>
    Public Property Text() As String
        Get

            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property

#End Region

#Region "Menu"
        WithEvents _Menu As DropMenu
        ''' <summary>
        ''' The menu is created lazily on first access, with this form as its owner, and the same
        ''' instance is returned after that.
        ''' </summary>
        Public ReadOnly Property Menu() As DropMenu
            Get
                If (_Menu Is Nothing) Then
                    _Menu = New DropMenu(Me)
                End If
                Return _Menu
            End Get
        End Property

#End Region

#Region "Top Child"
        Dim _TopChild As frmChildBase
        ''' <summary>
        ''' Assigning the instance that is already current does nothing. Any other value must be
        ''' non-Nothing, because its ToBitmap is called straight away.
        ''' </summary>
        Public Property TopChild() As frmChildBase
            Get
                Return _TopChild
            End Get
            Set(ByVal value As frmChildBase)
                If Not _TopChild Is value Then
                    Dim prev As Form = _TopChild
                    _TopChild = value
                    ' The frame is painted opaque around the new child's image before the previous
                    ' child is hidden. Hiding the old child first would briefly leave no content
                    ' behind the frame.
                    iPaint(GetExpandedBitmap(eMouseState.None, TopChild.ToBitmap()), 255)
                    If Not prev Is Nothing Then
                        If prev.Visible = True Then prev.Hide()
                    End If
                    ' Making this form the owner keeps the child above the frame and ties its
                    ' lifetime to it. Update then forces the child to paint at once instead of
                    ' waiting for a later paint message.
                    _TopChild.Owner = Me
                    _TopChild.Show()
                _TopChild.Update()

                UpdateChildWindows()
            End If
        End Set
        End Property

#End Region

#Region "Location and size"
    ''' <summary>
    ''' The setter goes through SetBounds with the current Size, so a move takes the same
    ''' positioning path as a resize.
    ''' </summary>
    Public Overloads Property Location() As Point
        Get
            Return MyBase.Location

        End Get
        Set(ByVal value As Point)
            SetBounds(New Rectangle(value, Size), False)
        End Set
    End Property
#End Region

#Region "Background Color1"
    Dim _BackColour1 As Color
    ''' <summary>
    ''' Reassigning each main toolbar item's images makes the two cached background getters redraw,
    ''' because their stored colour no longer matches. The form and toolbar are refreshed only while
    ''' visible.
    ''' </summary>
    Public Overridable Property BackColour1() As Color
        Get


            Return _BackColour1
        End Get
        Set(ByVal Value As Color)
            _BackColour1 = Value
            For Each tlbi As Toolbar.ToolbarItem In MainToolbar.Items
                tlbi.BackGroundImage = ToobarBackgroundImage
                tlbi.BackGroundImageMO = ToobarBackgroundImageMO
            Next
            If Visible = True Then
                Me.Refresh()
                MainToolbar.Refresh()
            End If
        End Set
    End Property
#End Region

#Region "ToobarBackgroundImage"
    ''' <summary>
    ''' These are the cached normal and mouse-over backgrounds, along with the BackColour1 value
    ''' each one was drawn from.
    ''' </summary>
    Dim _ToobarBackgroundImage, _ToobarBackgroundImageMO As Bitmap
    Dim _ToobarBackgroundImageBackColour1, _ToobarBackgroundImageMOBackColour1 As Color
    Public ReadOnly Property ToobarBackgroundImage() As Bitmap
        Get
            ' The cached image is rebuilt when it does not exist yet, or when BackColour1 has
            ' changed since it was drawn.
            If _ToobarBackgroundImage Is Nothing OrElse _ToobarBackgroundImageBackColour1.ToArgb <> BackColour1.ToArgb Then
                ' Each channel is darkened by 35 and then clamped so that a 45-step gradient stays
                ' within 0-255. For example, R=20 gives -15, which is clamped to 0, so the
                ' gradient runs 0 to 45. R=250 gives 215, which is lowered to 210, so the gradient
                ' runs 210 to 255.
                _ToobarBackgroundImage = New System.Drawing.Bitmap(30, 30)
                _ToobarBackgroundImageBackColour1 = BackColour1
                Dim g As Graphics = Graphics.FromImage(_ToobarBackgroundImage)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim p As New System.Drawing.Drawing2D.GraphicsPath
                p.AddEllipse(New Rectangle(3, 3, 22, 22))
                Dim R1, G1, B1 As Integer
                R1 = BackColour1.R - 35
                If R1 < 0 Then R1 = 0
                If R1 + 45 > 255 Then
                    R1 = 255 - 45
                End If
                G1 = BackColour1.G - 35
                If G1 < 0 Then G1 = 0
                If G1 + 45 > 255 Then
                    G1 = 255 - 45
                End If
                B1 = BackColour1.B - 35
                If B1 < 0 Then B1 = 0
                If B1 + 45 > 255 Then
                    B1 = 255 - 45
                End If
                ' The vertical gradient covers 0-28 while the ellipse spans 3-25, so only the
                ' middle of the gradient fills the circle. The outline is drawn 25 steps above the
                ' dark end.
                Dim mybrush As New LinearGradientBrush(New Rectangle(0, 0, 28, 28), Color.FromArgb(R1, G1, B1), Color.FromArgb(R1 + 45, G1 + 45, B1 + 45), LinearGradientMode.Vertical)
                g.FillPath(mybrush, p)
                g.DrawPath(New Pen(Color.FromArgb(R1 + 25, G1 + 25, B1 + 25)), p)
                mybrush.Dispose()
                g.Dispose()


            End If

            Return _ToobarBackgroundImage
        End Get
    End Property
    Public ReadOnly Property ToobarBackgroundImageMO() As Bitmap
        Get
            ' This is the mouse-over version. It uses 55 steps of headroom and starts 10 steps
            ' lighter. For example, R=250 becomes 215, then 200, giving a gradient from 210 to 255
            ' and an outline at 220.
            If _ToobarBackgroundImageMO Is Nothing OrElse _ToobarBackgroundImageMOBackColour1.ToArgb <> BackColour1.ToArgb Then
                _ToobarBackgroundImageMO = New System.Drawing.Bitmap(30, 30)
                _ToobarBackgroundImageMOBackColour1 = BackColour1
                Dim g As Graphics = Graphics.FromImage(_ToobarBackgroundImageMO)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim p As New System.Drawing.Drawing2D.GraphicsPath
                p.AddEllipse(New Rectangle(3, 3, 22, 22))
                Dim R1, G1, B1 As Integer
                R1 = BackColour1.R - 35
                If R1 < 0 Then R1 = 0
                If R1 + 55 > 255 Then
                    R1 = 255 - 55
                End If
                G1 = BackColour1.G - 35
                If G1 < 0 Then G1 = 0
                If G1 + 55 > 255 Then
                    G1 = 255 - 55
                End If
                B1 = BackColour1.B - 35
                If B1 < 0 Then B1 = 0
                If B1 + 55 > 255 Then
                    B1 = 255 - 55
                End If
                Dim mybrush As New LinearGradientBrush(New Rectangle(0, 0, 28, 28), Color.FromArgb(R1 + 10, G1 + 10, B1 + 10), Color.FromArgb(R1 + 55, G1 + 55, B1 + 55), LinearGradientMode.Vertical)
                g.FillPath(mybrush, p)
                g.DrawPath(New Pen(Color.FromArgb(R1 + 20, G1 + 20, B1 + 20)), p)
                mybrush.Dispose()
                g.Dispose()

            End If

            Return _ToobarBackgroundImageMO
        End Get
    End Property
    Dim _ToobarBackgroundImageChecked, _ToobarBackgroundImageCheckedMO As Bitmap
    Public ReadOnly Property ToobarBackgroundImageChecked() As Bitmap
        Get
            ' The checked background ignores BackColour1 and is drawn only once. It uses a
            ' gradient from (180,62,23) to (225,107,68) with a (200,0,0) outline.
            If _ToobarBackgroundImageChecked Is Nothing Then
                _ToobarBackgroundImageChecked = New System.Drawing.Bitmap(30, 30)
                Dim g As Graphics = Graphics.FromImage(_ToobarBackgroundImageChecked)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim p As New System.Drawing.Drawing2D.GraphicsPath
                p.AddEllipse(New Rectangle(3, 3, 22, 22))
                Dim R1, G1, B1 As Integer
                R1 = 180
                G1 = 62
                B1 = 23
                Dim mybrush As New LinearGradientBrush(New Rectangle(0, 0, 28, 28), Color.FromArgb(R1, G1, B1), Color.FromArgb(R1 + 45, G1 + 45, B1 + 45), LinearGradientMode.Vertical)
                g.FillPath(mybrush, p)
                g.DrawPath(New Pen(Color.FromArgb(200, 0, 0)), p)
                mybrush.Dispose()
                g.Dispose()

            End If

            Return _ToobarBackgroundImageChecked
        End Get
    End Property
    Public ReadOnly Property ToobarBackgroundImageCheckedMO() As Bitmap
        Get
            If _ToobarBackgroundImageCheckedMO Is Nothing Then
                _ToobarBackgroundImageCheckedMO = New System.Drawing.Bitmap(30, 30)
                Dim g As Graphics = Graphics.FromImage(_ToobarBackgroundImageCheckedMO)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim p As New System.Drawing.Drawing2D.GraphicsPath
                p.AddEllipse(New Rectangle(3, 3, 22, 22))
                Dim R1, G1, B1 As Integer
                R1 = 180
                G1 = 62
                B1 = 23
                ' The checked mouse-over gradient runs from (190,72,33) to (235,117,78). Unlike
                ' the other three backgrounds, it has no outline.
                Dim mybrush As New LinearGradientBrush(New Rectangle(0, 0, 28, 28), Color.FromArgb(R1 + 10, G1 + 10, B1 + 10), Color.FromArgb(R1 + 55, G1 + 55, B1 + 55), LinearGradientMode.Vertical)
                g.FillPath(mybrush, p)
                mybrush.Dispose()
                g.Dispose()

            End If

            Return _ToobarBackgroundImageCheckedMO
        End Get
    End Property
#End Region

#Region "Background Color2"
    ''' <summary>
    ''' The second background colour returns BackColour1 unless a derived form overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property BackColour2() As Color
        Get
            Return BackColour1
        End Get
    End Property
#End Region

#Region "Background Colour Path"
    ''' <summary>
    ''' Each channel is 10 steps darker than BackColour1, clamped at 0, and fully opaque. For
    ''' example, (5,100,200) gives (0,90,190). When BackColour1 equals the default Color value, the
    ''' default is returned.
    ''' </summary>
    Public Overridable ReadOnly Property PathColour() As Color
        Get
            Dim R1, G1, B1 As Integer
            If Not BackColour1 = Nothing Then
                R1 = BackColour1.R - 10
                If R1 < 0 Then R1 = 0
                G1 = BackColour1.G - 10
                If G1 < 0 Then G1 = 0
                B1 = BackColour1.B - 10
                If B1 < 0 Then B1 = 0
                Return Color.FromArgb(R1, G1, B1)
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region

#Region "Title Colour"
    Dim _TitleColour As Color
    Public Property TitleColour() As Color
        Get
        Return _TitleColour
        End Get
        Set(ByVal value As Color)
            _TitleColour = value
        End Set
    End Property

#End Region

#Region "Alpha"
    ''' <summary>
    ''' Show sets this to 255 before first showing the window. Hide repaints and hides the toolbars
    ''' and children only when it is above 0.
    ''' </summary>
    Dim _Alpha As Integer
    Public ReadOnly Property Alpha() As Integer
        Get
            Return _Alpha
        End Get
    End Property

#End Region

#Region " AllowWindowDocking"
    Dim _AllowWindowDocking As Boolean
    Public Property AllowWindowDocking() As Boolean
        Get
        Return _AllowWindowDocking
        End Get
        Set(ByVal value As Boolean)
            _AllowWindowDocking = value
        End Set
    End Property

#End Region

#Region " ShowChildWindowToolbar"
        ''' <summary>
        ''' The value is only stored here; setting it triggers no other action.
        ''' </summary>
        Dim _ShowChildWindowToolbar As Boolean
        ''' <summary>
        ''' If true show toolbar on child window. Offers focus issues
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ShowChildWindowToolbar() As Boolean
            Get
                Return _ShowChildWindowToolbar
        End Get
        Set(ByVal value As Boolean)
                _ShowChildWindowToolbar = value
        End Set
    End Property

#End Region

#Region " CloseItem"
        ''' <summary>
        ''' The getter only returns the stored item.
        ''' </summary>
        Dim _CloseItem As Toolbar.ToolbarItem
        Public ReadOnly Property CloseItem() As Toolbar.ToolbarItem
            Get
                Return _CloseItem
        End Get
    End Property

#End Region

#Region "Event Handling"
        Public Event AnimationStarted As AnimationStartedEventHandler
    Public Event AnimationEnded As AnimationEndedEventHandler

#End Region

#Region "CreateParams"
    Private _Shown As Boolean
        ''' <summary>
        ''' A new handle is created with the topmost, layered and no-activate extended styles, and
        ''' with no parent window. AllowActivate can remove the no-activate bit afterwards.
        ''' </summary>
        Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
            Get
                Dim sParams As CreateParams = MyBase.CreateParams
                sParams.ExStyle = sParams.ExStyle Or (WS_EX_TOPMOST Or WS_EX_LAYERED Or WS_EX_NOACTIVATE)
                sParams.Parent = 0
                Return sParams
            End Get
        End Property


#End Region

#Region "Functions"


    ''' <summary>
    ''' The method returns at once if the form is already visible and fully opaque. If it is visible
    ''' with Alpha below 255, only WindowState is reset and nothing is repainted.
    ''' </summary>
    Public Overridable Overloads Sub Show()
            If Me.Visible AndAlso Alpha = 255 Then
                Exit Sub
            End If
            If Me.Visible = False Then
                _Alpha = 255
            End If
            Me.WindowState = FormWindowState.Normal


            If Me.Visible = False Then
                ' Mouse-driven repaints are blocked first. Bounds and text are then applied, and
                ' the frame is painted fully transparent before the window appears, so it never
                ' shows half-drawn.
                _NoMouseEvents = True
                SetBounds(GetBounds, False)
                SetText()
                _Shown = False
                iPaint(GetExpandedBitmap(eMouseState.None, Nothing), 0)
                MyBase.Show()
                ' The worker thread only marshals back to the UI thread through Invoke. As a
                ' result, the opaque paint and the showing of children happen after this method
                ' has returned and the new window has been shown.
                Dim t As New System.Threading.Thread(New Threading.ThreadStart(AddressOf _Show))
                t.Start()
            End If
        End Sub

        ''' <summary>
        ''' On the worker thread, this re-enters itself on the UI thread and blocks until that call
        ''' returns; _Shown is then set on both threads.
        ''' </summary>
        Private Sub _Show()


            If Me.InvokeRequired Then
                Invoke(New dParameterless(AddressOf _Show))
            Else
                ' TopChild must already be set, because its bitmap is painted here.
                iPaint(GetExpandedBitmap(eMouseState.None, TopChild.ToBitmap()), 255)
                __Show()
                ShowChildren()
                ShowToolBars()

                OnAfterExpand()
                ' Mouse events are allowed again only after the children and toolbars are visible
                ' and the post-expand hook has run.
                _NoMouseEvents = False

            End If
            _Shown = True
        End Sub

    ''' <summary>
    ''' The main toolbar, when there is one, is shown with the form's current alpha so the two
    ''' match.
    ''' </summary>
    Private Sub __Show()
        If Me.InvokeRequired Then
            Invoke(New dParameterless(AddressOf __Show))
        Else
            If MainToolbar Is Nothing = False Then
                MainToolbar.Alpha = Alpha
                MainToolbar.Show(True)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Calls from other threads are marshaled to the UI thread. The opaque repaint and the hiding
    ''' of toolbars and children are skipped when Alpha is 0.
    ''' </summary>
    Public Overridable Shadows Sub Hide(ByVal Animate As eAnimation)
        If Me.InvokeRequired Then
            Invoke(New dHide(AddressOf Hide), Animate)
        Else
            _Hiding = True
            _MouseState = eMouseState.None
            If Alpha > 0 Then
                iPaint(GetExpandedBitmap(eMouseState.None, TopChild.ToBitmap()), 255)
                HideToolBars()
                HideChildren()
            End If
        MyBase.Hide()
            ' The client size is reset to 59 by 58, the same size InitializeComponent sets, ready
            ' for the next Show.
            Me.ClientSize = New System.Drawing.Size(59, 58)
        _Hiding = False
        End If
    End Sub


    ''' <summary>
    ''' Every message is passed to the base form unchanged. The attribute makes the debugger step
    ''' over this method.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' This paints the frame fully opaque with no child image. It does nothing while Show is still
    ''' bringing the window up.
    ''' </summary>
    Public Sub Refresh()
            If _NoMouseEvents = False Then
                iPaint(GetExpandedBitmap(eMouseState.None, Nothing), 255)
            End If
        End Sub


#End Region

#Region "AllowActivate"
    Dim _AllowActivate As Boolean
    ''' <summary>
    ''' Reading Handle creates the window handle if it does not exist yet.
    ''' </summary>
    Public Property AllowActivate() As Boolean
        Get
            Return _AllowActivate
        End Get
        Set(ByVal value As Boolean)
            _AllowActivate = value
            If value Then
                Dim h As IntPtr = Me.Handle
                ' A style equals itself ORed with the no-activate bit only when that bit is
                ' already set, so the XOR only ever clears the bit. For example, &H8080088 becomes
                ' &H80088. Setting the property to False always ORs the bit back in.
                If GetWindowLong(h.ToInt32, GWL_EXSTYLE) = (GetWindowLong(Me.Handle.ToInt32, GWL_EXSTYLE) Or WS_EX_NOACTIVATE) Then
                    SetWindowLong(Me.Handle.ToInt32, GWL_EXSTYLE, GetWindowLong(Me.Handle.ToInt32, GWL_EXSTYLE) Xor WS_EX_NOACTIVATE)
                End If
            Else
                SetWindowLong(Me.Handle.ToInt32, GWL_EXSTYLE, GetWindowLong(Me.Handle.ToInt32, GWL_EXSTYLE) Or WS_EX_NOACTIVATE)
            End If
        End Set
    End Property
#End Region

#Region "DefaultPadding"
    ''' <summary>
    ''' Returns a new Padding of left 7, top 70, right 17 and bottom 17 on each call. The
    ''' constructor copies it into _Padding.
    ''' </summary>
    Public ReadOnly Property DefaultPadding() As Padding
        Get
            Return New Padding(7, 70, 17, 17)
        End Get
    End Property
    Dim _Padding As Padding
    Public Property Padding() As Padding
        Get
            Return _Padding
        End Get
        Set(ByVal value As Padding)
            _Padding = value
        End Set
    End Property

#End Region

#Region "DefaultBorder"
    ''' <summary>
    ''' Returns a new Padding of left 0, top 30, right 17 and bottom 17. The constructor copies it
    ''' into _Border.
    ''' </summary>
    Public ReadOnly Property DefaultBorder() As Padding
        Get
            Return New Padding(0, 30, 17, 17)
        End Get
    End Property
    Dim _Border As Padding
    Public Property Border() As Padding
        Get

            Return _Border
        End Get
        Set(ByVal value As Padding)
            _Border = value
        End Set
    End Property

#End Region

End Class
End Namespace
