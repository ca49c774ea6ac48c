Namespace Forms
Partial Public MustInherit Class frmBase
Partial Public Class Toolbar
    Private _OwnerOffset As Point
    Private _Alpha As Integer

#Region "Public - Properties"
    Public Property Alpha() As Integer
        Get
            Return Me._Alpha
        End Get
        Set(ByVal Value As Integer)
            Me._Alpha = Value
        End Set
    End Property

    Private WithEvents _Items As ToolbarItemCollection

    Public ReadOnly Property Items() As ToolbarItemCollection
        Get
            Return Me._Items
        End Get
    End Property

    Private _Orientation As eOrientation
    Public Property Orientation() As eOrientation
        Get
            Return Me._Orientation
        End Get
        Set(ByVal Value As eOrientation)
            ' Items are reversed only when switching into or out of Vertical. A change between two
            ' non-vertical values keeps their order.
            If (Value = eOrientation.Vertical AndAlso Me._Orientation <> eOrientation.Vertical) OrElse (Value <> eOrientation.Vertical AndAlso Me._Orientation = eOrientation.Vertical) Then Me.Items.Reverse()

            Me._Orientation = Value
            ' The toolbar is redrawn only while its owner is visible.
            If Me.Owner IsNot Nothing AndAlso Me.Owner.Visible Then
                Me.Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This returns 0 while no toolbar window exists.
    ''' </summary>
    Public ReadOnly Property Handle() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Return Me._Form.Handle.ToInt32
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every read calls Resize first. With no form, the property returns the default 0.
    ''' </summary>
    Public Shadows ReadOnly Property Width() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Me.Resize()
                Return Me._Form.Width
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every read calls Resize first. With no form, the property returns 0.
    ''' </summary>
    Public Shadows ReadOnly Property Height() As Integer
        Get
            If Me._Form IsNot Nothing Then
                Me.Resize()
                Return Me._Form.Height
            End If
        End Get
    End Property

    Private _Owner As frmBase
    Public Property Owner() As frmBase
        Get
            Return Me._Owner
        End Get
        Set(ByVal Value As frmBase)
            ' The new owner reaches the window only if the window already exists.
            Me._Owner = Value
            If Me._Form IsNot Nothing Then Me._Form.Owner = CType(Me._Owner, Form)
        End Set
    End Property

    Private _ToolbarPosition As Point
    Public Property ToolbarPosition() As Point
        Get
            Return Me._ToolbarPosition
        End Get
        Set(ByVal Value As Point)
            Me._ToolbarPosition = Value
        End Set
    End Property

    Private _ItemSize As Size
    Public Property ItemSize() As Size
        Get
            Return Me._ItemSize
        End Get
        Set(ByVal Value As Size)
            Me._ItemSize = Value
        End Set
    End Property

    Private _BackGroundImage As Image
    Public Property BackGroundImage() As Image
        Get
            Return Me._BackGroundImage
        End Get
        Set(ByVal Value As Image)
            Me._BackGroundImage = Value
        End Set
    End Property

    Private _BackGroundImageMO As Image
    Public Property BackGroundImageMO() As Image
        Get
            Return Me._BackGroundImageMO
        End Get
        Set(ByVal Value As Image)
            Me._BackGroundImageMO = Value
        End Set
    End Property

    Private _ItemRegionPath As System.Drawing.Drawing2D.GraphicsPath
    Private _ItemOffset As Integer

    Private _Manager As ToolbarManager

    ''' <summary>
    ''' frmBase.Menu_Closed reads this field by name through reflection, so do not rename it.
    ''' </summary>
    Private WithEvents _Form As ToolbarBase
#End Region

#Region "Events"
    Public Event ItemClicked As ItemClickedEventHandler
    Public Event ItemHover As ItemHoverEventHandler
    Public Event ShowTooltip As ShowTooltipEventHandler
    Public Event HideTooltip As HideTooltipEventHandler

#End Region

End Class
End Class
End Namespace
