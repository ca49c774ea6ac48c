' Serves as the base for the child windows that frmBase hosts: each is a borderless, topmost
' window kept out of the taskbar that the frame shows, hides and snapshots. Setting ShowMe raises
' ShowMeChanged, which frmBase answers by making the child its top child or withdrawing it.
' ToBitmap renders the form and its direct child controls into one bitmap, marshalling to the UI
' thread when needed. ControlsToPaint keeps the controls that were visible at the last ShowMe set
' or Hide. Mouse enter and leave on any nested control are raised again as ControlMouseEnter and
' ControlMouseLeave, with handlers attached and detached as controls come and go.
Imports System.Runtime.InteropServices
Imports RalsaVia.Classes.[Shared]

Namespace Forms
    Partial Public MustInherit Class frmBase
        Public MustInherit Class frmChildBase
            Inherits Form
#Region "Variables"
            Public Event ShowMeChanged(ByVal Sender As Object, ByVal e As EventArgs)
            Public Event ControlMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
            Public Event ControlMouseLeave(ByVal sender As Object, ByVal e As EventArgs)

            ''' <summary>
            ''' Starts True, so a new child counts as wanting to be shown before any set.
            ''' </summary>
            Private _ShowMe As Boolean = True
            ''' <summary>
            ''' Filled by the ShowMe setter and by Hide, not by Show.
            ''' </summary>
            Private _ControlsToPaint As New List(Of Control)
            ''' <summary>
            ''' Reflects only what the AllowActivate setter last applied; the window starts with
            ''' WS_EX_NOACTIVATE from CreateParams.
            ''' </summary>
            Private _AllowActivate As Boolean = False

#End Region

