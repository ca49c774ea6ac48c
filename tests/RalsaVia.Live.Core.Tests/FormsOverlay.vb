Imports System.Reflection
Imports RalsaVia.Forms

''' <summary>
''' A small overlay as 002's frmTooltip uses frmBase: two child panels nested in the form class,
''' the frame placed through GetBounds.
''' </summary>
Friend Class FormsOverlay
    Inherits frmBase

    Friend Class Panel
        Inherits frmChildBase
        Public Sub New(ByVal Name As String)
            Me.Text = Name
            Me.Controls.Add(New Label With {.Text = Name, .Location = New Point(10, 10)})
        End Sub
        Public Overrides ReadOnly Property Icon() As Image
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property IconMO() As Image
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property IconCHK() As Image
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property IconCHKMO() As Image
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Protected Overrides Sub CreateChildren()
        Children.Add(New Panel("A"))
        Children.Add(New Panel("B"))
    End Sub

    Protected Overrides Function GetBounds() As Rectangle
        Return New Rectangle(40, 40, 400, 300)
    End Function

    Public Overrides ReadOnly Property BackColour2() As Color
        Get
            Return Color.White
        End Get
    End Property

    ''' <summary>Shows the overlay and waits for the fade's second pass.</summary>
    Public Sub ShowAndWait()
        Show()
        FormsUI.Pump(Function() MainToolbar.Base.Visible)
    End Sub
End Class

Friend Module FormsUI
    ''' <summary>Runs the message loop until Done, with the real pointer parked off every window.</summary>
    Public Sub Pump(ByVal Done As Func(Of Boolean))
        Cursor.Position = New Point(639, 479)
        Dim t As DateTime = DateTime.Now.AddSeconds(10)
        Do Until Done() OrElse DateTime.Now > t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Application.DoEvents()
    End Sub

    ''' <summary>Raises a mouse event on a window as if the mouse did it (OnMouseMove…).</summary>
    Public Sub Mouse(ByVal c As Control, ByVal Name As String, ByVal x As Integer, ByVal y As Integer)
        Dim e As EventArgs = New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        If Name = "Leave" Then e = EventArgs.Empty
        GetType(Control).GetMethod("OnMouse" & Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub
End Module
