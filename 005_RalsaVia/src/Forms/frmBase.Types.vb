Imports System.Runtime.InteropServices

Namespace Forms
Partial Public MustInherit Class frmBase

#Region "Enums and Delegates"
    Public Enum eMouseState
        None
        Hover
        Down
    End Enum

    Public Enum eAnimation
        None
        Animate
    End Enum

    Delegate Sub dSetBounds(ByVal Rect As Rectangle, ByVal Render As Boolean)
    Delegate Sub diPaint(ByVal Image As Image, ByVal Alpha As Integer)
    Delegate Sub dHide(ByVal Animate As eAnimation)
    Public Delegate Sub AnimationStartedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub AnimationEndedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
#End Region

#Region "Win32 Types"
    Public Delegate Sub TimerProc(ByVal hWnd As Int32, ByVal nMsg As Int32, ByVal nIDEvent As Int32, ByVal dwTime As Int32)
    Public Delegate Function WindowProc(ByVal hWnd As Int32, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lparam As Int32) As Int32
    Private Structure WNDCLASSEX
        Dim cbSize As Int32
        Dim style As Int32
        <MarshalAs(UnmanagedType.FunctionPtr)> Dim lpfnWndProc As WindowProc
        Dim cbClsExtra As Int32
        Dim cbWndExtra As Int32
        Dim hInstance As Int32
        Dim hIcon As Int32
        Dim hCursor As Int32
        Dim hbrBackground As Int32
        Dim lpszMenuName As String
        Dim lpszClassName As String
        Dim hIconSm As Int32
    End Structure
    Private Structure APPBARDATA
        Dim cbSize As Integer
        Dim hwnd As Integer
        Dim uCallbackMessage As Integer
        Dim uEdge As Integer
        Dim rc As RECT
        Dim lParam As Integer
    End Structure
    Private Const ABM_REMOVE As Integer = &H1
#End Region

#Region "iList"
    ''' <summary>
    ''' A list that tells its owner of each item added or removed, before and after the change.
    ''' ItemAdded comes between the two, once the item is in the list.
    ''' </summary>
    Public Class iList(Of T)
        Inherits System.Collections.ObjectModel.Collection(Of T)

        Public Class ItemEventArgs
            Inherits EventArgs
            Private _Item As T
            Public Sub New(ByVal Item As T)
                _Item = Item
            End Sub
            Public ReadOnly Property Item() As T
                Get
                    Return _Item
                End Get
            End Property
        End Class

        Public Event BeforeItemAdded(ByVal sender As Object, ByVal e As ItemEventArgs)
        Public Event ItemAdded(ByVal sender As Object, ByVal e As ItemEventArgs)
        Public Event AfterItemAdded(ByVal sender As Object, ByVal e As ItemEventArgs)
        Public Event BeforeItemRemoved(ByVal sender As Object, ByVal e As ItemEventArgs)
        Public Event AfterItemRemoved(ByVal sender As Object, ByVal e As ItemEventArgs)

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            Dim e As New ItemEventArgs(item)
            RaiseEvent BeforeItemAdded(Me, e)
            MyBase.InsertItem(index, item)
            RaiseEvent ItemAdded(Me, e)
            RaiseEvent AfterItemAdded(Me, e)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Dim e As New ItemEventArgs(Me.Item(index))
            RaiseEvent BeforeItemRemoved(Me, e)
            MyBase.RemoveItem(index)
            RaiseEvent AfterItemRemoved(Me, e)
        End Sub

        Public Sub Reverse()
            CType(Me.Items, List(Of T)).Reverse()
        End Sub
    End Class
#End Region

#Region "ToolbarManager"
    ''' <summary>
    ''' The toolbars of a form. GetBounds places a toolbar beside its owner, and OnGetBounds lets a
    ''' host move it.
    ''' </summary>
    Public Class ToolbarManager
        Inherits iList(Of Toolbar)

        Public Class GetBoundsEventArgs
            Inherits EventArgs
            Private _Toolbar As Toolbar
            Private _OwnerBounds As Rectangle
            Private _ToolbarBounds As Rectangle
            Public Sub New(ByVal Toolbar As Toolbar, ByVal OwnerBounds As Rectangle, ByVal ToolbarBounds As Rectangle)
                _Toolbar = Toolbar
                _OwnerBounds = OwnerBounds
                _ToolbarBounds = ToolbarBounds
            End Sub
            Public ReadOnly Property Toolbar() As Toolbar
                Get
                    Return _Toolbar
                End Get
            End Property
            Public ReadOnly Property OwnerBounds() As Rectangle
                Get
                    Return _OwnerBounds
                End Get
            End Property
            Public Property ToolbarBounds() As Rectangle
                Get
                    Return _ToolbarBounds
                End Get
                Set(ByVal value As Rectangle)
                    _ToolbarBounds = value
                End Set
            End Property
        End Class

        Public Event OnGetBounds(ByVal sender As Object, ByRef e As GetBoundsEventArgs)

        ''' <summary>
        ''' ToolbarPosition counts owner widths and heights from the owner's top-left corner: (0,0)
        ''' puts the toolbar at the top-left, (1,0) just right of the top-right corner.
        ''' </summary>
        Public Function GetBounds(ByVal tb As Toolbar, ByVal OwnerRect As Rectangle) As Rectangle
            Dim e As New GetBoundsEventArgs(tb, OwnerRect, New Rectangle(OwnerRect.X + tb.ToolbarPosition.X * OwnerRect.Width, OwnerRect.Y + tb.ToolbarPosition.Y * OwnerRect.Height, tb.Width, tb.Height))
            RaiseEvent OnGetBounds(Me, e)
            Return e.ToolbarBounds
        End Function

        Private Sub ToolbarManager_ItemAdded(ByVal sender As Object, ByVal e As ItemEventArgs) Handles MyBase.ItemAdded
            e.Item.Manager = Me
        End Sub
    End Class
#End Region

End Class
End Namespace
