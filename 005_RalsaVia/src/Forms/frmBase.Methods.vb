' Base form for a custom-drawn window that hosts child forms, toolbars and a drop menu, and
' positions them as one unit. SetBounds moves the frame, its children, every registered toolbar
' and the menu together. GetExpandedBitmap renders the whole frame into a bitmap, and iPaint
' pushes that bitmap to the window with an alpha. UpdateChildWindows rebuilds the child-switcher
' toolbar from Children and settles _TopChild, which ShowChildren and the frame painting then rely
' on. CreateToolBars fills Toolbars, which SetBounds and GetTextRect walk for layout.
Imports RalsaVia.Classes.Shared

Namespace Forms
Partial Public MustInherit Class frmBase
    Inherits System.Windows.Forms.Form

#Region "Declarations"
    '#############################################################
    '############ Toolbar Declarations and Properties ############
    '#############################################################
#Region "Toolbar Declarations and Properties"

#End Region 'Toolbar Declarations and Properties

    '#############################################################
    '############### iPaint and Windoze Methods ##################
    '#############################################################
#Region "iPaint and Windoze Methods"
    ''' <summary>
    ''' Clamps the size to MinimumSize and then queues moves for all attached windows. With a
    ''' MinimumSize of 200x100, a 150x300 rect becomes 200x300. When Render is True, the windows are
    ''' positioned and the frame is repainted before the queued pass below runs a second time.
    ''' </summary>
    Public Overloads Sub SetBounds(ByVal Rect As Rectangle, Optional ByVal Render As Boolean = False)
        ' Re-enters this method on the UI thread with the same arguments, since window handles
        ' must be moved from their owning thread.
        If InvokeRequired Then Invoke(New dSetBounds(AddressOf SetBounds), New Object() {Rect, Render}) : Exit Sub

        If Rect.Width < MinimumSize.Width Then Rect.Width = MinimumSize.Width
        If Rect.Height < MinimumSize.Height Then Rect.Height = MinimumSize.Height
        If Render Then
            ' Resolves to the four-integer overload, which calls back into this method with Render
            ' False, so the layout is applied before the frame bitmap is drawn.
            SetBounds(Rect.X, Rect.Y, Rect.Width, Rect.Height)
            iPaint(GetExpandedBitmap())
        End If
        ' The capacity hint counts each child and toolbar, plus the frame itself and the menu.
        Dim h As Integer = BeginDeferWindowPos(Toolbars.Count + Children.Count + 2)
        h = DeferWindowPos(h, Handle.ToInt32, 0, Rect.X, Rect.Y, Rect.Width, Rect.Height, SWP_NOOWNERZORDER Or SWP_NOACTIVATE Or SWP_NOZORDER)
        For Each c As frmChildBase In Children
            ' Children fill the frame inset by Padding. A rect at (100,50) sized 400x300 with
            ' Padding 7 on all sides gives a child at (107,57) sized 386x286.
            h = DeferWindowPos(h, c.Handle.ToInt32, 0, Rect.X + Padding.Left, Rect.Y + Padding.Top, Rect.Width - Padding.Left - Padding.Right, Rect.Height - Padding.Top - Padding.Bottom, SWP_NOOWNERZORDER Or SWP_NOACTIVATE Or SWP_NOZORDER)
        Next
        Dim r As Rectangle
        For Each tb As Toolbar In Toolbars
            ' Each toolbar's rectangle is worked out from the new frame rect, not from the current
            ' Bounds.
            r = Toolbars.GetBounds(tb, Rect)
            h = DeferWindowPos(h, tb.Handle, 0, r.X, r.Y, r.Width, r.Height, SWP_NOOWNERZORDER Or SWP_NOACTIVATE Or SWP_NOZORDER)
        Next
        ' The menu keeps its own size and is pinned to the frame's top-left corner.
        h = DeferWindowPos(h, Menu.Handle.ToInt32, 0, Rect.X, Rect.Y, Menu.Bounds.Width, Menu.Bounds.Height, SWP_NOOWNERZORDER Or SWP_NOACTIVATE Or SWP_NOZORDER)
        ' All queued moves are applied in one step, so the frame, children, toolbars and menu do
        ' not drift apart while dragging. Where nothing takes the queued moves (the win32
        ' stand-in), each window is moved on its own to the same place.
        If EndDeferWindowPos(h) = 0 Then
            MyBase.SetBounds(Rect.X, Rect.Y, Rect.Width, Rect.Height)
            For Each c As frmChildBase In Children
                c.SetBounds(Rect.X + Padding.Left, Rect.Y + Padding.Top, Rect.Width - Padding.Left - Padding.Right, Rect.Height - Padding.Top - Padding.Bottom)
            Next
            For Each tb As Toolbar In Toolbars
                tb.Base.Bounds = Toolbars.GetBounds(tb, Rect)
            Next
            Menu.SetBounds(Rect.X, Rect.Y, Menu.Bounds.Width, Menu.Bounds.Height)
        End If
    End Sub

    Protected Overridable Function GetBounds() As Rectangle
        Return Bounds
    End Function

    ''' <summary>
    ''' A plain positional overload; it never repaints.
    ''' </summary>
    Public Overloads Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        SetBounds(New Rectangle(x, y, width, height))
    End Sub

    Protected Overridable Sub DoUpdateBounds()
    End Sub

    Protected Overridable Sub OnIdle()
    End Sub

    Protected Overridable Function ShowClientInLastPosition() As Boolean
        Return False
    End Function

    Protected Overridable Sub OnAfterResize()
    End Sub

    Protected Overridable Sub OnAfterMove()
    End Sub

    ''' <summary>
    ''' Rounded rectangle with 5-pixel corner radii, starting 30 pixels down. For a 300x200 form it
    ''' spans x 0 to 289 and y 30 to 189, leaving an 11-pixel right and bottom margin where the edge
    ''' images are painted.
    ''' </summary>
    Protected Function GetOutlineGP() As Drawing2D.GraphicsPath
        Dim myGP As New Drawing2D.GraphicsPath
        myGP.AddArc(New Rectangle(0, 30, 10, 10), 180, 90)
        myGP.AddArc(New Rectangle(Width - 21, 30, 10, 10), 270, 90)
        myGP.AddArc(New Rectangle(Width - 21, Height - 21, 10, 10), 0, 90)
        myGP.AddArc(New Rectangle(0, Height - 21, 10, 10), 90, 90)
        myGP.CloseFigure()
        Return myGP
    End Function

    ''' <summary>
    ''' Builds a form-sized bitmap in layers: edge images first, then the gradient-filled outline,
    ''' then the title, then the child area. The caller receives a new bitmap on each call.
    ''' </summary>
    Protected Overridable Function GetExpandedBitmap(Optional ByVal MouseState As eMouseState = eMouseState.None, Optional ByVal Child As Image = Nothing) As Bitmap
        Dim Bmp As New Bitmap(Width, Height)
        Dim G As Graphics = Graphics.FromImage(Bmp)
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' SourceCopy writes the edge images' pixels, alpha included, straight into the bitmap
        ' instead of blending them.
        G.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        G.DrawImageUnscaled(My.Resources.ds_tr, New Point(Width - 16, 33))
        Dim TB As New TextureBrush(My.Resources.ds_r)
        ' Shifting the brush origin makes the tiled texture start at the strip's left edge rather
        ' than at x=0.
        TB.TranslateTransform(Width - 14, 0)
        ' The right strip starts just below the corner image (at its height plus 33) and stops 19
        ' pixels above the bottom, where the bottom-right corner image sits.
        G.FillRectangle(TB, New Rectangle(Width - 14, My.Resources.ds_tr.Height + 33, 14, Height - (My.Resources.ds_tr.Height + 33 + 19)))
        TB.Dispose()

        Dim Image As Bitmap = My.Resources.ds_r
        ' RotateFlip alters this bitmap in place, turning the vertical strip texture into a
        ' horizontal one for the bottom edge.
        Image.RotateFlip(RotateFlipType.Rotate90FlipNone)
        TB = New TextureBrush(Image)
        TB.TranslateTransform(0, Height - 14)
        ' The bottom strip runs from x=20 to 19 pixels short of the right edge, between the two
        ' bottom corner images.
        G.FillRectangle(TB, New Rectangle(20, Height - 14, Width - 39, 14))
        TB.Dispose()
        Image.Dispose()

        Image = My.Resources.ds_tr
        ' The top-right corner image is rotated and mirrored so it can serve as the bottom-left
        ' corner.
        Image.RotateFlip(RotateFlipType.Rotate90FlipX)
        G.DrawImageUnscaled(Image, New Point(3, Height - 16))
        Image.Dispose()
        G.DrawImageUnscaled(My.Resources.ds_br, New Point(Width - 19, Height - 19))

        ' Switching back to SourceOver lets the body and text blend over the edge images.
        G.CompositingMode = Drawing2D.CompositingMode.SourceOver
        Dim OutlineGP As Drawing2D.GraphicsPath = GetOutlineGP()
        Dim LGB As New Drawing2D.LinearGradientBrush(New Rectangle(0, 30, Width, Height), BackColour1, BackColour2, Drawing2D.LinearGradientMode.ForwardDiagonal)
        G.FillPath(LGB, OutlineGP)
        ' Compares packed ARGB integers, so with full alpha red weighs most. FromArgb(200,0,0)
        ' gets the outline pen, while FromArgb(100,255,255) does not.
        If BackColour1.ToArgb > Color.FromArgb(150, 150, 150).ToArgb Then G.DrawPath(New Pen(PathColour), OutlineGP)

        Dim SF As New StringFormat
        SF.Trimming = StringTrimming.EllipsisCharacter
        SF.LineAlignment = StringAlignment.Center
        SF.Alignment = StringAlignment.Near
        ' GetTextRect may change SF's vertical alignment before the text is drawn, and an empty
        ' Text skips the title entirely.
        If Not Text = "" Then
            G.DrawString(Text, New Font("Arial", 10, FontStyle.Bold), New SolidBrush(TitleColour), GetTextRect(SF), SF)
        End If

        G.SmoothingMode = Drawing2D.SmoothingMode.None
        ' The child snapshot is drawn at x=7, at the top child's offset inside the form. Without a
        ' snapshot, that area is filled with BackColour1, and with no top child nothing is drawn.
        If Child IsNot Nothing Then
            Dim ChildImage As Image = Child
            If ChildImage IsNot Nothing Then G.DrawImageUnscaled(ChildImage, 7, _TopChild.Bounds.Top - Bounds.Top)
        ElseIf _TopChild IsNot Nothing Then
            G.FillRectangle(New SolidBrush(BackColour1), New Rectangle(7, _TopChild.Bounds.Top - Bounds.Top, _TopChild.Bounds.Width, _TopChild.Bounds.Height))
        End If
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
        G.Dispose()
        Return Bmp
    End Function

    ''' <summary>
    ''' The requested alpha is capped at the form's own Alpha before marshalling. A request of 255
    ''' on a form whose Alpha is 180 paints at 180.
    ''' </summary>
    Protected Overloads Sub iPaint(ByVal Image As Image, Optional ByVal Alpha As Integer = 255)
        If Me.Alpha < Alpha Then Alpha = Me.Alpha
        If InvokeRequired Then
            Invoke(New diPaint(AddressOf iPaint), New Object() {Image, Alpha})
            Exit Sub
        End If
        ' The shared routine receives the image, the window handle and the current Location.
        RalsaVia.Classes.Shared.iPaint(Image, Handle.ToInt32, Location, Alpha)
    End Sub
#End Region 'iPaint and Windoze Methods

    '#############################################################
    '######################### Children ##########################
    '#############################################################
#Region "Children"
    ''' <summary>
    ''' Close and Dispose are guarded separately, so a failing child neither skips its own Dispose
    ''' nor stops the loop.
    ''' </summary>
    Protected Overridable Sub DestroyChildren()
        For Each f As frmChildBase In Children
            Try : f.Close() : Catch : End Try
            Try : f.Dispose() : Catch : End Try
        Next
    End Sub

    Protected Overridable Sub ShowChildren()
        UpdateChildWindows()
        ' The top child is shown only when it is not yet owned by this form or is hidden. Setting
        ' Owner first keeps it tied to the frame.
        If _TopChild IsNot Nothing Then If Not _TopChild.Owner Is Me OrElse Not _TopChild.Visible Then _TopChild.Owner = Me : _TopChild.Show()
    End Sub

    Protected Overridable Sub HideChildren()
        For Each f As frmChildBase In Children
            f.Hide()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the switcher from scratch on every call and does nothing while the form is
    ''' disabled. Any exception ends the rebuild silently and can leave the bar partly filled.
    ''' </summary>
    Public Sub UpdateChildWindows()
        Try
            If Not Enabled Then Exit Sub
            If ChildWindowToolbar IsNot Nothing Then ChildWindowToolbar.Items.Clear()
            ' The switcher lists the children that may be shown (ShowMe). n ends at that count + 1,
            ' and under two entries the list is cleared. For example, 3 children with 1 to show
            ' gives n=2 and an empty bar.
            If Children.Count > 1 Then
                Dim n = 1
                For I = 0 To Children.Count - 1
                    Dim C As frmChildBase = Children.Item(I)
                    If C.ShowMe Then
                        Dim TI As New Toolbar.ToolbarItem(Nothing)
                        ' The item carries its child in Tag, so a click on the item can be mapped
                        ' back to a form.
                        TI.Tag = C
                        TI.Text = C.Text
                        _ChildWindowToolbar.Items.Add(TI)
                        ' The first listed child becomes top when none is set yet.
                        If _TopChild Is Nothing Then _TopChild = C
                        ' The top child's entry uses its IconCHK images, or a lightened blank if
                        ' it has none. Every other entry uses Icon and IconMO, or a darkened
                        ' blank.
                        If _TopChild Is C Then
                            If C.IconCHK Is Nothing Then
                                TI.BackGroundImage = Lighten(My.Resources.ttblanks)
                                TI.BackGroundImageMO = Lighten(TI.BackGroundImage)
                            Else
                                TI.BackGroundImage = C.IconCHK
                                TI.BackGroundImageMO = C.IconCHKMO
                            End If
                        Else
                            If C.Icon Is Nothing Then
                                TI.BackGroundImage = Darken(My.Resources.ttblanks)
                                TI.BackGroundImageMO = My.Resources.ttblanks
                            Else
                                TI.BackGroundImage = C.Icon
                                TI.BackGroundImageMO = C.IconMO
                            End If
                        End If
                        n += 1
                    End If
                Next
                If n - 1 < 2 Then
                    ChildWindowToolbar.Items.Clear()
                End If
            ElseIf Children.Count = 1 Then
                ' A single child becomes top with no switcher entry. With no children at all,
                ' _TopChild keeps whatever it held before.
                _TopChild = Children.Item(0)
            End If
            If ChildWindowToolbar IsNot Nothing Then ChildWindowToolbar.Update()
            ' Fires after every rebuild, even when the top child has not changed.
            TopChildChanged()
        Catch
        End Try
    End Sub

    Protected Overridable Sub TopChildChanged()
    End Sub

    Protected Overridable Sub ChildWindowHover(ByVal Child As frmChildBase)
    End Sub

    Protected Overridable Sub OnAfterExpand()
    End Sub

    Protected Overridable Sub OnBeforeExpand()
    End Sub
#End Region 'Children

    '#############################################################
    '########################## Menu #############################
    '#############################################################
#Region "Menu"
    ''' <summary>
    ''' Creates the radial main toolbar and the vertical child-window toolbar, wires their events
    ''' and adds a Close item. The child toolbar is added to Toolbars first and the main toolbar
    ''' last.
    ''' </summary>
    Protected Overridable Sub CreateToolBars()
        _MainToolbar = New Toolbar
        AddHandler _MainToolbar.ItemClicked, AddressOf MainToolbarItemClicked
        AddHandler _MainToolbar.Items.BeforeItemAdded, AddressOf MainToolbarBeforeItemAdded
        AddHandler _MainToolbar.Items.AfterItemAdded, AddressOf MainToolbarAfterItemAdded
        AddHandler _MainToolbar.Items.BeforeItemRemoved, AddressOf MainToolbarBeforeItemRemoved
        AddHandler _MainToolbar.Items.AfterItemRemoved, AddressOf MainToolbarAfterItemRemoved
        _MainToolbar.Orientation = Toolbar.eOrientation.Radial
        _MainToolbar.Owner = Me
        _MainToolbar.BackGroundImage = My.Resources.ttblanks
        _MainToolbar.ToolbarPosition = New Point(0, 0)
        AddHandler _MainToolbar.ShowTooltip, AddressOf ToolbarShowTooltip
        AddHandler _MainToolbar.HideTooltip, AddressOf ToolbarHideTooltip

        _ChildWindowToolbar = New Toolbar
        AddHandler _ChildWindowToolbar.ItemClicked, AddressOf ChildWindowsToolbarItemClicked
        AddHandler _ChildWindowToolbar.ItemHover, AddressOf ChildWindowToolbarItemHover
        _ChildWindowToolbar.Orientation = Toolbar.eOrientation.Vertical
        _ChildWindowToolbar.Owner = Me
        _ChildWindowToolbar.ItemSize = New Size(34, 34)
        _ChildWindowToolbar.BackGroundImage = My.Resources.ttblanks
        _ChildWindowToolbar.ToolbarPosition = New Point(1, 0)
        AddHandler _ChildWindowToolbar.ShowTooltip, AddressOf ToolbarShowTooltip
        AddHandler _ChildWindowToolbar.HideTooltip, AddressOf ToolbarHideTooltip
        Toolbars.Add(_ChildWindowToolbar)

        _CloseItem = New Toolbar.ToolbarItem(My.Resources.x)
        _CloseItem.Text = "Close"
        ' Uses the same tag as the Close entry that PopulateMenu adds to the drop menu.
        _CloseItem.Tag = "~BaseClose~"
        _CloseItem.BackGroundImage = Lighten(My.Resources.ttblanksr)
        _CloseItem.BackGroundImageMO = My.Resources.ttblanksr
        _MainToolbar.Items.Add(_CloseItem)

        Toolbars.Add(_MainToolbar)
    End Sub

    Protected Sub ShowToolBars()
        For Each tb As Toolbar In Toolbars
            tb.Show(False)
            tb.Update()
        Next
    End Sub

    Private Sub HideToolBars()
        For Each tb As Toolbar In Toolbars
            tb.Hide(False)
        Next
    End Sub

    ''' <summary>
    ''' Returns a copy with a 50-alpha white ellipse over the middle three fifths. For a 34x34
    ''' image, the ellipse is placed at (3,3) and sized 20x20, because the fractional results are
    ''' rounded to integers.
    ''' </summary>
    Public Shared Function Lighten(ByVal Image As Image) As Image
        Dim B As New Bitmap(Image)
        Dim G As Graphics = Graphics.FromImage(B)
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        G.FillEllipse(New SolidBrush(Color.FromArgb(50, 255, 255, 255)), New Rectangle(Image.Width / 10, Image.Height / 10, Image.Width * 3 / 5, Image.Height * 3 / 5))
        G.Dispose()
        Return B
    End Function

    ''' <summary>
    ''' Same as Lighten, but the ellipse is a 50-alpha black.
    ''' </summary>
    Public Shared Function Darken(ByVal Image As Image) As Image
        Dim B As New Bitmap(Image)
        Dim G As Graphics = Graphics.FromImage(B)
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        G.FillEllipse(New SolidBrush(Color.FromArgb(50, 0, 0, 0)), New Rectangle(Image.Width / 10, Image.Height / 10, Image.Width * 3 / 5, Image.Height * 3 / 5))
        G.Dispose()
        Return B
    End Function

    ''' <summary>
    ''' Composes a 32x32 icon: the blank is scaled to 30x30 at (2,2), with the x image centred and
    ''' then shifted one pixel up and left. A 16x16 x image lands at (7,7).
    ''' </summary>
    Protected Overridable Sub PopulateMenu()
        Dim MMI As New DropMenu.DropMenuItem
        MMI.Text = "Close"
        Dim Image As New Bitmap(32, 32)
        Dim G As Graphics = Graphics.FromImage(Image)
        G.DrawImage(New Bitmap(My.Resources.ttblanksr, 30, 30), New Rectangle(2, 2, 30, 30))
        G.DrawImage(My.Resources.x, New Rectangle(CInt(Image.Width / 2) - CInt(My.Resources.x.Width / 2) - 1, CInt(Image.Height / 2) - CInt(My.Resources.x.Height / 2) - 1, My.Resources.x.Width, My.Resources.x.Height))
        G.Dispose()
        MMI.Image = Image
        MMI.Tag = "~BaseClose~"
        Menu.Items.Add(MMI)
    End Sub

    Public Overridable Sub UpdateMenu()
    End Sub

    ''' <summary>
    ''' Reshows the main toolbar only when the form is visible and the toolbar exists.
    ''' </summary>
    Protected Overridable Sub ShowMainToolbarAfterMenuClosed()
        If Visible Then
            If MainToolbar IsNot Nothing Then
                MainToolbar.Show(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes this window's appbar registration. cbSize must hold the marshalled structure size
    ''' for the shell call. DoEvents then processes the messages it triggers.
    ''' </summary>
    Public Sub UnRegisterDocking()
        Dim abd As New APPBARDATA
        abd.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(abd)
        abd.hwnd = Handle.ToInt32
        SHAppBarMessage(ABM_REMOVE, abd)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' By default the title is cleared, so GetExpandedBitmap draws no text.
    ''' </summary>
    Protected Overridable Sub SetText()
        Text = ""
    End Sub

    ''' <summary>
    ''' The default title box is (10,35,Width-10,30). The first horizontal toolbar found at position
    ''' (0,0) moves it to (60,50,Width-75,15) and bottom-aligns the text in the caller's
    ''' StringFormat.
    ''' </summary>
    Protected Overridable Function GetTextRect(ByRef sf As StringFormat) As Rectangle
        GetTextRect = New Rectangle(10, 35, Width - 10, 30)
        For Each tb As Toolbar In Toolbars
            If tb.Orientation = Toolbar.eOrientation.Horizontal Then
                If tb.ToolbarPosition = New Point(0, 0) Then
                    GetTextRect = New Rectangle(60, 50, Width - 75, 15)
                    sf.LineAlignment = StringAlignment.Far
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Routes the drop menu's mouse-move and deactivate events into the form's own mouse handlers.
    ''' </summary>
    Private Sub PostConstructedTasks()
        AddHandler Menu.Base.MouseMove, AddressOf frmBase_MouseMove
        AddHandler Menu.Base.Deactivate, AddressOf frmBase_MouseLeave
    End Sub

    ''' <summary>
    ''' By default Close hides the form with an animation instead of closing it.
    ''' </summary>
    Protected Overridable Sub CloseClicked()
        Hide(eAnimation.Animate)
    End Sub

#End Region 'Menu

#End Region 'Declarations

    ''' <summary>
    ''' Closing the form also closes and disposes every child through DestroyChildren.
    ''' </summary>
    Private Sub frmBase_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        DestroyChildren()
    End Sub


    Private Sub frmBase_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
    End Sub
End Class
End Namespace
