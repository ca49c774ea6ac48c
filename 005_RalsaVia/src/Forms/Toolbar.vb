Namespace Forms
Partial Public MustInherit Class frmBase
Partial Public Class Toolbar
    Private _OwnerOffset As Point
    ''' <summary>
    ''' Opacity handed to iPaint on each Refresh, starting at 255 from the constructor; setting it
    ''' does not repaint, so a new value shows only after the next Refresh.
    ''' </summary>
    Private _Alpha As Integer

#Region "Public - Properties"
    Public Property Alpha() As Integer
        Get
            Return Me._Alpha
        End Get
        Set(ByVal Value As Integer)
            Me._Alpha = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that _Items_ItemAdded runs for each added item, setting its Owner and
    ''' discarding the cached layout.
    ''' </summary>
    Private WithEvents _Items As ToolbarItemCollection

    Public ReadOnly Property Items() As ToolbarItemCollection
        Get
            Return Me._Items
        End Get
    End Property

    Private _Orientation As eOrientation
    ''' <summary>
    ''' Reversal changes which item is first, and in Radial layout the first item sits in the
    ''' middle. For example, items A, B, C switched from Vertical to Radial become C, B, A, so C
    ''' takes the centre.
    ''' </summary>
    Public Property Orientation() As eOrientation
        Get
            Return Me._Orientation
        End Get
        Set(ByVal Value As eOrientation)
            ' Items are reversed only when switching into or out of Vertical. A change between two
            ' non-vertical values keeps their order.
            If (Value = eOrientation.Vertical AndAlso Me._Orientation <> eOrientation.Vertical) OrElse (Value <> eOrientation.Vertical AndAlso Me._Orientation = eOrientation.Vertical) Then Me.Items.Reverse()

            ' If the owner is hidden, no Update runs and the old orientation's cached layout in
            ' _ItemRegionPath stays until Update runs or an item is added, so Width, Height and
            ' hit testing keep the old shape.
            Me._Orientation = Value
            ' The toolbar is redrawn only while its owner is visible.
            If Me.Owner IsNot Nothing AndAlso Me.Owner.Visible Then
                Me.Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This returns 0 while no toolbar window exists.
    ''' </summary>
    Public ReadOnly Property Handle() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Return Me._Form.Handle.ToInt32
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every read calls Resize first. With no form, the property returns the default 0.
    ''' </summary>
    Public Shadows ReadOnly Property Width() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Me.Resize()
                Return Me._Form.Width
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every read calls Resize first. With no form, the property returns 0.
    ''' </summary>
    Public Shadows ReadOnly Property Height() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Me.Resize()
                Return Me._Form.Height
            End If
        End Get
    End Property

    Private _Owner As frmBase
    Public Property Owner() As frmBase
        Get
            Return Me._Owner
        End Get
        Set(ByVal Value As frmBase)
            ' The new owner reaches the window only if the window already exists.
            Me._Owner = Value
            If Me._Form IsNot Nothing Then Me._Form.Owner = Me._Owner
        End Set
    End Property

    Private _ToolbarPosition As Point
    Public Property ToolbarPosition() As Point
        Get
            Return Me._ToolbarPosition
        End Get
        Set(ByVal Value As Point)
            Me._ToolbarPosition = Value
        End Set
    End Property

    Private _ItemSize As Size
    ''' <summary>
    ''' Size of one item cell, 30 by 30 from the constructor; changing it does not discard the
    ''' cached layout, so it applies after the next Update.
    ''' </summary>
    Public Property ItemSize() As Size
        Get
            Return Me._ItemSize
        End Get
        Set(ByVal Value As Size)
            Me._ItemSize = Value
        End Set
    End Property

    Private _BackGroundImage As Image
    ''' <summary>
    ''' Fallback background for any item without its own, read through ToolbarItem.BackGroundImage.
    ''' </summary>
    Public Property BackGroundImage() As Image
        Get
            Return Me._BackGroundImage
        End Get
        Set(ByVal Value As Image)
            Me._BackGroundImage = Value
        End Set
    End Property

    Private _BackGroundImageMO As Image
    ''' <summary>
    ''' Fallback hover background; ToolbarItem.BackGroundImageMO prefers it over the item's normal
    ''' background.
    ''' </summary>
    Public Property BackGroundImageMO() As Image
        Get
            Return Me._BackGroundImageMO
        End Get
        Set(ByVal Value As Image)
            Me._BackGroundImageMO = Value
        End Set
    End Property

    ''' <summary>
    ''' Union of one ellipse per item, in window coordinates; Nothing marks the layout as stale, and
    ''' Resize rebuilds it and resizes the window.
    ''' </summary>
    Private _ItemRegionPath As System.Drawing.Drawing2D.GraphicsPath
    Private _ItemOffset As Integer

    ''' <summary>
    ''' Supplied through the Friend Manager property; Update asks it for the window bounds, given
    ''' this toolbar and the owner's bounds.
    ''' </summary>
    Private _Manager As ToolbarManager

    ''' <summary>
    ''' frmBase.Menu_Closed reads this field by name through reflection, so do not rename it.
    ''' </summary>
    Private WithEvents _Form As ToolbarBase
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised only for a left click that lands inside an item's ellipse.
    ''' </summary>
    Public Event ItemClicked As ItemClickedEventHandler
    Public Event ItemHover As ItemHoverEventHandler
    ''' <summary>
    ''' Location is in screen coordinates, converted from the mouse position over the toolbar
    ''' window.
    ''' </summary>
    Public Event ShowTooltip As ShowTooltipEventHandler
    Public Event HideTooltip As HideTooltipEventHandler

#End Region

#Region "Types"
    Public Enum eOrientation
        Horizontal
        Vertical
        Radial
    End Enum

    Public Delegate Sub ItemClickedEventHandler(ByVal Sender As Object, ByVal item As ToolbarItem)
    ''' <summary>
    ''' item is Nothing when the mouse leaves the items.
    ''' </summary>
    Public Delegate Sub ItemHoverEventHandler(ByVal Sender As Object, ByVal item As ToolbarItem)
    Public Delegate Sub ShowTooltipEventHandler(ByVal Text As String, ByVal Location As Point)
    Public Delegate Sub HideTooltipEventHandler()

    ''' <summary>
    ''' One button on the toolbar: a foreground image drawn centred at its own size over a
    ''' background image chosen by hover state.
    ''' </summary>
    Public Class ToolbarItem
        Private _Image As Image
        Public Sub New(ByVal Image As Image)
            _Image = Image
        End Sub
        Friend ReadOnly Property Image() As Image
            Get
                Return _Image
            End Get
        End Property
        Private _Text As String
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property
        Private _Tag As Object
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal value As Object)
                _Tag = value
            End Set
        End Property
        ''' <summary>
        ''' Without an image of its own, the item uses its toolbar's.
        ''' </summary>
        Private _BackGroundImage As Image
        Public Property BackGroundImage() As Image
            Get
                If _BackGroundImage Is Nothing AndAlso Owner IsNot Nothing Then Return Owner.BackGroundImage
                Return _BackGroundImage
            End Get
            Set(ByVal value As Image)
                _BackGroundImage = value
            End Set
        End Property
        Private _BackGroundImageMO As Image
        Public Property BackGroundImageMO() As Image
            Get
                ' Lookup order is own hover image, then toolbar hover image, then BackGroundImage
                ' with its own fallback. So an item with its own background but no hover image
                ' shows the toolbar's hover image when hovered, if the toolbar has one.
                If _BackGroundImageMO Is Nothing AndAlso Owner IsNot Nothing AndAlso Owner.BackGroundImageMO IsNot Nothing Then Return Owner.BackGroundImageMO
                If _BackGroundImageMO Is Nothing Then Return BackGroundImage
                Return _BackGroundImageMO
            End Get
            Set(ByVal value As Image)
                _BackGroundImageMO = value
            End Set
        End Property
        ''' <summary>
        ''' Set by _Items_ItemAdded; Nothing until the item joins a toolbar, and then both
        ''' background getters return only the item's own images.
        ''' </summary>
        Friend Owner As Toolbar
    End Class

    Public Class ToolbarItemCollection
        Inherits iList(Of ToolbarItem)
    End Class

    ''' <summary>
    ''' The toolbar's window: borderless, topmost and no-activate like frmBase, and painted the
    ''' same way, from a bitmap through iPaint.
    ''' </summary>
    Public Class ToolbarBase
        Inherits Form
        Public Sub New()
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            Me.ControlBox = False
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.Manual
            Me.TopMost = True
            Me.Size = New Size(30, 30)
        End Sub
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams
                ' WS_EX_NOACTIVATE and ShowWithoutActivation keep showing or clicking the toolbar
                ' from taking focus from the active window, and WS_EX_TOOLWINDOW keeps it out of
                ' the taskbar and Alt+Tab.
                cp.ExStyle = cp.ExStyle Or WS_EX_TOPMOST Or WS_EX_LAYERED Or WS_EX_NOACTIVATE Or WS_EX_TOOLWINDOW
                Return cp
            End Get
        End Property
        Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
#End Region

#Region "Functions"
    ''' <summary>
    ''' Item currently under the mouse, compared by reference; Refresh draws it with its hover
    ''' background, and Nothing means no item is hovered.
    ''' </summary>
    Private _HoverItem As ToolbarItem

    ''' <summary>
    ''' The window object is created here, hidden, so Owner, Handle, Width and Height have a form to
    ''' work with from construction on.
    ''' </summary>
    Public Sub New()
        Me._Items = New ToolbarItemCollection
        Me._ItemSize = New Size(30, 30)
        Me._Alpha = 255
        Me._Form = New ToolbarBase
    End Sub

    Public ReadOnly Property Base() As Form
        Get
            Return Me._Form
        End Get
    End Property

    Friend WriteOnly Property Manager() As ToolbarManager
        Set(ByVal value As ToolbarManager)
            Me._Manager = value
        End Set
    End Property

    ''' <summary>
    ''' A toolbar shows only beside a visible owner, and only with items.
    ''' </summary>
    Public Sub Show(Optional ByVal Animate As Boolean = False)
        ' With no owner at all the check passes and the toolbar can still show; Animate is not
        ' read.
        If Me.Owner IsNot Nothing AndAlso Not Me.Owner.Visible Then Exit Sub
        Me.Update()
        If Me._Items.Count > 0 Then Me._Form.Show()
    End Sub

    Public Sub Hide(Optional ByVal Animate As Boolean = False)
        Me._Form.Hide()
    End Sub

    ''' <summary>
    ''' Lays the items out again, places the window through the manager and repaints it.
    ''' </summary>
    Public Sub Update()
        Me._ItemRegionPath = Nothing
        Me.Resize()
        ' Without both a manager and an owner the window keeps its previous position and only its
        ' size changes.
        If Me._Manager IsNot Nothing AndAlso Me.Owner IsNot Nothing Then Me._Form.Bounds = Me._Manager.GetBounds(Me, Me.Owner.Bounds)
        ' An empty toolbar is hidden even if it was showing, yet Refresh below still paints its
        ' empty bitmap.
        If Me._Items.Count = 0 Then Me._Form.Hide()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Sizes the window to its items. The layout is kept until an item is added or Update runs.
    ''' </summary>
    Public Sub Resize()
        ' The cached path doubles as a flag: while it exists both the hit region and the window
        ' size are taken as current.
        If Me._ItemRegionPath IsNot Nothing Then Exit Sub
        Me._ItemRegionPath = New System.Drawing.Drawing2D.GraphicsPath
        For i As Integer = 0 To Me._Items.Count - 1
            Me._ItemRegionPath.AddEllipse(Me.ItemBounds(i))
        Next
        ' At least one cell so an empty toolbar still has a nonzero size and Refresh does not bail
        ' out. With four 30 by 30 items, Horizontal gives 120 by 30 and Vertical 30 by 120.
        Dim n As Integer = Math.Max(Me._Items.Count, 1)
        Select Case Me._Orientation
            Case eOrientation.Horizontal
                Me._Form.Size = New Size(n * Me._ItemSize.Width, Me._ItemSize.Height)
            Case eOrientation.Vertical
                Me._Form.Size = New Size(Me._ItemSize.Width, n * Me._ItemSize.Height)
            Case Else
                ' Any radial toolbar with two or more items uses a 3 by 3 grid of cells, because
                ' the ring's radius is one item size around the centre cell; with 30 by 30 items
                ' that is 90 by 90.
                If n > 1 Then n = 3
                Me._Form.Size = New Size(n * Me._ItemSize.Width, n * Me._ItemSize.Height)
        End Select
    End Sub

    ''' <summary>
    ''' A radial toolbar puts its first item in the middle and the others on a ring around it.
    ''' </summary>
    Private Function ItemBounds(ByVal Index As Integer) As Rectangle
        Dim w As Integer = Me._ItemSize.Width, h As Integer = Me._ItemSize.Height
        Select Case Me._Orientation
            Case eOrientation.Horizontal
                Return New Rectangle(Index * w, 0, w, h)
            Case eOrientation.Vertical
                Return New Rectangle(0, Index * h, w, h)
            Case Else
                ' A single radial item takes the origin, matching the one-cell window Resize gives
                ' it.
                If Me._Items.Count = 1 Then Return New Rectangle(0, 0, w, h)
                If Index = 0 Then Return New Rectangle(w, h, w, h)
                ' Ring items are spaced evenly from angle 0. With five items, items 1 to 4 sit at
                ' 0, 90, 180 and 270 degrees, giving tops-left of (60,30), (30,60), (0,30) and
                ' (30,0) for 30 by 30 cells, all inside the 90 by 90 window.
                Dim a As Double = 2 * Math.PI * (Index - 1) / (Me._Items.Count - 1)
                Return New Rectangle(w + CInt(Math.Cos(a) * w), h + CInt(Math.Sin(a) * h), w, h)
        End Select
    End Function

    Private Function ItemFromPoint(ByVal p As Point) As ToolbarItem
        Me.Resize()
        ' Points in a cell's corners fall outside its ellipse and hit nothing; the rectangle scan
        ' below then picks the lowest index, which decides overlapping radial cells.
        If Not Me._ItemRegionPath.IsVisible(p) Then Return Nothing
        For i As Integer = 0 To Me._Items.Count - 1
            If Me.ItemBounds(i).Contains(p) Then Return Me._Items(i)
        Next
        Return Nothing
    End Function

    Public Sub Refresh()
        ' A Bitmap cannot have a zero or negative dimension, so painting is skipped until the
        ' window has a size.
        If Me._Form.Width <= 0 OrElse Me._Form.Height <= 0 Then Exit Sub
        Dim bmp As New Bitmap(Me._Form.Width, Me._Form.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For i As Integer = 0 To Me._Items.Count - 1
            Dim item As ToolbarItem = Me._Items(i)
            Dim r As Rectangle = Me.ItemBounds(i)
            Dim bg As Image = If(item Is Me._HoverItem, item.BackGroundImageMO, item.BackGroundImage)
            If bg IsNot Nothing Then g.DrawImage(bg, r)
            ' The image is centred but never scaled: a 16 by 16 image in a 30 by 30 cell goes at
            ' offset (30-16)\2 = 7, and an image larger than the cell gets a negative offset and
            ' spills past it.
            If item.Image IsNot Nothing Then g.DrawImage(item.Image, New Rectangle(r.X + (r.Width - item.Image.Width) \ 2, r.Y + (r.Height - item.Image.Height) \ 2, item.Image.Width, item.Image.Height))
        Next
        g.Dispose()
        ' The finished bitmap, window handle, screen location and Alpha go to the shared iPaint
        ' routine, which paints the window the same way frmBase does.
        RalsaVia.Classes.[Shared].iPaint(bmp, Me.Handle, Me._Form.Location, Me._Alpha)
    End Sub

    Private Sub _Items_ItemAdded(ByVal sender As Object, ByVal e As iList(Of ToolbarItem).ItemEventArgs) Handles _Items.ItemAdded
        e.Item.Owner = Me
        ' Adding an item neither resizes nor repaints; the new layout appears on the next Resize,
        ' Update or Show.
        Me._ItemRegionPath = Nothing
    End Sub

    Private Sub _Form_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _Form.MouseMove
        Dim item As ToolbarItem = Me.ItemFromPoint(e.Location)
        ' Moving within the same item, or across empty space, repaints nothing and raises no
        ' events.
        If item Is Me._HoverItem Then Exit Sub
        ' Order is repaint, then ItemHover, then the tooltip event, so handlers see the hover
        ' state already drawn.
        Me._HoverItem = item
        Me.Refresh()
        RaiseEvent ItemHover(Me, item)
        If item Is Nothing Then
            RaiseEvent HideTooltip()
        Else
            RaiseEvent ShowTooltip(item.Text, Me._Form.PointToScreen(e.Location))
        End If
    End Sub

    Private Sub _Form_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles _Form.MouseLeave
        ' Leaving from empty space raises nothing, since the last MouseMove already reported
        ' Nothing.
        If Me._HoverItem Is Nothing Then Exit Sub
        Me._HoverItem = Nothing
        Me.Refresh()
        RaiseEvent ItemHover(Me, Nothing)
        RaiseEvent HideTooltip()
    End Sub

    Private Sub _Form_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _Form.MouseClick
        ' Only the left button counts; other buttons and clicks outside every item ellipse are
        ' ignored.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim item As ToolbarItem = Me.ItemFromPoint(e.Location)
        If item IsNot Nothing Then RaiseEvent ItemClicked(Me, item)
    End Sub
#End Region

End Class
End Class
End Namespace
