' Lets a borderless frame be moved and resized by dragging its edges, and routes events from its
' toolbars, child windows and drop menu. While no drag runs, MouseMove tests the pointer against
' 10-pixel strips inside the border, stores the matching sector in _MOSector and sets the cursor.
' MouseDown copies that sector into _ResizeSector and stores a grab offset in _MDPoint. MouseMove
' then turns each move into new bounds, and MouseUp ends the drag by resetting _ResizeSector to
' -1. The current child window (_TopChild) is switched by the child toolbar and by each child's
' ShowMeChanged event. The frame repaints its background from that child's bitmap after a switch
' or a size change.
Imports System.Web
Imports RalsaVia.Classes
Imports RalsaVia.Classes.[Shared]

Namespace Forms
#Region "frmBase - Class"
Partial Public MustInherit Class frmBase
    Inherits Form
#Region "Form - Resize / Move"
    ' Enum for the mouse positionng
    ' Constants for Mouse Events


    Private Sub frmBase_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' _NoMouseEvents suspends both the hit-testing and the dragging below.
        If _NoMouseEvents Then Return
        Dim SecRect As Rectangle
        Dim p As Point
        Dim newr As Rectangle
        ' Toolbar bases forward their MouseMove here too (see Toolbars_ItemAdded), but with a
        ' different sender the whole body is skipped for them.
        If sender Is Me Then
            ' _ResizeSector is -1 while no left-button drag is running; in that state the pointer
            ' is only hit-tested.
            If (_ResizeSector = -1) Then
                If _MouseState = eMouseState.None Then
                Else
                    ' Any hover state is dropped and the frame repainted once, only on the
                    ' transition back to None.
                    _MouseState = eMouseState.None
                    SetText()
                    Me.iPaint(Me.GetExpandedBitmap(_MouseState, Nothing), 255)
                End If

                p = e.Location
                If (_ResizeSector = -1) Then
                    ' get the resize sector..
                    SecRect = New Rectangle(Me.Border.Left, Me.Border.Top, 10, 10)
                    ' Sectors are tested in a fixed order; the first match sets the sector and
                    ' cursor and ends the handler, so later tests are skipped.
                    If SecRect.Contains(p) Then
                        _MOSector = HTTOPLEFT
                        Me.Cursor = Cursors.SizeNWSE
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Border.Left + 10, Me.Border.Top, Me.Width - Me.Border.Left - Me.Border.Right, 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTTOP
                        Me.Cursor = Cursors.SizeNS
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Border.Left, Me.Border.Top + 10, 10, Me.Height - Me.Border.Top - Me.Border.Bottom - 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTLEFT
                        Me.Cursor = Cursors.SizeWE
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Border.Left, Me.Height - Me.Border.Bottom, 10, 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTBOTTOMLEFT
                        Me.Cursor = Cursors.SizeNESW
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Border.Left + 10, Me.Height - Me.Border.Bottom, Me.Width - Me.Border.Left - Me.Border.Right - 10, 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTBOTTOM ' 15
                        Me.Cursor = Cursors.SizeNS
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Width - Me.Border.Left - Me.Border.Right, Me.Height - Me.Border.Bottom, 10, 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTBOTTOMRIGHT ' 17
                        Me.Cursor = Cursors.SizeNWSE
                        Exit Sub
                    End If
                    SecRect = New Rectangle(Me.Width - Me.Border.Right, Me.Border.Top, 10, 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTTOPRIGHT ' 14
                        Me.Cursor = Cursors.SizeNESW
                        Exit Sub
                    End If
                    ' right 
                    SecRect = New Rectangle(Me.Width - Me.Border.Right, Me.Border.Top + 10, 10, Me.Height - Me.Border.Top - Me.Border.Bottom - 10)
                    If SecRect.Contains(p) Then
                        _MOSector = HTRIGHT ' 11
                        Me.Cursor = Cursors.SizeWE
                        Exit Sub
                    End If
                    ' A point outside every strip counts as the caption, so a drag started there
                    ' moves the whole window.
                    _MOSector = HTCAPTION
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            Else
                ' Left and top edges are placed from the screen position minus the grab offset;
                ' right and bottom edges from the client position plus the distance to the far
                ' edge that MouseDown stored. Example for HTRIGHT: Width 300, press at e.X 295
                ' stores 5, pointer at e.X 345 gives width 350.
                p = Me.PointToScreen(e.Location)
                Select Case _ResizeSector
                    Case HTTOP ' HTTOP code
                        newr = New Rectangle(Me.Left, p.Y - _MDPoint.Y, Me.Width, Me.Bottom - (p.Y - _MDPoint.Y))
                    Case HTTOPLEFT  'HTTOPLEFT code
                        newr = New Rectangle(p.X - _MDPoint.X, p.Y - _MDPoint.Y, Me.Right - (p.X - _MDPoint.X), Me.Bottom - (p.Y - _MDPoint.Y))
                    Case HTLEFT
                        ' Example: Right 500, grab at e.X 3, pointer at screen X 103 gives X 100
                        ' and width 400, keeping the right edge at 500.
                        newr = New Rectangle(p.X - _MDPoint.X, Me.Top, Me.Right - (p.X - _MDPoint.X), Me.Height)
                    Case HTBOTTOMLEFT
                        newr = New Rectangle(p.X - _MDPoint.X, Me.Top, Me.Right - (p.X - _MDPoint.X), p.Y - Me.Top + _MDPoint.Y)
                    Case HTBOTTOM ' 15
                        newr = New Rectangle(Me.Left, Me.Top, Me.Width, e.Y + _MDPoint.Y)
                    Case HTBOTTOMRIGHT ' 17
                        newr = New Rectangle(Me.Left, Me.Top, e.X + _MDPoint.X, e.Y + _MDPoint.Y)
                    Case HTTOPRIGHT ' 14
                        newr = New Rectangle(Me.Left, p.Y - _MDPoint.Y, e.X + _MDPoint.X, Me.Bottom - (p.Y - _MDPoint.Y))
                    Case HTRIGHT ' 11
                        newr = New Rectangle(Me.Left, Me.Top, e.X + _MDPoint.X, Me.Height)
                    Case HTCAPTION
                        newr = New Rectangle(p.X - _MDPoint.X, p.Y - _MDPoint.Y, Me.Width, Me.Height)
                    Case Else
                        ' An unknown sector yields an empty rectangle, which the clamps below then
                        ' raise to the minimum size.
                        newr = New Rectangle()
                End Select
                'restrict the rectangle edges to the min sizes...
                If newr.Width < Me.MinimumSize.Width Then newr.Width = Me.MinimumSize.Width
                ' A zero MinimumSize leaves the computed size untouched.
                If newr.Height < Me.MinimumSize.Height Then newr.Height = Me.MinimumSize.Height

                ' correct the left and top sides if needed.
                If _ResizeSector = HTTOPLEFT OrElse _ResizeSector = HTLEFT OrElse _ResizeSector = HTBOTTOMLEFT Then newr.X = Me.Right - newr.Width
                ' Like the X correction for left-side sectors, top sectors recompute Y from the
                ' fixed bottom, so a clamped drag stops the edge instead of shifting the window.
                ' Example: Right 500, minimum width 200, computed width 150 becomes 200 at X 300.
                If _ResizeSector = HTTOP OrElse _ResizeSector = HTTOPLEFT OrElse _ResizeSector = HTTOPRIGHT Then
                    If newr.Bottom <> Me.Bottom Then
                        newr.Y = Me.Bottom - newr.Height
                    End If
                End If
                ' A size change needs a new background painted from the top child's bitmap; a pure
                ' move only relocates the window.
                If Me.Bounds.Size <> newr.Size Then
                    Me.SetBounds(newr, False)
                    ' create a background Image
                    Me.iPaint(Me.GetExpandedBitmap(eMouseState.None, TopChild.ToBitmap), 255)
                Else
                    If Me.Bounds <> newr Then Me.SetBounds(newr, False)


                End If
            End If
        End If

    End Sub

    Private Sub frmBase_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        If _NoMouseEvents Then Return
        ' Repaints only when leaving from a hover state, so repeated leaves do no work.
        If _MouseState = eMouseState.None Then Exit Sub
        _MouseState = eMouseState.None
        SetText()
        iPaint(GetExpandedBitmap(_MouseState, Nothing), 255)
    End Sub


    Private Sub frmBase_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    End Sub

    ''' <summary>
    ''' Starts a drag in the sector last hit-tested by MouseMove. The offset keeps the grabbed
    ''' point under the mouse: from the near edge (e.X, e.Y) where the left/top edge or the whole
    ''' window moves, from the far edge (Width-e.X, Height-e.Y) where the right/bottom edge moves.
    ''' </summary>
    Private Sub frmBase_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Only the left button starts a drag; other buttons leave _ResizeSector at -1 so
        ' hit-testing continues.
        If _NoMouseEvents OrElse e.Button <> MouseButtons.Left Then Return
        _ResizeSector = _MOSector
        _MDPoint = e.Location
        If _MOSector = HTRIGHT OrElse _MOSector = HTTOPRIGHT OrElse _MOSector = HTBOTTOMRIGHT Then _MDPoint.X = Width - e.X
        If _MOSector = HTBOTTOM OrElse _MOSector = HTBOTTOMLEFT OrElse _MOSector = HTBOTTOMRIGHT Then _MDPoint.Y = Height - e.Y
    End Sub

    Private Sub frmBase_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ' Ends a drag started by MouseDown; resetting to -1 returns MouseMove to hit-testing. A
        ' drag from the caption reports OnAfterMove, every other sector OnAfterResize.
        If _ResizeSector <> -1 Then
            If _ResizeSector = HTCAPTION Then
                OnAfterMove() 'HTCAPTION
            Else
                OnAfterResize()
            End If
            _ResizeSector = -1
            ShowChildren()
        End If
    End Sub

#End Region

#Region "Toolbars"
    ''' <summary>
    ''' Each added toolbar's base forwards MouseMove and MouseLeave here, so a MouseLeave on a
    ''' toolbar clears the frame's hover state the same way.
    ''' </summary>
    Private Sub Toolbars_ItemAdded(ByVal sender As Object, ByVal e As iList(Of Toolbar).ItemEventArgs) Handles _Toolbars.ItemAdded
        AddHandler e.Item.Base.MouseMove, New MouseEventHandler(AddressOf frmBase_MouseMove)
        AddHandler e.Item.Base.MouseLeave, New EventHandler(AddressOf frmBase_MouseLeave)

    End Sub

#Region "Main Toolbar"
    Private Sub MainToolbarItemClicked(ByVal Sender As Object, ByVal item As Toolbar.ToolbarItem)
        ' Close is recognised by the string tag ~BaseClose~, which the menu handler below checks
        ' as well.
        If TypeOf item.Tag Is String AndAlso item.Tag.ToString = "~BaseClose~" Then
            CloseClicked()
        End If
    End Sub

    Private Sub MainToolbarBeforeItemAdded(ByVal Sender As Object, ByVal item As iList(Of Toolbar.ToolbarItem).ItemEventArgs)
        If Not Visible Then Exit Sub
        ' Pending messages are pumped, then a radial toolbar is hidden ahead of the change; a
        ' hidden frame skips this.
        Application.DoEvents()
        If MainToolbar.Orientation = Toolbar.eOrientation.Radial Then
            MainToolbar.Hide(False)
        End If
    End Sub

    Private Sub MainToolbarAfterItemAdded(ByVal Sender As Object, ByVal item As iList(Of Toolbar.ToolbarItem).ItemEventArgs)
        If Not Visible Then Exit Sub
        Application.DoEvents()
        ' Redraws the toolbar once an item has been added or removed.
        MainToolbar.Update()
    End Sub

    Private Sub MainToolbarBeforeItemRemoved(ByVal Sender As Object, ByVal e As iList(Of Toolbar.ToolbarItem).ItemEventArgs)
        ' Removal goes through the same before and after steps as adding.
        MainToolbarBeforeItemAdded(Sender, e)
    End Sub

    Private Sub MainToolbarAfterItemRemoved(ByVal Sender As Object, ByVal e As iList(Of Toolbar.ToolbarItem).ItemEventArgs)
        MainToolbarAfterItemAdded(Sender, e)
    End Sub
#End Region

#Region "Child Toolbar"
    Private Sub ChildWindowsToolbarItemClicked(ByVal Sender As Object, ByVal item As Toolbar.ToolbarItem)
        ' The item's Tag holds the child window; clicking the current child does nothing.
        If CType(item.Tag, frmChildBase) Is _TopChild Then Exit Sub
        Dim oldchild As Form = _TopChild
        _TopChild = CType(item.Tag, frmChildBase)
        ' The frame background is repainted from the new child's bitmap before the old child is
        ' hidden and the new one owned and shown; UpdateChildWindows runs last, after _TopChild is
        ' set.
        iPaint(GetExpandedBitmap(eMouseState.None, TopChild.ToBitmap), 255)
        If oldchild IsNot Nothing Then oldchild.Hide()
        _TopChild.Owner = Me
        _TopChild.Show()
        _TopChild.Update()
        UpdateChildWindows()
    End Sub

    Private Sub ChildWindowToolbarItemHover(ByVal Sender As Object, ByVal item As Toolbar.ToolbarItem)
        ' A Nothing item ends the hover; otherwise the hovered child comes from the item's Tag.
        If item Is Nothing Then
            ChildWindowHover(Nothing)
        Else
            ChildWindowHover(CType(item.Tag, frmChildBase))
        End If
    End Sub
#End Region

    Protected Sub ToolbarShowTooltip(ByVal Text As String, ByVal Location As Point)
        ' The form caption doubles as the tooltip text; an unchanged text skips the refresh.
        If Me.Text = Text Then Exit Sub
        Me.Text = Text
        Me.Refresh()
    End Sub

    Protected Sub ToolbarHideTooltip()
        ' SetText restores the caption, and the frame is repainted without a child bitmap.
        SetText()
        iPaint(GetExpandedBitmap(eMouseState.None, Nothing), 255)
    End Sub

#End Region

#Region "Children"
    Private Sub Child_Added(ByVal sender As Object, ByVal e As iList(Of frmChildBase).ItemEventArgs) Handles _Children.ItemAdded
        ' Removing first keeps one subscription even if the same child is added twice.
        RemoveHandler e.Item.ShowMeChanged, AddressOf Child_ShowMeChanged
        AddHandler e.Item.ShowMeChanged, AddressOf Child_ShowMeChanged
    End Sub
    Private Sub Child_ShowMeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A child asking to be shown replaces the current top child, which is hidden; the new one
        ' is shown only while the frame itself is visible, otherwise only recorded.
        If CType(sender, frmChildBase).ShowMe Then
            If _TopChild IsNot Nothing AndAlso _TopChild.Visible Then _TopChild.Hide()
            _TopChild = CType(sender, frmChildBase)
            If Me.Visible Then
                _TopChild.Owner = Me
                _TopChild.Show()
            End If
            UpdateChildWindows()
            If ChildWindowToolbar IsNot Nothing Then
                ChildWindowToolbar.Show()
                ChildWindowToolbar.Update()
            End If
        Else
            ' A withdrawing child is hidden and cleared if it was the top child; a different top
            ' child that is hidden is shown again only while the frame is visible and Alpha is
            ' 255.
            CType(sender, frmChildBase).Hide()
            If _TopChild Is CType(sender, frmChildBase) Then _TopChild = Nothing
            UpdateChildWindows()
            If Me.Visible AndAlso _TopChild IsNot Nothing AndAlso Not _TopChild.Visible AndAlso Alpha = 255 Then
                _TopChild.Owner = Me
                _TopChild.Show()
            End If
        End If
    End Sub
#End Region

#Region "Menu"
    ''' <summary>
    ''' The menu's Close entry carries the same tag as the toolbar's close item.
    ''' </summary>
    Private Sub Menu_ItemClicked(ByVal sender As Object, ByVal item As DropMenu.DropMenuItem) Handles _Menu.ItemClicked
        If TypeOf item.Tag Is String AndAlso item.Tag.ToString = "~BaseClose~" Then
            CloseClicked()
        End If
    End Sub

    Private Sub Menu_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Menu.Shown
        ' Menus not bound to the form leave activation and ownership alone.
        If Not Menu.BindToForm Then Exit Sub
        Me.Activate()
    End Sub

    Private Sub Menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Menu.Closed
        If Not Menu.BindToForm Then Exit Sub
        ' The menu's owner is released, and the main toolbar's non-public _Form member, read by
        ' reflection as field or property, gets this frame as owner again.
        Menu.Owner = Nothing
        If MainToolbar IsNot Nothing Then
            CType(MainToolbar.GetType.InvokeMember("_Form", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or
                                      Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.GetField, Nothing, MainToolbar, Nothing), Form).Owner = Me
        End If
        ' A double click in the menu hides the whole frame with animation; otherwise the main
        ' toolbar is shown again.
        If Menu.DoubleClicked Then
            Hide(eAnimation.Animate)
        Else
            ShowMainToolbarAfterMenuClosed()
        End If
    End Sub
#End Region

End Class
#End Region

#Region "RECT Structure"
Partial Public MustInherit Class frmBase
    ''' <summary>
    ''' Stores edges rather than size, while the constructor takes width and height. Example: New
    ''' RECT(10, 20, 100, 50) gives Right 110 and Bottom 70.
    ''' </summary>
    Private Structure RECT
        Public Left As Integer, Top As Integer, Right As Integer, Bottom As Integer

        Public Sub New(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.Left = Left
            Me.Top = Top
            Me.Right = Left + Width
            Me.Bottom = Top + Height
        End Sub
    End Structure
End Class
#End Region

End Namespace
