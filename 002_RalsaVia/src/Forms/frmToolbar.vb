' Draws a borderless, topmost, non-activating layered frame around an owned child form
' (frmHighlightBase), with an optional progress bar along its bottom. SetBounds moves and sizes
' the frame and the child together. It clamps the rectangle to MinimumSize, repaints first when
' asked, then moves both windows in one deferred batch. The child is inset by Border, and 16 px
' more is kept free at the bottom while AutoNaivgateMax is positive. Refresh renders GetBitmap and
' passes it to iPaint. Mouse dragging, Show, Hide and closing all go through SetBounds or forward
' to the child, and changes to Border, CornerSize or the AutoNaivgate values show up at the next
' SetBounds or Refresh.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Forms
Public Class frmToolbar
    Inherits Form

#Region " Member Variables "
    ''' <summary>
    ''' Created once in the constructor and never reassigned here; SetBounds places it inside
    ''' Border, and Show, Hide and FormClosing carry their effect over to it.
    ''' </summary>
    Private _Child As frmHighlightBase
    ''' <summary>
    ''' Inset from the frame's edges to the child's rectangle; Border.Left also fixes the progress
    ''' bar's left edge, and Border.Bottom sets how far up the bar sits.
    ''' </summary>
    Private _Border As System.Windows.Forms.Padding
    ''' <summary>
    ''' Diameter of the body's corner arcs; the body itself is inset 5 px from the top and left and
    ''' 6 px from the right and bottom of the bitmap.
    ''' </summary>
    Private _CornerSize As Integer
    ''' <summary>
    ''' Progress value; the bar fills (Max - In) / Max of its width, so Max 10 and In 2 give a bar
    ''' 80% full.
    ''' </summary>
    Private _AutoNaivgateIn As Double = 0
    ''' <summary>
    ''' Zero or less turns the progress bar, its bottom-left notch and the 16 px child reserve off;
    ''' every division by this value sits inside a branch that needs it positive.
    ''' </summary>
    Private _AutoNaivgateMax As Double = 0
    ''' <summary>
    ''' Suffix appended to the percentage text; because VB compares Nothing as equal to "", both
    ''' Nothing and empty skip the label.
    ''' </summary>
    Private _AutoNaivgateLabel As String
#End Region
#Region " API Declarations "
#Region " Constants "
    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_LAYERED As Integer = &H80000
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
    Private Const LWA_COLORKEY As Integer = 1
    Private Const GWL_EXSTYLE As Integer = (-20)
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CHILD As Integer = &H40000000
    Private Const SW_SHOWNORMAL = 1
    Private Const SW_HIDE As Integer = 0
    Private Const WM_SIZE = &H5
    Private Const WM_MOVING As Integer = &H216
    Private Const WM_MOVE As Integer = &H3
    Private Const WM_NCLBUTTONUP As Integer = &HA2
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_NCMOUSEMOVE As Integer = &HA0
    Private Const SW_PARENTOPENING As Integer = 3
    Private Const SW_SHOW As Integer = 5
    Private Const WS_EX_APPWINDOW As Integer = &H40000
    Private Const SW_SHOWDEFAULT = 10
    Private Const WS_OVERLAPPED As Integer = &H0
    Private Const HWND_MESSAGE As Integer = (-3)
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const WM_PARENTNOTIFY As Integer = &H210
    Private Const WM_ERASEBKGND As Integer = &H14
#End Region
#Region " Structs "
    ''' <summary>
    ''' The constructor takes a width and height, not edges, so New RECT(10, 20, 100, 50) yields
    ''' Right 110 and Bottom 70.
    ''' </summary>
    Private Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Left + Width
            Me.Bottom = Top + Height
        End Sub
    End Structure
    Private Structure APPBARDATA
        Dim cbSize As Integer
        Dim hwnd As Integer
        Dim uCallbackMessage As Integer
        Dim uEdge As Integer
        Dim rc As RECT
        Dim lParam As Integer
    End Structure
#End Region
#Region " 'Private Delegates "
    ''' <summary>
    ''' Same signature as SetBounds so Invoke can replay a call from another thread on the UI
    ''' thread.
    ''' </summary>
    Delegate Sub dSetBounds(ByVal Rect As Rectangle, ByVal Render As Boolean)
    Delegate Sub dTimer(ByVal State As Object)
