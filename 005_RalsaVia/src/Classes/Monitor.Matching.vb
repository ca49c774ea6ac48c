' Matches live windows and accessibility objects against recorded WindowInformation entries, where
' w describes the target control and w2 an alternative that may be the same object; results are 0
' for a match on w, 1 for a match on w2 and -1 for no match. GetHForWI works from window handles
' and falls back to looking up a toolbar, menu, list, tree, tab or combo box item inside the
' window. GetAForWI builds an AccessibleObject and scores it through several boolean conditions,
' with helper predicates relaxing name checks for some roles and window classes. Other helpers
' test the process and window under a screen point, and GetClass collects one process's windows of
' a class through Win32 enumeration callbacks that share two static fields.
Imports System.Drawing
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Imports RalsaVia.Live.JAB

Imports RalsaVia.Live.Definitions
Imports RalsaVia.Virtualization

Imports SAP_SELib = Interop.SAPFEWSELib
Imports System.Runtime.InteropServices

Namespace Classes

    Partial Public Class Monitor

        ''' <summary>
        ''' Window style bit tested by IsVisible against WINDOWINFO.dwStyle.
        ''' </summary>
        Const WS_VISIBLE As Integer = &H10000000
        ''' <summary>
        ''' WM_USER (&amp;H400) plus 4, the ANSI form of the ComboBoxEx get-item message.
        ''' </summary>
        Const CBEM_GETITEMA As Integer = (&H400 + 4)

