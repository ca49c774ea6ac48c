Imports RalsaVia.Forms

''' <summary>
''' The overlay frmBase, its toolbars and drop menu, and the area selector.
''' Forms share one display, so these run one at a time.
''' </summary>
<Collection("Forms")>
Public Class FormsTests

    <Fact>
    Public Sub BuildsChildrenToolbarsAndMenu()
        Using f As New FormsOverlay
            Assert.Equal(2, f.Children.Count)
            Assert.Same(f.Children(0), f.TopChild)
            Assert.Equal(New frmBase.Toolbar() {f.ChildWindowToolbar, f.MainToolbar}, f.Toolbars.ToArray())
            Assert.Equal(2, f.ChildWindowToolbar.Items.Count)
            Assert.Equal("~BaseClose~", f.MainToolbar.Items(0).Tag)
            Assert.Equal("~BaseClose~", f.Menu.Items(0).Tag)
        End Using
    End Sub

    <Fact>
    Public Sub ShowLaysOutChildAndToolbarsAndTitle()
        Using f As New FormsOverlay
            f.ShowAndWait()
            Assert.Equal(New Rectangle(40, 40, 400, 300), f.Bounds)
            Assert.Equal(255, f.Alpha)
            Assert.True(f.TopChild.Visible)
            Assert.Equal(New Rectangle(47, 110, 376, 213), f.TopChild.Bounds)
            Assert.Equal(New Point(40, 40), f.MainToolbar.Base.Location)
            Assert.Equal(New Point(440, 40), f.ChildWindowToolbar.Base.Location)
            FormsUI.Mouse(f.MainToolbar.Base, "Move", 15, 15)
            Assert.Equal("Close", f.Text)
            FormsUI.Mouse(f.MainToolbar.Base, "Leave", 0, 0)
            Assert.Equal("", f.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonHidesAndCloseDisposesChildren()
        Using f As New FormsOverlay
            f.ShowAndWait()
            Dim a As Form = f.TopChild
            FormsUI.Mouse(f.MainToolbar.Base, "Click", 15, 15)
            Assert.False(f.Visible)
            Assert.False(a.Visible)
            Assert.False(f.MainToolbar.Base.Visible)
            Assert.Equal(New Size(59, 58), f.ClientSize)
            f.Close()
            Assert.True(a.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub MouseResizesByEdgeAndMovesByCaption()
        Using f As New FormsOverlay
            f.MinimumSize = New Size(200, 150)
            f.ShowAndWait()
            FormsUI.Mouse(f, "Move", 385, 285)
            Assert.Equal(Cursors.SizeNWSE, f.Cursor)
            Drag(f, 385, 285, 485, 335)
            Assert.Equal(New Rectangle(40, 40, 500, 350), f.Bounds)
            Drag(f, 200, 150, 210, 170)
            Assert.Equal(New Rectangle(50, 60, 500, 350), f.Bounds)
            Drag(f, 485, 335, 10, 10)
            Assert.Equal(New Rectangle(50, 60, 200, 150), f.Bounds)
            ' At the minimum size the corners opposite the left and top edges stay put.
            Drag(f, 5, 138, 100, 138)
            Assert.Equal(New Rectangle(50, 60, 200, 150), f.Bounds)
            Drag(f, 5, 35, 5, 100)
            Assert.Equal(New Rectangle(50, 60, 200, 150), f.Bounds)
        End Using
    End Sub

    Private Shared Sub Drag(ByVal c As Control, ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        FormsUI.Mouse(c, "Move", x, y)
        FormsUI.Mouse(c, "Down", x, y)
        FormsUI.Mouse(c, "Move", x2, y2)
        FormsUI.Mouse(c, "Up", x2, y2)
    End Sub

    <Fact>
    Public Sub SwitcherAndShowMeChangeTopChild()
        Using f As New FormsOverlay
            f.ShowAndWait()
            Dim a As frmBase.frmChildBase = f.Children(0), b As frmBase.frmChildBase = f.Children(1)
            FormsUI.Mouse(f.ChildWindowToolbar.Base, "Click", 17, 51)
            Assert.Same(b, f.TopChild)
            Assert.True(b.Visible And Not a.Visible)
            b.ShowMe = False
            Assert.Same(a, f.TopChild)
            Assert.True(a.Visible And Not b.Visible)
            b.ShowMe = True
            Assert.Same(b, f.TopChild)
            a.ShowMe = False
            b.ShowMe = False
            Assert.Null(f.TopChild)
            f.SetBounds(New Rectangle(60, 60, 400, 300), True)
            Assert.Equal(New Rectangle(60, 60, 400, 300), f.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub ThemeColoursAndButtonImages()
        Using f As New FormsOverlay
            Dim first As Image = f.ToobarBackgroundImage
            f.BackColour1 = Color.FromArgb(5, 100, 200)
            Assert.Equal(Color.FromArgb(0, 90, 190), f.PathColour)
            Dim img As Image = f.ToobarBackgroundImage
            Assert.NotSame(first, img)
            Assert.Same(img, f.MainToolbar.Items(0).BackGroundImage)
            Assert.Same(f.ToobarBackgroundImageMO, f.ToobarBackgroundImageMO)
            f.BackColour1 = Color.Red
            Assert.NotSame(img, f.MainToolbar.Items(0).BackGroundImage)
        End Using
    End Sub

    <Fact>
    Public Sub DropMenuOpensPicksCloseAndCloses()
        Using f As New FormsOverlay
            f.ShowAndWait()
            Dim shown As Integer = 0, closed As Integer = 0
            AddHandler f.Menu.Shown, Sub() shown += 1
            AddHandler f.Menu.Closed, Sub() closed += 1
            f.Menu.Show(New Point(100, 120))
            Assert.True(f.Menu.Visible)
            Assert.Equal(New Point(100, 120), f.Menu.Location)
            FormsUI.Mouse(f.Menu, "Click", 20, 18)
            Assert.False(f.Menu.Visible)
            Assert.True(f.Menu.ButtonClicked)
            Assert.Equal({1, 1}, {shown, closed})
            Assert.False(f.Visible)
        End Using
    End Sub

    Private _Main As frmBase.Toolbar
    Private Sub Host_OnGetBounds(ByVal sender As Object, ByRef e As frmBase.ToolbarManager.GetBoundsEventArgs)
        If e.Toolbar Is _Main Then e.ToolbarBounds = New Rectangle(e.OwnerBounds.Right - 42, e.OwnerBounds.Top + 36, 28, 28)
    End Sub

    <Fact>
    Public Sub HostMovesMainToolbar()
        Using f As New FormsOverlay
            _Main = f.MainToolbar
            AddHandler f.Toolbars.OnGetBounds, AddressOf Host_OnGetBounds
            f.ShowAndWait()
            Assert.Equal(New Rectangle(398, 76, 28, 28), f.MainToolbar.Base.Bounds)
            Assert.Equal(New Point(440, 40), f.ChildWindowToolbar.Base.Location)
        End Using
    End Sub

    <Fact>
    Public Sub AllowActivateAndUnRegisterDocking()
        Using f As New FormsOverlay
            f.AllowActivate = True
            f.TopChild.AllowActivate = True
            f.UnRegisterDocking()
            f.AllowActivate = False
            Assert.False(f.AllowActivate)
            Assert.True(f.TopChild.AllowActivate)
        End Using
    End Sub

    <Fact>
    Public Sub AreaCaptureDragsHandleAndBody()
        Using a As New frmAreaCapture
            a.Bounds = New Rectangle(100, 100, 200, 150)
            AddHandler a.Shown, Sub()
                                    FormsUI.Mouse(a, "Down", 205, 155)
                                    FormsUI.Mouse(a, "Move", 300, 250)
                                    FormsUI.Mouse(a, "Up", 300, 250)
                                    Drag(a, 100, 100, 110, 120)
                                    a.Close(DialogResult.OK)
                                End Sub
            Assert.Equal(DialogResult.OK, a.ShowDialog())
            Assert.Equal(New Rectangle(110, 120, 295, 245), a.Bounds)
            Assert.Equal(New Size(305, 255), a.BackgroundImage.Size)
        End Using
    End Sub

End Class
