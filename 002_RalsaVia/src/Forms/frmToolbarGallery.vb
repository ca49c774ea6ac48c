' Shows a borderless, always-on-top layered popup that draws its own rounded frame with a soft
' shadow and a bottom caption tab, and hosts a separate owned frmHighlightBase window inside the
' frame's Border padding. GetBitmap paints the frame off-screen, and the image is pushed to the
' window through iPaint with an alpha value, while the child stays an ordinary form whose Opacity
' is faded alongside. SetBounds is the one path that keeps both windows aligned, and Show, Refresh
' and mouse dragging all reach it. The child's Deactivate hides both windows, and closing the
' gallery closes the child.
Option Strict On
Imports System.Runtime.InteropServices
Namespace Forms
Public Class frmToolbarGallery
    Inherits Form

    ''' <summary>
    ''' The hosted content window, created once in the constructor and closed in FormClosing.
    ''' </summary>
    Private _Child As frmHighlightBase = Nothing
    Private _AutoNaivgateIn As Double = 0
    ''' <summary>
    ''' Of the two values, only AutoNaivgateMax affects layout in this class: any value above zero
    ''' shortens the child by 16 pixels in SetBounds, leaving a strip above the caption tab.
    ''' </summary>
    Private _AutoNaivgateMax As Double = 0

    ''' <summary>
    ''' Manual start position means the caller places the gallery, normally through SetBounds. The
    ''' Owner link keeps the child stacked above the gallery and tied to it.
    ''' </summary>
    Public Sub New()
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None

        _Child = New frmHighlightBase
        _Child.Owner = Me
        _Child.BackColor = Color.FromArgb(50, 52, 54)

        Me.Font = New Font("Segoe UI", 8.25!)

        ' The frame itself is non-activating (see CreateParams), so the child is the window that
        ' holds focus. Hiding on the child's Deactivate makes the gallery vanish when focus moves
        ' elsewhere.
        AddHandler _Child.Deactivate, AddressOf frmToolbarGallery_Deactivate
    End Sub

#Region " Public Properties "
    ''' <summary>
    ''' Exposes the hosted window; this class only positions, fades, hides and closes it.
    ''' </summary>
    Public ReadOnly Property Child() As frmHighlightBase
        Get
            Return _Child
        End Get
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
#End Region

    ''' <summary>
    ''' Matches SetBounds's signature so that a call from another thread can be re-sent through
    ''' Invoke onto the form's thread.
    ''' </summary>
    Delegate Sub dSetBounds(ByVal Rect As Rectangle, ByVal Render As Boolean)

    ''' <summary>
    '''     Set bounds of the gallery and its child window.
    ''' </summary>
    ''' <param name="Rect">New size/location.</param>
    ''' <remarks></remarks>
    Public Overloads Sub SetBounds(ByVal Rect As Rectangle, Optional ByVal Render As Boolean = False)
        ' Window moves must run on the thread that owns the handle, so off-thread calls are
        ' marshalled and this branch does nothing else.
        If Me.InvokeRequired Then
            Me.Invoke(New dSetBounds(AddressOf SetBounds), Rect, Render)
        Else
            ' Sizes below MinimumSize are raised to it before the child rectangle is derived from
            ' them.
            If Rect.Width < Me.MinimumSize.Width Then Rect.Width = MinimumSize.Width
            If Rect.Height < Me.MinimumSize.Height Then Rect.Height = MinimumSize.Height


            ' With Render, the call re-enters this method with Render False to move both windows,
            ' then repaints the frame at the new size, so the frame bitmap matches the final
            ' bounds.
            If Render Then
                Me.SetBounds(Rect)
                Me.Refresh()
            End If

            ' Both moves are queued in one deferred batch sized for two windows, so the frame and
            ' the child land together instead of one trailing the other while dragging.
            Dim hDwp As Integer = BeginDeferWindowPos(2)

            hDwp = DeferWindowPos(hDwp, Me.Handle.ToInt32, 0, Rect.X, Rect.Y, Rect.Width, Rect.Height, SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_NOOWNERZORDER)

            If AutoNaivgateMax > 0 Then
                ' The child rectangle is Rect minus Border. For Rect (100,100,300,200) and Border
                ' 8,8,8,32, the child gets (108,108,284,160), or height 144 when AutoNaivgateMax
                ' is positive.
                hDwp = DeferWindowPos(hDwp, Child.Handle.ToInt32, 0, Rect.X + Border.Left, Rect.Y + Border.Top, Rect.Width - Border.Left - Border.Right, Rect.Height - Border.Top - Border.Bottom - 16, SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_NOOWNERZORDER)
            Else
                hDwp = DeferWindowPos(hDwp, Child.Handle.ToInt32, 0, Rect.X + Border.Left, Rect.Y + Border.Top, Rect.Width - Border.Left - Border.Right, Rect.Height - Border.Top - Border.Bottom, SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_NOOWNERZORDER)
            End If

            ' Where nothing takes the queued moves (the win32 stand-in), each window is moved on
            ' its own to the same place.
            If EndDeferWindowPos(hDwp) = 0 Then
                MyBase.SetBounds(Rect.X, Rect.Y, Rect.Width, Rect.Height)
                ' The If expression reproduces the 16-pixel reduction of the deferred branch, so
                ' both paths give the child the same geometry.
                Child.SetBounds(Rect.X + Border.Left, Rect.Y + Border.Top, Rect.Width - Border.Left - Border.Right, Rect.Height - Border.Top - Border.Bottom - If(AutoNaivgateMax > 0, 16, 0))
            End If


        End If
    End Sub

    ''' <summary>
    '''     Refresh contents
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Refresh()
        ' Use iPaint render engine which includes support for alphablending.

        Using bmp As Bitmap = GetBitmap()
            ' Alpha 255 draws the frame fully opaque at its current screen location. The bitmap is
            ' disposed as soon as the call returns.
            RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Me.Location, 255)
        End Using
    End Sub


    ''' <summary>
    '''     Return the border thickness.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Border() As Padding
        Get
            ' The bottom padding is four times the others because the caption tab drawn by
            ' GetBitmap lies below the child. SetBounds derives the child rectangle from these
            ' values, so changing them moves the child without changing the drawing.
            Return New Padding(8, 8, 8, 32)
        End Get
    End Property

    ''' <summary>
    '''     Show the form
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Show()
        ' TopMost is reasserted on every call, even when the gallery is already visible.
        Me.TopMost = True


        ' The fade runs only when the gallery is hidden. An already visible gallery is only
        ' re-laid out and repainted at the end.
        If Not Me.Visible Then
            ' Prepare screen
            Using bmp As Bitmap = GetBitmap()
                ' Painting at alpha 0 before MyBase.Show gives the layered window content, so it
                ' appears invisible rather than as an unpainted frame.
                RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Me.Location, 0)
            End Using
            MyBase.Show()


            ' The child starts transparent so it fades in with the frame. While its Opacity is
            ' below 1, GetBitmap cuts a white hole under it.
            _Child.Opacity = 0

            _Child.TopMost = True
            _Child.Visible = True

            _Child.Refresh()

            ' Trace: i takes 200 then 235, and 270 ends the loop. The frame is painted at those
            ' alphas while the child opacity is (i-50)/255, about 0.59 then 0.73, so the child
            ' trails the frame until both are set to full below.
            Dim i, f As Integer
            f = 255
            i = 200
            Do While i <= f
                Using bmp As Bitmap = GetBitmap()
                    RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Me.Location, i)
                End Using
                _Child.Opacity = CSng(0.00392156862745098 * (i - 50))

                i += 35
            Loop

            ' Re-render at full opacity

            Using bmp As Bitmap = GetBitmap()
                RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Me.Location, 255)
            End Using
            ' Opacity 1 stops GetBitmap from cutting the white hole. The image painted just above
            ' still has the hole, so the SetBounds repaint below draws the solid frame.
            _Child.Opacity = 1


        End If
        ' Runs on every Show with Render True, re-placing the child inside Border and repainting.
        ' Location and Size are unchanged, so only the layout and the image are refreshed.
        Me.SetBounds(New Rectangle(Me.Location, Me.Size), True)
    End Sub

    ''' <summary>
    '''     Hides the gallery and child without fading
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Hide()
        ' Unlike Show, there is no fade. Visible becomes False, so a later Show fades in again.
        If Child IsNot Nothing Then Child.Hide()
        MyBase.Hide()
    End Sub

#Region " Drawing & Support Functions "
    ' Gallery outline and colors here

    Private Function GetBitmap() As Bitmap
        ' Builds the whole frame image at the form's current size: shadow first, then the dark
        ' body with its caption tab, the text, and a hole under the child when needed. The caller
        ' owns and disposes the returned bitmap.
        Dim bmp As New Bitmap(Me.Width, Me.Height)
        Dim g As Drawing.Graphics = Graphics.FromImage(bmp)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim path As New Drawing2D.GraphicsPath
        With path
            ' The first path is the shadow outline, with rounded top corners of radius 10. Its
            ' bottom edge lies at Height-10 and steps up to Height-50 along the leftmost 33
            ' pixels.
            .AddArc(New Rectangle(0, 0, 20, 20), 180, 90)
            .AddArc(New Rectangle(bmp.Width - 21, 0, 20, 20), 270, 90)
            .AddArc(New Rectangle(bmp.Width - 21, bmp.Height - 30, 20, 20), 0, 90)
            .AddArc(New Rectangle(33, bmp.Height - 30, 20, 20), 90, 90)
            .AddArc(New Rectangle(13, bmp.Height - 50, 20, 20), 0, -90)
            .AddArc(New Rectangle(0, bmp.Height - 70, 20, 20), 90, 90)
            .CloseFigure()
        End With

        Dim shadow As New Drawing2D.PathGradientBrush(path)
        ' The horizontal focus scale is 1 - Height/Width. For a 300x200 bitmap that is about 0.33
        ' with a vertical scale of 0, so the full-colour centre is stretched into a horizontal
        ' band.
        shadow.FocusScales = New PointF(CType(1 - (bmp.Height / bmp.Width), Single), 0)


        Dim b1 As Drawing2D.ColorBlend = New Drawing2D.ColorBlend()
        b1.Colors = New Color() {Color.FromArgb(0, 0, 0, 0), _
                                Color.FromArgb(50, 0, 0, 0), _
                                Color.FromArgb(50, 0, 0, 0), _
                                Color.FromArgb(50, 0, 0, 0)}
        ' For a path gradient, position 0 is the path boundary and 1 is the centre. The shadow is
        ' therefore transparent at the outline and reaches alpha 50 a fifth of the way in.
        b1.Positions = New Single() {0.0F, 0.2F, 0.4F, 1.0F}

        shadow.InterpolationColors = b1
        g.FillRectangle(shadow, New Rectangle(0, 0, Me.Width, Me.Height))
        shadow.Dispose() : path.Dispose()

        path = New Drawing2D.GraphicsPath

        With path
            ' The second path is the body, inset 5 pixels with radius 8. Its bottom lies at
            ' Height-29 except for a tab reaching Height-6, which starts near posTextTop and runs
            ' to the right edge to hold the caption.
            .AddArc(New Rectangle(5, 5, 16, 16), 180, 90)
            .AddArc(New Rectangle(bmp.Width - 22, 5, 16, 16), 270, 90)
            .AddArc(New Rectangle(bmp.Width - 22, bmp.Height - 22, 16, 16), 0, 90)
        End With

        ' Without text, the tab starts halfway across. With text, it starts at Width minus the
        ' measured text width minus 8. For example, width 300 and text 60 wide give 232, so the
        ' tab's left edge lies at 210.
        Dim posTextTop As Integer = CInt(bmp.Width / 2)

        If Me.Text <> "" Then
            posTextTop = bmp.Width - (CInt(g.MeasureString(Me.Text, Me.Font, New SizeF(), Nothing, Me.Text.Length, 1).Width) + 8)

        End If

        With path
            .AddArc(New Rectangle(posTextTop - 22, bmp.Height - 22, 16, 16), 90, 90)
            .AddArc(New Rectangle(posTextTop - 38, bmp.Height - 29, 16, 16), 0, -90)
            .AddArc(New Rectangle(5, bmp.Height - 45, 16, 16), 90, 90)
            .CloseFigure()
        End With


        ' All four blend stops share one colour, so the body fill is effectively solid.
        Dim lgBack As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, bmp.Width, bmp.Height), Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)

        b1 = New Drawing2D.ColorBlend()
        b1.Colors = New Color() {Color.FromArgb(50, 52, 54), _
                                Color.FromArgb(50, 52, 54), _
                                Color.FromArgb(50, 52, 54), _
                                Color.FromArgb(50, 52, 54)}
        b1.Positions = New Single() {0.0F, 0.5F, 0.8F, 1.0F}

        lgBack.InterpolationColors = b1
        ' The 2-pixel translucent edge is drawn before the fill, so the fill covers its inner half
        ' and only a 1-pixel soft rim stays outside the body.
        Using edge As New Pen(Color.FromArgb(50, 0, 0, 0), 2)
            g.DrawPath(edge, path)
        End Using
        g.FillPath(lgBack, path)

        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

        lgBack.Dispose()
        lgBack = New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, bmp.Width, CInt(bmp.Height / 2)), Color.FromArgb(50, 52, 54), Color.FromArgb(120, 50, 52, 54), Drawing2D.LinearGradientMode.Vertical)

        ' The 1-pixel dark outline is drawn after the fill so it stays visible on top of it.
        Using outline As New Pen(Color.FromArgb(40, 40, 40), 1)
            g.DrawPath(outline, path)
        End Using

        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        Using white As New SolidBrush(Color.FromArgb(255, 255, 255)), grey As New SolidBrush(Color.FromArgb(230, 230, 230))
            ' The text is centred in a 32-pixel-high band ending 4 pixels above the bottom and
            ' starting 14 pixels left of posTextTop. It is drawn twice, with the light grey pass
            ' over the white one.
            g.DrawString(Me.Text, Me.Font, white, New Rectangle(posTextTop - 14, Me.Height - 36, (Me.Width - posTextTop), 32), sf)
            g.DrawString(Me.Text, Me.Font, grey, New Rectangle(posTextTop - 14, Me.Height - 36, (Me.Width - posTextTop), 32), sf)
        End Using

        ' If the child form is not fully opaque,
        ' then make a white hole for it that will shine
        ' through.

        If Child.Opacity < 1 Then
            ' Child bounds are in screen coordinates, so they are converted to the gallery's
            ' client space first. Shrinking by one pixel on each side leaves a thin margin of
            ' frame around the hole.
            Dim r As Rectangle = Me.RectangleToClient(Child.Bounds)
            r.Inflate(-1, -1)
            Using hole As New SolidBrush(Color.White)
                g.FillRectangle(hole, r)
            End Using
        End If

        g.Dispose()
        path.Dispose() : lgBack.Dispose() : sf.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' Drag state: _MouseDownPoint holds the press location in client coordinates and serves as the
    ''' offset between the cursor and the window origin.
    ''' </summary>
    Private _MouseDown As Boolean = False
    Private _MouseDownPoint As Point = Nothing

    ''' <summary>
    ''' Wired to the child's Deactivate in the constructor, not to the gallery's own event.
    ''' </summary>
    Private Sub frmToolbarGallery_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Hide()
    End Sub


    ''' <summary>
    ''' Closing the child here keeps the owned window from outliving the gallery.
    ''' </summary>
    Private Sub frmToolbarGallery_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If _Child IsNot Nothing Then
            _Child.Close()
        End If
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim o As CreateParams = MyBase.CreateParams
            ' The layered style lets the frame be drawn with the alpha values passed to iPaint.
            ' WS_EX_NOACTIVATE keeps a press on the frame (to drag it) from taking activation
            ' from the child, whose Deactivate would hide the gallery.
            o.ExStyle = o.ExStyle Or WS_EX_LAYERED Or WS_EX_TOPMOST Or WS_EX_NOACTIVATE
            ' A zero parent keeps the gallery a top-level window, positioned in screen
            ' coordinates.
            o.Parent = IntPtr.Zero
            Return o
        End Get
    End Property
#End Region

#Region " Structures & Declarations "
    ''' <summary>
    ''' Win32 style and message values. The WS_EX styles used in CreateParams and the SWP flags used
    ''' in SetBounds come from this list.
    ''' </summary>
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
    ''' <summary>
    ''' Combined in every SetBounds move so that repositioning neither activates a window nor
    ''' changes the stacking order.
    ''' </summary>
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_NOOWNERZORDER As Integer = &H200
    Private Const SWP_NOZORDER As Integer = &H4
    Private Const WM_PARENTNOTIFY As Integer = &H210
    Private Const WM_ERASEBKGND As Integer = &H14

    Public Delegate Sub dTimer(ByVal State As Object)
    Public Delegate Function WindowProc(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lparam As Integer) As Integer

    Private Structure WNDCLASSEX
        Public cbSize As Integer
        Public style As Integer
        ''' <summary>
        ''' The delegate is marshalled as a raw function pointer, so whoever fills this structure
        ''' has to keep the delegate alive while native code can call it.
        ''' </summary>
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

    Public Delegate Sub TimerProc(ByVal hWnd As Integer, ByVal nMsg As Integer, ByVal nIDEvent As Integer, ByVal dwTime As Integer)

    Private Declare Ansi Function GetModuleHandle Lib "kernel32.dll" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer

    <DllImport("user32.dll", entrypoint:="SetTimer", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SetTimer(ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, <MarshalAs(UnmanagedType.FunctionPtr)> ByVal lpTimerFunc As TimerProc) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="KillTimer", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function KillTimer(ByVal hwnd As Integer, ByVal nIDEvent As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="GetWindowRect", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function GetWindowRect(ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="WindowFromPoint", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function WindowFromPoint(ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="SetLayeredWindowAttributes", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SetLayeredWindowAttributes(ByVal hwnd As Integer, ByVal crKey As Integer, ByVal bAlpha As Byte, ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="RegisterClassExA", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
     Private Shared Function RegisterClassEx(ByRef pcWndClassEx As WNDCLASSEX) As Short
    End Function

    <DllImport("user32.dll", entrypoint:="UpdateWindow", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function UpdateWindow(ByVal hwnd As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a batch handle that each DeferWindowPos call may replace, which is why SetBounds
    ''' stores every return value back into hDwp.
    ''' </summary>
    <DllImport("user32.dll", entrypoint:="BeginDeferWindowPos", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
     Private Shared Function BeginDeferWindowPos(ByVal nNumWindows As Integer) As Integer
    End Function

    ''' <summary>
    ''' A zero return signals failure, which sends SetBounds to its fallback that moves each window
    ''' directly.
    ''' </summary>
    <DllImport("user32.dll", entrypoint:="EndDeferWindowPos", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
     Private Shared Function EndDeferWindowPos(ByVal hWinPosInfo As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="DeferWindowPos", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
     Private Shared Function DeferWindowPos(ByVal hWinPosInfo As Integer, ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="SetWindowPos", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="SetForegroundWindow", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SetForegroundWindow(ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("shell32.dll", entrypoint:="SHAppBarMessage", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SHAppBarMessage(ByVal dwMessage As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef pData As APPBARDATA) As Integer
    End Function

    Private Declare Ansi Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Integer

    <DllImport("user32.dll", entrypoint:="SetWindowLongA", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function SetWindowLong(ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", entrypoint:="GetWindowLongA", exactspelling:=True, charset:=System.Runtime.InteropServices.CharSet.Ansi, setlasterror:=True)> _
    Private Shared Function GetWindowLong(ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    End Function

    Private Structure RECT
        ''' <summary>
        ''' Takes a width and height but stores the right and bottom edges: Left 10 and Width 100
        ''' give Right 110.
        ''' </summary>
        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Left + Width
            Me.Bottom = Top + Height
        End Sub

        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Field order and sizes follow the shell's APPBARDATA layout, with RECT embedded by value.
    ''' </summary>
    Private Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As Integer
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure
#End Region


    ''' <summary>
    ''' Only the gallery's own surface (shadow, frame and caption tab) starts a drag. The child is a
    ''' separate window and gets its own mouse events.
    ''' </summary>
    Private Sub frmToolbarGallery_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        _MouseDown = True
        _MouseDownPoint = e.Location
    End Sub

    Private Sub frmToolbarGallery_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If _MouseDown Then
            ' MousePosition is in screen coordinates, and subtracting the press offset keeps the
            ' same point of the frame under the cursor. Pressing at (40,10) and moving to
            ' (500,300) puts the gallery at (460,290), and SetBounds carries the child along.
            Me.SetBounds(New Rectangle(MousePosition.X - _MouseDownPoint.X, MousePosition.Y - _MouseDownPoint.Y, Me.Width, Me.Height))
        End If
    End Sub

    Private Sub frmToolbarGallery_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Ends the drag, so later moves without a button press leave the window in place.
        _MouseDown = False
    End Sub

End Class
End Namespace