#End Region
#Region " DllImports "
    Private Declare Function GetModuleHandle Lib "kernel32.dll" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Int32
    Private Declare Function SetTimer Lib "user32.dll" (ByVal hWnd As Int32, ByVal nIDEvent As Int32, ByVal uElapse As Int32, ByVal lpTimerFunc As TimerProc) As Int32
    Private Declare Function KillTimer Lib "user32.dll" (ByVal hwnd As Int32, ByVal nIDEvent As Int32) As Int32
    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Int32, ByRef lpRect As RECT) As Int32
    Private Declare Function WindowFromPoint Lib "user32.dll" (ByVal xPoint As Int32, ByVal yPoint As Int32) As Int32
    Private Declare Function SetLayeredWindowAttributes Lib "user32.dll" (ByVal hwnd As Int32, ByVal crKey As Int32, ByVal bAlpha As Byte, ByVal dwFlags As Int32) As Int32
    Private Declare Function RegisterClassEx Lib "user32.dll" Alias "RegisterClassExA" (ByRef pcWndClassEx As WNDCLASSEX) As Int16
    Private Declare Function UpdateWindow Lib "user32.dll" (ByVal hwnd As Int32) As Int32
    Private Declare Function BeginDeferWindowPos Lib "user32.dll" (ByVal nNumWindows As Int32) As Int32
    Private Declare Function EndDeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Int32) As Int32
    Private Declare Function DeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Int32, ByVal hwnd As Int32, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal wFlags As Int32) As Int32
    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hwnd As Int32, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal wFlags As Int32) As Int32
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Int32) As Int32
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Int32, <MarshalAs(UnmanagedType.Struct)> ByRef pData As APPBARDATA) As Int32
    Private Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Int32
    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hwnd As Int32, ByVal nIndex As Int32, ByVal dwNewLong As Int32) As Int32
    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Int32, ByVal nIndex As Int32) As Int32

#End Region
#End Region
#Region " CreateParams "
#Region " WndClassEx "
    ''' <summary>
    ''' Callback type stored in WNDCLASSEX.lpfnWndProc, marshalled there as a native function
    ''' pointer.
    ''' </summary>
    Public Delegate Function WindowProc(ByVal hWnd As Int32, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lparam As Int32) As Int32
    Private Structure WNDCLASSEX
        Dim cbSize As Int32
        Dim style As Int32
        <MarshalAs(UnmanagedType.FunctionPtr)> Dim lpfnWndProc As WindowProc
        Dim cbClsExtra As Int32
        Dim cbWndExtra As Int32
        Dim hInstance As Int32
        Dim hIcon As Int32
        Dim hCursor As Int32
        Dim hbrBackground As Int32
        Dim lpszMenuName As String
        Dim lpszClassName As String
        Dim hIconSm As Int32
    End Structure
#End Region
    ''' <summary>
    ''' Callback type accepted by the SetTimer declaration.
    ''' </summary>
    Public Delegate Sub TimerProc(ByVal hWnd As Int32, ByVal nMsg As Int32, ByVal nIDEvent As Int32, ByVal dwTime As Int32)
    ''' <summary>
    ''' NOACTIVATE keeps clicks from taking focus away from other windows, LAYERED and TOPMOST are
    ''' added to whatever the base form sets, and a zero Parent makes the window top-level.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_LAYERED Or WS_EX_TOPMOST
            cp.Parent = IntPtr.Zero
            Return cp
        End Get
    End Property

#End Region
    Public Sub New()
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        ' The body colour of the toolbar buttons (ClientButton); the child takes it too, so it
        ' blends into the body that GetBitmap fills with BackColor.
        BackColor = Color.FromArgb(50, 52, 54)

        ' The child gets its owner and colour here, before either window has been shown.
        _Child = New frmHighlightBase
        ' As the owner, the toolbar keeps the child stacked above it.
        _Child.Owner = Me
        _Child.BackColor = BackColor
    End Sub
