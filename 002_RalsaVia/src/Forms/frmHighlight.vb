' Draws a borderless, topmost, non-activating highlight frame around a separate child form and
' keeps that child laid out inside it. GetBitmap renders the frame off-screen as a shadow, a
' gradient body and a gloss band, and Refresh pushes that bitmap to the layered window through
' [Shared].iPaint instead of using normal WinForms painting. SetBounds moves the frame and the
' child together and insets the child by Padding. Show, Hide and Close pass the frame's state on
' to the child. CalloutPosition decides which edge gets the larger Padding, so set it before
' SetBounds so the child inset matches. frmHighlightBase gives other forms the same topmost,
' non-activating style, but without layering.
Imports RalsaVia.Classes
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace Forms
    Public Class frmHighlight
        Inherits Form

#Region "Enumerations and Internal Classes"

        ''' <summary>
        ''' Win32 rectangle given as edges, not as a size.
        ''' </summary>
        Private Structure RECT

            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer

            ''' <summary>
            ''' Takes a width and height and turns them into edges, for example (10, 20, 100, 50)
            ''' gives Right 110 and Bottom 70.
            ''' </summary>
            Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)

                Me.Left = Left
                Me.Top = Top
                Me.Right = Left + Width
                Me.Bottom = Top + Height

            End Sub

        End Structure 'RECT()

        Public Delegate Sub TimerProc(ByVal hWnd As Int32, ByVal nMsg As Int32, ByVal nIDEvent As Int32, ByVal dwTime As Int32)

        Private Structure WNDCLASSEX

            Public cbSize As Integer
            Public style As Integer
            ''' <summary>
            ''' Marshalled as a native function pointer, so the delegate put here has to stay
            ''' referenced for as long as native code may call it.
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

        End Structure 'WNDCLASSEX()

        Public Delegate Function WindowProc(ByVal hWnd As Int32, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lparam As Int32) As Int32

        ''' <summary>
        ''' Lets SetBounds re-enter itself on the UI thread through Invoke when it is called from
        ''' another thread.
        ''' </summary>
        Public Delegate Sub dSetBounds(ByVal Rect As Rectangle, ByVal Render As Boolean)

        Public Delegate Sub dTimer(ByVal State As Object)

#End Region

#Region "Windows API's"

        Private Declare Function GetModuleHandle Lib "kernel32.dll" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
        Private Declare Function SetTimer Lib "user32.dll" (ByVal hWnd As Int32, ByVal nIDEvent As Int32, ByVal uElapse As Int32, ByVal lpTimerFunc As TimerProc) As Int32
        Private Declare Function KillTimer Lib "user32.dll" (ByVal hwnd As Int32, ByVal nIDEvent As Int32) As Int32
        Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Int32, ByRef lpRect As RECT) As Int32
        Private Declare Function WindowFromPoint Lib "user32.dll" (ByVal xPoint As Int32, ByVal yPoint As Int32) As Int32
        Private Declare Function SetLayeredWindowAttributes Lib "user32.dll" (ByVal hwnd As Int32, ByVal crKey As Int32, ByVal bAlpha As Byte, ByVal dwFlags As Int32) As Int32
        Private Declare Function RegisterClassEx Lib "user32.dll" Alias "RegisterClassExA" (ByRef pcWndClassEx As WNDCLASSEX) As Int16
        Private Declare Function UpdateWindow Lib "user32.dll" (ByVal hwnd As Int32) As Int32
        ''' <summary>
        ''' Begin, DeferWindowPos and End work as a set, so that the frame and the child move in one
        ''' batched update and do not lag behind each other.
        ''' </summary>
        Private Declare Function BeginDeferWindowPos Lib "user32.dll" (ByVal nNumWindows As Int32) As Int32
        Private Declare Function EndDeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Int32) As Int32
        Private Declare Function DeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Int32, ByVal hwnd As Int32, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal wFlags As Int32) As Int32
        Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hwnd As Int32, ByVal hWndInsertAfter As Int32, ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal wFlags As Int32) As Int32
        Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Int32) As Int32

        Private Structure APPBARDATA
            Dim cbSize As Int32
            Dim hwnd As Int32
            Dim uCallbackMessage As Int32
            Dim uEdge As Int32
            Dim rc As RECT
            Dim lParam As Int32
        End Structure

        Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Int32, <MarshalAs(UnmanagedType.Struct)> ByRef pData As APPBARDATA) As Int32
        Private Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As Int32
        Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hwnd As Int32, ByVal nIndex As Int32, ByVal dwNewLong As Int32) As Int32
        Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Int32, ByVal nIndex As Int32) As Int32


