Imports System.Text

Namespace Classes
Partial Public Class Monitor

    ''' <summary>
    ''' An accessible object and one of its children (ChildId -1 or 0: the object itself), with
    ''' the window that holds it. Every IAccessible call goes to the wrapped object.
    ''' </summary>
    Public Class AccessibleObject
        Inherits AccessibleObjectBase

        Private Declare Function WindowFromAccessibleObject Lib "oleacc" (ByVal pacc As Accessibility.IAccessible, ByRef phwnd As Integer) As Integer
        Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
        Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
        Private Declare Function GetParent Lib "user32" (ByVal hwnd As Integer) As Integer
        Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
        Private Const GW_HWNDNEXT As Integer = 2, GW_CHILD As Integer = 5

        Private _Acc As Accessibility.IAccessible = Nothing
        Private _IsIE As Boolean = False
        Private _ChildId As Integer = -1
        Private _FromConfiguration As Boolean = False
        Private _Hwnd As Integer = 0

        Public Sub New()
        End Sub

        Public Sub New(ByVal acc As Accessibility.IAccessible, ByVal IsIE As Boolean, ByVal ChildId As Integer, ByVal FromConfiguration As Boolean)
            _Acc = acc
            _IsIE = IsIE
            _ChildId = ChildId
            _FromConfiguration = FromConfiguration
            If acc IsNot Nothing Then
                Try
                    WindowFromAccessibleObject(acc, _Hwnd)
                Catch ex As Exception
                    _Hwnd = 0
                End Try
            End If
        End Sub

        ' The child the calls are made for: the object itself (0) for any id below 1.
        Private ReadOnly Property Child() As Object
            Get
                Return If(_ChildId > 0, _ChildId, 0)
            End Get
        End Property

        Private ReadOnly Property AccName() As String
            Get
                Try
                    Return If(_Acc.accName(Child), "")
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Private ReadOnly Property AccDescription() As String
            Get
                Try
                    Return If(_Acc.accDescription(Child), "")
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Private ReadOnly Property AccValue() As String
            Get
                Try
                    Return If(_Acc.accValue(Child), "")
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>The role: an Integer, or a String for a custom role; -1 when unknown.</summary>
        Public Shadows ReadOnly Property Role() As Object
            Get
                Try
                    Dim r As Object = _Acc.accRole(Child)
                    Return If(r, -1)
                Catch ex As Exception
                    Return -1
                End Try
            End Get
        End Property

        Public ReadOnly Property DisplayRole() As Integer
            Get
                Dim r As Object = Role
                Return If(TypeOf r Is Integer, CInt(r), -1)
            End Get
        End Property

        Private ReadOnly Property AccBounds() As Rectangle
            Get
                Try
                    Dim l, t, w, h As Integer
                    _Acc.accLocation(l, t, w, h, Child)
                    Return New Rectangle(l, t, w, h)
                Catch ex As Exception
                    Return Rectangle.Empty
                End Try
            End Get
        End Property

        ''' <summary>The child id; 0 for the object itself.</summary>
        Public Property Index() As Integer
            Get
                Return If(_ChildId > 0, _ChildId, 0)
            End Get
            Set(ByVal value As Integer)
                _ChildId = value
            End Set
        End Property

        Public ReadOnly Property Hwnd() As Integer
            Get
                Return _Hwnd
            End Get
        End Property

        Private _WindowText As String = Nothing
        Public Property WindowText() As String
            Set(ByVal value As String)
                _WindowText = value
            End Set
            Get
                If _WindowText IsNot Nothing Then Return _WindowText
                Try
                    Dim sb As New StringBuilder(1024)
                    GetWindowText(_Hwnd, sb, sb.Capacity)
                    Return sb.ToString
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Private _ClassName As String = Nothing
        Public Property ClassName() As String
            Set(ByVal value As String)
                _ClassName = value
            End Set
            Get
                If _ClassName IsNot Nothing Then Return _ClassName
                Try
                    Dim sb As New StringBuilder(256)
                    GetClassName(_Hwnd, sb, sb.Capacity)
                    Return sb.ToString
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Private _WindowIndex As Integer? = Nothing
        ''' <summary>The window's place among its parent's child windows, front to back; -1 without a parent.</summary>
        Public Property WindowIndex() As Integer
            Set(ByVal value As Integer)
                _WindowIndex = value
            End Set
            Get
                If _WindowIndex IsNot Nothing Then Return _WindowIndex.Value
                Try
                    Dim p As Integer = GetParent(_Hwnd)
                    If p = 0 Then Return -1
                    Dim i As Integer = 0
                    Dim h As Integer = GetWindow(p, GW_CHILD)
                    While h <> 0 AndAlso h <> _Hwnd
                        i += 1
                        h = GetWindow(h, GW_HWNDNEXT)
                    End While
                    Return i
                Catch ex As Exception
                    Return -1
                End Try
            End Get
        End Property

#Region " IAccessible "
        ' WinForms' AccessibleObject answers the IAccessible calls (Monitor casts this object to
        ' it) from these overrides and from Role in AccessibleObjectBase.
        Protected Overrides Function GetRoleValue() As Object
            Return Role
        End Function
        Public Overrides Property Name() As String
            Get
                Return Me.AccName
            End Get
            Set(ByVal value As String)
                If _Acc IsNot Nothing Then _Acc.accName(Child) = value
            End Set
        End Property
        Public Overrides ReadOnly Property Description() As String
            Get
                Return Me.AccDescription
            End Get
        End Property
        Public Overrides Property Value() As String
            Get
                Return Me.AccValue
            End Get
            Set(ByVal value As String)
                If _Acc IsNot Nothing Then _Acc.accValue(Child) = value
            End Set
        End Property
        Public Overrides ReadOnly Property Bounds() As Rectangle
            Get
                Return Me.AccBounds
            End Get
        End Property
        Public Overrides ReadOnly Property Parent() As System.Windows.Forms.AccessibleObject
            Get
                Try
                    Dim p As Accessibility.IAccessible = If(_ChildId > 0, _Acc, CType(_Acc.accParent, Accessibility.IAccessible))
                    Return If(p Is Nothing, Nothing, New AccessibleObject(p, _IsIE, -1, _FromConfiguration))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property
        Public Overrides Function GetChildCount() As Integer
            Try
                Return If(_ChildId > 0, 0, _Acc.accChildCount)
            Catch ex As Exception
                Return 0
            End Try
        End Function
        Public Overrides Function GetChild(ByVal index As Integer) As System.Windows.Forms.AccessibleObject
            Try
                Dim c As Object = _Acc.accChild(index + 1)
                If TypeOf c Is Accessibility.IAccessible Then Return New AccessibleObject(CType(c, Accessibility.IAccessible), _IsIE, -1, _FromConfiguration)
                Return New AccessibleObject(_Acc, _IsIE, index + 1, _FromConfiguration)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
#End Region

    End Class

    ''' <summary>
    ''' WinForms' AccessibleObject, whose IAccessible side reads the role from here: AccessibleObject
    ''' itself shows the role as an Object (an Integer, or a String for a custom role).
    ''' </summary>
    Public MustInherit Class AccessibleObjectBase
        Inherits System.Windows.Forms.AccessibleObject
        Protected MustOverride Function GetRoleValue() As Object
        Public Overrides ReadOnly Property Role() As AccessibleRole
            Get
                Dim r As Object = GetRoleValue()
                Return If(TypeOf r Is Integer, CType(r, AccessibleRole), AccessibleRole.None)
            End Get
        End Property
    End Class

End Class
End Namespace