#Region " Public Properties "
    Public ReadOnly Property Child() As frmHighlightBase
        Get
            Return Me._Child
        End Get
    End Property
    Public Property Border() As System.Windows.Forms.Padding
        Get
            Return Me._Border
        End Get
        Set(ByVal value As System.Windows.Forms.Padding)
            Me._Border = value
        End Set
    End Property
    Public Property CornerSize() As Integer
        Get
            Return Me._CornerSize
        End Get
        Set(ByVal value As Integer)
            Me._CornerSize = value
        End Set
    End Property
    Public Property AutoNaivgateIn() As Double
        Get
            Return _AutoNaivgateIn
        End Get
        Set(ByVal value As Double)
            _AutoNaivgateIn = value
        End Set
    End Property
    Public Property AutoNaivgateMax() As Double
        Get
            Return _AutoNaivgateMax
        End Get
        Set(ByVal value As Double)
            _AutoNaivgateMax = value
        End Set
    End Property
    Public Property AutoNaivgateLabel() As String
        Get
            Return _AutoNaivgateLabel
        End Get
        Set(value As String)
            _AutoNaivgateLabel = value
        End Set
    End Property
#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Clamping only changes the local copy of Rect, because Rectangle is a value type passed
    ''' ByVal. Example: with Border 6 on every side and AutoNaivgateMax &gt; 0, a 300x100 rectangle
    ''' puts the child at X+6, Y+6 with size 288x72 (100 - 12 - 16); with no progress bar the child
    ''' is 288x88.
    ''' </summary>
    Public Sub SetBounds(ByVal Rect As Rectangle, Optional ByVal Render As Boolean = False)
        Dim RetVal As Integer
        If Me.InvokeRequired = True Then
            ' Invoke blocks until the UI thread has run the call, so the caller sees the move
            ' finished when this returns.
            Me.Invoke(New dSetBounds(AddressOf SetBounds), New Object() {Rect, Render})
        Else
            If Rect.Width < Me.MinimumSize.Width Then
                Rect.Width = Me.MinimumSize.Width
            End If
            If Rect.Height < Me.MinimumSize.Height Then
                Rect.Height = Me.MinimumSize.Height
            End If
            If Render = True Then
                ' Moves the windows first so Refresh renders at the new size and location, then
                ' the batch below repeats the same move.
                Call SetBounds(Rect, False)
                Me.Refresh()
            End If
            ' Asks for room for two windows; DeferWindowPos may return a different handle each
            ' time, so RetVal is overwritten and the latest one is passed on.
            RetVal = BeginDeferWindowPos(2)
            ' SWP_NOZORDER, SWP_NOOWNERZORDER and SWP_NOACTIVATE keep the stacking order and focus
            ' as they are.
            RetVal = DeferWindowPos(RetVal, Me.Handle.ToInt32, 0, Rect.X, Rect.Y, Rect.Width, Rect.Height, SWP_NOZORDER Or SWP_NOOWNERZORDER Or SWP_NOACTIVATE)
            ' The 16 px subtracted from the child's height leaves room for the progress bar that
            ' GetBitmap draws along the bottom.
            If AutoNaivgateMax > 0 Then
                RetVal = DeferWindowPos(RetVal, Me.Child.Handle.ToInt32, 0, Rect.X + Me.Border.Left, Rect.Y + Me.Border.Top, Rect.Width - Me.Border.Left - Me.Border.Right, Rect.Height - Me.Border.Top - Me.Border.Bottom - 16, SWP_NOZORDER Or SWP_NOOWNERZORDER Or SWP_NOACTIVATE)
            Else
                RetVal = DeferWindowPos(RetVal, Me.Child.Handle.ToInt32, 0, Rect.X + Me.Border.Left, Rect.Y + Me.Border.Top, Rect.Width - Me.Border.Left - Me.Border.Right, Rect.Height - Me.Border.Top - Me.Border.Bottom, SWP_NOZORDER Or SWP_NOOWNERZORDER Or SWP_NOACTIVATE)
            End If
            ' Where nothing takes the queued moves (the win32 stand-in), each window is moved on
            ' its own to the same place.
            If EndDeferWindowPos(RetVal) = 0 Then
                MyBase.SetBounds(Rect.X, Rect.Y, Rect.Width, Rect.Height)
                Me.Child.SetBounds(Rect.X + Me.Border.Left, Rect.Y + Me.Border.Top, Rect.Width - Me.Border.Left - Me.Border.Right, Rect.Height - Me.Border.Top - Me.Border.Bottom - If(AutoNaivgateMax > 0, 16, 0))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Renders the whole frame again on every call; Using disposes the bitmap once iPaint returns,
    ''' and the handle, screen location and 255 go to iPaint with it.
    ''' </summary>
    Public Overloads Sub Refresh()
        Using bmp As Bitmap = Me.GetBitmap
            Call RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Location, 255)
        End Using
    End Sub
    ''' <summary>
    ''' Shadows, so it runs only when called through a frmToolbar reference. The child is made
    ''' visible only the first time, and every call repaints through SetBounds with Render True.
    ''' </summary>
    Public Shadows Sub Show()
        Me.TopMost = True
        If Me.Visible = False Then
            MyBase.Show()
            Me.Child.TopMost = True
            Me.Child.Visible = True
        End If
        Call Me.SetBounds(New Rectangle(Me.Location, Me.Size), True)
    End Sub
    ''' <summary>
    ''' The child is hidden before the frame so it is not left showing on its own.
    ''' </summary>
    Public Shadows Sub Hide()
        If Me.Child IsNot Nothing Then
            Me.Child.Hide()
        End If
        MyBase.Hide()
    End Sub
#End Region
#Region " Private Methods "
    ''' <summary>
    ''' Paints on a transparent bitmap in layers: a soft shadow shape, the body with its edge and
    ''' outline, and, when AutoNaivgateMax is positive, the progress bar with its label. The caller
    ''' owns the returned bitmap and must dispose it.
    ''' </summary>
    Private Function GetBitmap() As Bitmap
        Dim bmp As Bitmap = New Bitmap(Me.Width, Me.Height)
        Dim gfx As Graphics = Graphics.FromImage(bmp)
        gfx.SmoothingMode = SmoothingMode.AntiAlias
        Dim p As GraphicsPath = New GraphicsPath
        ' Each shadow corner arc is 20 px across. The right and bottom arcs start 21 px from the
        ' edge, so they end 1 px inside the bitmap.
        p.AddArc(New Rectangle(0, 0, 20, 20), 180, 90)
        p.AddArc(New Rectangle(bmp.Width - 21, 0, 20, 20), 270, 90)
        p.AddArc(New Rectangle(bmp.Width - 21, bmp.Height - 21, 20, 20), 0, 90)
        If AutoNaivgateMax > 0 Then
            ' These three arcs step the shadow's bottom-left corner inward. The bottom edge ends
            ' at x 33, the side rises to y h-31, an inward arc turns left at y h-41, and the left
            ' edge resumes above y h-51, cutting out a notch about 33 px wide.
            p.AddArc(New Rectangle(33, bmp.Height - 21, 20, 20), 90, 90)
            p.AddArc(New Rectangle(13, bmp.Height - 41, 20, 20), 0, -90)
            p.AddArc(New Rectangle(0, bmp.Height - 61, 20, 20), 90, 90)
        Else
            p.AddArc(New Rectangle(0, bmp.Height - 21, 20, 20), 90, 90)
        End If
        p.CloseFigure()
        Dim br As PathGradientBrush = New PathGradientBrush(p)
        ' A focus width of 1 - h/w makes the solid centre a horizontal segment that lies h/2 from
        ' every edge. For a 300x100 bitmap the segment is 200 px wide and 50 px from each side, so
        ' the 20% fade band is about 10 px all round.
        br.FocusScales = New PointF(1 - bmp.Height / bmp.Width, 0)
        Dim cbl As ColorBlend = New ColorBlend()
        cbl.Colors = {Color.FromArgb(0, 0, 0, 0), Color.FromArgb(50, 0, 0, 0), Color.FromArgb(50, 0, 0, 0), Color.FromArgb(50, 0, 0, 0)}
        cbl.Positions = {0, 0.2, 0.4, 1.0}
        br.InterpolationColors = cbl
        gfx.FillRectangle(br, New Rectangle(0, 0, Me.Width, Me.Height))
        br.Dispose() : p.Dispose()

        p = New GraphicsPath
        p.AddArc(New Rectangle(5, 5, Me.CornerSize, Me.CornerSize), 180, 90)
        p.AddArc(New Rectangle(bmp.Width - Me.CornerSize - 6, 5, Me.CornerSize, Me.CornerSize), 270, 90)
        p.AddArc(New Rectangle(bmp.Width - Me.CornerSize - 6, bmp.Height - Me.CornerSize - 6, Me.CornerSize, Me.CornerSize), 0, 90)
        If AutoNaivgateMax > 0 Then
            ' Same notch as the shadow, scaled by CornerSize. With CornerSize 10 on a 100 px high
            ' bitmap, the bottom edge at y 94 turns up at x 18 to y 79, then steps left to the
            ' main left edge at x 5, which starts about y 69.
            p.AddArc(New Rectangle(18, bmp.Height - Me.CornerSize - 6, Me.CornerSize, Me.CornerSize), 90, 90)
            p.AddArc(New Rectangle(18 - Me.CornerSize, bmp.Height - Me.CornerSize - 16, Me.CornerSize, Me.CornerSize), 0, -90)
            p.AddArc(New Rectangle(5, bmp.Height - Me.CornerSize - 16 - Me.CornerSize, Me.CornerSize, Me.CornerSize), 90, 90)
        Else
            p.AddArc(New Rectangle(5, bmp.Height - Me.CornerSize - 6, Me.CornerSize, Me.CornerSize), 90, 90)
        End If
        p.CloseFigure()

        ' All four stops are BackColor, so this gradient fills the body with one flat colour.
        Dim bgr As LinearGradientBrush = New LinearGradientBrush(New Rectangle(0, 0, bmp.Width, bmp.Height), Color.White, Color.White, LinearGradientMode.Vertical)
        cbl = New ColorBlend()
        cbl.Colors = {Me.BackColor, Me.BackColor, Me.BackColor, Me.BackColor}
        cbl.Positions = {0, 0.5, 0.8, 1.0}
        bgr.InterpolationColors = cbl
        ' The 2 px edge is stroked before the fill, so the fill covers its inner half and only a 1
        ' px faint rim stays outside the body. With the default BackColor the rim is (40, 42, 44)
        ' at alpha 50.
        Using Edge As New Pen(Color.FromArgb(50, Darken(Me.BackColor, 10)), 2)
            gfx.DrawPath(Edge, p)
        End Using
        gfx.FillPath(bgr, p)

        bgr.Dispose()
        bgr = New LinearGradientBrush(New Rectangle(0, 0, bmp.Width, bmp.Height / 2), Me.BackColor, Color.FromArgb(120, BackColor), LinearGradientMode.Vertical)
        ' Stroked after the fill, so this darker 1 px line stays fully visible; the default
        ' BackColor gives (10, 12, 14).
        Using Outline As New Pen(Darken(Me.BackColor, 40), 1)
            gfx.DrawPath(Outline, p)
        End Using

        Dim fullTopTabPath As GraphicsPath = New GraphicsPath
        fullTopTabPath.AddArc(New Rectangle(5, 5, Me.CornerSize, Me.CornerSize), 180, 90)
        fullTopTabPath.AddLine(New Point(Me.Border.Left - 5, 5), New Point(Me.Border.Left - 5, Me.Height - 6))
        fullTopTabPath.AddArc(New Rectangle(5, bmp.Height - Me.CornerSize - 6, Me.CornerSize, Me.CornerSize), 90, 90)
        fullTopTabPath.CloseFigure()

        Dim BorderPen As Pen = New Pen(Lighten(Me.BackColor, 10), 1)
        BorderPen.DashOffset = -11.0
        BorderPen.DashStyle = Drawing2D.DashStyle.Solid
        If AutoNaivgateMax > 0 Then
            Dim bkwidth As Integer
            Dim n As Double

            Dim rectTop As Rectangle
            Dim rectBkTop As Rectangle
            Dim str As String
            Dim fmt As StringFormat
            bkwidth = 0
            ' The bar is 12 px high and loses 2 px on windows shorter than 65 px.
            rectTop = New Rectangle(Me.Border.Left + 2, Me.Height - Me.Padding.Bottom - Me.Border.Bottom - 12, Me.Width - Me.Border.Right - Me.Border.Left - 4, 12)
            If Me.Height < 65 Then
                rectTop.Height = rectTop.Height - 2
            End If
            If AutoNaivgateLabel <> "" Then
                Dim percent As Integer
                Dim LabelFont As New Font("Segoe UI", 8, FontStyle.Bold)
                ' Assigning the Double to an Integer rounds half to even, so Max 8 and In 3 give
                ' 62.5 and a label of 62.
                percent = (AutoNaivgateMax - AutoNaivgateIn) / AutoNaivgateMax * 100
                str = percent.ToString + AutoNaivgateLabel
                ' The measured text width plus 4 px is taken off the bar's width further down, so
                ' the bar ends where the right-aligned label begins.
                bkwidth = CInt(gfx.MeasureString(str, LabelFont, SizeF.Empty, StringFormat.GenericDefault, str.Length, 1).Width) + 4
                fmt = New StringFormat()
                fmt.LineAlignment = StringAlignment.Center
                fmt.Alignment = StringAlignment.Far
                gfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                ' The text box is grown 2 px each way, and on tall windows moved down 1 px. Both
                ' changes are undone after drawing, so the bar keeps its 12 or 10 px box. At
                ' exactly 65 px neither the shrink nor the shift applies.
                rectTop.Inflate(0, 2)
                If Me.Height > 65 Then
                    rectTop.Y = rectTop.Y + 1
                End If
                Using Shadow As New SolidBrush(Color.FromArgb(200, 0, 2, 4)), Light As New SolidBrush(Color.FromArgb(245, 250, 255))
                    ' The near-black copy, offset by 1 px right and down, is drawn first so the
                    ' light text sits on top of it as a drop shadow.
                    gfx.DrawString(str, LabelFont, Shadow, New Rectangle(rectTop.X + 1, rectTop.Y + 1, rectTop.Width, rectTop.Height), fmt)
                    gfx.DrawString(str, LabelFont, Light, rectTop, fmt)
                End Using
                LabelFont.Dispose() : fmt.Dispose()
                If Me.Height > 65 Then
                    rectTop.Y = rectTop.Y - 1
                End If
                rectTop.Inflate(0, -2)
                rectTop.Width = rectTop.Width - bkwidth
            End If
            bgr.Dispose()
            ' The track is filled across the whole, possibly shortened, bar width before the
            ' filled part is drawn over it.
            bgr = New LinearGradientBrush(rectTop, Color.FromArgb(40, 40, 40), Color.FromArgb(100, 100, 100), LinearGradientMode.Vertical)
            cbl = New ColorBlend()
            cbl.Colors = {Color.FromArgb(75, 75, 75), Color.FromArgb(65, 65, 65), Color.FromArgb(55, 55, 55), Color.FromArgb(20, 20, 20)}
            cbl.Positions = {0, 0.5, 0.5, 1.0}
            bgr.InterpolationColors = cbl
            gfx.FillRectangle(bgr, rectTop)

            n = rectTop.Width
            ' Fill width is width - width / Max * In. Example: a 200 px bar with Max 8 and In 3
            ' gives n = 75, so 125 px are filled, which matches the 62% label.
            n = n / AutoNaivgateMax * AutoNaivgateIn
            n = rectTop.Width - n
            ' The fill is rebuilt from the original bar origin rather than from rectTop; n is
            ' converted to Integer when the Rectangle is built.
            rectBkTop = New Rectangle(Me.Border.Left + 2, Me.Height - Me.Padding.Bottom - Me.Border.Bottom - 12, n, 12)
            If Me.Height < 65 Then
                rectBkTop.Height = rectBkTop.Height - 2
            End If

            ' If In exceeds Max the width comes out zero or negative, and the fill is skipped.
            If rectBkTop.Width > 0 Then
                bgr.Dispose()
                ' The gradient spans the whole track, so the blue shading lines up with the
                ' track's rows whatever the fill width.
                bgr = New LinearGradientBrush(rectTop, Color.FromArgb(40, 40, 40), Color.FromArgb(100, 100, 100), LinearGradientMode.Vertical)
                cbl = New ColorBlend()
                cbl.Colors = {Color.FromArgb(150, 200, 255), Color.FromArgb(125, 190, 255), Color.FromArgb(105, 180, 255), Color.FromArgb(95, 170, 255)}
                cbl.Positions = {0, 0.5, 0.5, 1.0}
                bgr.InterpolationColors = cbl
                gfx.FillRectangle(bgr, rectBkTop)
                Using Fill As New Pen(Color.FromArgb(150, 200, 255))
                    gfx.DrawRectangle(Fill, rectBkTop)
                End Using
            End If
            ' Three frames, each 1 px further in and fainter than the last, give the track a
            ' sunken edge.
            Using Black As New Pen((Color.FromArgb(0, 0, 0))), Faint As New Pen(Color.FromArgb(50, 0, 0, 0)), Fainter As New Pen(Color.FromArgb(10, 0, 0, 0))
                gfx.DrawRectangle(Black, rectTop)
                rectTop.Inflate(-1, -1)
                gfx.DrawRectangle(Faint, rectTop)
                rectTop.Inflate(-1, -1)
                gfx.DrawRectangle(Fainter, rectTop)
            End Using
        End If
        gfx.Dispose()
        p.Dispose() : bgr.Dispose() : fullTopTabPath.Dispose() : BorderPen.Dispose()
        Return bmp
    End Function
    ''' <summary>
    ''' Subtracts Amount from each channel and stops at 0. The result is always opaque, because the
    ''' input's alpha is dropped.
    ''' </summary>
    Private Function Darken(ByVal c As Color, Optional ByVal Amount As Integer = 10) As Color
        Dim red As Integer = c.R - Amount
        If red < 0 Then red = 0
        Dim green As Integer = c.G - Amount
        If green < 0 Then green = 0
        Dim blue As Integer = c.B - Amount
        If blue < 0 Then blue = 0
        Return Color.FromArgb(red, green, blue)
    End Function
    ''' <summary>
    ''' Adds Amount to each channel and stops at 255; alpha is dropped just as in Darken.
    ''' </summary>
    Private Function Lighten(ByVal c As Color, Optional ByVal Amount As Integer = 10) As Color
        Dim red As Integer = c.R + Amount
        If red > 255 Then red = 255
        Dim green As Integer = c.G + Amount
        If green > 255 Then green = 255
        Dim blue As Integer = c.B + Amount
        If blue > 255 Then blue = 255
        Return Color.FromArgb(red, green, blue)
    End Function
#End Region
#Region " Form Events "
    ''' <summary>
    ''' The child is closed along with the frame so it does not stay open after its owner has gone.
    ''' </summary>
    Private Sub frmToolbar_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Me._Child IsNot Nothing Then
            Me._Child.Close()
        End If
    End Sub
    Private _MouseDown As Boolean
    Private _MouseDownPoint As Point
    ''' <summary>
    ''' Stores the grab point in client coordinates; MouseMove uses it as the offset between the
    ''' cursor and the window origin.
    ''' </summary>
    Private Sub frmToolbar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        _MouseDown = True
        _MouseDownPoint = e.Location
    End Sub
    Private Sub frmToolbar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If _MouseDown = True Then
            ' Keeps the grabbed point under the cursor. Grabbing at (30, 8) with the cursor at
            ' (500, 300) puts the frame at (470, 292). The size is unchanged and Render is False,
            ' so only positions change and the child follows in the same batch.
            Me.SetBounds(New Rectangle(New Point(Control.MousePosition.X - _MouseDownPoint.X, Control.MousePosition.Y - _MouseDownPoint.Y), Me.Size))
        End If
    End Sub
    ''' <summary>
    ''' Ends the drag; movement after this no longer moves the window until the next MouseDown.
    ''' </summary>
    Private Sub frmToolbar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        _MouseDown = False
    End Sub

#End Region
End Class
End Namespace