#Region " GetAnAccessibleObjectFromWI "

        ''' <summary>
        ''' Compares the candidate window _W with w and w2 and returns 0, 1 or -1. A match by
        ''' handle-level Equals is tried first, then a role-specific lookup of the item w names
        ''' inside _W's window.
        ''' </summary>
        Private Function GetHForWI(ByVal _W As WindowInformation, ByVal w As WindowInformation, ByVal w2 As WindowInformation) As Integer

            If _W Is Nothing Then Return -1


            ' The w-first test runs only when both records are the same object. Otherwise w is
            ' reached only through the role-specific lookups below.
            If w Is w2 AndAlso w IsNot Nothing Then
                ' The last argument is True for a top-level window (GetParent returns 0). The one
                ' before it is also True when both sides have the ComboBox window class.
                If w.Equals(_W, 0, False, -1, (_W.ControlWindowName = w.ControlWindowName AndAlso w.ControlWindowName = "ComboBox") OrElse GetParent(_W.hwnd) = 0, GetParent(_W.hwnd) = 0) Then Return 0
            End If
            If w2 IsNot Nothing Then
                ' When w is w2 and the earlier test failed, this retries the same record with only
                ' the top-level flag in the fifth argument, so a match returns 1 rather than 0.
                If w2.Equals(_W, 0, False, -1, GetParent(_W.hwnd) = 0, GetParent(_W.hwnd) = 0) Then Return 1
            End If

            If w IsNot Nothing AndAlso _W IsNot Nothing Then
                ' Each role branch fetches a sub-item of the window by index (toolbar, menus) or
                ' by recorded name (lists, tree, tabs, combo). On a text match with non-empty
                ' bounds it copies the item's bounds onto _W, so callers see the item rectangle
                ' instead of the whole window.
                If w.AccessibleRole = AccessibleRole.ToolBar Then
                    Dim mi As TOOLBARITEM = GetToolbarFromHWND(_W.hwnd, w.ControlIndex)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.MenuItem Then
                    ' Unlike the other branches, a menu item is accepted on bounds alone, with no
                    ' text comparison.
                    Dim mi As MENUITEM = GetMenuFromHWND(_W.hwnd, w.ControlIndex)
                    If mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.MenuPopup Then
                    Dim mi As MENUITEM = GetMenuFromHWND(_W.hwnd, w.ControlIndex)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.ListItem Then
                    Dim mi As LISTITEM = GetListItemFromHWND(_W.hwnd, w.ControlName)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.List Then
                    Dim mi As LISTITEM = GetListBoxItemFromHWND(_W.hwnd, w.ControlName)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.OutlineItem Then
                    Dim mi As TREEITEM = GetTreeItemFromHWND(_W.hwnd, w.ControlName)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.PageTab Then
                    Dim mi As TABITEM = GetTabItemFromHWND(_W.hwnd, w.ControlName)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                ElseIf w.AccessibleRole = AccessibleRole.ComboBox Then
                    Dim mi As COMBOBOXITEM = GetComboboxItemFromHWND(_W.hwnd, w.ControlName)
                    Dim r2 As Rectangle = GetWindowRectangle(_W.hwnd, False)
                    If mi.Text = w.ControlName AndAlso mi.Bounds <> Nothing Then
                        _W.Bounds = mi.Bounds
                        Return 0
                    End If
                End If
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Scores one accessibility candidate c against w and w2. c is either an IAccessible or a
        ''' child id of parent p. The constructed object is returned through a and its window handle
        ''' through h.
        ''' </summary>
        Private Function GetAForWI(ByVal c As Object, ByVal w As WindowInformation, ByVal w2 As WindowInformation, Optional ByVal p As Accessibility.IAccessible = Nothing, Optional ByRef a As AccessibleObject = Nothing, Optional ByRef h As Integer = -1, Optional ByVal Child As Integer = -1, Optional ByVal LogIndex As String = "") As Integer

            Dim pdoc As Boolean
            Dim i As Integer
            Dim p1 As Boolean
            Dim p2 As Boolean
            Dim p3 As Boolean
            Dim p4 As Boolean
            Dim s As String = ""
            Dim s2 As String = ""

            ' The same 1028-character buffer is reused for the window text and the class name.
            Dim sb As New StringBuilder(1028)

            Dim we As Boolean
            Dim w2e As Boolean
            Dim wi As WINDOWINFO = Nothing
            ' Only this branch reads the window text and class name. For a child id, s and s2 stay
            ' empty, so every comparison with ControlText or ControlWindowName sees "".
            If TypeOf c Is Accessibility.IAccessible Then

                ' The second argument flags Internet Explorer by process name.
                a = New AccessibleObject(CType(c, Accessibility.IAccessible), w.ProccessName = "iexplore.exe", Child, False)
                WindowFromAccessibleObject(CType(c, Accessibility.IAccessible), h)
                GetWindowText(h, sb, 1028)
                s = sb.ToString.Trim
                a.WindowText = s

                GetClassName(h, sb, 1028)
                GetWindowInfo(h, wi)
                s2 = sb.ToString.Trim
                a.ClassName = s2

            ElseIf p IsNot Nothing Then
                Try
                    ' A child whose role matches neither record is rejected early, except in
                    ' Chrome. If accRole throws, the exception is swallowed and the object is
                    ' built anyway.
                    If p.accRole(CType(c, Integer)) <> w2.Role AndAlso w.ProccessName.ToLower <> "chrome.exe" AndAlso p.accRole(CType(c, Integer)) <> w.Role Then
                        a = New AccessibleObject
                        Return -1
                    End If
                Catch
                End Try
                a = New AccessibleObject(p, False, CType(c, Integer), False)
                WindowFromAccessibleObject(p, h)
            Else
                ' With neither an IAccessible nor a parent, a is empty and h keeps the caller's
                ' value (-1 by default).
                a = New AccessibleObject
            End If

            ' Logging is wrapped so that a property read failing on a dead accessible object
            ' cannot abort the match.
            Try
                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.v=" & s, 1)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.v2=" & s2, 1)

                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.Name=" & a.Name, 1)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.Description=" & a.Description, 1)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.Bounds=" & a.Bounds.ToString, 1)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.Role=" & a.Role.ToString, 1)
            Catch
            End Try

            i = GetWindowIndex(h)
            a.WindowIndex = i

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: a.i=" & i.ToString & vbCrLf, 1)

            ' Description agreement with w; a title bar on w bypasses it.
            pdoc = (w.ControlDescription = a.Description OrElse w.Role = AccessibleRole.TitleBar)

            ' For Word the description test ignores case and a ".dotm" suffix. For example,
            ' "Report.dotm" and "report" both reduce to "report" and match. A pdoc that was
            ' already True stays True.
            If w IsNot Nothing AndAlso w.ProccessName <> Nothing AndAlso w.ProccessName.ToLower = "winword.exe" Then
                If pdoc = False AndAlso (w.ControlDescription = Nothing OrElse a.Description = Nothing OrElse w.ControlDescription.ToLower.Replace(".dotm", "") <> a.Description.ToLower.Replace(".dotm", "")) Then
                    pdoc = False
                Else
                    pdoc = True
                End If
            End If

            ' we means the candidate matches w: role or window class, name (unless w is a window),
            ' description, window index, window text and class. Most clauses are loosened by a
            ' non-empty recorded ControlName or by -1 indexes.
            we = ((TypeOf a.Role Is Integer AndAlso w.Role = a.Role) OrElse w.ControlWindowName = s2 OrElse
                  (w.AccessibleRole = AccessibleRole.Indicator AndAlso a.Role = AccessibleRole.ScrollBar AndAlso (w.Role <> AccessibleRole.ButtonDropDownGrid AndAlso w.ControlWindowName = s2 AndAlso s2 <> ""))) AndAlso
                 (a.Name = w.ControlName OrElse w.Role = AccessibleRole.Window) AndAlso pdoc AndAlso
                 (w.ControlWindowIndex = i OrElse w.ControlWindowIndex = -1 OrElse i = -1 OrElse w.ControlName <> "") AndAlso
                 (w.ControlText = s OrElse IgnoreNameForRole(w.Role) OrElse w.ControlName <> "") AndAlso
                 (w.ControlWindowName = s2 OrElse w.ControlName <> "" OrElse w2.ControlWindowName <> "" OrElse w.Role = a.Role)

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: we=" & we.ToString, 1)

            ' p1 to p4 test w2 separately for role or class, name, description with text, and
            ' class or parent context; w2e requires all four.
            p1 = (TypeOf a.Role Is Integer AndAlso w2.Role = a.Role) OrElse
                 ((w2.ControlWindowName = s2 AndAlso s2 <> "") AndAlso (w2.Role <> AccessibleRole.Window OrElse a.Role = AccessibleRole.Dialog OrElse a.Role = AccessibleRole.ComboBox))

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: p1=" & p1.ToString, 1)

            ' The name may be ignored for certain window classes, or for top-level windows with
            ' window, dialog or client roles.
            p2 = (w2.ControlName = a.Name OrElse (w2.ControlWindowName = s2 AndAlso IgnoreNameForClass(s2)) OrElse (GetParent(h) = 0 AndAlso IgnoreNameForRole(a.Role)))

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: p2=" & p2.ToString, 1)

            p3 = (w2.ControlDescription = a.Description AndAlso (w2.ControlText = s OrElse w2.ControlName <> ""))

            If w IsNot Nothing AndAlso w.ProccessName <> Nothing AndAlso w.ProccessName.ToLower = "winword.exe" Then
                ' Same Word-specific description relaxation as for pdoc, applied to w2.
                If p3 = False AndAlso (w2.ControlDescription = Nothing OrElse a.Description = Nothing OrElse w2.ControlDescription.ToLower.Replace(".dotm", "") <> a.Description.ToLower.Replace(".dotm", "")) Then
                    p3 = False
                Else
                    p3 = True
                End If
            End If

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: p3=" & p3.ToString, 1)

            p4 = (w2.ControlWindowName = s2 OrElse w2.ControlName <> "" OrElse (w2.Parent IsNot Nothing AndAlso w2.Parent.Role = AccessibleRole.Pane) OrElse IgnoreNameForRole(a.Role))

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: p4=" & p4.ToString, 1)


            w2e = (p1 AndAlso p2 AndAlso p3 AndAlso p4)

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(LogIndex & "  **** GetAForWI: w2e=" & w2e.ToString, 1)


            ' A w match needs non-empty bounds. If w and w2 are different records and both match
            ' while w is a plain window, the w2 result wins. For example, with we and w2e both
            ' True, bounds 10x20 and w.Role = Window, this is skipped and 1 is returned below.
            If we Then
                If a.Bounds.Size <> Size.Empty Then
                    If w Is w2 OrElse (Not w2e OrElse w.Role <> AccessibleRole.Window) Then
                        Return 0
                    End If
                End If
            End If

            If w2e Then
                ' When w and w2 are the same record, a w2 match also needs non-empty bounds.
                If w IsNot w2 OrElse a.Bounds.Size <> Size.Empty Then Return 1
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Returns the first element of _o that scores as a w2 match, or Nothing. No parent is
        ''' passed, so non-IAccessible elements always produce an empty object.
        ''' </summary>
        Private Function GetAForWI2(ByVal _o As Object(), ByVal w As WindowInformation, ByVal w2 As WindowInformation) As Object
            Dim c, i As Object
            For Each i In _o
                c = i
                If GetAForWI(c, w, w2) = 1 Then Return c
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns True for specific parent-role/child-role pairs, some only for Internet Explorer
        ''' or Firefox or when w and w2 are the same record. The Dialog case can return True
        ''' regardless of r2.
        ''' </summary>
        Private Function CheckChildrenForRole(ByVal r1 As Integer, ByVal r2 As Integer, ByVal w As WindowInformation, ByVal w2 As WindowInformation) As Boolean
            Select Case r1
                Case AccessibleRole.Window, AccessibleRole.ToolBar
                    If r2 = AccessibleRole.MenuItem OrElse (r2 = AccessibleRole.Window AndAlso w.ProccessName = "iexplore.exe") Then Return True
                Case AccessibleRole.Client
                    If r2 = AccessibleRole.List OrElse (r2 = AccessibleRole.Client AndAlso w.ProccessName = "iexplore.exe") OrElse (r2 = AccessibleRole.Window AndAlso w Is w2) Then Return True
                Case AccessibleRole.MenuPopup
                    If r2 = AccessibleRole.MenuItem Then Return True
                Case AccessibleRole.Pane, AccessibleRole.PropertyPage
                    If r2 = AccessibleRole.Window AndAlso w.ProccessName.ToLower = "firefox.exe" Then Return True
                Case AccessibleRole.Dialog
                    If (r2 = AccessibleRole.PushButton AndAlso w Is w2) OrElse (w.Role = AccessibleRole.ComboBox AndAlso (w Is w2 OrElse w Is w2.Child)) OrElse w2.Role = AccessibleRole.Client Then Return True
                Case AccessibleRole.Link
                    If r2 = AccessibleRole.Text Then Return True
                Case AccessibleRole.List
                    If r2 = AccessibleRole.ListItem OrElse r2 = AccessibleRole.PushButton Then Return True
                Case AccessibleRole.Outline
                    If w2 Is w Then Return True
                Case AccessibleRole.ComboBox
                    If r2 = AccessibleRole.StaticText OrElse r2 = AccessibleRole.PushButton Then Return True
                Case AccessibleRole.SpinButton
                    If r2 = AccessibleRole.Text Then Return True
                Case AccessibleRole.PageTabList
                    If r2 = AccessibleRole.PageTab Then Return True

                Case Else

            End Select

            Return False
        End Function


        ''' <summary>
        ''' Window classes whose candidates may skip the w2 name comparison in GetAForWI.
        ''' </summary>
        Private Function IgnoreNameForClass(ByVal c1 As String) As Boolean
            Select Case c1
                Case "rctrl_renwnd32", "#32770"
                    Return True
                Case "_WwB"
                    Return True
                Case "CabinetWClass", "ShellTabWindowClass"
                    Return True
                Case "mdiClass"
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Roles for which a recorded name or text need not match exactly.
        ''' </summary>
        Private Function IgnoreNameForRole(ByVal i As Integer) As Boolean
            Select Case i
                Case AccessibleRole.Window, AccessibleRole.Dialog
                    'e.g. MessageBox, may have several children which are all static text
                    Return True
                Case AccessibleRole.Client
                    Return True

                Case Else
                    Return False
            End Select
        End Function

#End Region


#Region " IsSameProcess, IsSameWindow, IsVisible "

        ''' <summary>
        ''' Tests whether the window under p belongs to the process recorded in wi. With no window
        ''' there, only an Explorer record passes.
        ''' </summary>
        Public Function IsSameProcess(ByVal p As Point, ByVal wi As WindowInformation) As Boolean

            Dim h As Integer = WindowFromPoint(p.X, p.Y)
            Dim i As Integer = GetProcessID(h)
            Dim _ProccessName As String
            If h = 0 Then
                Return (wi.ProccessName.ToLower = "explorer.exe")
            Else
                _ProccessName = wi.ProccessName.ToLower
            End If
            ' Process names carry no extension, so ".exe" is stripped. For example, "Notepad.EXE"
            ' becomes "notepad".
            If _ProccessName.EndsWith(".exe") Then _ProccessName = _ProccessName.Substring(0, _ProccessName.LastIndexOf(".exe"))
            Dim pr As Process
            pr = Diagnostics.Process.GetProcessById(i)
            If pr IsNot Nothing AndAlso pr.ProcessName.ToLower = _ProccessName Then
                Return True
            Else
                ' Fallback: scan every process of that name for the id found at the point.
                For Each pr In Diagnostics.Process.GetProcessesByName(_ProccessName)
                    If pr.Id = i Then Return True
                Next
            End If

            ' Records for these exact SAP GUI process names are accepted whatever window lies
            ' under the point.
            If wi.ProccessName.Trim = "sapgui60" Then Return True
            If wi.ProccessName.Trim = "sapgui70" Then Return True

            Return False

        End Function

        Public Function IsVisible(ByVal h As Integer) As Boolean
            Dim r2 As Rectangle = GetWindowRectangle(h, False)
            Dim wi As New WINDOWINFO
            GetWindowInfo(h, wi)

            ' Invisible when there is no window rectangle or when the WS_VISIBLE bit is clear;
            ' OR-ing the bit changes dwStyle only if it was missing.
            If r2 = Nothing OrElse (wi.dwStyle <> (wi.dwStyle Or WS_VISIBLE)) Then
                Return False
            End If

            Return True

        End Function


        ''' <summary>
        ''' The window under p must belong to the recorded process and either be h itself or have
        ''' the class recorded for w or for w's parent.
        ''' </summary>
        Public Function IsSameWindow(ByVal p As Point, ByVal h As Integer, ByVal w As WindowInformation) As Boolean

            Dim i As Integer = WindowFromPoint(p.X, p.Y)
            Dim sc As String = GetClassName(i)

            If IsSameProcess(p, w) = False Then
                Return False
            End If

            If h = i OrElse w.ControlWindowName = sc OrElse (w.Parent IsNot Nothing AndAlso w.Parent.ControlWindowName = sc) Then

            Else
                Return False
            End If

            Return True

        End Function

#End Region


        ''' <summary>
        ''' Reads the value of the named child, trying accValue with CHILDID_SELF (0) and then
        ''' without an argument. The result is "" when the child is not found or both reads fail.
        ''' </summary>
        Public Shared Function GetIAccChildValueFromName(ByVal pac As Object, ByVal Name As String) As String
            Dim iac As Accessibility.IAccessible = GetIAccChildFromName(pac, Name, True)
            Dim result As String = ""
            If iac IsNot Nothing Then
                Try
                    result = iac.accValue(0)
                Catch ex As Exception
                    Try
                        result = iac.accValue()
                    Catch
                    End Try
                End Try
            End If
            Return result
        End Function


        ''' <summary>
        ''' Search state shared by both GetClass overloads: the lowercased class name and the
        ''' handles found. Each call of the public overload resets both fields.
        ''' </summary>
        Private Shared _GetClass As String
        Private Shared _GetClassHwnd As List(Of Integer)


        ''' <summary>
        ''' Collects the handles of windows with class c, compared case-insensitively, that belong
        ''' to hwnd's process. Top-level windows of every thread are enumerated with lparam 0. Any
        ''' failure is swallowed and the handles found so far are returned.
        ''' </summary>
        Private Shared Function GetClass(ByVal c As String, ByVal hwnd As Integer) As Integer()

            _GetClass = c.ToLower
            _GetClassHwnd = New List(Of Integer)

            Dim _ProcID As Integer = 0
            GetWindowThreadProcessId(hwnd, _ProcID)
            Dim ptoc As Process

            Try
                ptoc = Diagnostics.Process.GetProcessById(_ProcID)
                If ptoc IsNot Nothing Then
                    For Each t As ProcessThread In Process.GetProcessById(_ProcID).Threads
                        EnumThreadWindows(t.Id, AddressOf GetClass, 0)
                    Next t
                Else
                    ' Used only if no process object is obtained; it searches hwnd's descendants
                    ' with lparam 1, so the callback does not recurse again.
                    EnumChildWindows(hwnd, AddressOf GetClass, 1)
                End If
            Catch
            End Try

            Return _GetClassHwnd.ToArray
        End Function
        ''' <summary>
        ''' Enumeration callback that records matching handles once each. It returns True to
        ''' continue enumeration; after an exception it logs and returns False, which stops the
        ''' current enumeration.
        ''' </summary>
        Private Shared Function GetClass(ByVal hwnd As Integer, ByVal lparam As Integer) As Boolean

            Try

                If GetClassName(hwnd).ToLower = _GetClass AndAlso Not _GetClassHwnd.Contains(hwnd) Then _GetClassHwnd.Add(hwnd)

                ' Only top-level windows (lparam 0) start a child enumeration. EnumChildWindows
                ' already visits all descendants, so deeper levels need no further recursion.
                If lparam < 1 Then EnumChildWindows(hwnd, AddressOf GetClass, lparam + 1)

                Return True
            Catch ex As Exception

                If (Log IsNot Nothing AndAlso Log.On) Then Log.Add("  ERROR: GetClass: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)

            End Try

            Return False

        End Function

    End Class

End Namespace
