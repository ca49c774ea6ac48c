Imports System.Drawing.Drawing2D

Namespace Global.RalsaVia.Classes
''' <summary>
''' A wizard's button: a bold Title over the Text, an optional Image on the left and an arrow at
''' one side, drawn on a face that darkens while the mouse is over it. Click as any control.
''' </summary>
Public Class WizardButton
    Inherits Control

    Public Enum eArrowDirection
        Left
        Right
    End Enum

    Public Enum eArrowPosition
        Left
        Right
    End Enum

    Private _ArrowDirection As eArrowDirection = eArrowDirection.Right
    Private _ArrowPosition As eArrowPosition = eArrowPosition.Right
    Private _Image As Image = Nothing
    Private _ImageOffsetX As Integer = 0
    Private _OrderIndex As Integer = 0
    Private _ShowArrow As Boolean = True
    Private _TextOffset As Integer = 0
    Private _Title As String = ""
    Private _Hot As Boolean = False

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        ResizeRedraw = True
        Cursor = Cursors.Hand
    End Sub

    Public Property ArrowDirection() As eArrowDirection
        Get
            Return _ArrowDirection
        End Get
        Set(ByVal value As eArrowDirection)
            _ArrowDirection = value
            Invalidate()
        End Set
    End Property

    Public Property ArrowPosition() As eArrowPosition
        Get
            Return _ArrowPosition
        End Get
        Set(ByVal value As eArrowPosition)
            _ArrowPosition = value
            Invalidate()
        End Set
    End Property

    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            _Image = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Distance of the image from the left edge.
    ''' </summary>
    Public Property ImageOffsetX() As Integer
        Get
            Return _ImageOffsetX
        End Get
        Set(ByVal value As Integer)
            _ImageOffsetX = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Place of this button among a wizard's buttons.
    ''' </summary>
    Public Property OrderIndex() As Integer
        Get
            Return _OrderIndex
        End Get
        Set(ByVal value As Integer)
            _OrderIndex = value
        End Set
    End Property

    Public Property ShowArrow() As Boolean
        Get
            Return _ShowArrow
        End Get
        Set(ByVal value As Boolean)
            _ShowArrow = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gap between the title and the text below it.
    ''' </summary>
    Public Property TextOffset() As Integer
        Get
            Return _TextOffset
        End Get
        Set(ByVal value As Integer)
            _TextOffset = value
            Invalidate()
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        _Hot = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _Hot = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        Dim face As New Rectangle(0, 0, Width - 1, Height - 1)
        g.FillRectangle(New SolidBrush(If(_Hot, Color.FromArgb(225, 235, 245), Color.FromArgb(245, 245, 245))), face)
        g.DrawRectangle(New Pen(Color.FromArgb(200, 200, 200)), face)

        Const arrowWidth As Integer = 24
        Dim left As Integer = 6
        Dim right As Integer = Width - 6
        If _ShowArrow Then
            Dim ax As Integer = If(_ArrowPosition = eArrowPosition.Left, left, right - arrowWidth + 6)
            If _ArrowPosition = eArrowPosition.Left Then left += arrowWidth Else right -= arrowWidth
            Dim cy As Integer = Height \ 2
            Dim tip As Integer = If(_ArrowDirection = eArrowDirection.Right, ax + 12, ax)
            Dim tail As Integer = If(_ArrowDirection = eArrowDirection.Right, ax, ax + 12)
            g.FillPolygon(New SolidBrush(Color.FromArgb(90, 130, 180)), New Point() {New Point(tail, cy - 8), New Point(tip, cy), New Point(tail, cy + 8)})
        End If
        If Not _Image Is Nothing Then
            g.DrawImage(_Image, left + _ImageOffsetX, (Height - _Image.Height) \ 2)
            left += _ImageOffsetX + _Image.Width + 4
        End If

        Dim titleFont As New Font(FontPicker.FontName, 12, FontStyle.Bold)
        Dim textFont As New Font(FontPicker.FontName, 8.25!)
        Dim titleHeight As Integer = CInt(g.MeasureString(_Title, titleFont).Height)
        Dim textHeight As Integer = CInt(g.MeasureString(Text, textFont).Height)
        Dim top As Integer = (Height - titleHeight - _TextOffset - textHeight) \ 2
        Dim area As New RectangleF(left, top, Math.Max(1, right - left), titleHeight)
        g.DrawString(_Title, titleFont, New SolidBrush(Color.FromArgb(30, 30, 30)), area)
        area = New RectangleF(left, top + titleHeight + _TextOffset, Math.Max(1, right - left), textHeight)
        g.DrawString(Text, textFont, New SolidBrush(Color.DimGray), area)
        titleFont.Dispose()
        textFont.Dispose()
    End Sub
End Class
End Namespace
