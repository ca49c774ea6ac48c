' Finds the screen rectangle and window handle of a recorded control, described by a
' WindowInformation chain running down to the target, by searching live windows.
' GetRectFromWIEnumCallback, the enumeration callback, keeps visible windows with a non-empty
' rectangle and passes each one to GetRectFromWIEnumCallback2. That method uses one of three
' searches: handle matching through GetHForWI, a Java lookup through _JAB, or a walk of the
' accessibility tree in GetRectFromObject and GetRectFromObjects. They share the _RectChildWindow
' fields. The search ends once _RectChildWindowData holds a rectangle and handle, and the
' callbacks then return False to stop enumerating. Helpers bring windows forward and read window
' rectangles.
Imports System.Drawing
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.Math
Imports System.ComponentModel
Imports Microsoft.Win32
Imports EventLog = RalsaVia.Classes.EventLog
Imports RalsaVia.Virtualization
Imports System.Web.HttpUtility

Namespace Classes
Partial Public Class Monitor

#Region "Alternative Process Names"
    ''' <summary>
    ''' Returns the given process name first, followed by any other names listed for it. Only one
    ''' name in the Select, compared case-insensitively, has an extra entry, so every other name
    ''' yields a one-element array.
    ''' </summary>
    Private Function GetAlternativeProcessNames(ByVal Process As String) As String()
        Dim retval As String() = New String() {Process}

        Select Case Process.ToLower
            Case "myob.exe"
                ' ReDim takes an upper bound, so passing the current Length grows the array by
                ' one. A one-element array (upper bound 0) becomes two elements, and the new last
                ' slot receives the extra name.
                ReDim Preserve retval(retval.Length)
                retval(retval.Length - 1) = "myobp.exe"
            Case Else

        End Select

        Return retval
    End Function
#End Region

#Region "GetRectFromWIFindJava"

    ''' <summary>
    ''' Six nested callbacks search for a Java window at most six levels deep. Each level tests the
    ''' window with _JAB.IsJava and records a hit in _RectChildWindowJava; otherwise it enumerates
    ''' that window's children with the next callback. _RectChildWindowJava must be zero before the
    ''' search begins, or the first window ends it.
    ''' </summary>
    Private Function GetRectFromWIFindJavaEnumCallback(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        Else
            EnumChildWindows(h, AddressOf GetRectFromWIFindJavaEnumCallback2, 0)
        End If

        ' Returning False ends the enumeration once a Java window has been recorded. While the
        ' field is still zero, the search goes on to the next window.
        Return _RectChildWindowJava = 0
    End Function

    Private Function GetRectFromWIFindJavaEnumCallback2(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        Else
            EnumChildWindows(h, AddressOf GetRectFromWIFindJavaEnumCallback3, 0)
        End If

        Return _RectChildWindowJava = 0
    End Function

    Private Function GetRectFromWIFindJavaEnumCallback3(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        Else
            EnumChildWindows(h, AddressOf GetRectFromWIFindJavaEnumCallback4, 0)
        End If

        Return _RectChildWindowJava = 0
    End Function

    Private Function GetRectFromWIFindJavaEnumCallback4(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        Else
            EnumChildWindows(h, AddressOf GetRectFromWIFindJavaEnumCallback5, 0)
        End If

        Return _RectChildWindowJava = 0
    End Function

    Private Function GetRectFromWIFindJavaEnumCallback5(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        Else
            EnumChildWindows(h, AddressOf GetRectFromWIFindJavaEnumCallback6, 0)
        End If

        Return _RectChildWindowJava = 0
    End Function

    ''' <summary>
    ''' The sixth level only tests the window and does not descend further, which caps the search
    ''' depth.
    ''' </summary>
    Private Function GetRectFromWIFindJavaEnumCallback6(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        'Look for a Java window
        If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
            _RectChildWindowJava = h
        End If

        Return _RectChildWindowJava = 0
    End Function
#End Region

#Region "GetRectFromWI"
    ''' <summary>
    ''' Enumeration callback for candidate windows: True continues with the next window. It returns
    ''' False once GetRectFromWIEnumCallback2 has filled _RectChildWindowData, so that field must be
    ''' Nothing when enumeration starts, or the first accepted window ends the search.
    ''' </summary>
    Private Function GetRectFromWIEnumCallback(ByVal h As Integer, ByVal lparam As Integer) As Boolean
        Dim wi As New WINDOWINFO
        GetWindowInfo(h, wi)

        Dim p As Integer = GetParent(h)

        If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: h: " & h.ToString, 1)
        ' Accepts a window only if its WS_VISIBLE bit is set and its outer rectangle has positive
        ' width and height. OR-ing a set bit in leaves dwStyle unchanged, which is how the bit is
        ' tested here.
        If wi.dwStyle = (wi.dwStyle Or WS_VISIBLE) AndAlso wi.rcWindow.Right - wi.rcWindow.Left > 0 AndAlso wi.rcWindow.Bottom - wi.rcWindow.Top > 0 Then
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: Accepted", 1)

            Dim ProcessName As String = GetProcessName(h)
            ' For processes that ActivateWindowForBalloontip selects, the window is raised, moved
            ' one pixel left and straight back to its measured position, and then sent a message
            ' before the search runs on it.
            If ActivateWindowForBalloontip(ProcessName.ToLower, "") = True Then
                BringWindowToFront(h)
                Dim r As Rectangle = GetWindowRectangle(h)

                SetWindowPos(h, Nothing, r.X - 1, r.Y, r.Width, r.Height, Nothing)
                SetWindowPos(h, Nothing, r.X, r.Y, r.Width, r.Height, Nothing)

                SendMessage(h, [Shared].SetHiLoWord(0, 6), 2, h)
            End If

            Dim ClassName As String = GetClassName(h)
            ' _RectChildWindowInfo2 is cleared so that GetRectFromWIEnumCallback2 starts matching
            ' again from the top-level WindowInformation for this window.
            _RectChildWindowChild = (h <> _RectChildWindowMain)
            _RectChildWindowInfo2 = Nothing


            ' A zero handle has its children enumerated through GetRectFromWIEnumCallback2; any
            ' other handle is passed to it directly with lparam 0.
            If h = Nothing Then
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: h=0", 1)
                EnumChildWindows(h, AddressOf GetRectFromWIEnumCallback2, 0)
            Else
                GetRectFromWIEnumCallback2(h, 0)
            End If

            If _RectChildWindowData IsNot Nothing Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Tries to locate the recorded control inside window h, using the WindowInformation in
    ''' _RectChildWindowInfo. On success it stores the rectangle and handle in _RectChildWindowData
    ''' and returns False, which also stops any EnumChildWindows that called it. True lets
    ''' enumeration continue.
    ''' </summary>
    Private Function GetRectFromWIEnumCallback2(ByVal h As Integer, ByVal lparam As Integer) As Boolean

        Try
            ' The main window is skipped unless lparam is -1. Every call in this file passes 0 or
            ' Nothing, so within it the main window is always skipped.
            If h = _RectChildWindowMain AndAlso lparam <> -1 Then
                Return True
            End If

            Dim w As WindowInformation = _RectChildWindowInfo
            Dim r As New Rectangle
            Dim ClassName As String = GetClassName(h)

            ' Handle matching is chosen when UseAlternativeCapture accepts either the recorded
            ' window name or the live class name of h.
            If UseAlternativeCapture(w.ProccessName, w.ProccessDescription, w.ControlWindowName, False, False) OrElse UseAlternativeCapture(w.ProccessName, w.ProccessDescription, ClassName, False, False) Then

                '*****************************
                '*****************************
                '*****************************
                'ALTERNATIVE CAPTURE METHOD
                '*****************************
                '*****************************
                '*****************************
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: UAC = true", 1)
                Dim w2 As WindowInformation = GetWIFromHWND(h, 0, 0, Nothing)

                If _RectChildWindowInfo2 Is Nothing Then
                    _RectChildWindowInfo2 = w.TopLevelWindowInformation
                End If

                ' The level's ControlName is saved before GetHForWI and written back afterwards,
                ' so whatever GetHForWI does to it does not outlast the call.
                Dim a As String = ""
                If _RectChildWindowInfo2 IsNot Nothing Then
                    a = _RectChildWindowInfo2.ControlName
                End If

                Dim v As Integer = GetHForWI(w2, w, _RectChildWindowInfo2)

                If _RectChildWindowInfo2 IsNot Nothing Then
                    _RectChildWindowInfo2.ControlName = a
                End If

                Dim wc As WindowInformation = _RectChildWindowInfo2.Child
                ' When no match is found (-1), further child levels whose window name contains '#'
                ' are tried in turn. The first one that matches becomes the current level.
                While (v = -1) AndAlso (wc IsNot Nothing) AndAlso (wc.ControlWindowName.Contains("#"))
                    v = GetHForWI(w2, w, wc)

                    If v <> -1 Then
                        _RectChildWindowInfo2 = wc
                        Exit While
                    End If

                    wc = wc.Child
                End While

                If v = 0 Then
                    '***********
                    'sometimes the w2 window is bigger than w and thus a smaller part of w2 is actually hidden behind other windows
                    'v = 0 indicates that child window h is actually behind other windows
                    '***********
                    'We just want bounding rectangle for w2 and not an exact rectangle that fits child window h
                    '**********
                    r = w2.Bounds
                    _RectChildWindowHandle = h
                ElseIf v = 1 Then
                    ' v = 1: the search moves one WindowInformation level down and enumerates h's
                    ' children with this same method. It then restores the level so that later
                    ' sibling windows are compared against it again.
                    Dim wi2 As WindowInformation = _RectChildWindowInfo2
                    _RectChildWindowInfo2 = _RectChildWindowInfo2.Child
                    EnumChildWindows(h, AddressOf GetRectFromWIEnumCallback2, 0)
                    _RectChildWindowInfo2 = wi2
                    If _RectChildWindowData IsNot Nothing Then
                        Return False
                    End If
                End If
            Else

                '**************
                'JAVA
                '**************
                If _JAB IsNot Nothing AndAlso _JAB.IsJava(h) Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: JAB = true", 1)
                    ' Java path: the rectangle comes from GetRectFromJava, and the handle is h
                    ' itself.
                    r = GetRectFromJava(h, w, w.TopLevelWindowInformation)
                    _RectChildWindowHandle = h
                    '**************
                    '_RectChildWindowInfoFindJava IS USED TO FIND THE JAVA WINDOW IF THE WINDOW SPECIFIED ISN'T A FRIEND CONTROL THAT CONTAINS A SPECIFIC JAVA WINDOW
                ElseIf _RectChildWindowInfoFindJava = True Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: FindJAB = true", 1)
                    ' With _RectChildWindowInfoFindJava set, a non-Java window is not matched
                    ' itself. Its children are enumerated instead, so a Java window below it can
                    ' be found.
                    EnumChildWindows(h, AddressOf GetRectFromWIEnumCallback2, 0)
                Else
                    '*******************
                    'ACC
                    '**************
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback: ACC = true", 1)
                    Dim p As Accessibility.IAccessible = Nothing
                    ' OBJID_WINDOW asks for the window object itself, and the GUID is the
                    ' IAccessible interface id.
                    AccessibleObjectFromWindow(h, Enums.Accessible.OBJID_WINDOW, New Guid("618736E0-3C3D-11CF-810C-00AA00389B71"), p)

                    Dim DepthLocal As Integer = 0

                    ' Accessibility path: the window's IAccessible object is the root of the walk,
                    ' which starts at depth 0 with the top-level WindowInformation as the current
                    ' level. GetRectFromObject sets _RectChildWindowHandle itself.
                    r = GetRectFromObject(p, w, w.TopLevelWindowInformation, DepthLocal)

                End If
            End If

            '*******************
            'BOTH
            '**************
            If r <> Nothing Then
                ' r <> Nothing compares with the default Rectangle, so any rectangle with a
                ' non-zero coordinate or size counts as found. One at (0,0) with size 0x0 does
                ' not, and enumeration continues.
                _RectChildWindowData = New Object() {r, _RectChildWindowHandle}
                Return False
            End If
            '*******************

        Catch ex As Exception
            ' An exception is logged and returns False, which stops the enumeration without a
            ' result.
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** GetRectFromWIEnumCallback2: ERROR: " & ex.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the outer rectangle of window h in screen coordinates. When the optional flag is set
    ''' and the virtualization client reports support, the rectangle comes from that client instead,
    ''' and a Nothing reply becomes an empty Rectangle.
    ''' </summary>
    Public Function GetWindowRectangle(ByVal h As Integer, Optional ByVal Citrix As Boolean = False) As Rectangle
        If Citrix AndAlso RalsaVia.Virtualization.Citrix.Client.Supported Then
            Dim retval = RalsaVia.Virtualization.Citrix.Client.Call(New Object() {h, False})
            If retval Is Nothing Then Return Nothing
            Return CType(retval, Rectangle)
        End If

        Dim r As New RECT
        GetWindowRect(h, r)

        ' RECT holds edges while Rectangle holds a size: left 10, top 20, right 110, bottom 70
        ' gives Rectangle(10, 20, 100, 50).
        Return New Rectangle(r.Left, r.Top, (r.Right - r.Left), (r.Bottom - r.Top))
    End Function

    ''' <summary>
    ''' Raises the main window of the first process with this name, unless one of them already owns
    ''' the foreground window. Name is matched as Process.GetProcessesByName matches it, without the
    ''' file extension. With no such process nothing happens.
    ''' </summary>
    Public Sub BringProcessToFront(ByVal Name As String)
        Dim h As Integer = GetForegroundWindow
        Dim HPID As Integer = GetProcessID(h)
        Dim PList() As Process = Process.GetProcessesByName(Name)
        For Each p As Process In PList
            If p.Id = HPID Then
                Return
            End If
        Next

        ' The process list is read again, and Exit For limits the raise to its first entry.
        PList = Process.GetProcessesByName(Name)
        For Each p As Process In PList
            BringWindowToFront(p.MainWindowHandle)
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Raises h only when it belongs to a different process than the current foreground window, so
    ''' switching between windows of the same process is left alone.
    ''' </summary>
    Public Sub BringProcessToFront(ByVal h As Integer)
        Dim h2 As Integer = GetForegroundWindow
        Dim PID As Integer = GetProcessID(h)
        Dim PID2 As Integer = GetProcessID(h2)

        If PID2 <> PID Then
            BringWindowToFront(h)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if h is already the foreground window. Otherwise it briefly shows a form of
    ''' this process before calling SetForegroundWindow, so that this process is the foreground one
    ''' when it asks Windows to activate another window.
    ''' </summary>
    Public Sub BringWindowToFront(ByVal h As Integer)
        Dim h2 As Integer = GetForegroundWindow
        If h2 <> h Then
            ' The form has zero size, no border, no taskbar button and zero opacity, so nothing
            ' appears on screen; it is disposed as soon as Show returns.
            Dim f As New Form
            f.ClientSize = New Size(0, 0)
            f.ShowInTaskbar = False
            f.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            f.Opacity = 0
            f.Show()
            f.Dispose()

            SetForegroundWindow(h)
        End If
    End Sub

    ''' <summary>
    ''' Tries GetRectFromObject on each child in order and returns the first non-empty rectangle, or
    ''' an empty one if none matches. Depth is passed by reference, so each child search receives
    ''' the caller's counter.
    ''' </summary>
    Private Function GetRectFromObjects(ByVal o() As Object, ByVal w As WindowInformation, ByVal w2 As WindowInformation, ByRef Depth As Integer, ByVal p As Accessibility.IAccessible) As Rectangle
        For Each o2 As Object In o
            Try
                Dim retval As Rectangle = GetRectFromObject(o2, w, w2, Depth, p)

                If retval <> Nothing Then
                    Return retval
                End If
            Catch ex As ThreadAbortException
                ' A thread abort ends the whole search at once with an empty rectangle instead of
                ' trying further children.
                Return Nothing
            Catch ex As Exception
                ' Any other failure on one child is logged, and the loop moves on to the next
                ' child.
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetRectFromObjects: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches accessible object c against the current WindowInformation level w2; w is the
    ''' recorded target and p the parent of c. The v returned by GetAForWI drives the loop below. A
    ''' 0 with a non-zero size is a match whose bounds are returned, while a 1 or one of several
    ''' other conditions leads into a search of c's children. An empty rectangle means no match.
    ''' </summary>
    Private Function GetRectFromObject(ByVal c As Object, ByVal w As WindowInformation, ByVal w2 As WindowInformation, ByRef Depth As Integer, Optional ByVal p As Accessibility.IAccessible = Nothing) As Rectangle
        Dim DebugStr As String = ""
        Dim retval As New Rectangle

        Try
            '*************
            If Log IsNot Nothing AndAlso Log.On Then
                ' Log indentation only: one tab per ancestor of w2, so a level with two ancestors
                ' logs with two tabs.
                Dim ww2 As WindowInformation
                ww2 = w2.Parent
                While (ww2 IsNot Nothing)
                    DebugStr &= vbTab
                    ww2 = ww2.Parent
                End While
            End If

            '***** GetAForWI
            Dim a As AccessibleObject = Nothing
            Dim v As Integer
            Dim h As Integer = -1

            ' GetAForWI fills a and h and returns v. This call passes -1, while the toolbar check
            ' further down passes 1.
            v = GetAForWI(c, w, w2, p, a, h, -1, DebugStr)

            If a IsNot Nothing Then
                retval = a.Bounds
            End If

            ' For a MenuItem in pdfplus.exe, the size is taken from the recorded bounds. The
            ' position is shifted by the item's recorded offset from its parent. For example, with
            ' a.Bounds.X 300, recorded X 150 and parent X 100, the result's X becomes 350. Setting
            ' v to 0 makes the loop below return this rectangle as the match.
            If w Is w2.Child Then
                If w.Role = AccessibleRole.MenuItem Then
                    If v = 1 OrElse (w2.Parent IsNot Nothing AndAlso a.Bounds.Size = w2.Parent.Bounds.Size) Then
                        If a.Bounds.Size <> Nothing AndAlso w.ProccessName <> Nothing AndAlso w.ProccessName.ToLower = "pdfplus.exe" Then
                            v = False
                            retval.Size = w.Bounds.Size
                            If w2.Parent IsNot Nothing AndAlso a.Bounds.Size = w2.Parent.Bounds.Size Then
                                retval.Offset(w.Bounds.X - w2.Parent.Bounds.X, w.Bounds.Y - w2.Parent.Bounds.Y)
                            Else
                                retval.Offset(w.Bounds.X - w.Parent.Bounds.X, w.Bounds.Y - w.Parent.Bounds.Y)
                            End If
                        End If
                    End If
                End If
            End If

            If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: v=" & v.ToString & vbCrLf, 1)

            ' Three flags force a descent into the children regardless of v. ff1 is set for an
            ' object whose string role begins with 'browser' under a Window level. ffpm is set for
            ' an object named 'web contents…' in the process name tested. ffm is set when parent p
            ' has such a name and w2 has at least two ancestors.
            Dim ff1 As Boolean = (TypeOf a.Role Is String AndAlso a.Role.ToString.ToLower.StartsWith("browser") AndAlso w2.Role = AccessibleRole.Window)
            Dim ffpm As Boolean = (w.ProccessName <> Nothing AndAlso w.ProccessName.ToLower = "chrome.exe" AndAlso a.Name <> Nothing AndAlso a.Name.ToString.ToLower.StartsWith("web contents") AndAlso w2.Role = AccessibleRole.Window)
            Dim ffm As Boolean = (w.ProccessName <> Nothing AndAlso w.ProccessName.ToLower = "chrome.exe" AndAlso p IsNot Nothing AndAlso p.accName(0) <> Nothing AndAlso p.accName(0).ToLower.ToLower.StartsWith("web contents") AndAlso w2.Parent IsNot Nothing AndAlso w2.Parent.Parent IsNot Nothing)
            '*************
            'Easily fixes the situation in Firefox (version 3.0x - haven't check to what point this problem is persistant) where the properties listed on the outer most pane are actually 1 heiarchy level too low
            'so the menu doesn't show up.

            'In the case of Firefox, the following error situation was given:

            '0: Type = MENU_ITEM:ACC iRole=12, Name = Window, Position = 368, 61, Size = 25, 25, iSelectedItem = False
            'Parent = 1: Type = PANE_ITEM:ACC iRole=9, Name = Bookmarks Toolbar, Position = 0, 123, Size = 243, 528, iSelectedItem = True:
            '    Parent = 2: Type = APPLICATION_ITEM:WI Window Class Name = MozillaUIWindowClass, Window Text = Bookmarks Toolbar - Mozilla Firefox, Name = firefox.exe, Position = 0, 0, Size = 1024, 768

            '{Window}.{Bookmarks Toolbar}.{Firefox}
            '****
            If ffm Then
                ' With ffm, the current level moves up one step and v is set to 1, so the children
                ' of c are compared against the parent level.
                w2 = w2.Parent
                v = 1
            End If
            '****

            While True
                ' Match branch: the reported handle is the window under the top-left corner of the
                ' bounds. For example, bounds at (200, 150) use WindowFromPoint(200, 150).
                If v = 0 AndAlso a.Bounds.Size <> New Size(0, 0) Then
                    If _RectChildDebugCrawl Then RaiseEvent CrawlEvent(a, w2, p, v)

                    _RectChildWindowHandle = WindowFromPoint(a.Bounds.X, a.Bounds.Y)
                    Dim HPID As Integer = GetProcessID(_RectChildWindowHandle)
                    ' The handle falls back to h when the point finds no window, finds a window of
                    ' this process, or when the process of _RectChildWindowChild differs from that
                    ' of h.
                    If HPID = Process.GetCurrentProcess.Id OrElse _RectChildWindowHandle = Nothing OrElse (GetProcessID(_RectChildWindowChild) <> GetProcessID(h)) Then
                        _RectChildWindowHandle = h
                    End If
                    Return retval
                ElseIf (v = 1) OrElse (p Is Nothing) OrElse ff1 OrElse ffpm OrElse ffm OrElse (TypeOf a.Role Is Integer AndAlso CheckChildrenForRole(a.Role, w2.Role, w, w2)) OrElse (_RectChildDebugCrawl > 0 AndAlso Depth < _RectChildDebugCrawl) Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: v=1 or p or ff1 or ccfr", 1)

                    ' Only an IAccessible object has children to walk here; for any other c the
                    ' branch just leaves the loop.
                    If TypeOf c Is Accessibility.IAccessible Then
                        If _RectChildDebugCrawl Then RaiseEvent CrawlEvent(a, w2, p, v)

                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: c is ACC", 1)
                        '*************
                        Dim objChildren() As Object = GetAccessibleChildren(c)
                        Dim w3 As WindowInformation

                        ' w3 is the level the children are matched against: normally the next
                        ' level down, or Nothing once w2 is already the target w. For the process
                        ' name tested below, a Pane or PropertyPage under a Window level keeps w3
                        ' at w2, and so does a missing next level.
                        w3 = w2.Child
                        If w2 Is w Then w3 = Nothing

                        If (w.ProccessName.ToLower = "firefox.exe" AndAlso w2.Role = AccessibleRole.Window AndAlso TypeOf a.Role Is Integer AndAlso (a.Role = AccessibleRole.Pane OrElse a.Role = AccessibleRole.PropertyPage)) OrElse w3 Is Nothing Then
                            w3 = w2
                        ElseIf w2.Role = AccessibleRole.Window Then
                            ' Under a Window level, a child that GetAForWI2 picks out is followed
                            ' directly by recursion. This is skipped when DontAutoCheckForRole
                            ' rejects the role pair or for the process name excluded here. An
                            ' exception in that recursion returns the current retval.
                            Dim ach As Object = GetAForWI2(objChildren, w, w2)
                            If ach IsNot Nothing AndAlso Not DontAutoCheckForRole(w3.Role, a.Role) AndAlso w.ProccessName <> "chrome.exe" Then
                                Try
                                    Return GetRectFromObject(ach, w, w2, Depth, c)
                                Catch ex As Exception
                                    Return retval
                                End Try
                            End If
                        ElseIf w2.Role = AccessibleRole.MenuItem AndAlso p Is Nothing AndAlso w3.Child IsNot Nothing AndAlso w3.Child.Role = AccessibleRole.Client Then
                            w3 = w3.Child
                        End If

                        ' A Link object under a Text level keeps w3 unchanged. Otherwise, a
                        ' missing w3, or v = -1 at a List or PushButton level, makes the children
                        ' match against w2 itself.
                        If p IsNot Nothing AndAlso w2.Role = AccessibleRole.Text AndAlso TypeOf a.Role Is Integer AndAlso a.Role = AccessibleRole.Link Then
                        ElseIf w3 Is Nothing OrElse (v = -1 AndAlso (w2.Role = AccessibleRole.List OrElse w2.Role = AccessibleRole.PushButton)) Then
                            w3 = w2
                        End If

                        ' Depthlocal2 is the number of levels below w2 plus two: a w2 with no
                        ' child gives 2, and one with two descendants gives 4. A smaller value
                        ' means a level closer to the target.
                        Dim w3t As WindowInformation = w2
                        Dim Depthlocal2 As Integer = 1
                        While Not w3t Is Nothing
                            w3t = w3t.Child
                            Depthlocal2 += 1
                        End While

                        ' The nearest level reached so far, with its bounds and handle, is kept in
                        ' the _RectChildWindowClosest fields. They change only when a strictly
                        ' nearer level is seen.
                        If Depthlocal2 < _RectChildWindowClosesti Then
                            _RectChildWindowClosestWI = w2
                            _RectChildWindowClosesti = Depthlocal2
                            _RectChildWindowClosestData = New Object() {a.Bounds, h}
                        End If
                        '*************
                        DebugStr = DebugStr & vbTab

                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ProccessName = " & w3.ProccessName, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ProccessDescription = " & w3.ProccessDescription, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ControlText = " & w3.ControlText, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ControlName = " & w3.ControlName, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ControlRole= " & w3.ControlName, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ControlDescription = " & w3.ControlDescription, 1)
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: _w2.ControlWindowName = " & w3.ControlWindowName & vbCrLf, 1)

                        ' Depth is raised for the child search and restored afterwards, so each
                        ' sibling sees the depth of its own level; the debug crawl limit compares
                        ' against it.
                        Dim d As Integer = Depth
                        Depth += 1
                        Dim retval2 As Rectangle = GetRectFromObjects(objChildren, w, w3, Depth, c)
                        Depth = d

                        If retval2 <> Nothing Then
                            Return retval2
                        End If

                        ' This case applies when the children failed while crawling up at the
                        ' target or its parent. A Text target inside a Link whose trimmed name
                        ' contains the target's trimmed name (for example 'Help' inside 'Help
                        ' topics') returns retval, the bounds found for this object.
                        If v = 1 AndAlso (w2 Is w OrElse w2 Is w.Parent) Then
                            If w.AccessibleRole = AccessibleRole.Text AndAlso w.Parent.AccessibleRole = AccessibleRole.Link AndAlso (w.Parent.ControlName <> Nothing) AndAlso (w.ControlName <> Nothing) Then
                                If w.Parent.ControlName.Trim.Contains(w.ControlName.Trim) Then
                                    '***
                                    'Span is a subset of link
                                    '***
                                    _RectChildWindowHandle = WindowFromPoint(a.Bounds.X, a.Bounds.Y)
                                    Dim HPID As Integer = GetProcessID(_RectChildWindowHandle)
                                    If HPID = Process.GetCurrentProcess.Id OrElse _RectChildWindowHandle = Nothing OrElse (GetProcessID(_RectChildWindowChild) <> GetProcessID(h)) Then
                                        _RectChildWindowHandle = h
                                    End If
                                    Return retval
                                End If
                            End If
                        End If

                        ' Crawling up at a non-Dialog level, or at any List level, asks for the
                        ' accessible object at the top-left of these bounds. Its children are then
                        ' searched against w3, which can reach objects that are not children of c.
                        If (v = 1 AndAlso w2.Role <> AccessibleRole.Dialog) OrElse w2.Role = AccessibleRole.List Then

                            If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: v = 1 and w2 != 18 or w2 != 33", 1)

                            '************
                            'This is used to crawl up the tree
                            'v = 1 indicates we are crawling up the tree and w2 is the parent of w

                            Dim rp As Accessibility.IAccessible = Nothing
                            Dim rpo As Object = Nothing
                            AccessibleObjectFromPoint(a.Bounds.X, a.Bounds.Y, rp, rpo)
                            '************

                            '************
                            'rp now contains the found accessible object with the same coords
                            If rp IsNot Nothing Then
                                objChildren = GetAccessibleChildren(rp)
                                retval2 = GetRectFromObjects(objChildren, w, w3, Depth, rp)

                                If retval2 <> Nothing Then
                                    Return retval2
                                End If
                            End If
                            '************
                        ElseIf (p Is Nothing) OrElse (w2.Role = AccessibleRole.Dialog) Then

                            ' With no parent object or at a Dialog level, w3 moves one more level
                            ' down and the same children are searched again against it. This
                            ' covers items that the recording treats as siblings.
                            If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: p Is Nothing or w2 = 18", 1)

                            '*************
                            'a window in vbrecorder will have 1 peer and w3 = the peer
                            '*************
                            w3 = w3.Child
                            '*************

                            '*************
                            'Look for siblings that are children of w2 (as we've already covered the siblings of w that are children of w)
                            'This is added for recording things like menu items - the menu itself (menu window class) has a parent and is thus w
                            'in addition, items in the menu with children are children of the menu but deemed siblings by the recorder
                            'I've also noticed that menuitems with children don't have Name property filled in!?!

                            If w3 IsNot Nothing Then
                                retval2 = GetRectFromObjects(objChildren, w, w3, Depth, c)

                                If retval2 <> Nothing Then
                                    Return retval2
                                End If
                            End If
                            '*************

                        ElseIf w2.Role = AccessibleRole.PropertyPage Then
                            If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: w2 = 38", 1)

                            'firefox page tab
                            Dim DListAcc As Object = GetAForWI2(objChildren, w, w2)
                            ' At a PropertyPage level, a child picked out by GetAForWI2 is matched
                            ' by recursion at the same level.
                            If DListAcc IsNot Nothing Then
                                Return GetRectFromObject(DListAcc, w, w2, Depth, c)
                            End If
                        End If
                    End If

                    ' After the descent the loop always ends, and the function returns an empty
                    ' rectangle unless a return was reached above.
                    Exit While
                ElseIf (a.Role = AccessibleRole.ToolBar) OrElse (a.Role = AccessibleRole.Dialog) Then
                    ' A toolbar or dialog object is re-matched against the next level down. When
                    ' that gives 1, the same object is searched at that level and the loop ends
                    ' whatever the result; otherwise the checks below run.
                    If w2.Child IsNot Nothing AndAlso GetAForWI(c, w, w2.Child, p, a, h, -1, "") = 1 Then
                        Dim retval2 As Rectangle
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: a = 22 or a =18 or getafrowi = 1", 1)

                        retval2 = GetRectFromObject(c, w, w2.Child, Depth, p)
                        If retval2 <> Nothing Then
                            Return retval2
                        End If
                        Exit While
                    End If
                End If

                ' A toolbar at the target level is re-matched with argument 1, and v = Nothing
                ' means 0 for an Integer. A match with non-zero size returns its bounds directly,
                ' with the handle chosen as in the match branch but without the
                ' _RectChildWindowChild check. The loop then ends either way.
                If (a.Role = AccessibleRole.ToolBar) AndAlso (w Is w2) Then
                    retval = a.Bounds
                    v = GetAForWI(c, w, w2, p, a, h, 1, "")

                    If v = Nothing AndAlso a.Bounds.Size <> Nothing Then
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: a = 22 and w is w2", 1)

                        _RectChildWindowHandle = WindowFromPoint(a.Bounds.X, a.Bounds.Y)
                        Dim HPID As Integer = GetProcessID(_RectChildWindowHandle)
                        If HPID = Process.GetCurrentProcess.Id OrElse _RectChildWindowHandle = Nothing Then
                            _RectChildWindowHandle = h
                        End If


                        Return a.Bounds
                    End If
                    Exit While
                End If

                ' If handle matching applies to this object's window, the search is handed to
                ' GetRectFromWIEnumCallback2 with lparam 0. Its result reaches the caller only
                ' through _RectChildWindowData, and this function returns an empty rectangle.
                If UseAlternativeCapture(w.ProccessName, w.ProccessDescription, GetClassName(h), False, False) Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: UAC = TRUE", 1)

                    GetRectFromWIEnumCallback2(h, Nothing)
                    Exit While
                ElseIf (w Is w2) OrElse (w Is w2.Child) OrElse (GetAForWI(c, w, w.Parent, p, a, h, -1, DebugStr) <> 1) Then
                    Exit While
                Else
                    v = 1
                    w2 = w.Parent
                End If
            End While
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add(DebugStr & "  **** GetRectFromObject: ERROR:" & ex.ToString)
            ' On an exception, the rectangle found so far is returned; this may be the initial
            ' bounds from GetAForWI.
            Return retval
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an Info chain from the WindowInformation chain and asks _JAB.GetRectFromInfo for the
    ''' rectangle inside window h. Only the leaf carries bounds; ancestors get name, description and
    ''' role, linked both ways. Without _JAB, or on a Nothing reply, the result is an empty
    ''' rectangle.
    ''' </summary>
    Private Function GetRectFromJava(ByVal h As Integer, ByVal w As WindowInformation, ByVal w2 As WindowInformation) As Rectangle
        If _JAB IsNot Nothing Then
            Dim i As New RalsaVia.JAB.Info
            Dim i2, i3 As RalsaVia.JAB.Info

            i.name = w.ControlName
            i.description = w.ControlDescription
            i.role = w.Role
            i.x = w.Bounds.X
            i.y = w.Bounds.Y
            i.width = w.Bounds.Width
            i.height = w.Bounds.Height

            i2 = i
            While w.Parent IsNot Nothing
                i3 = New RalsaVia.JAB.Info
                i3.name = w.Parent.ControlName
                i3.description = w.Parent.ControlDescription
                i3.role = w.Parent.Role

                ' w is a ByVal copy of the reference, so climbing it does not affect the caller.
                ' The leaf i is what gets passed on.
                w = w.Parent
                i2.Parent = i3
                i3.Child = i2
                i2 = i3
            End While

            Dim retval = _JAB.GetRectFromInfo(i, h)
            If retval Is Nothing Then Return Nothing
            Return CType(retval, Rectangle)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True stops GetRectFromObject from jumping straight to the matching child of a Window.
    ''' </summary>
    Private Function DontAutoCheckForRole(ByVal w As Integer, ByVal a As Integer) As Boolean
        ' Dialog and PushButton levels return True for every object role. A ComboBox level returns
        ' True only for a Dialog object, and a Window level returns True only for a Window object.
        Select Case w
            Case AccessibleRole.Dialog, AccessibleRole.PushButton
                'Menu Item Normally contains an additional menu with the same name but different role
                Return True
            Case AccessibleRole.ComboBox
                If a = AccessibleRole.Dialog Then
                    Return True
                End If
            Case AccessibleRole.Window
                If a = AccessibleRole.Window Then
                    Return True
                End If
        End Select

        Return False
    End Function
#End Region

End Class
End Namespace
