' Draws a borderless, topmost tooltip window whose whole appearance is rendered into an off-screen
' bitmap instead of through normal form painting. Setting Text resizes the window to the measured
' string plus the Border padding. Refresh then builds a bitmap at that size with GetBitmap and
' passes it, with the native handle, the screen Location and the current Alpha, to the shared
' iPaint routine. Show fades the window in by stepping Alpha and repainting. Show, Hide, Close and
' Dispose each re-enter themselves on the window's thread through Invoke, so other threads can
' call them.
Imports System.Runtime.InteropServices
Namespace Forms
Public Class frmToolbarTooltip
    Inherits Form
    ''' <summary>
    ''' Opacity handed to iPaint on every Refresh, starting at 0. The property applies no range
    ''' check; Show only ever sets values from 50 to 255.
    ''' </summary>
    Private _Alpha As Integer = 0
    'Style constants
    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_TOOLWINDOW As Integer = &H80 '//Tool window, which is not shown in the taskbar or in window menus displayed by clicking the title bar icon or pressing Alt+Tab key combination
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_LAYERED As Integer = &H80000 '//Window that is layered.
    'Others constants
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
    Private Const GWL_EXSTYLE As Integer = (-20)
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CHILD As Integer = &H40000000
    Private Const SW_SHOWNORMAL As Integer = 1
    Private Const SW_HIDE As Integer = 0
    Private Const WM_SIZE As Integer = &H5
    Private Const WM_MOVING As Integer = &H216
    Private Const WM_MOVE As Integer = &H3
    Private Const WM_NCLBUTTONUP As Integer = &HA2
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_NCMOUSEMOVE As Integer = &HA0
    Private Const SW_PARENTOPENING As Integer = 3
    Private Const SW_SHOW As Integer = 5
    Private Const WS_EX_APPWINDOW As Integer = &H40000
    Private Const SW_SHOWDEFAULT As Integer = 10
    Private Const WS_OVERLAPPED As Integer = &H0
    Private Const HWND_MESSAGE As Integer = -3
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const WM_PARENTNOTIFY As Integer = &H210
    Private Const WM_ERASEBKGND As Integer = &H14

    ''' <summary>
    ''' Matches the native RECT field order, hence the sequential layout. The constructor takes a
    ''' size rather than edges: New RECT(10, 20, 100, 30) gives Right 110 and Bottom 50.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Left + Width
            Me.Bottom = Top + Height
        End Sub
    End Structure
    ''' <summary>
    ''' Handles are declared as 32-bit Integer. The A aliases select ANSI entry points, so String
    ''' arguments marshal as ANSI text.
    ''' </summary>
    Private Declare Function GetModuleHandle Lib "kernel32.dll" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
    Private Declare Function SetTimer Lib "user32.dll" (ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As TimerProc) As Integer
    Private Declare Function KillTimer Lib "user32.dll" (ByVal hwnd As Integer, ByVal nIDEvent As Integer) As Integer
    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function WindowFromPoint Lib "user32.dll" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    Private Declare Function SetLayeredWindowAttributes Lib "user32.dll" (ByVal hwnd As Integer, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Matches the callback signature SetTimer expects for its timer function.
    ''' </summary>
    Public Delegate Sub TimerProc(ByVal hWnd As Integer, ByVal nMsg As Integer, ByVal nIDEvent As Integer, ByVal dwTime As Integer)
    ''' <summary>
    ''' Mirrors the native window-class record for RegisterClassEx. lpfnWndProc is marshalled as a
    ''' raw function pointer to a WindowProc delegate.
    ''' </summary>
    Private Structure WNDCLASSEX
        Public cbSize As Integer
        Public style As Integer
        <MarshalAs(UnmanagedType.FunctionPtr)> Public lpfnWndProc As WindowProc
        Public cbClsExtra As Integer
        Public cbWndExtra As Integer
        Public hInstance As Integer
        Public hIcon As Integer
        Public hCursor As Integer
        Public hbrBackground As Integer
        Public lpszMenuName As String
        Public lpszClassName As String
        Public hIconSm As Integer

    End Structure
    Public Delegate Function WindowProc(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lparam As Integer) As Integer
    Private Declare Function RegisterClassEx Lib "user32.dll" Alias "RegisterClassExA" (ByRef pcWndClassEx As WNDCLASSEX) As Short

    Private Declare Function UpdateWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer

    Private Declare Function BeginDeferWindowPos Lib "user32.dll" (ByVal nNumWindows As Integer) As Integer
    Private Declare Function EndDeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Integer) As Integer
    Private Declare Function DeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Integer, ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' Mirrors the shell's app bar record for SHAppBarMessage, with RECT embedded by value.
    ''' </summary>
    Private Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As Integer
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure

    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer

    Private Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer

    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Makes the form a borderless, topmost window kept out of the taskbar. Its position comes only
    ''' from Location set by the caller.
    ''' </summary>
    Public Sub New()
        MyBase.New()


        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.Manual
        Me.FormBorderStyle = FormBorderStyle.None
        ' Text is measured with this font only when Text changes, so changing Font later does not
        ' resize the window.
        Font = New Font("Segoe UI", 8)

    End Sub

    ''' <summary>
    ''' The layered style lets the window be composed with per-window alpha. No-activate keeps it
    ''' from becoming the foreground window when clicked. A zero Parent makes it a top-level window.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim Params As CreateParams = MyBase.CreateParams
            Params.ExStyle = Params.ExStyle Or WS_EX_LAYERED Or WS_EX_TOPMOST Or WS_EX_NOACTIVATE

            Params.Parent = System.IntPtr.Zero

            Return Params
        End Get
    End Property

    ''' <summary>
    ''' Fixed inner padding of 6 px left and right and 3 px top and bottom, read only when sizing to
    ''' Text.
    ''' </summary>
    Public ReadOnly Property Border() As Padding
        Get
            Return New Padding(6, 3, 6, 3)
        End Get
    End Property

    Public Property Alpha() As Integer
        Get
            Return _Alpha
        End Get
        Set(ByVal value As Integer)
            _Alpha = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh bitmap at the current size for every call. The Using block disposes it as
    ''' soon as iPaint returns, so it must not be held beyond that call. Because this is declared
    ''' Overloads rather than Overrides, a caller holding the form as a Form or Control gets the
    ''' base Refresh instead.
    ''' </summary>
    Public Overloads Sub Refresh()
        Using b As Bitmap = GetBitmap()
            RalsaVia.Classes.Shared.iPaint(b, Handle.ToInt32, Location, Alpha)
        End Using
    End Sub

    ''' <summary>
    ''' Lets each public method below rerun itself through Invoke on the window's own thread.
    ''' </summary>
    Private Delegate Sub dParameterless()
    Delegate Sub dTimer(ByVal State As Object)
    ''' <summary>
    ''' Shadows Form.Show, so only calls made through a frmToolbarTooltip reference get the fade.
    ''' Invoke blocks the calling thread until the whole fade has finished. Because Thread.Sleep
    ''' runs on the window's thread, its message loop is held for the duration of the fade.
    ''' </summary>
    Public Shadows Sub Show()
        If InvokeRequired Then
            Invoke(New dParameterless(AddressOf Show))
        Else
            ' Topmost is asserted again on every call, visible or not.
            TopMost = True
            If Not Visible() Then
                MyBase.Show()
                ' Alpha runs 50, 70 … 250 over 11 frames about 10 ms apart. The step never lands
                ' on 255, so full opacity is set after the loop.
                For i As Integer = 50 To 255 Step 20
                    Alpha = i
                    Refresh()
                    System.Threading.Thread.Sleep(10)
                Next
            End If
            ' Runs for an already visible window too, so calling Show again repaints at full
            ' opacity. That is also how a changed Text gets drawn.
            Alpha = 255
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same marshalling as Show. There is no fade-out; the window disappears at once.
    ''' </summary>
    Public Shadows Sub Hide()
        If InvokeRequired Then
            Invoke(New dParameterless(AddressOf Hide))
        Else
            MyBase.Hide()
        End If
    End Sub
    Public Shadows Sub Close()
        If InvokeRequired Then
            Invoke(New dParameterless(AddressOf Close))
        Else
            MyBase.Close()
        End If
    End Sub

    ''' <summary>
    ''' Shadows Component.Dispose and adds only the thread marshalling before the base Dispose runs.
    ''' </summary>
    Public Shadows Sub Dispose()
        If InvokeRequired Then
            Invoke(New dParameterless(AddressOf Dispose))
        Else
            MyBase.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Renders the complete tooltip into a new Width by Height bitmap that the caller must dispose.
    ''' It paints, in order, a soft shadow over the whole bitmap, then a dark rounded body inset by
    ''' about 3 px, then centred text. The outer shape uses 16 px arc boxes, giving corner radii of
    ''' 8; the body uses 4 px boxes, giving radii of 2.
    ''' </summary>
    Private Function GetBitmap() As Bitmap
        Dim b As New Bitmap(Width, Height)
        Dim g As Graphics = System.Drawing.Graphics.FromImage(b)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim p As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
        With p
            .AddArc(New Rectangle(0, 0, 16, 16), 180, 90)
            .AddArc(New Rectangle(b.Width - 17, 0, 16, 16), 270, 90)
            .AddArc(New Rectangle(b.Width - 17, b.Height - 17, 16, 16), 0, 90)
            .AddArc(New Rectangle(0, b.Height - 17, 16, 16), 90, 90)
            .CloseFigure()
        End With
        Dim shadow As New Drawing2D.PathGradientBrush(p)
        ' The focus is stretched across the width but given no height, so the shadow falls off
        ' evenly from the long edges. Example: a 120 by 24 bitmap gives a horizontal focus scale
        ' of 1 - 24/120 = 0.8.
        shadow.FocusScales = New System.Drawing.PointF(1.0 - (b.Height / b.Width), 0)
        Dim cb1 As New Drawing2D.ColorBlend
        With cb1
            ' For a path gradient, position 0 is the path boundary and 1 is its centre. The shadow
            ' is therefore transparent at the edge, alpha 50 just inside, dips to 10 and returns
            ' to 50 at the centre.
            .Colors = New Color() {System.Drawing.Color.FromArgb(0, 0, 0, 0), System.Drawing.Color.FromArgb(50, 0, 0, 0), System.Drawing.Color.FromArgb(10, 0, 0, 0), System.Drawing.Color.FromArgb(50, 0, 0, 0)}
            .Positions = New Single() {0.0F, 0.2F, 0.4F, 1.0F}
        End With
        shadow.InterpolationColors = cb1
        ' Only pixels inside the path receive colour, so the bitmap's corners outside the rounded
        ' shape stay fully transparent.
        g.FillRectangle(shadow, New Rectangle(0, 0, Me.Width, Me.Height))
        shadow.Dispose() : p.Dispose()
        p = New System.Drawing.Drawing2D.GraphicsPath
        With p
            .AddArc(New Rectangle(3, 3, 4, 4), 180, 90)
            .AddArc(New Rectangle(b.Width - 8, 3, 4, 4), 270, 90)
            .AddArc(New Rectangle(b.Width - 8, b.Height - 8, 4, 4), 0, 90)
            .AddArc(New Rectangle(3, b.Height - 8, 4, 4), 90, 90)
            .CloseFigure()
        End With
        ' The white endpoints are replaced by the InterpolationColors set below. Those go from a
        ' dark grey to a darker one across the top half, then jump at the midpoint to a flat
        ' near-black for the bottom half.
        Dim fill As Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, b.Width, b.Height), Drawing.Color.White, Drawing.Color.White, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
        cb1 = New Drawing2D.ColorBlend
        With cb1
            .Colors = New Color() {System.Drawing.Color.FromArgb(20, 22, 24), System.Drawing.Color.FromArgb(10, 12, 14), System.Drawing.Color.FromArgb(0, 2, 4), System.Drawing.Color.FromArgb(0, 2, 4)}
            .Positions = New Single() {0.0F, 0.5F, 0.5F, 1.0F}
        End With
        fill.InterpolationColors = cb1
        ' This semi-transparent edge is drawn before the fill, so the fill covers its inner half.
        ' A later outline in the body's darkest colour redraws the same path on top.
        Using edge As New Pen(Drawing.Color.FromArgb(150, 0, 0, 0), 1)
            g.DrawPath(edge, p)
        End Using
        g.FillPath(fill, p)
        Dim p2 As New System.Drawing.Drawing2D.GraphicsPath
        With p2
            .AddArc(New Rectangle(3, 3, 8, 8), 180, 90)
            .AddArc(New Rectangle(b.Width - 16, 3, 8, 8), 270, 90)
            .AddArc(New Rectangle(b.Width - 51, CInt(b.Height / 2) - 21, 40, 20), 0, 90)
            .AddArc(New Rectangle(5, CInt(b.Height / 2) - 21, 40, 20), 90, 90)
            .CloseFigure()
        End With
        fill.Dispose()
        ' This second gradient covers the top half of the bitmap, fading from opaque to alpha 120.
        fill = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, b.Width, b.Height / 2), Drawing.Color.FromArgb(50, 52, 54), Drawing.Color.FromArgb(120, 50, 52, 54), System.Drawing.Drawing2D.LinearGradientMode.Vertical)

        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using outline As New Pen(Drawing.Color.FromArgb(0, 2, 4), 1)
            g.DrawPath(outline, p)
        End Using
        Dim sf As New StringFormat
        sf.LineAlignment = StringAlignment.Center
        sf.Alignment = StringAlignment.Center
        ' With no border, the client rectangle equals the bitmap size. Dropping it by 1 px nudges
        ' the text, centred both ways, slightly lower.
        Dim r2 As Rectangle = ClientRectangle
        r2.Y += 1

        Using tb As New SolidBrush(Drawing.Color.FromArgb(230, 230, 230))
            g.DrawString(Text, Font, tb, r2, sf)
        End Using
        ' The graphics object, paths, brush and format are released here. The bitmap is returned
        ' to the caller undisposed.
        g.Dispose()
        p.Dispose() : p2.Dispose() : fill.Dispose() : sf.Dispose()

        Return b
    End Function

    ''' <summary>
    ''' Press state and the press point in client coordinates, recorded by the mouse handlers below.
    ''' </summary>
    Private _MouseDown As Boolean = False
    Private _MouseDownPoint As System.Drawing.Point = Nothing
    Private Sub frmToolbarTooltip_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub frmToolbarTooltip_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        _MouseDown = True
        _MouseDownPoint = e.Location
    End Sub
    Private Sub frmToolbarTooltip_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

    End Sub
    Private Sub frmToolbarTooltip_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        _MouseDown = False
    End Sub

    ''' <summary>
    ''' Sizes the window to fit the new Text but does not repaint; Refresh or Show must follow for
    ''' the change to appear.
    ''' </summary>
    Private Sub frmToolbarTooltip_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        Dim g As Graphics = CreateGraphics()
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' An empty layout size leaves the measurement unbounded. The last two arguments are ByRef
        ' outputs, so the values passed only fill temporaries that are discarded.
        Dim s As Size = Size.Round(g.MeasureString(Text, Font, Nothing, Nothing, Text.Length, 1))
        ' Adds 10 px plus the left and right padding to the width, and the top and bottom padding
        ' plus 4 px to the height. Example: a 80 by 13 measurement gives a 102 by 23 window, with
        ' Location unchanged.
        Size = New Size(s.Width + 10 + Border.Left + Border.Right, s.Height + Border.Top + Border.Bottom + 4)
        g.Dispose()
    End Sub

End Class
End Namespace
