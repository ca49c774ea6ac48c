Namespace Forms
Partial Public MustInherit Class frmBase
    ''' <summary>
    ''' The form's drop menu: a borderless window with a title and one row per item. Picking an
    ''' item or double-clicking closes it, and Closed is raised each time.
    ''' </summary>
    Public Class DropMenu
        Inherits Form

        Public Class DropMenuItem
            Private _Text As String
            Public Property Text() As String
                Get
                    Return _Text
                End Get
                Set(ByVal value As String)
                    _Text = value
                End Set
            End Property
            Private _Image As Image
            Public Property Image() As Image
                Get
                    Return _Image
                End Get
                Set(ByVal value As Image)
                    _Image = value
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
            Friend Bounds As Rectangle
        End Class

        Public Shadows Event Shown As EventHandler
        Public Shadows Event Closed As EventHandler
        Public Event ItemClicked(ByVal sender As Object, ByVal item As DropMenuItem)

        Private Const ItemHeight As Integer = 34
        Private _Base As frmBase
        Private _Items As New iList(Of DropMenuItem)
        Private _HoverItem As DropMenuItem

        Public Sub New(ByVal Base As frmBase)
            _Base = Base
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            Me.ControlBox = False
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.Manual
            Me.TopMost = True
            Me.DoubleBuffered = True
            Me.Size = New Size(120, ItemHeight)
        End Sub

        Public ReadOnly Property Items() As iList(Of DropMenuItem)
            Get
                Return _Items
            End Get
        End Property

        Public ReadOnly Property Base() As Form
            Get
                Return Me
            End Get
        End Property

        Private _BindToForm As Boolean = True
        ''' <summary>
        ''' True when the menu belongs to the form's window; False when a host opens it on its own.
        ''' </summary>
        Public Property BindToForm() As Boolean
            Get
                Return _BindToForm
            End Get
            Set(ByVal value As Boolean)
                _BindToForm = value
            End Set
        End Property

        Private _ButtonClicked As Boolean
        ''' <summary>
        ''' True when the menu last closed because an item was picked.
        ''' </summary>
        Public ReadOnly Property ButtonClicked() As Boolean
            Get
                Return _ButtonClicked
            End Get
        End Property

        Private _DoubleClicked As Boolean
        Public ReadOnly Property DoubleClicked() As Boolean
            Get
                Return _DoubleClicked
            End Get
        End Property

        Private ReadOnly Property TitleHeight() As Integer
            Get
                Return If(Me.Text = "", 0, 22)
            End Get
        End Property

        ''' <summary>
        ''' Stacks the items under the title and widens the menu to its longest text.
        ''' </summary>
        Public Sub SetItemBounds()
            Dim w As Integer = Me.Width
            If Me.Text <> "" Then w = Math.Max(w, TextRenderer.MeasureText(Me.Text, Me.Font).Width + 12)
            For Each mi As DropMenuItem In _Items
                w = Math.Max(w, ItemHeight + TextRenderer.MeasureText(mi.Text, Me.Font).Width + 12)
            Next
            Dim y As Integer = TitleHeight + 2
            For Each mi As DropMenuItem In _Items
                mi.Bounds = New Rectangle(2, y, w - 4, ItemHeight)
                y += ItemHeight
            Next
            Me.ClientSize = New Size(w, y + 2)
        End Sub

        Public Overloads Sub Show(ByVal Location As Point)
            _ButtonClicked = False
            _DoubleClicked = False
            _HoverItem = Nothing
            SetItemBounds()
            Me.Location = Location
            MyBase.Show()
            Me.Invalidate()
            RaiseEvent Shown(Me, EventArgs.Empty)
        End Sub

        Private Sub CloseMenu()
            If Not Me.Visible Then Exit Sub
            MyBase.Hide()
            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub

        Private Function ItemFromPoint(ByVal p As Point) As DropMenuItem
            For Each mi As DropMenuItem In _Items
                If mi.Bounds.Contains(p) Then Return mi
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim back As Color = If(_Base.BackColour1 = Nothing, SystemColors.Menu, _Base.BackColour1)
            g.Clear(back)
            If Me.Text <> "" Then TextRenderer.DrawText(g, Me.Text, New Font(Me.Font, FontStyle.Bold), New Rectangle(6, 0, Me.Width - 12, TitleHeight), _Base.TitleColour, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            For Each mi As DropMenuItem In _Items
                If mi Is _HoverItem Then g.FillRectangle(New SolidBrush(Color.FromArgb(60, 255, 255, 255)), mi.Bounds)
                If mi.Image IsNot Nothing Then g.DrawImage(mi.Image, New Rectangle(mi.Bounds.X + 1, mi.Bounds.Y + 1, 32, 32))
                TextRenderer.DrawText(g, mi.Text, Me.Font, New Rectangle(mi.Bounds.X + ItemHeight + 4, mi.Bounds.Y, mi.Bounds.Width - ItemHeight - 4, mi.Bounds.Height), Me.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            Next
            g.DrawRectangle(New Pen(Color.FromArgb(100, 0, 0, 0)), 0, 0, Me.Width - 1, Me.Height - 1)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim mi As DropMenuItem = ItemFromPoint(e.Location)
            If mi Is _HoverItem Then Exit Sub
            _HoverItem = mi
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim mi As DropMenuItem = ItemFromPoint(e.Location)
            If mi Is Nothing Then Exit Sub
            _ButtonClicked = True
            CloseMenu()
            RaiseEvent ItemClicked(Me, mi)
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            MyBase.OnDoubleClick(e)
            _DoubleClicked = True
            CloseMenu()
        End Sub

        ''' <summary>
        ''' A menu a host opened on its own closes when the user clicks elsewhere. A bound menu
        ''' stays open while its form takes the focus (Menu_Shown activates the form).
        ''' </summary>
        Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
            MyBase.OnDeactivate(e)
            If Not BindToForm Then CloseMenu()
        End Sub
    End Class
End Class
End Namespace