#End Region

#Region "Windows Constants"

        Private Const WS_POPUP As Int32 = &H80000000
        Private Const WS_EX_NOACTIVATE As Int32 = &H8000000
        Private Const WS_EX_TOOLWINDOW As Int32 = &H80
        Private Const WS_EX_TOPMOST As Int32 = &H8
        Private Const WS_EX_LAYERED As Int32 = &H80000
        Private Const HTTOP = 12
        Private Const HTTOPLEFT = 13
        Private Const HTTOPRIGHT = 14
        Private Const HTRIGHT = 11
        Private Const HTBOTTOM = 15
        Private Const HTBOTTOMLEFT = 16
        Private Const HTBOTTOMRIGHT = 17
        Private Const HTLEFT = 10
        Private Const HTCAPTION = 2
        Private Const WM_NCHITTEST = &H84
        Private Const LWA_COLORKEY As Int32 = &H1
        Private Const GWL_EXSTYLE As Int32 = -20
        Private Const GWL_STYLE As Int32 = -16
        Private Const WS_VISIBLE As Int32 = &H10000000
        Private Const WS_CHILD As Int32 = &H40000000
        Private Const SW_SHOWNORMAL As Int32 = 1
        Private Const SW_HIDE As Int32 = 0
        Private Const WM_SIZE As Int32 = &H5
        Private Const WM_MOVING As Int32 = &H216
        Private Const WM_MOVE As Int32 = &H3
        Private Const WM_NCLBUTTONUP As Int32 = &HA2
        Private Const WM_NCLBUTTONDOWN As Int32 = &HA1
        Private Const WM_LBUTTONDOWN As Int32 = &H201
        Private Const WM_NCMOUSEMOVE As Int32 = &HA0
        Private Const SW_PARENTOPENING As Int32 = 3
        Private Const SW_SHOW As Int32 = 5
        Private Const WS_EX_APPWINDOW As Int32 = &H40000
        Private Const SW_SHOWDEFAULT As Int32 = 10
        Private Const WS_OVERLAPPED As Int32 = &H0&
        Private Const HWND_MESSAGE As Int32 = -3
        Private Const SWP_NOACTIVATE As Int32 = &H10
        Private Const SWP_NOOWNERZORDER As Int32 = &H200
        Private Const SWP_NOZORDER As Int32 = &H4
        Private Const WM_PARENTNOTIFY As Int32 = &H210
        Private Const WM_ERASEBKGND As Int32 = &H14

#End Region

#Region "Private Members"

        ''' <summary>
        ''' Created in the constructor and never replaced, so Show, Hide, Close and SetBounds assume
        ''' it exists.
        ''' </summary>
        Private _Child As frmHighlightChild = Nothing

        ''' <summary>
        ''' Starts as DefaultBorder and keeps that value until CalloutPosition changes to a
        ''' different number, because that setter returns early when the value is unchanged.
        ''' </summary>
        Private _Border As System.Windows.Forms.Padding = Me.DefaultBorder
        Private _Padding As System.Windows.Forms.Padding = Me.DefaultPadding

        Private _BackColour1 As Color = Color.FromArgb(67, 97, 167)

        Private _AssessmentManager As AssessmentManager = Nothing

        Private _ShowCallout As Boolean = True
        ''' <summary>
        ''' Values above 2 put the large padding at the bottom and values of 2 or less put it at the
        ''' top; -1 is passed to GetCallout when the callout is hidden.
        ''' </summary>
        Private _CalloutPosition As Integer = 4


        Private _RTF As New frmTooltip.RTF
        Private _RTFi As Bitmap = Nothing
        Private _RTFp As Int32 = 0
        Private _RTFv As Int32 = 0
        Private _RTFs As Size = New Size
        Private _RTFc As Control = Nothing
        Private _RTFPanel As Panel = New Panel
        Private _InstructionLocation As Integer = 0

        Private _TANGUrl As String = ""
        Private _TANGLabel As Label = Nothing
        Private _TANGSize As Size = New Size
        Private _TANGWebPlayer As Player.TP_WebPlayer = Nothing
        Private _TANGXML As XmlDocument = Nothing
        Private _TANGXMLComplete As Boolean = False
        Private _TANGCommClass As TANGCommClass = Nothing
        Private _TANGFrameCount As Int32 = -1
        Private _TANGFrameIndex As Int32 = -1
        Private _TANGFrameID As String = ""
        Private _TANGLessonName As String = ""
        Private _TANGLessonID As String = ""


        Friend _Owner As frmTooltip.frmAssessmentChild = Nothing

        Private _Loaded As Boolean = False