#Region "Constructors"
            ''' <summary>
            ''' Opacity stays at 0.99 until Show raises it to 1.
            ''' </summary>
            Public Sub New()
                Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
                Me.ShowInTaskbar = False
                Me.Text = "Global Help on Demand"

                Me.StartPosition = FormStartPosition.Manual
                Me.BackColor = Color.White
                Me.TopMost = True
                Me.Opacity = 0.99
                MyBase.DoubleBuffered = True
            End Sub
            ''' <summary>
            ''' Same setup as the parameterless constructor; StartPosition Manual lets the given
            ''' bounds stand when the form is shown.
            ''' </summary>
            Public Sub New(ByVal bounds As Rectangle)
                Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
                Me.ShowInTaskbar = False
                Me.Text = "Global Help on Demand"
                Me.DoubleBuffered = True

                Me.StartPosition = FormStartPosition.Manual
                Me.BackColor = Color.White
                Me.TopMost = True
                Me.Opacity = 0.99
                Me.SetBounds(bounds.X, bounds.Y, bounds.Width, bounds.Height)
            End Sub
#End Region

#Region "Properties"
            Public MustOverride ReadOnly Property Icon() As Image
            Public MustOverride ReadOnly Property IconMO() As Image
            Public MustOverride ReadOnly Property IconCHK() As Image
            Public MustOverride ReadOnly Property IconCHKMO() As Image


            ' Gets/Sets if the form is displayed in the client area or on the top left corner for selection of the active window 
            Public Property ShowMe(Optional ByVal [RaiseEvent] As Boolean = True) As Boolean
                Get
                    Return _ShowMe
                End Get
                Set(ByVal value As Boolean)
                    ' The snapshot of visible controls is taken on every set, even when the value
                    ' does not change.
                    Me.ControlsToPaint.Clear()
                    For Each o As Control In Me.Controls
                        If o.Visible Then Me.ControlsToPaint.Add(o)
                    Next

                    If Me._ShowMe = value Then Exit Property
                    Me._ShowMe = value
                    ' Passing False for RaiseEvent changes the value silently, so frmBase does not
                    ' react.
                    If Not [RaiseEvent] Then Exit Property
                    RaiseEvent ShowMeChanged(Me, New EventArgs)

                End Set
            End Property

            Public ReadOnly Property ControlsToPaint() As List(Of Control)
                Get
                    Return Me._ControlsToPaint
                End Get
            End Property

            Public Delegate Function dGetCreateParams() As CreateParams
            Private Function GetCreateParams() As CreateParams
                ' CreateParams may be read off the UI thread; the call is then marshalled through
                ' Invoke and its result returned.
                If Me.InvokeRequired Then Return CType(Me.Invoke(New dGetCreateParams(AddressOf GetCreateParams)), CreateParams)
                Dim ctrlParams As CreateParams = MyBase.CreateParams
                ' WS_EX_NOACTIVATE keeps a click from activating the panel. A zero Parent makes it
                ' a top-level window.
                ctrlParams.ExStyle = ctrlParams.ExStyle Or WS_EX_TOPMOST
                ctrlParams.ExStyle = ctrlParams.ExStyle Or WS_EX_NOACTIVATE
                ctrlParams.Parent = IntPtr.Zero
                Return ctrlParams
            End Function
            Protected Overrides ReadOnly Property CreateParams() As CreateParams
                Get
                    Return GetCreateParams()
                End Get
            End Property

            Private Const WM_ERASEBKGND as integer = &H14
            Private Const WM_NCPAINT as integer = &H85
            
            Public Property AllowActivate As Boolean
                Get
                    Return Me._AllowActivate
                End Get
                Set(value As Boolean)
                    Me._AllowActivate = value
                    If value Then
                        Dim hwnd As IntPtr = Me.Handle
                        ' Clears WS_EX_NOACTIVATE with Xor only when the current style already has
                        ' it, since Xor would otherwise set it. Reading Handle creates the window
                        ' if it does not exist yet.
                        If GetWindowLong(hwnd.ToInt32(), GWL_EXSTYLE) = (GetWindowLong(Me.Handle.ToInt32(), GWL_EXSTYLE) Or WS_EX_NOACTIVATE) Then
                            SetWindowLong(Me.Handle.ToInt32(), GWL_EXSTYLE, GetWindowLong(Me.Handle.ToInt32(), GWL_EXSTYLE) Xor WS_EX_NOACTIVATE)
                        End If
                    Else
                        ' False sets the bit again, so clicks stop activating the child.
                        SetWindowLong(Me.Handle.ToInt32(), GWL_EXSTYLE, GetWindowLong(Me.Handle.ToInt32(), GWL_EXSTYLE) Or WS_EX_NOACTIVATE)
                    End If
                End Set
            End Property

#End Region

#Region "Functions"
            Public Shadows Sub Show()
                ' Shows at full opacity, invalidating first so the next paint covers the whole
                ' window.
                Me.Opacity = 1
                Me.Invalidate()
                MyBase.Show()
            End Sub

            Public Shadows Sub Hide()
                ' The snapshot is taken before MyBase.Hide, because a child control reports
                ' Visible False once its form is hidden.
                Me.ControlsToPaint.Clear()
                For Each o As Control In Me.Controls
                    If o.Visible Then Me.ControlsToPaint.Add(o)
                Next
                MyBase.Hide()
            End Sub
            <System.Diagnostics.DebuggerStepThrough()> _
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                If m.Msg = WM_ERASEBKGND Then
                End If
                MyBase.WndProc(m)
            End Sub
            Public Delegate Function dToBitmap() As Bitmap
            Public Overridable Shadows Function ToBitmap() As Bitmap
                If Me.InvokeRequired Then Return DirectCast(Me.Invoke(New dToBitmap(AddressOf ToBitmap)), Bitmap)
                ' A zero-sized form yields a 1x1 bitmap, since a Bitmap cannot be created with a
                ' zero dimension.
                If (Me.Width <= 0 OrElse Me.Height <= 0) Then
                    Return New Bitmap(1, 1)
                End If
                Dim bmp As New Bitmap(Me.Width, Me.Height)
                Dim g As Graphics = Graphics.FromImage(bmp)
                PaintControl(g, Me)
                ' Controls are drawn from the last index to the first, so index 0, the front of
                ' the z-order, is drawn last and ends on top. Zero-sized controls are skipped, and
                ' only direct children get their own pass.
                For i As Integer = Me.Controls.Count - 1 To 0 Step -1
                    Dim c As Control = Me.Controls(i)
                    If c.Width <= 0 OrElse c.Height <= 0 Then
                        Continue For
                    End If
                    Dim b As Bitmap = Nothing
                    ' Rich text boxes are rendered through GetRTFBitmap; every other control goes
                    ' through PaintControl into a bitmap of its own size, which is drawn at its
                    ' Bounds and then disposed.
                    If TypeOf c Is RichTextBox Then
                        b = GetRTFBitmap(CType(c, RichTextBox))
                    Else
                        b = New Bitmap(c.Width, c.Height)
                        Dim G2 As Graphics = Graphics.FromImage(b)
                        PaintControl(G2, c)
                        G2.Dispose()
                    End If
                    g.DrawImage(b, c.Bounds)
                    b.Dispose()
                Next
                g.Dispose()
                ' The caller owns the returned bitmap.
                Return bmp
            End Function

#End Region

#Region "mouse event forwarding"
            Private Sub AddHandlersToControl(ByVal c As Control)
                ' Remove before Add keeps one subscription per control; the recursion covers every
                ' nested control, and the ControlAdded hook extends this to controls added later.
                RemoveHandler c.ControlAdded, New ControlEventHandler(AddressOf Control_ControlAdded)
                AddHandler c.ControlAdded, New ControlEventHandler(AddressOf Control_ControlAdded)
                RemoveHandler c.ControlRemoved, New ControlEventHandler(AddressOf Control_ControlRemoved)
                AddHandler c.ControlRemoved, New ControlEventHandler(AddressOf Control_ControlRemoved)
                RemoveHandler c.MouseEnter, New EventHandler(AddressOf Control_MouseEnter)
                AddHandler c.MouseEnter, New EventHandler(AddressOf Control_MouseEnter)
                RemoveHandler c.MouseLeave, New EventHandler(AddressOf Control_MouseLeave)
                AddHandler c.MouseLeave, New EventHandler(AddressOf Control_MouseLeave)
                For Each c1 As Control In c.Controls
                    AddHandlersToControl(c1)
                Next
            End Sub
            Private Sub RemoveHandlersFromControl(ByVal c As Control)
                ' Unhooks a removed control and all its descendants.
                RemoveHandler c.ControlAdded, New ControlEventHandler(AddressOf Control_ControlAdded)
                RemoveHandler c.ControlRemoved, New ControlEventHandler(AddressOf Control_ControlRemoved)
                RemoveHandler c.MouseEnter, New EventHandler(AddressOf Control_MouseEnter)
                RemoveHandler c.MouseLeave, New EventHandler(AddressOf Control_MouseLeave)
                For Each c1 As Control In c.Controls
                    RemoveHandlersFromControl(c1)
                Next
            End Sub
            Private Sub Control_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs) Handles Me.ControlAdded
                AddHandlersToControl(e.Control)
            End Sub
            Private Sub Control_ControlRemoved(ByVal sender As Object, ByVal e As ControlEventArgs) Handles Me.ControlRemoved
                RemoveHandlersFromControl(e.Control)
            End Sub
            Private Sub Control_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
                ' The sender stays the control under the mouse, not this form.
                RaiseEvent ControlMouseEnter(sender, e)
            End Sub
            Private Sub Control_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
                RaiseEvent ControlMouseLeave(sender, e)
            End Sub
#End Region

        End Class

    End Class
End Namespace
