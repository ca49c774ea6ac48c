Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace Classes

    ''' <summary>
    ''' Rounded gradient button drawn entirely in its own Paint handler; the look depends on the
    ''' mouse state, Checked, Enabled and BackColor.
    ''' </summary>
    Public Class ClientButton
        Inherits Control

#Region " Declarations "

        ''' <summary>
        ''' Used as the width and height of each corner arc's bounding box, so 8 gives corners of
        ''' radius 4.
        ''' </summary>
        Private _CornerSize As Integer = 8 'sets the default radius
        Private _PaintHandler As PaintEventHandler = Nothing
        Private _MouseState As eMouseState = eMouseState.None
        Private _Visible As Boolean = False
        Private _Checked As Boolean = False
        Private _BackColor As Color = Color.FromArgb(50, 52, 54)

#End Region

#Region " Constructor "

        Public Sub New()
            ' The paths depend on Width and Height, so every resize must repaint; double buffering
            ' keeps the frequent Refresh calls from flickering.
            Me.DoubleBuffered = True
            Me.ResizeRedraw = True
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            MyBase.BackColor = Color.Transparent
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' Gets or Sets the radius of the corners of the button
        ''' </summary>
        Public Property CornerSize() As Integer
            Get
                Return _CornerSize
            End Get
            Set(ByVal value As Integer)
                _CornerSize = value
            End Set
        End Property

        ''' <summary>
        ''' Method called when the button, or any child classes are painted.
        ''' </summary>
        Public Property PaintHandler() As PaintEventHandler
            Get
                Return _PaintHandler
            End Get
            Set(ByVal value As PaintEventHandler)
                _PaintHandler = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the current mouse_state of the button
        ''' </summary>
        Public ReadOnly Property MouseState() As eMouseState
            Get
                Return _MouseState
            End Get
        End Property

        ''' <summary>
        ''' GraphicsPath of the outline of the button
        ''' </summary>
        Public ReadOnly Property OutlinePath() As Drawing2D.GraphicsPath
            Get

                ' Inset so a 1-pixel pen fits inside: with Width 100 and CornerSize 8 the right
                ' arcs span x 89 to 97. Each call builds a new path owned by the caller.
                Dim _Path As New Drawing2D.GraphicsPath
                _Path.AddArc(New Rectangle(2, 2, CornerSize, CornerSize), 180, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 3, 2, CornerSize, CornerSize), 270, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 3, Height - CornerSize - 3, CornerSize, CornerSize), 0, 90)
                _Path.AddArc(New Rectangle(2, Height - CornerSize - 3, CornerSize, CornerSize), 90, 90)
                _Path.CloseFigure()


                Return _Path
            End Get
        End Property


        ''' <summary>
        ''' Same shape as OutlinePath grown by one pixel; ShadowPath2 grows it by two and touches
        ''' the client edge.
        ''' </summary>
        Public ReadOnly Property ShadowPath1() As Drawing2D.GraphicsPath
            Get
                Dim _Path As New Drawing2D.GraphicsPath
                _Path.AddArc(New Rectangle(1, 1, CornerSize, CornerSize), 180, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 2, 1, CornerSize, CornerSize), 270, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 2, Height - CornerSize - 2, CornerSize, CornerSize), 0, 90)
                _Path.AddArc(New Rectangle(1, Height - CornerSize - 2, CornerSize, CornerSize), 90, 90)
                _Path.CloseFigure()
                Return _Path
            End Get
        End Property

        Public ReadOnly Property ShadowPath2() As Drawing2D.GraphicsPath
            Get
                Dim _Path As New Drawing2D.GraphicsPath
                _Path.AddArc(New Rectangle(0, 0, CornerSize, CornerSize), 180, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 1, 0, CornerSize, CornerSize), 270, 90)
                _Path.AddArc(New Rectangle(Width - CornerSize - 1, Height - CornerSize - 1, CornerSize, CornerSize), 0, 90)
                _Path.AddArc(New Rectangle(0, Height - CornerSize - 1, CornerSize, CornerSize), 90, 90)
                _Path.CloseFigure()
                Return _Path
            End Get
        End Property

        ''' <summary>
        ''' Reads back the last value set here, not the base visibility, which also depends on the
        ''' parent.
        ''' </summary>
        Public Shadows Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal value As Boolean)
                _Visible = value
                MyBase.Visible = value
            End Set
        End Property

        ''' <summary>
        ''' Refresh repaints at once rather than queueing an invalidation.
        ''' </summary>
        Public Property Checked() As Boolean
            Get
                Return _Checked
            End Get
            Set(ByVal value As Boolean)
                _Checked = value
                Me.Refresh()
            End Set
        End Property

        Public Overloads Property BackColor() As Color
            Get
                Return _BackColor
            End Get
            Set(ByVal value As Color)
                _BackColor = value
                Me.Refresh()
            End Set
        End Property

#End Region

#Region "Public Enumerations"

        Public Enum eMouseState
            None
            Hover
            Down
        End Enum
#End Region

#Region " Methods "

        Private Sub Me_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias


            Dim Fillbrush As New Drawing2D.LinearGradientBrush(Me.ClientRectangle, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
            Dim cb As New Drawing2D.ColorBlend
            ' Each path getter builds a new path, so each is built once here and disposed below.
            Dim Outline As Drawing2D.GraphicsPath = OutlinePath, Shadow1 As Drawing2D.GraphicsPath = ShadowPath1, Shadow2 As Drawing2D.GraphicsPath = ShadowPath2

            ' Order matters: Checked overrides hover, so a checked button keeps the flat pressed
            ' fill under the mouse.
            If MouseState = eMouseState.Hover AndAlso Not Checked Then
                cb.Colors = {Lighten(BackColor, 30), BackColor, Darken(BackColor, 10), Darken(BackColor, 30)}
            ElseIf MouseState = eMouseState.Down OrElse Checked Then
                cb.Colors = {Darken(BackColor, 20), Darken(BackColor, 20), Darken(BackColor, 20), Darken(BackColor, 20)}
            ElseIf Me.Enabled Then
                cb.Colors = {Lighten(BackColor, 30), Darken(BackColor, 10), Darken(BackColor, 20), Darken(BackColor, 40)}
            Else
                cb.Colors = {BackColor, BackColor, BackColor, BackColor}
            End If
            ' 0.5 appears twice to give a hard break at mid-height: the top half blends colours 1
            ' to 2, the bottom 3 to 4. Colors and Positions must stay the same length.
            cb.Positions = {CSng(0), CSng(0.5), CSng(0.5), CSng(1)}

            Fillbrush.InterpolationColors = cb
            e.Graphics.FillPath(Fillbrush, Outline)

            ' Down and Checked get no border or shadow, so the pressed look stays flat.
            If MouseState <> eMouseState.Down AndAlso Not Checked Then
                If MouseState = eMouseState.Hover AndAlso Not Checked Then
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(25, Lighten(BackColor, 150)), 2), Shadow2)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(75, Lighten(BackColor, 150)), 2), Shadow1)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(255, Lighten(BackColor, 150))), Outline)
                ElseIf Me.Enabled Then
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(200, Darken(BackColor, 75))), Outline)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(100, Darken(BackColor, 75))), Shadow1)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(5, Darken(BackColor, 50))), Shadow2)
                Else
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(100, Darken(BackColor, 75))), Outline)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(100, Darken(BackColor, 75))), Shadow1)
                    e.Graphics.DrawPath(New Pen(Color.FromArgb(5, Darken(BackColor, 50))), Shadow2)
                End If

            End If

            Fillbrush.Dispose()
            Outline.Dispose() : Shadow1.Dispose() : Shadow2.Dispose()

            If Not PaintHandler Is Nothing Then
                ' Runs after the button has drawn, so the handler paints on top.
                PaintHandler.DynamicInvoke(sender, e)
            End If

        End Sub

        ''' <summary>
        ''' Subtracts per channel, clamps at 0 and drops alpha: (50,52,54) darkened by 75 is black,
        ''' lightened by 30 is (80,82,84).
        ''' </summary>
        Private Function Darken(ByVal c As Color, Optional ByVal Amount As Integer = 10) As Color
            Dim r As Integer = (c.R - Amount)
            If r < 0 Then r = 0
            Dim g As Integer = (c.G - Amount)
            If g < 0 Then g = 0
            Dim b As Integer = (c.B - Amount)
            If b < 0 Then b = 0

            Return Color.FromArgb(r, g, b)
        End Function

        Private Function Lighten(ByVal c As Color, Optional ByVal Amount As Integer = 10) As Color
            Dim r As Integer = (c.R + Amount)
            If r > 255 Then r = 255
            Dim g As Integer = (c.G + Amount)
            If g > 255 Then g = 255
            Dim b As Integer = (c.B + Amount)
            If b > 255 Then b = 255

            Return Color.FromArgb(r, g, b)
        End Function


        Private Sub Me_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
            _MouseState = eMouseState.Hover
            Me.Refresh()
        End Sub

        Private Sub Me_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
            _MouseState = eMouseState.None
            Me.Refresh()
        End Sub

        Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
            _MouseState = eMouseState.Down
            Me.Refresh()
        End Sub

        Private Sub Me_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            Try
                If IsDisposed Then Exit Sub

                ' The press may end outside the control, so the cursor position in screen
                ' coordinates decides between Hover and None.
                If RectangleToScreen(ClientRectangle).Contains(Windows.Forms.Control.MousePosition) Then
                    _MouseState = eMouseState.Hover
                Else
                    _MouseState = eMouseState.None
                End If
                Me.Refresh()
            Catch
                'ignore the errors
            End Try
        End Sub

        ''' <summary>
        ''' Gets a Arrow of specified width pointing at a point.
        ''' </summary>
        ''' <param name="Origin">Where the Arrow will be pointing at.</param>
        ''' <param name="Forward">If true the Arrow will point forwards, else the Arrow will point backwards</param>
        Public Shared Function GetArrow(ByVal Origin As PointF, ByVal width As Integer, Optional ByVal Forward As Boolean = True) As Drawing2D.GraphicsPath
            ' The base sits 2 pixels toward the tip: Origin (10,10), width 8, forward gives (8,6),
            ' (8,14), (14,10).
            Dim _Path As New Drawing2D.GraphicsPath
            If Forward Then
                _Path.AddLines({New Point(Origin.X - width / 2 + 2, Origin.Y - width / 2), New Point(Origin.X - width / 2 + 2, Origin.Y + width / 2), New Point(Origin.X + width / 2, Origin.Y)})
            Else
                _Path.AddLines({New Point(Origin.X + width / 2 - 2, Origin.Y - width / 2), New Point(Origin.X + width / 2 - 2, Origin.Y + width / 2), New Point(Origin.X - width / 2, Origin.Y)})
            End If
            _Path.CloseFigure()
            Return _Path
        End Function

#End Region

    End Class
End Namespace
