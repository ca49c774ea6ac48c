' Shows a borderless, layered, topmost window that marks a rectangular screen region for capture.
' The usable region (Bounds) is the window inset by 5 px on every side, leaving a margin for the
' frame line and the eight round resize handles. Pressing on a handle starts a resize and pressing
' elsewhere starts a drag; each mouse move calls SetBounds, which repositions the window and
' redraws it when its size changes. Render draws the whole overlay into a bitmap and passes it to
' a shared painting helper. Setting Exclude or RenderCountDown redraws at once, while Resizeable
' and OutlineOnly take effect on the next Render.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports RalsaVia.Classes
Namespace Forms
<ComVisible(True)> _
Public Class frmAreaCapture

#Region "Win32 API Declarations"
  Private Structure ICONINFO
    Dim fIcon As Int32
    Dim xHotspot As Int32
    Dim yHotspot As Int32
    Dim hbmMask As Int32
    Dim hbmColor As Int32
  End Structure
  Private Structure _POINT
    Dim x As Int32
    Dim y As Int32
  End Structure
  ''' <summary>
  ''' GetCursorInfo only fills this structure if cbSize holds the structure's size before the call.
  ''' </summary>
  Private Structure CURSORINFO
    Dim cbSize As Int32
    Dim flags As Int32
    Dim hCursor As Int32
    Dim ptScreenPos As _POINT
  End Structure

  Private Const WS_EX_NOACTIVATE As Integer = &H8000000
  Private Const WS_EX_TOPMOST As Integer = &H8
  Private Const WS_EX_LAYERED As Integer = &H80000
  Private Const WS_CAPTION As Integer = &HC00000
  Private Const WS_BORDER As Integer = &H800000
  Private Const WS_DLGFRAME As Integer = &H400000
  Private Const WS_THICKFRAME As Integer = &H40000
  ''' <summary>
  ''' Set while SetBounds runs, so the size and location change handler can tell those events apart
  ''' from outside changes and return early.
  ''' </summary>
  Private _NoLoop As Boolean = False
  Private Const GWL_EXSTYLE As Integer = (-20)
  Private Const GWL_STYLE As Integer = (-16)
  Private Declare Function BeginDeferWindowPos Lib "user32.dll" (ByVal nNumWindows As Integer) As Integer
  Private Declare Function EndDeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Integer) As Integer
  Private Declare Function DeferWindowPos Lib "user32.dll" (ByVal hWinPosInfo As Integer, ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
  Private Declare Function GetCursorInfo Lib "user32.dll" (ByRef pci As CURSORINFO) As Integer
  Private Declare Function GetIconInfo Lib "user32.dll" (ByVal hIcon As Integer, ByRef piconinfo As ICONINFO) As Integer
  Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
  Private Declare Function SetWindowPos Lib "user32.dll" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
  Private Declare Function CopyIcon Lib "user32.dll" (ByVal hIcon As Integer) As Integer
  Private Const HWND_TOP As Integer = 0
  Private Const SWP_NOSIZE As Integer = &H1
  Private Const SWP_NOMOVE As Integer = &H2
  Private Const SWP_NOZORDER As Integer = &H4
  Private Const SWP_FRAMECHANGED As Integer = &H20
  Private Const SWP_NOACTIVATE As Integer = &H10
  Private Const SWP_NOOWNERZORDER As Integer = &H200

  Private Const CURSOR_SHOWING As Integer = &H1

  ''' <summary>
  ''' The handle being dragged, or None when no resize is in progress; Render also reads it to
  ''' decide which handles and which size box to draw.
  ''' </summary>
  Private _MouseResize As eResize = eResize.None
  Private _MouseDown As Boolean = False
  Private _ToolbarMouseDown As Boolean = False
  ''' <summary>
  ''' Stored in client coordinates, so move deltas are measured against the point inside the window
  ''' that was pressed.
  ''' </summary>
  Private _MouseDownPoint As Point = Nothing
  Private _tmrCursor As New Timer
  Private _RenderedCountDown As Boolean = False
  Private _webMain As New WebBrowser

#End Region

#Region "Public Variables"
  ''' <summary>
  ''' The window size the cached handles were built for; a different size forces ResizeHandles to
  ''' rebuild them.
  ''' </summary>
  Private _ResizeHandlesSize As New Size
  Private _ResizeHandles() As Rectangle = Nothing
  Private _ResizeCursors() As Cursor = Nothing
  Private _RenderCountDown As eRenderCountDown = eRenderCountDown.None
  Private _Resizeable As Boolean = True
  Private _OutlineOnly As Boolean = False
  ''' <summary>
  ''' Given in screen coordinates; an empty rectangle means no exclusion, because Render compares it
  ''' with Nothing.
  ''' </summary>
  Private _Exclude As New Rectangle

#End Region

#Region "Constructors"
  Public Sub New()
    Me.InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub
  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim ccp As CreateParams = MyBase.CreateParams
      ' Layered means the window shows the bitmap Render pushes rather than normal painting;
      ' no-activate keeps clicks from taking focus from other windows.
      ccp.ExStyle = ccp.ExStyle Or WS_EX_LAYERED Or WS_EX_NOACTIVATE Or WS_EX_TOPMOST
      ' A zero parent makes the window top-level, so it can sit anywhere on the screen.
      ccp.Parent = IntPtr.Zero
      Return ccp
    End Get
  End Property
  Public Shadows Property Bounds() As Rectangle
    Get
      ' For example, a 300x150 window at (100,200) reports (105,205,290,140).
      Return New Rectangle(Me.Left + 5, Me.Top + 5, Me.Width - 10, Me.Height - 10)
    End Get
    Set(ByVal value As Rectangle)
      ' Adds the margin back, so setting (105,205,290,140) places the window at (100,200) with
      ' size 300x150.
      Me.SetBounds(New Rectangle(value.X - 5, value.Y - 5, value.Width + 10, value.Height + 10))
    End Set
  End Property
  Public ReadOnly Property ResizeCursors() As Cursor()
    Get
      ' Indexed like eResize, so opposite corners and edges share a cursor: TopLeft (0) and
      ' BottomRight (4) both get SizeNWSE.
      If _ResizeCursors Is Nothing Then
        ReDim _ResizeCursors(7)
        _ResizeCursors(0) = Cursors.SizeNWSE
        _ResizeCursors(1) = Cursors.SizeNS
        _ResizeCursors(2) = Cursors.SizeNESW
        _ResizeCursors(3) = Cursors.SizeWE
        _ResizeCursors(4) = Cursors.SizeNWSE
        _ResizeCursors(5) = Cursors.SizeNS
        _ResizeCursors(6) = Cursors.SizeNESW
        _ResizeCursors(7) = Cursors.SizeWE
      End If
      Return _ResizeCursors
    End Get
  End Property
  ''' <summary>
  ''' The eight 10x10 handles in eResize order, centred on the frame line 5 px in, rebuilt when
  ''' the window's size changes.
  ''' </summary>
  Public ReadOnly Property ResizeHandles() As Rectangle()
    Get
      ' Integer division centres the middle handles: for a 300x150 window the Top handle sits at
      ' (145,0) and the Right handle at (290,70).
      If _ResizeHandles Is Nothing OrElse _ResizeHandlesSize <> Me.Size Then
        _ResizeHandlesSize = Me.Size
        Dim w As Integer = Me.Width, h As Integer = Me.Height
        _ResizeHandles = New Rectangle() {New Rectangle(0, 0, 10, 10), New Rectangle(w \ 2 - 5, 0, 10, 10), New Rectangle(w - 10, 0, 10, 10), New Rectangle(w - 10, h \ 2 - 5, 10, 10),
                                          New Rectangle(w - 10, h - 10, 10, 10), New Rectangle(w \ 2 - 5, h - 10, 10, 10), New Rectangle(0, h - 10, 10, 10), New Rectangle(0, h \ 2 - 5, 10, 10)}
      End If
      Return _ResizeHandles
    End Get
  End Property
  Public Property RenderCountDown() As eRenderCountDown
    Get
      Return _RenderCountDown
    End Get
    Set(ByVal value As eRenderCountDown)
      _RenderCountDown = value
      Render()
    End Set
  End Property
  ''' <summary>Gets or sets the ability for the user to resize the capture area. When set to False resize handles aren't rendered and the user can't resize with the mouse.</summary>
  Public Property Resizeable() As Boolean
    Get
      Return _Resizeable
    End Get
    Set(ByVal value As Boolean)
      _Resizeable = value
    End Set
  End Property
  ''' <summary>When set to True, the capture area is only rendered in an outline. When False (the default) the other areas are filled with a translucent color.</summary>
  Public Property OutlineOnly() As Boolean
    Get
      Return _OutlineOnly
    End Get
    Set(ByVal value As Boolean)
      _OutlineOnly = value
    End Set
  End Property
  ''' <summary>Excludes an area from being rendered from within the capture area.</summary>
  Public Property Exclude() As Rectangle
    Get
      Return _Exclude
    End Get
    Set(ByVal value As Rectangle)
      _Exclude = value
      Render()
    End Set
  End Property