#End Region

#Region "Constructor"

        ''' <summary>
        ''' The child is built before AssessmentManager is assigned so the property setter can pass
        ''' the manager straight on to it. The 200x70 starting size is what GetBitmap draws until
        ''' SetBounds changes it.
        ''' </summary>
        Public Sub New(ByVal Owner As frmTooltip.frmAssessmentChild, ByVal AM As AssessmentManager)

            ShowInTaskbar = False
            FormBorderStyle = Windows.Forms.FormBorderStyle.None
            TopMost = True
            StartPosition = FormStartPosition.Manual
            Size = New Drawing.Size(200, 70)

            _Owner = Owner
            _Child = New frmHighlightChild(Me)
            _Child.Owner = Me

            Me.AssessmentManager = AM

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' NOACTIVATE keeps focus in whatever window the user is working in, and LAYERED is what
        ''' lets Refresh paint the window from a per-pixel bitmap. A zero Parent keeps the window
        ''' top-level.
        ''' </summary>
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams()
                cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_TOPMOST Or WS_EX_LAYERED
                cp.Parent = IntPtr.Zero
                Return cp
            End Get
        End Property

        Public ReadOnly Property Child() As frmHighlightChild
            Get
                Return _Child
            End Get
        End Property

        Public Property Border() As System.Windows.Forms.Padding
            Get
                Return _Border
            End Get
            Set(ByVal value As System.Windows.Forms.Padding)
                _Border = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new value on each read, and it is used only to seed _Border.
        ''' </summary>
        Public ReadOnly Property DefaultBorder() As System.Windows.Forms.Padding
            Get
                Return New System.Windows.Forms.Padding(5, 30, 16, 16)
            End Get
        End Property

        ''' <summary>
        ''' Shadows Form.Padding with a plain field, so WinForms layout ignores it. Only SetBounds
        ''' and GetBitmap read it. Changing it does not move the child until SetBounds runs again.
        ''' </summary>
        Public Property Padding() As System.Windows.Forms.Padding
            Get
                Return _Padding
            End Get
            Set(ByVal value As System.Windows.Forms.Padding)
                _Padding = value
            End Set
        End Property

        Public ReadOnly Property DefaultPadding() As System.Windows.Forms.Padding
            Get
                ' This matches the padding the CalloutPosition setter gives positions above 2,
                ' which includes the initial value of 4.
                Return New System.Windows.Forms.Padding(14, 14, 14, 24)
            End Get
        End Property

        ''' <summary>
        ''' Repaints right away only while the window is visible. A hidden window picks up the new
        ''' colour on the Refresh inside Show.
        ''' </summary>
        Public Overridable Property BackColour1() As Color
            Get
                Return _BackColour1
            End Get
            Set(ByVal value As Color)
                _BackColour1 = value

                If Me.Visible Then
                    Refresh()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Keeps the child's manager in step with this form's manager each time it is assigned.
        ''' </summary>
        Public Property AssessmentManager() As AssessmentManager
            Get
                Return _AssessmentManager
            End Get
            Set(ByVal value As AssessmentManager)
                _AssessmentManager = value

                If Not Child Is Nothing Then
                    Child.AssessmentManager = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sets nothing else and does not repaint. The padding rule in CalloutPosition reads it
        ''' only when the position changes, so set it before the position.
        ''' </summary>
        Public Property ShowCallout() As Boolean
            Get
                Return _ShowCallout
            End Get
            Set(ByVal value As Boolean)
                _ShowCallout = value
            End Set
        End Property

        Public Property CalloutPosition() As Integer
            Get
                Return _CalloutPosition
            End Get
            Set(ByVal value As Integer)
                ' Returning early skips both the re-layout and the repaint. Because of this,
                ' assigning the starting value 4 leaves Padding and Border at their defaults.
                If _CalloutPosition = value Then Return

                _CalloutPosition = value

                ' A hidden callout is laid out like a bottom position, with 24 pixels at the
                ' bottom edge.
                If Not ShowCallout OrElse CalloutPosition > 2 Then
                    Me.Padding = New Windows.Forms.Padding(14, 14, 14, 24)
                    Me.Border = New Windows.Forms.Padding(0, 0, 14, 24)
                Else
                    ' Positions 1 and 2 with the callout shown move the extra 24 pixels to the top
                    ' edge.
                    Me.Padding = New Windows.Forms.Padding(14, 24, 14, 14)
                    Me.Border = New Windows.Forms.Padding(0, 24, 14, 0)
                End If


                ' Repaints only the frame. The child is moved to the new padding on the next
                ' SetBounds.
                Me.Refresh()
            End Set
        End Property

