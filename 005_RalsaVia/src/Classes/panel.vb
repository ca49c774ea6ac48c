' A scrollable container that draws one-pixel border lines along any chosen sides when its Paint
' event fires. It is double-buffered and repainted on every resize. ToBitmap renders it offscreen
' through the same OnPaintBackground and OnPaint path, so the borders appear in the image. Refresh
' marshals itself onto the UI thread, and vertical scroll messages trigger a full Refresh before
' normal handling.
Imports System.Windows.Forms
Imports System.Drawing

Namespace Classes
Public Class Panel
    Inherits ScrollableControl

    ''' <summary>
    ''' With the default None no border is drawn. Any other value draws the same plain lines, so
    ''' FixedSingle and Fixed3D look alike.
    ''' </summary>
    Private _BorderStyle As BorderStyle = BorderStyle.None
    Private _BorderColour As Color = Color.FromArgb(150, 150, 150)
    Private _LeftBorder As Boolean = True
    Private _TopBorder As Boolean = True
    Private _RightBorder As Boolean = True
    Private _BottomBorder As Boolean = True

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        ' Needed because the right and bottom lines sit at Width - 1 and Height - 1 and must move
        ' when the size changes.
        ResizeRedraw = True
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Public Property BorderStyle() As BorderStyle
        Get
            Return _BorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            _BorderStyle = value
        End Set
    End Property

    Public Property BorderColour() As Color
        Get
            Return _BorderColour
        End Get
        Set(ByVal value As Color)
            _BorderColour = value
        End Set
    End Property

    Public Property LeftBorder() As Boolean
        Get
            Return _LeftBorder
        End Get
        Set(ByVal value As Boolean)
            _LeftBorder = value
        End Set
    End Property

    Public Property TopBorder() As Boolean
        Get
            Return _TopBorder
        End Get
        Set(ByVal value As Boolean)
            _TopBorder = value
        End Set
    End Property

    Public Property RightBorder() As Boolean
        Get
            Return _RightBorder
        End Get
        Set(ByVal value As Boolean)
            _RightBorder = value
        End Set
    End Property

    Public Property BottomBorder() As Boolean
        Get
            Return _BottomBorder
        End Get
        Set(ByVal value As Boolean)
            _BottomBorder = value
        End Set
    End Property

    Public Function ToBitmap() As Bitmap
        ' A zero-sized Bitmap cannot be created, so an empty control yields Nothing. Exceptions
        ' from either paint step are swallowed, so a partly painted image may be returned. Child
        ' controls are not drawn into it, and the caller owns the bitmap.
        If Width > 0 AndAlso Height > 0 Then
            Dim b As New Bitmap(Width, Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Try
                OnPaintBackground(New PaintEventArgs(g, ClientRectangle))
            Catch

            End Try
            Try
                OnPaint(New PaintEventArgs(g, ClientRectangle))
            Catch

            End Try
            g.Dispose()
            Return b
        End If
        Return Nothing
    End Function

    Public Delegate Sub dRefresh()

    Public Overloads Sub Refresh()
        ' From a worker thread, Invoke re-enters this method on the UI thread, where
        ' InvokeRequired is False, and blocks until the repaint is done.
        If InvokeRequired Then
            Invoke(New dRefresh(AddressOf Refresh))
        Else
            MyBase.Refresh()
        End If
    End Sub

    Private Sub Panel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' A colour equal to Nothing, that is Color.Empty, suppresses the borders even when a style
        ' is set.
        If BorderStyle <> BorderStyle.None AndAlso BorderColour <> Nothing Then
            If LeftBorder = True Then
                e.Graphics.DrawLine(New Pen(BorderColour), 0, 0, 0, Height - 1)
            End If
            If TopBorder = True Then
                e.Graphics.DrawLine(New Pen(BorderColour), 0, 0, Width - 1, 0)
            End If
            If RightBorder = True Then
                e.Graphics.DrawLine(New Pen(BorderColour), Width - 1, 0, Width - 1, Height - 1)
            End If
            If BottomBorder = True Then
                e.Graphics.DrawLine(New Pen(BorderColour), 0, Height - 1, Width - 1, Height - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Win32 message and scroll-bar codes: WM_HSCROLL 276 and WM_VSCROLL 277 are 0x114 and 0x115.
    ''' </summary>
    Public Enum eScroll As Integer
        WM_HSCROLL = 276
        WM_VSCROLL = 277
        SB_LINERIGHT = 1
        SB_LINELEFT = 0
        SB_LINEUP = 0
        SB_LINEDOWN = 1
    End Enum

    Const WM_VSCROLL As Integer = &H115 ' 277 
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            ' The refresh runs before the base handler processes the scroll. Any exception here or
            ' from MyBase.WndProc is swallowed.
            If m.Msg = WM_VSCROLL Then
                Refresh()
            End If
            MyBase.WndProc(m)
        Catch e As Exception

        End Try
    End Sub

End Class
End Namespace