#End Region

#Region "Public Enums"
  Public Enum eRenderCountDown
    None
    Render3
    Render2
    Render1
    RenderGO
  End Enum
  ''' <summary>
  ''' The order runs clockwise from the top-left and must match ResizeHandles and ResizeCursors,
  ''' because handle indices are cast straight to this enum; None (8) lies outside the handle
  ''' indices.
  ''' </summary>
  Public Enum eResize
    TopLeft
    Top
    TopRight
    Right
    BottomRight
    Bottom
    BottomLeft
    Left
    None
  End Enum
#End Region

#Region "Public Sub"
  Public Shadows Sub Show()
    ' MyBase.Bounds is the full window rectangle, not the inset one, so the geometry stays the
    ' same; rendering before showing gives the layered window content when it appears.
    Me.SetBounds(MyBase.Bounds)
    Me.Render()
    MyBase.Show()
  End Sub
  Public Shadows Function ShowDialog() As DialogResult
    Me.SetBounds(MyBase.Bounds)
    Me.Render()
    Return MyBase.ShowDialog
  End Function
  Public Shadows Sub Close(ByVal DialogResult As DialogResult)
    ' For a form shown with ShowDialog, assigning a result other than None ends the modal loop.
    Me.DialogResult = DialogResult
  End Sub
  Private Delegate Sub dSetBounds(ByVal b As Rectangle)
  Public Sub SetBounds(ByVal b As Rectangle)
    ' Window calls must run on the UI thread, so a call from another thread is marshalled through
    ' Invoke.
    If Me.InvokeRequired Then
      Me.Invoke(New dSetBounds(AddressOf Me.SetBounds), b)
    Else
      _NoLoop = True
      Dim cSize As Size = Me.Size
      ' The flags keep the current z-order and stop the move from activating the window.
      Dim hDefer As Integer = BeginDeferWindowPos(2)
      hDefer = DeferWindowPos(hDefer, Me.Handle.ToInt32, 0, b.X, b.Y, b.Width, b.Height, SWP_NOOWNERZORDER Or SWP_NOZORDER Or SWP_NOACTIVATE)
      ' Where nothing takes the queued move (the win32 stand-in), the form moves itself.
      If EndDeferWindowPos(hDefer) = 0 Then MyBase.SetBounds(b.X, b.Y, b.Width, b.Height)
      ' A pure move skips the redraw; a new size needs a bitmap of the new dimensions.
      If Me.Size <> cSize AndAlso Me.Visible Then
        Render()
      End If
      _NoLoop = False
    End If
  End Sub
  Private Delegate Sub dRender()
  Public Sub Render()
    If Me.InvokeRequired Then
      Me.Invoke(New dRender(AddressOf Me.Render))
    Else
      ' The bitmap covers the whole window, margin included, and starts fully transparent, so
      ' anything left unfilled shows through.
      Dim bmp As New Bitmap(Me.Width, Me.Height)
      Dim g As Graphics = Graphics.FromImage(bmp)

      g.SmoothingMode = SmoothingMode.AntiAlias
      Dim p As Pen
      Dim b As Brush
      ' Without resizing, the overlay either fills everything except a hole or, when there is no
      ' hole to cut, tints the whole window.
      If Me.Resizeable = False AndAlso (Me.Exclude <> Nothing OrElse Me.OutlineOnly = True) Then
        Dim r As Rectangle = Me.Exclude
        If OutlineOnly = True Then
          ' Outline mode cuts the hole at the inset region grown by 2 px: for a 300x150 window at
          ' (100,200), r becomes (103,203,294,144), which is (3,3,294,144) in the bitmap and
          ' leaves a 3 px solid ring.
          r = Me.Bounds
          r.Inflate(2, 2)
        End If
        Dim gpExclude As New GraphicsPath
        gpExclude.AddRectangle(New Rectangle(0, 0, bmp.Width, bmp.Height))
        ' Under the path's default alternate fill mode the inner rectangle is not filled, so it
        ' stays transparent; subtracting Left and Top turns screen coordinates into bitmap
        ' coordinates.
        gpExclude.AddRectangle(New Rectangle(r.X - Me.Left, r.Y - Me.Top, r.Width, r.Height))
        If OutlineOnly = True Then
          g.FillPath(New SolidBrush(Color.FromArgb(255, &H0, &H7D, &HFF)), gpExclude)
        Else
          g.FillPath(New SolidBrush(Color.FromArgb(50, &H0, &H7D, &HFF)), gpExclude)
        End If

        gpExclude.Dispose()
      ElseIf Me.Resizeable = False Then
        g.Clear(Color.FromArgb(50, &H0, &H7D, &HFF))
      Else
        'Transparent section
        p = New Pen(Color.FromArgb(5, &H0, &H2, &H4), 5)
        b = New HatchBrush(HatchStyle.LightDownwardDiagonal, Color.FromArgb(50, &HC8, &HCA, &HCC), Color.FromArgb(50, &HFF, &HFF, &HFF))
        ' The hatch brush is kept in b and used again for the handles below.
        g.FillRectangle(b, New Rectangle(5, 5, Me.Width - 10, Me.Height - 10))

        'Offset from Border
        p = New Pen(Color.FromArgb(20, &H0, &H2, &H4), 2)
        g.DrawRectangle(p, New Rectangle(5, 5, Me.Width - 10, Me.Height - 10))

        p = New Pen(Color.FromArgb(90, &H0, &H2, &H4))
        g.DrawRectangle(p, New Rectangle(5, 5, Me.Width - 10, Me.Height - 10))

        Dim rSelectSize As New Rectangle
        For Each rSelectSize In ResizeHandles
          ' With no drag in progress all eight handles are drawn; during a drag only the handle
          ' whose index equals _MouseResize is drawn.
          If _MouseResize = eResize.None OrElse _MouseResize = Array.IndexOf(ResizeHandles, rSelectSize) Then
            g.FillEllipse(b, rSelectSize)
            g.FillEllipse(New SolidBrush(Color.FromArgb(255, &HE6, &HE6, &HE6)), rSelectSize)
            g.DrawEllipse(New Pen(Color.FromArgb(255, &H32, &H34, &H36)), rSelectSize)
            Dim rectSizeBox As New Rectangle
            ' The size box is placed inside the frame beside the dragged handle; with no drag it
            ' stays empty and is skipped below.
            If _MouseResize = eResize.Bottom Then
              rectSizeBox = New Rectangle(Me.Width / 2 - 30, Me.Height - 50, 70, 20)
            ElseIf _MouseResize = eResize.BottomLeft Then
              rectSizeBox = New Rectangle(30, Me.Height - 50, 70, 20)
            ElseIf _MouseResize = eResize.Left Then
              rectSizeBox = New Rectangle(30, Me.Height / 2 - 10, 70, 20)
            ElseIf _MouseResize = eResize.TopLeft Then
              rectSizeBox = New Rectangle(30, 30, 70, 20)
            ElseIf _MouseResize = eResize.Top Then
              rectSizeBox = New Rectangle(Me.Width / 2 - 30, 30, 70, 20)
            ElseIf _MouseResize = eResize.TopRight Then
              rectSizeBox = New Rectangle(Me.Width - 100, 30, 70, 20)
            ElseIf _MouseResize = eResize.Right Then
              rectSizeBox = New Rectangle(Me.Width - 100, Me.Height / 2 - 10, 70, 20)
            ElseIf _MouseResize = eResize.BottomRight Then
              rectSizeBox = New Rectangle(Me.Width - 100, Me.Height - 50, 70, 20)
            End If
            If rectSizeBox <> Nothing Then
              g.FillRectangle(New SolidBrush(Color.FromArgb(230, &H0, &H2, &H4)), rectSizeBox)
              g.DrawRectangle(New Pen(Color.FromArgb(200, &H0, &H2, &H4)), rectSizeBox)
              Dim sfSize As New StringFormat
              sfSize.Alignment = StringAlignment.Center
              sfSize.LineAlignment = StringAlignment.Center
              rectSizeBox.Offset(0, 1)
              ' The text shows the inset size, so a 300x150 window reads "290 x 140".
              g.DrawString((Me.Bounds.Width.ToString + " x " + Me.Bounds.Height.ToString), New Font("Microsoft Sans Serif", 8), New SolidBrush(Color.FromArgb(&HC8, &HC8, &HC8)), rectSizeBox, sfSize)
            End If
          End If
        Next

      End If

      g.Dispose()

      ' The helper gets the finished bitmap, the window handle and its screen location; the bitmap
      ' is disposed straight after, so it must not be kept past the call.
      RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle.ToInt32, Me.Location, 255)
      bmp.Dispose()
    End If
  End Sub
#End Region

#Region "Private Sub"
  Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
    ' Mouse input does nothing while resizing is switched off.
    If Resizeable = False Then Exit Sub
    If sender Is Me Then
      Dim r As Rectangle
      For Each r In ResizeHandles
        If r.Contains(e.Location) Then
          ' The handle's index in ResizeHandles becomes the eResize value, which relies on both
          ' using the same order.
          _MouseResize = CType(Array.IndexOf(ResizeHandles, r), eResize)
          ' Redraws at once so the other handles disappear and the size box appears before the
          ' first move.
          Me.Render()
          Exit For
        End If
      Next
    End If

    ' A press that hits no handle starts a drag of the whole window instead.
    Me._MouseDown = (_MouseResize = eResize.None)
    _MouseDownPoint = e.Location
  End Sub
  Private Sub Me_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
    If Resizeable = False Then Exit Sub
    _ToolbarMouseDown = False
    _MouseResize = eResize.None
    _MouseDown = False
    ' Clearing _MouseResize and redrawing brings back all eight handles and hides the size box.
    Me.Render()
  End Sub
  Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
    If Resizeable = False Then Exit Sub
    ' For left and top edges, the window moves by the pointer delta and shrinks by the same
    ' amount, so the opposite edge stays put while the press point stays under the pointer.
    If sender Is Me AndAlso _MouseResize <> eResize.None Then
      'We are resizing
      Dim cX As Integer = e.X - _MouseDownPoint.X
      Dim cY As Integer = e.Y - _MouseDownPoint.Y
      Select Case _MouseResize
        Case eResize.TopLeft
          Me.SetBounds(New Rectangle(Me.Left + cX, Me.Top + cY, Me.Width - cX, Me.Height - cY))
        Case eResize.Top
          Me.SetBounds(New Rectangle(Me.Left, Me.Top + cY, Me.Width, Me.Height - cY))
        Case eResize.TopRight
          ' For right and bottom edges, the new size is the pointer position plus 5, which centres
          ' the 10 px handle on the pointer: a pointer at client x 400 gives width 405 and a
          ' handle spanning 395 to 405.
          Me.SetBounds(New Rectangle(Me.Left, Me.Top + cY, e.X + 5, Me.Height - cY))
        Case eResize.Right
          Me.SetBounds(New Rectangle(Me.Left, Me.Top, e.X + 5, Me.Height))
        Case eResize.BottomRight
          Me.SetBounds(New Rectangle(Me.Left, Me.Top, e.X + 5, e.Y + 5))
        Case eResize.Bottom
          Me.SetBounds(New Rectangle(Me.Left, Me.Top, Me.Width, e.Y + 5))
        Case eResize.BottomLeft
          Me.SetBounds(New Rectangle(Me.Left + cX, Me.Top, Me.Width - cX, e.Y + 5))
        Case eResize.Left
          Me.SetBounds(New Rectangle(Me.Left + cX, Me.Top, Me.Width - cX, Me.Height))
        Case Else
      End Select
    ElseIf _MouseDown = True Then
      ' Moving the window by the pointer's offset from the press point keeps that point under the
      ' pointer; size is unchanged, so SetBounds skips the redraw.
      Me.SetBounds(New Rectangle(New Point(Me.Left + (e.X - _MouseDownPoint.X), Me.Top + (e.Y - _MouseDownPoint.Y)), Me.Size))
    Else
      If sender Is Me Then
        ' Hovering shows the move cursor, or the matching resize cursor when the pointer is over a
        ' handle.
        Dim cCursor As Cursor = Cursors.SizeAll
        Dim r As Rectangle
        For Each r In ResizeHandles
          If r.Contains(e.Location) Then
            cCursor = ResizeCursors(Array.IndexOf(ResizeHandles, r))
            Exit For
          End If
        Next
        Me.Cursor = cCursor
      End If
    End If
  End Sub
  Private Sub Me_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
  End Sub
  Private Sub Me_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

  End Sub
  Private Sub frmAreaCapture_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged, MyBase.LocationChanged
    ' Handles both size and location changes and returns at once while SetBounds is repositioning
    ' the window.
    If _NoLoop = True Then Exit Sub

  End Sub
#End Region

End Class
End Namespace
