' Paints WinForms menus, drop-downs and toolbars with pale blue highlights, soft separators and
' hand-drawn arrows, by overriding the ToolStripRenderer hooks that WinForms calls as it paints
' each item. Most overrides build a rounded rectangle GraphicsPath from four corner arcs sized to
' the item, fill it with a vertical gradient whose ColorBlend keeps the upper part lighter, then
' outline it. The look is chosen from the item's Selected, Pressed, Checked and Enabled states and
' from the kind of strip it sits on, with MenuStrip top-level items handled apart from drop-down
' entries. The private _FromText flag is read by several overrides: it drops highlight outlines
' and whitens the item area right of an 18-pixel column.
Imports System.Drawing.Drawing2D

Namespace Renderers
Public Class MenuRenderer
    Inherits ToolStripRenderer
    ''' <summary>
    ''' When True, highlights are filled but not outlined, and the fallback paths paint everything
    ''' right of x = 18 white.
    ''' </summary>
    Private _FromText As Boolean = False
    Private _PaintWhite As Boolean = False
    Private _PaintTopBorder As Boolean = True
    Private _PaintLeftBorder As Boolean = False
    Private _PaintRightBorder As Boolean = False
    Private _PaintBottomBorder As Boolean = True
    Private _BottomBorderColour As Color = color.fromargb(235,235,235) 

    ''' <summary>
    ''' Each public property is a plain wrapper over its private field, with no validation; the
    ''' getters return by assigning to the property name.
    ''' </summary>
    Public Property PaintWhite As Boolean
        Get
            PaintWhite = _PaintWhite
        End Get
        Set(value As Boolean)
            _PaintWhite = value
        End Set
    End Property
    Public Property PaintTopBorder As Boolean
        Get
            PaintTopBorder = _PaintTopBorder
        End Get
        Set(value As Boolean)
            _PaintTopBorder = value
        End Set
    End Property
    Public Property PaintLeftBorder As Boolean
        Get
            PaintLeftBorder = _PaintLeftBorder
        End Get
        Set(value As Boolean)
            _PaintLeftBorder = value
        End Set
    End Property
    Public Property PaintRightBorder As Boolean
        Get
            PaintRightBorder = _PaintRightBorder
        End Get
        Set(value As Boolean)
            _PaintRightBorder = value
        End Set
    End Property
    Public Property PaintBottomBorder As Boolean
        Get
            PaintBottomBorder = _PaintBottomBorder
        End Get
        Set(value As Boolean)
            _PaintBottomBorder = value
        End Set
    End Property
    Public Property BottomBorderColour As Color
        Get
            BottomBorderColour = _BottomBorderColour
        End Get
        Set(value As Color)
            _BottomBorderColour = value
        End Set
    End Property

    ''' <summary>
    ''' Because OnRenderImageMargin is not overridden, the base renderer raises RenderImageMargin,
    ''' and this handler paints the margin through that event.
    ''' </summary>
    Private Sub MenuRenderer_RenderImageMargin(sender As Object, e As ToolStripRenderEventArgs) Handles MyBase.RenderImageMargin
        ' The gradient runs left to right across the margin's own bounds, from pure white to a
        ' very light grey.
        Dim marginBrush As New LinearGradientBrush(e.AffectedBounds, Color.FromArgb(255, 255, 255), Color.FromArgb(245, 245, 245), LinearGradientMode.Horizontal)
        ' The fill starts at (1,1) and is two pixels shorter than the strip, so a 100-pixel-high
        ' strip gets rows 1 to 98 and keeps a one-pixel edge at top and bottom.
        e.Graphics.FillRectangle(marginBrush, New Rectangle(1, 1, e.AffectedBounds.Width, e.ToolStrip.ClientRectangle.Height - 2))
    End Sub

    ''' <summary>
    ''' Branches are tested in order and only the first match paints: drop-down hover, menu-bar
    ''' hover, menu-bar pressed, checked item with an image, then the base renderer.
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Hovered entry on any strip other than a MenuStrip, such as a drop-down list.
        If e.Item.Selected AndAlso Not TypeOf (e.ToolStrip) Is MenuStrip Then
            Dim r As New GraphicsPath
            ' Each corner is a 4x4 arc (radius 2); for a 100x22 item the arcs span x 1-5 and 94-98
            ' and y 0-4 and 17-21, so the shape sits one pixel in from each side.
            r.AddArc(New Rectangle(1, 0, 4, 4), 180, 90)
            r.AddArc(New Rectangle(e.Item.Width - 6, 0, 4, 4), 270, 90)
            r.AddArc(New Rectangle(e.Item.Width - 6, e.Item.Height - 5, 4, 4), 0, 90)
            r.AddArc(New Rectangle(1, e.Item.Height - 5, 4, 4), 90, 90)
            r.CloseFigure()
            Dim selectionBrush As LinearGradientBrush
            ' Start and end colours are equal; the ColorBlend set below replaces them and decides
            ' the actual shading.
            selectionBrush = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        LinearGradientMode.Vertical)
            ' Top 35% stays near-white, then within 5% of the height the colour drops to a light
            ' blue and eases slightly lighter toward the bottom, giving a two-tone band.
            Dim sbcb As New ColorBlend()
            sbcb.Colors = New Color() {Color.FromArgb(249, 252, 255), _
                                       Color.FromArgb(249, 252, 255), _
                                       Color.FromArgb(235, 245, 255), _
                                       Color.FromArgb(240, 250, 255)}
            sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
            selectionBrush.InterPolationColors = sbcb
            If e.Item.Enabled Then
                ' With _FromText the shape is only filled; otherwise a light blue outline is
                ' added.
                If _FromText Then
                    e.Graphics.FillPath(selectionBrush, r)
                Else
                    e.Graphics.FillPath(selectionBrush, r)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(225, 235, 255)), r)
                End If
            Else
                ' Disabled entries get only a faint outline, no fill.
                e.Graphics.DrawPath(New Pen(Color.FromArgb(208, 232, 242)), r)
            End If
        ElseIf TypeOf (e.ToolStrip) Is MenuStrip AndAlso e.Item.Selected AndAlso Not e.Item.Pressed Then
            Dim r As New GraphicsPath
            r.AddArc(New Rectangle(0, 0, 4, 4), 180, 90)
            r.AddArc(New Rectangle(e.Item.Width - 5, 0, 4, 4), 270, 90)
            r.AddArc(New Rectangle(e.Item.Width - 5, e.Item.Height - 5, 4, 4), 0, 90)
            r.AddArc(New Rectangle(0, e.Item.Height - 5, 4, 4), 90, 90)
            r.CloseFigure()

            Dim selectionBrush As LinearGradientBrush
            selectionBrush = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        LinearGradientMode.Vertical)
            Dim sbcb As New ColorBlend()
            sbcb.Colors = New Color() {Color.FromArgb(249, 252, 255), _
                                       Color.FromArgb(249, 252, 255), _
                                       Color.FromArgb(235, 245, 255), _
                                       Color.FromArgb(240, 250, 255)}
            sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
            selectionBrush.InterPolationColors = sbcb

            e.Graphics.FillPath(selectionBrush, r)
            e.Graphics.DrawPath(New Pen(Color.FromArgb(225, 235, 255)), r)
        ElseIf TypeOf (e.ToolStrip) Is MenuStrip AndAlso e.Item.Pressed Then
            Dim r As New GraphicsPath
            ' A 12x12 arc rounds the top-left corner, a 1x1 arc makes the top-right nearly square,
            ' and the bottom edge runs at y = Height back to x = 0 before the figure closes.
            r.AddArc(New Rectangle(0, 0, 12, 12), 180, 90)
            r.AddArc(New Rectangle(e.Item.Width - 2, 0, 1, 1), 270, 90)
            r.AddLine(New Point(e.Item.Width - 1, e.Item.Height), New Point(0, e.Item.Height))
            r.CloseFigure()
            e.Graphics.DrawPath(Pens.Gray, r)
        ElseIf TypeOf (e.Item) Is ToolStripMenuItem AndAlso DirectCast(e.Item, ToolStripMenuItem).Checked AndAlso e.Item.Image IsNot Nothing Then
            Dim r As New GraphicsPath
            r.AddArc(New Rectangle(0, 0, 4, 4), 180, 90)
            r.AddArc(New Rectangle(e.Item.Width - 5, 0, 4, 4), 270, 90)
            r.AddArc(New Rectangle(e.Item.Width - 5, e.Item.Height - 5, 4, 4), 0, 90)
            r.AddArc(New Rectangle(0, e.Item.Height - 5, 4, 4), 90, 90)
            r.CloseFigure()

            Dim selectionBrush As LinearGradientBrush
            ' Both colours match, so the fill is flat; the square brush rectangle only sets brush
            ' geometry, not the painted area.
            selectionBrush = New LinearGradientBrush(New Rectangle(1, -1, e.Item.Height + 2, e.Item.Height + 2), _
                                                        Color.FromArgb(192, 221, 252), _
                                                        Color.FromArgb(192, 221, 252), _
                                                        LinearGradientMode.Vertical)
            If e.Item.Enabled Then
                e.Graphics.FillPath(selectionBrush, r)
            End If
            ' The outline is drawn even when the item is disabled, so a disabled checked item
            ' still shows its frame.
            e.Graphics.DrawPath(New Pen(Color.FromArgb(173, 216, 225)), r)
        Else
            ' All other cases use the base renderer's background.
            MyBase.OnRenderMenuItemBackground(e)
            If _FromText Then
                ' For a 100x22 item this whitens (18,1) to (98,20), leaving the left 18-pixel
                ' column as painted by the base renderer.
                e.Graphics.FillRectangle(brushes.White, New Rectangle(18, 1, e.Item.Width - 19, e.Item.Height - 2))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also serves drop-down buttons through OnRenderDropDownButtonBackground, so the checks on
    ''' ToolStripButton only affect real buttons.
    ''' </summary>
    Protected Overrides Sub OnRenderButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' True only for a ToolStripButton whose Checked is set; other item types count as
        ' unchecked.
        Dim b As Boolean = TypeOf e.Item Is ToolStripButton AndAlso DirectCast(e.Item, ToolStripButton).Checked
        ' Any highlight state on a non-MenuStrip strip draws a rounded background; otherwise the
        ' outer Else handles checked items at rest.
        If (e.Item.Selected OrElse b OrElse e.Item.Pressed) AndAlso Not TypeOf (e.ToolStrip) Is MenuStrip Then
            Dim r As New GraphicsPath
            ' Corners here are 8x8 arcs (radius 4); a 60x22 button spans x 0-59 and y 0-21.
            r.AddArc(New Rectangle(0, 0, 8, 8), 180, 90)
            r.AddArc(New Rectangle(e.Item.Width - 9, 0, 8, 8), 270, 90)
            r.AddArc(New Rectangle(e.Item.Width - 9, e.Item.Height - 9, 8, 8), 0, 90)
            r.AddArc(New Rectangle(0, e.Item.Height - 9, 8, 8), 90, 90)
            r.CloseFigure()
            Dim selectionBrush As Brush = Nothing
            ' Checked or pressed buttons get a pressed look: gradient fill, an inner shadow and a
            ' double outline.
            If b OrElse e.Item.Pressed Then
                ' Brush geometry comes from ContentRectangle, so the blend stages follow the
                ' content area rather than the full item.
                selectionBrush = New LinearGradientBrush(e.Item.ContentRectangle, _
                                                         Color.FromArgb(249, 252, 255), _
                                                         Color.FromArgb(240, 250, 255), _
                                                         LinearGradientMode.Vertical)
                Dim sbcb As New ColorBlend()
                sbcb.Colors = New Color() {Color.FromArgb(255, 230, 245, 255), _
                                           Color.FromArgb(255, 235, 248, 255), _
                                           Color.FromArgb(255, 248, 253, 255), _
                                           Color.FromArgb(255, 230, 245, 255)}
                sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
                CType(selectionBrush, LinearGradientBrush).InterpolationColors = sbcb

                e.Graphics.FillPath(selectionBrush, r)

                '"Glancing of Selection brush"
                'create a graphics path for the glance
                r.Transform( _
                    New Matrix(e.Item.ContentRectangle, New PointF() _
                                       {New PointF(-1, 0), _
                                        New PointF(e.Item.Width, 0), _
                                        New PointF(-1, e.Item.Height)}))

                ' The path has just been stretched by a matrix that maps ContentRectangle's
                ' corners onto (-1,0), (Width,0) and (-1,Height), so the shadow covers the whole
                ' item plus one pixel on the left.
                Dim glanceBrush As New PathGradientBrush(r)
                sbcb = New ColorBlend()
                ' PathGradientBrush positions run from the boundary (0) to the centre (1): a dark
                ' translucent tint at the edge, fading to alpha 20 by 5% and fully transparent
                ' from 15% inward.
                sbcb.Colors = New Color() {Color.FromArgb(100, 0, 25, 50), _
                                           Color.FromArgb(20, 0, 25, 50), _
                                           Color.FromArgb(0, 0, 0, 0), _
                                           Color.FromArgb(0, 0, 0, 0)}
                sbcb.Positions = New Single() {0.0F, 0.05F, 0.15F, 1.0F}
                glanceBrush.InterpolationColors = sbcb
                ' For a 60x22 button the focus x scale is 1 - 22/60 ≈ 0.63 with y at 0, stretching
                ' the clear centre sideways so the shading stays near the edges.
                glanceBrush.FocusScales = New PointF(1 - (e.Item.Height / e.Item.Width), 0)
                e.Graphics.FillPath(glanceBrush, r)
                '"Glance finished"

                r = New GraphicsPath
                ' A new path inset by one pixel at the top and left is used only for the outlines
                ' below.
                r.AddArc(New Rectangle(1, 1, 8, 8), 180, 90)
                r.AddArc(New Rectangle(e.Item.Width - 9, 1, 8, 8), 270, 90)
                r.AddArc(New Rectangle(e.Item.Width - 9, e.Item.Height - 9, 8, 8), 0, 90)
                r.AddArc(New Rectangle(1, e.Item.Height - 9, 8, 8), 90, 90)
                r.CloseFigure()
                e.Graphics.DrawPath(New Pen(Color.FromArgb(220, 240, 255)), r)
                e.Graphics.DrawPath(New Pen(Color.FromArgb(180, 180, 180)), r)
                selectionBrush.Dispose()
            Else
                ' Hover without check or press uses the same two-tone blend as menu entries.
                selectionBrush = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        Color.FromArgb(235, 245, 255), _
                                                        LinearGradientMode.Vertical)

                Dim sbcb As New ColorBlend()
                sbcb.Colors = New Color() {Color.FromArgb(249, 252, 255), _
                                           Color.FromArgb(249, 252, 255), _
                                           Color.FromArgb(235, 245, 255), _
                                           Color.FromArgb(240, 250, 255)}
                sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
                CType(selectionBrush, LinearGradientBrush).InterpolationColors = sbcb
                ' Enabled buttons are filled and, unless _FromText is set, outlined; disabled ones
                ' are outlined only.
                If e.Item.Enabled Then
                    If _FromText Then
                        e.Graphics.FillPath(selectionBrush, r)
                    Else
                        e.Graphics.FillPath(selectionBrush, r)
                        If b OrElse e.Item.Pressed Then
                            e.Graphics.DrawPath(New Pen(Color.FromArgb(82, 231, 255)), r)
                        Else
                            e.Graphics.DrawPath(New Pen(Color.FromArgb(225, 235, 255)), r)
                        End If
                    End If
                Else
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(208, 232, 242)), r)
                End If
            End If
        Else
            Dim selectionBrush As LinearGradientBrush
            ' A checked menu item with an image at rest gets a blue square behind the image area,
            ' sized from the item height.
            If TypeOf (e.Item) Is ToolStripMenuItem AndAlso DirectCast(e.Item, ToolStripMenuItem).Checked AndAlso e.Item.Image IsNot Nothing Then
                selectionBrush = New LinearGradientBrush(New Rectangle(1, -1, e.Item.Height + 2, e.Item.Height + 2), _
                        Color.FromArgb(202, 231, 255), _
                                                        Color.FromArgb(202, 231, 255), _
                                                        LinearGradientMode.Vertical)
                If e.Item.Enabled Then
                    ' For a 22-pixel item this fills a 24x24 square at (1,-1), and the border
                    ' below is 23x21 at (1,0), so the fill overhangs the border by a pixel.
                    e.Graphics.FillRectangle(selectionBrush, New Rectangle(1, -1, e.Item.Height + 2, e.Item.Height + 2))
                End If
                e.Graphics.DrawRectangle(New Pen(Color.FromArgb(51, 153, 255)), New Rectangle(1, 0, e.Item.Height + 1, e.Item.Height - 1))
            Else
                ' A checked button at rest keeps a flat blue rounded fill; an unchecked one falls
                ' back to the base renderer; other item types get no background here.
                If TypeOf (e.Item) Is ToolStripButton Then
                    If CType(e.Item, ToolStripButton).Checked Then
                        Dim r As New GraphicsPath
                        r.AddArc(New Rectangle(0, 0, 8, 8), 180, 90)
                        r.AddArc(New Rectangle(e.Item.Width - 9, 0, 8, 8), 270, 90)
                        r.AddArc(New Rectangle(e.Item.Width - 9, e.Item.Height - 9, 8, 8), 0, 90)
                        r.AddArc(New Rectangle(0, e.Item.Height - 9, 8, 8), 90, 90)
                        r.CloseFigure()

                        selectionBrush = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                                Color.FromArgb(202, 231, 255), _
                                                                Color.FromArgb(202, 231, 255), _
                                                                LinearGradientMode.Vertical)
                        If e.Item.Enabled Then
                            If _FromText Then
                                e.Graphics.FillPath(selectionBrush, r)
                            Else
                                e.Graphics.FillPath(selectionBrush, r)
                                e.Graphics.DrawPath(New Pen(Color.FromArgb(82, 231, 255)), r)
                            End If
                        Else
                            e.Graphics.DrawPath(New Pen(Color.FromArgb(208, 232, 242)), r)
                        End If
                    Else
                        MyBase.OnRenderButtonBackground(e)
                    End If
                End If
                ' Applied after any of the at-rest branches above, so it overwrites their fill
                ' right of x = 18.
                If _FromText Then
                    e.Graphics.FillRectangle(brushes.White, New Rectangle(18, 1, e.Item.Width - 19, e.Item.Height - 2))
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnRenderDropDownButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' Drop-down buttons share the button look; they are not ToolStripButton instances, so only
        ' Selected and Pressed drive their highlight.
        OnRenderButtonBackground(e)
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        ' Context-menu entries keep their own ForeColor; text on every other strip is forced to
        ' black before the base renderer draws it.
        If TypeOf (e.ToolStrip) Is ContextMenuStrip Then
            e.TextColor = e.Item.ForeColor
        Else
            e.TextColor = Color.Black
        End If
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        ' SetSigmaBellShape(0.5) makes the grey opaque at the middle of the content width and fade
        ' to transparent at both ends.
        Dim selectionbrush As LinearGradientBrush = New LinearGradientBrush(e.Item.ContentRectangle, Color.FromArgb(0, 230, 230, 230), Color.FromArgb(255, 230, 230, 230), LinearGradientMode.Horizontal)
        selectionbrush.SetSigmaBellShape(0.5F)

        ' Menus and drop-downs get a horizontal line at y = 2 starting at x = 28, to the right of
        ' the image margin, and ending 6 pixels before the right edge.
        If TypeOf (e.ToolStrip) Is MenuStrip OrElse TypeOf (e.ToolStrip) Is ContextMenuStrip OrElse TypeOf (e.ToolStrip) Is ToolStripDropDown Then
            e.Graphics.DrawLine(New Pen(selectionbrush), 28, 2, e.Item.Bounds.Width - 6, 2)
        Else
            ' Any other strip, such as a toolbar, gets a vertical line at x = 3 from y = 2 to 4
            ' pixels above the bottom.
            e.Graphics.DrawLine(New Pen(selectionbrush), 3, 2, 3, e.Item.Bounds.Height - 4)
        End If
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        ' Only delegates, so strip backgrounds stay as the base renderer draws them.
        MyBase.OnRenderToolStripBackground(e)
    End Sub

    Protected Overrides Sub OnRenderOverflowButtonBackground(e As ToolStripItemRenderEventArgs)
        ' Overflow button: a grey gradient body, a left divider line and a small downward
        ' triangle, recoloured in blue tones while hovered.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim r As New GraphicsPath
        r.AddRectangle(New Rectangle(0, 0, e.Item.Width - 1, e.Item.Height - 1))
        r.CloseFigure()
        ' The gradient spans one pixel above and below the item, from near-white to light grey.
        Dim b As New LinearGradientBrush(New Rectangle(1, -1, e.Item.Height + 2, e.Item.Height + 2), _
                                        Color.FromArgb(250, 250, 250), _
                                        Color.FromArgb(230, 230, 230), _
                                        LinearGradientMode.Vertical)

        ' Hovering swaps both gradient colours for pale blues while keeping the same geometry.
        If e.Item.Selected Then
            b.LinearColors = New Color() {Color.FromArgb(245, 250, 255), _
                                          Color.FromArgb(235, 245, 255)}
        End If
        e.Graphics.FillPath(b, r)

        Dim x As New GraphicsPath()
        ' The triangle uses fixed coordinates (4,22), (10,22), (7,27), so it shows fully only on
        ' items at least 28 pixels tall.
        x.AddLine(New System.Drawing.Point(4, 22), New Point(10, 22))
        x.AddLine(x.GetLastPoint(), New Point(7, 27))
        x.CloseFigure()

        ' Hover draws the divider and triangle outline in blue; otherwise the divider is grey and
        ' the triangle is filled grey.
        If e.Item.Selected Then
            e.Graphics.DrawLine(New Pen(Color.FromArgb(173, 216, 225)), 0, 0, 0, e.Item.Height)
            e.Graphics.DrawPath(New Pen(Color.FromArgb(158, 201, 210)), x)
        Else
            e.Graphics.DrawLine(New Pen(Color.FromArgb(200, 200, 200)), 0, 0, 0, e.Item.Height)
            e.Graphics.FillPath(New SolidBrush(Color.FromArgb(150, 150, 150)), x)
        End If
    End Sub

    ''' <summary>
    ''' The item must be a ToolStripSplitButton, since DirectCast below throws InvalidCastException
    ''' for any other type; the background is painted only while hovered, and the arrow always.
    ''' </summary>
    Protected Overrides Sub OnRenderSplitButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
        Dim r As GraphicsPath
        If e.Item.Selected Then
            Dim r2 As New GraphicsPath
            r2.AddArc(New Rectangle(0, 0, 8, 8), 180, 90)
            r2.AddArc(New Rectangle(e.Item.Width - 9, 0, 8, 8), 270, 90)
            r2.AddArc(New Rectangle(e.Item.Width - 9, e.Item.Height - 9, 8, 8), 0, 90)
            r2.AddArc(New Rectangle(0, e.Item.Height - 9, 8, 8), 90, 90)
            r2.CloseFigure()
            Dim b As Brush = Nothing
            ' A ToolStripSplitButton is never a ToolStripButton, so in practice only Pressed
            ' selects the texture fill.
            Dim isChecked As Boolean = TypeOf (e.Item) Is ToolStripButton AndAlso DirectCast(e.Item, ToolStripButton).Checked
            If isChecked OrElse e.Item.Pressed Then
                ' The resource image is scaled to a 2-pixel-wide strip of the item's height and
                ' tiled across the fill; the image and bitmap are disposed once the brush exists.
                Using Down As Image = My.Resources.wzdDown, Strip As New Bitmap(Down, 2, e.Item.Height)
                    b = New TextureBrush(Strip)
                End Using
            Else
                b = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                            Color.FromArgb(235, 245, 255), _
                                                            Color.FromArgb(235, 245, 255), _
                                                            LinearGradientMode.Vertical)

                Dim sbcb As New ColorBlend()
                sbcb.Colors = New Color() {Color.FromArgb(249, 252, 255), _
                                           Color.FromArgb(249, 252, 255), _
                                           Color.FromArgb(235, 245, 255), _
                                           Color.FromArgb(240, 250, 255)}
                sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
                CType(b, LinearGradientBrush).InterpolationColors = sbcb
            End If
            ' Same enable and _FromText rules as the button background; the outline turns stronger
            ' blue while pressed.
            If e.Item.Enabled Then
                If _FromText Then
                    e.Graphics.FillPath(b, r2)
                Else
                    e.Graphics.FillPath(b, r2)
                    ' The fill brush is disposed here and b is reassigned, so the final Dispose
                    ' below releases the replacement instead.
                    b.Dispose()
                    b = New LinearGradientBrush(New Rectangle(0, 0, e.Item.Width, e.Item.Height), _
                                                                Color.FromArgb(240, 245, 255), _
                                                                Color.FromArgb(230, 245, 255), _
                                                                LinearGradientMode.Vertical)
                    Dim sbcb As New ColorBlend()
                    sbcb.Colors = New Color() {Color.FromArgb(239, 242, 250), _
                                              Color.FromArgb(239, 242, 250), _
                                              Color.FromArgb(225, 235, 250), _
                                              Color.FromArgb(230, 240, 250)}
                    sbcb.Positions = New Single() {0.0F, 0.35F, 0.4F, 1.0F}
                    CType(b, LinearGradientBrush).InterpolationColors = sbcb
                    If isChecked OrElse e.Item.Pressed Then
                        e.Graphics.DrawPath(New Pen(Color.FromArgb(82, 231, 255)), r2)
                    Else
                        e.Graphics.DrawPath(New Pen(Color.FromArgb(225, 235, 255)), r2)
                    End If
                End If
            Else
                e.Graphics.DrawPath(New Pen(Color.FromArgb(208, 232, 242)), r2)
            End If


            ' A pale blue divider one pixel inside the right edge of ButtonBounds separates the
            ' main button from the drop-down part.
            e.Graphics.DrawLine(New Pen(Color.FromArgb(228, 248, 255)), DirectCast(e.Item, ToolStripSplitButton).ButtonBounds.Right - 2, DirectCast(e.Item, ToolStripSplitButton).ButtonBounds.Top + 1, DirectCast(e.Item, ToolStripSplitButton).ButtonBounds.Right - 2, DirectCast(e.Item, ToolStripSplitButton).ButtonBounds.Bottom - 1)
            b.Dispose()
        End If

        'Draw the arrow.
        Dim arrow As New Bitmap(7, 4)
        ' The arrow is drawn antialiased into a 7x4 bitmap and then copied onto the item.
        Dim g = Graphics.FromImage(arrow)
        g.SmoothingMode = SmoothingMode.AntiAlias

        r = New GraphicsPath
        ' Points (0,0), (6,0), (3,3) make a downward triangle that fits the bitmap.
        r.AddLine(New Point(0, 0), New Point(6, 0))
        r.AddLine(r.GetLastPoint, New Point(3, 3))
        r.CloseFigure()
        If e.Item.Enabled Then
            g.FillPath(New SolidBrush(Color.FromArgb(50, 50, 60)), r)
        Else
            g.FillPath(New SolidBrush(Color.FromArgb(150, 150, 150)), r)
        End If

        g.Dispose()
        ' Placed 9 pixels left of the content's right edge and centred vertically: height 22 gives
        ' 11 - 2 = 9, and height 23 gives 9.5, which CInt rounds to 10.
        e.Graphics.DrawImage(arrow, New Point(DirectCast(e.Item, ToolStripSplitButton).ContentRectangle.Right - 9, CInt((DirectCast(e.Item, ToolStripSplitButton).Height / 2) - (arrow.Height / 2))))
        arrow.Dispose()
        ' The base call runs after the custom painting and raises the RenderSplitButtonBackground
        ' event for any handlers.
        MyBase.OnRenderSplitButtonBackground(e)
    End Sub


End Class
End Namespace