#End Region

#Region "Windows Events"


        Friend WithEvents webMessage As System.Windows.Forms.WebBrowser

        ''' <summary>
        ''' Passes every message to the base handler without change.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            MyBase.WndProc(m)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Paints first, so the layered window already has content when it appears. TopMost is set
        ''' again on each call, but the child is shown only when the frame was hidden.
        ''' </summary>
        Public Shadows Sub Show()
            Refresh()

            TopMost = True
            If Not Visible Then
                Visible = True
                Child.Visible = True
            End If

        End Sub


        ''' <summary>
        ''' Sizes below MinimumSize are raised to it. For example, Rect (100, 100, 200, 70) with
        ''' Padding (14, 14, 14, 24) puts the child at (114, 114) with size 172x32.
        ''' </summary>
        Public Sub SetBounds(ByVal Rect As Rectangle, Optional ByVal Render As Boolean = False)
            If InvokeRequired Then
                Dim d As New dSetBounds(AddressOf SetBounds)
                Invoke(d, New Object() {Rect, Render})
            Else
                If Rect.Width < MinimumSize.Width Then Rect.Width = MinimumSize.Width
                If Rect.Height < MinimumSize.Height Then Rect.Height = MinimumSize.Height

                ' With Render set, the recursive call moves the window first, so Refresh draws at
                ' the new size. The batched move below then places both windows again at the same
                ' bounds.
                If Render Then
                    SetBounds(Rect, False)
                    Refresh()
                End If

                ' Room is reserved for two moves, one for the frame and one for the child.
                Dim hDwp As Int32 = BeginDeferWindowPos(2)
                hDwp = DeferWindowPos(hDwp, Handle.ToInt32, 0, Rect.X, Rect.Y, Rect.Width, Rect.Height, SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                hDwp = DeferWindowPos(hDwp, Child.Handle.ToInt32, 0, (Rect.X + Padding.Left), (Rect.Y + Padding.Top), (Rect.Width - Padding.Left - Padding.Right), (Rect.Height - Padding.Top - Padding.Bottom), SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                ' Where nothing takes the queued moves (the win32 stand-in), each window is moved
                ' on its own to the same place.
                If EndDeferWindowPos(hDwp) = 0 Then
                    MyBase.SetBounds(Rect.X, Rect.Y, Rect.Width, Rect.Height)
                    Child.SetBounds(Rect.X + Padding.Left, Rect.Y + Padding.Top, Rect.Width - Padding.Left - Padding.Right, Rect.Height - Padding.Top - Padding.Bottom)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Redraws the whole frame from scratch on each call. The Using block disposes the bitmap
        ''' as soon as iPaint returns. The 255 is passed with the handle and the screen location.
        ''' </summary>
        Public Overloads Sub Refresh()
            Using b As Bitmap = GetBitmap(Nothing)
                [Shared].iPaint(b, Handle.ToInt32, Location, 255)
            End Using
        End Sub


        ''' <summary>
        ''' The parameter Child shadows the Child property, so only the image passed in is drawn.
        ''' Refresh passes Nothing. Me.Child is still used for the image's vertical offset.
        ''' </summary>
        Public Function GetBitmap(Optional ByVal Child As Image = Nothing) As Bitmap
            Dim RetVal As New Bitmap(Width, Height)
            Dim G As Graphics = Graphics.FromImage(RetVal)
            G.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias

            Dim P As GraphicsPath = Nothing

            If ShowCallout Then
                ' The outer path covers the whole bitmap and carries the callout side, or -1 when
                ' the callout is hidden.
                P = [Shared].GetCallout(New Rectangle(0, 0, RetVal.Width, RetVal.Height), CalloutPosition, 20, 10)
            Else
                P = [Shared].GetCallout(New Rectangle(0, 0, RetVal.Width, RetVal.Height), -1, 20, 10)
            End If

            Dim PBrush As New PathGradientBrush(P)
            ' Squeezes the shadow's solid centre horizontally by height/width, for example 1 -
            ' 70/200 = 0.65 at the default size.
            PBrush.FocusScales = New PointF((1 - (RetVal.Height / RetVal.Width)), 0)
            Dim ColorBlend As New ColorBlend
            ' Goes from fully transparent at the path's edge to 50-alpha black from 20% inward,
            ' which gives a soft drop shadow.
            ColorBlend.Colors = {Color.FromArgb(0, 0, 0, 0), Color.FromArgb(50, 0, 0, 0), Color.FromArgb(50, 0, 0, 0), Color.FromArgb(50, 0, 0, 0)}
            ColorBlend.Positions = {0.0F, 0.2F, 0.4F, 1.0F}
            PBrush.InterpolationColors = ColorBlend

            G.FillRectangle(PBrush, New Rectangle(0, 0, Width, Height))
            PBrush.Dispose() : P.Dispose()

            If ShowCallout Then
                ' The body path is inset 5 pixels on each side so the shadow shows around it.
                P = [Shared].GetCallout(New Rectangle(5, 5, RetVal.Width - 10, RetVal.Height - 10), CalloutPosition, 10, 10)
            Else
                P = [Shared].GetCallout(New Rectangle(5, 5, RetVal.Width - 10, RetVal.Height - 10), -1, 10, 10)
            End If


            Dim LinearBrush As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, RetVal.Width, RetVal.Height), BackColour1, BackColour1, LinearGradientMode.Vertical)

            ColorBlend = New ColorBlend()
            Dim R, B, Gr As Int32

            ' Darkens each channel by 20, 19 and 18, clamping at 0. The default (67, 97, 167)
            ' becomes (47, 78, 149).
            R = BackColour1.R
            If R - 20 < 0 Then
                R = 0
            Else
                R = R - 20
            End If

            Gr = BackColour1.G
            If Gr - 19 < 0 Then
                Gr = 0
            Else
                Gr = Gr - 19
            End If

            B = BackColour1.B
            If B - 18 < 0 Then
                B = 0
            Else
                B = B - 18
            End If

            Dim C As Color = Color.FromArgb(R, Gr, B)

            ' The darker shade fills the top half and blends to BackColour1 by 80% of the height.
            ColorBlend.Colors = {C, C, BackColour1, BackColour1}
            ColorBlend.Positions = {0.0F, 0.5F, 0.8F, 1.0F}
            LinearBrush.InterpolationColors = ColorBlend
            ' The 2-pixel edge is drawn before the fill, so the body covers its inner half and
            ' only a thin dark rim stays outside.
            Using Edge As New Pen(Color.FromArgb(50, 0, 0, 0), 2)
                G.DrawPath(Edge, P)
            End Using
            G.FillPath(LinearBrush, P)

            Dim GP As New GraphicsPath()

            ' Builds the gloss band. It has small rounded top corners and wide bottom arcs ending
            ' near mid-height. The choice depends only on CalloutPosition, not on ShowCallout.
            If CalloutPosition > 2 Then
                GP.AddArc(New Rectangle(5, 5, 10, 10), 180, 90)
                GP.AddArc(New Rectangle(RetVal.Width - 16, 5, 10, 10), 270, 90)
                GP.AddArc(New Rectangle(RetVal.Width - 51, CInt(RetVal.Height / 2) - 21, 40, 20), 0, 90)
                GP.AddArc(New Rectangle(5, CInt(RetVal.Height / 2) - 21, 40, 20), 90, 90)
            Else
                ' For positions 2 and below, the band starts 10 pixels lower, in step with the
                ' top-heavy padding those positions get.
                GP.AddArc(New Rectangle(5, 15, 10, 10), 180, 90)
                GP.AddArc(New Rectangle(RetVal.Width - 16, 15, 10, 10), 270, 90)
                GP.AddArc(New Rectangle(RetVal.Width - 51, CInt(RetVal.Height / 2) - 11, 40, 20), 0, 90)
                GP.AddArc(New Rectangle(5, CInt(RetVal.Height / 2) - 11, 40, 20), 90, 90)
            End If

            GP.CloseFigure()

            ' Lightens each channel by 20, clamping at 255. The default colour becomes (87, 117,
            ' 187).
            R = BackColour1.R
            If R + 20 > 255 Then
                R = 255
            Else
                R = R + 20
            End If
            Gr = BackColour1.G
            If Gr + 20 > 255 Then
                Gr = 255
            Else
                Gr = Gr + 20
            End If
            B = BackColour1.B
            If B + 20 > 255 Then
                B = 255
            Else
                B = B + 20
            End If
            Dim C3 As Color = Color.FromArgb(R, Gr, B)

            LinearBrush.Dispose()
            ' The gloss fades from the light colour to the same colour at alpha 100 over the top
            ' half of the bitmap.
            LinearBrush = New LinearGradientBrush(New Rectangle(0, 0, RetVal.Width, CInt(RetVal.Height / 2)), C3, Color.FromArgb(100, C3), LinearGradientMode.Vertical)

            ' Shifts the gloss gradient 10 pixels down to match the lowered band.
            If CalloutPosition < 3 Then LinearBrush.Dispose() : LinearBrush = New LinearGradientBrush(New Rectangle(0, 10, RetVal.Width, CInt(RetVal.Height / 2) + 10), C3, Color.FromArgb(100, C3), LinearGradientMode.Vertical)

            G.FillPath(LinearBrush, GP)
            ' A 1-pixel outline is drawn last so the body edge stays crisp over the gloss.
            Using Outline As New Pen(Color.FromArgb(50, 0, 0, 0), 1)
                G.DrawPath(Outline, P)
            End Using

            Dim ChildImage As Image = Child

            If Not ChildImage Is Nothing Then
                ' The image is placed at Padding.Left across, and down at the child window's
                ' offset from this window's top.
                G.DrawImageUnscaled(ChildImage, New Point(Padding.Left, Me.Child.Bounds.Top - Bounds.Top))
            End If

            G.Dispose()
            P.Dispose() : GP.Dispose() : LinearBrush.Dispose()

            Return RetVal
        End Function


        ''' <summary>
        ''' Closes the child first, and any failure there is swallowed so that this form still
        ''' closes.
        ''' </summary>
        Public Shadows Sub Close()
            Try
                If Not Child Is Nothing Then Child.Close()
            Catch ex As Exception

            End Try
            MyBase.Close()
        End Sub

        ''' <summary>
        ''' Does nothing while already hidden. Otherwise the child is hidden before the frame.
        ''' </summary>
        Public Overloads Sub Hide()
            If Visible Then
                If Not Child Is Nothing Then Child.Hide()
                MyBase.Hide()
            End If
        End Sub

#End Region

        Private Sub frmHighlight_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            _Loaded = True
        End Sub

        Private Sub frmHighlight_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged

        End Sub
    End Class


    ''' <summary>
    ''' Base for forms that must stay on top without taking focus. It has no LAYERED style, so it
    ''' paints through normal WinForms drawing.
    ''' </summary>
    Public Class frmHighlightBase
        Inherits Form

        Private Const WS_EX_TOPMOST As Int32 = &H8
        Private Const WS_EX_LAYERED As Int32 = &H80000
        Private Const WS_EX_NOACTIVATE As Int32 = &H8000000

        Public Sub New()
            MyBase.New()

            FormBorderStyle = Windows.Forms.FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            ShowInTaskbar = False
            TopMost = True

            ' A 1-point font keeps font-based autoscaling and text measurement of forms derived
            ' from this one at a minimum.
            Font = New Font("segoe ui", 1)
        End Sub

        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams
                ' Same topmost, non-activating, parentless style as frmHighlight, but without
                ' WS_EX_LAYERED.
                cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_TOPMOST
                cp.Parent = IntPtr.Zero
                Return cp
            End Get
        End Property

    End Class

End Namespace
