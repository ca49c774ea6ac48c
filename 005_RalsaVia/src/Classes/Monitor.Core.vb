Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports SAP_SELib = Interop.SAPFEWSELib

Namespace Classes
Partial Public Class Monitor
    Implements IDisposable

#Region " Windows "
    Private Declare Function WindowFromPoint Lib "user32" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    Private Declare Function GetParent Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function GetDesktopWindow Lib "user32" () As Integer
    Private Declare Function GetForegroundWindow Lib "user32" () As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
    Private Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As RECT) As Integer
    Public Declare Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer
    Public Declare Function GetClassLong Lib "user32" Alias "GetClassLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As Integer, ByVal lpEnumFunc As dEnumChildWindows, ByVal lParam As Integer) As Boolean
    Private Declare Function EnumThreadWindows Lib "user32" (ByVal dwThreadId As Integer, ByVal lpfn As dEnumChildWindows, ByVal lParam As Integer) As Boolean
    Private Declare Function GetWindowInfo Lib "user32" (ByVal hwnd As Integer, ByRef pwi As WINDOWINFO) As Boolean
    Private Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Boolean
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Boolean
    Private Declare Function MapWindowPoints Lib "user32" (ByVal hwndFrom As Integer, ByVal hwndTo As Integer, ByRef lppt As RECT, ByVal cPoints As Integer) As Integer
    Private Declare Function GetMenu Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function GetMenuItemRect Lib "user32" (ByVal hwnd As Integer, ByVal hMenu As Integer, ByVal uItem As Integer, ByRef lprcItem As RECT) As Boolean
    Private Declare Function GetMenuString Lib "user32" Alias "GetMenuStringA" (ByVal hMenu As Integer, ByVal uIDItem As Integer, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer, ByVal uFlag As Integer) As Integer
    Private Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As dLowLevelMouseProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As Integer
    Private Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Boolean
    Private Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal dwProcessId As Integer) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean
    Private Declare Function QueryFullProcessImageName Lib "kernel32" Alias "QueryFullProcessImageNameA" (ByVal hProcess As IntPtr, ByVal dwFlags As Integer, ByVal lpExeName As StringBuilder, ByRef lpdwSize As Integer) As Boolean
    Private Declare Function QueryDosDevice Lib "kernel32" Alias "QueryDosDeviceA" (ByVal lpDeviceName As String, ByVal lpTargetPath As StringBuilder, ByVal ucchMax As Integer) As Integer
    Private Declare Function VirtualAllocEx Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpAddress As Integer, ByVal dwSize As Integer, ByVal flAllocationType As Integer, ByVal flProtect As Integer) As Integer
    Private Declare Function VirtualFreeEx Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpAddress As Integer, ByVal dwSize As Integer, ByVal dwFreeType As Integer) As Boolean
    Private Declare Function ReadProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByVal lpBuffer As Integer, ByVal nSize As Integer, ByVal lpNumberOfBytesRead As Integer) As Integer
    Private Declare Function ReadProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByVal lpBuffer As Byte(), ByVal nSize As Integer, ByVal lpNumberOfBytesRead As Integer) As Integer
    Private Declare Function ReadProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As RECT, ByVal nSize As Integer, ByVal lpNumberOfBytesRead As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByVal lpBuffer As Byte(), ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As RECT, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As CBITEM, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As LVITEM, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As TVITEM, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    Private Declare Function WriteProcessMemory Lib "kernel32" (ByVal hProcess As IntPtr, ByVal lpBaseAddress As Integer, ByRef lpBuffer As TCITEM, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer

    Private Declare Function GetProcessImageFileName Lib "psapi" Alias "GetProcessImageFileNameA" (ByVal hProcess As IntPtr, ByVal lpImageFileName As StringBuilder, ByVal nSize As Integer) As Integer

    Private Declare Function AccessibleObjectFromWindow Lib "oleacc" (ByVal hwnd As Integer, ByVal dwObjectID As Integer, ByRef riid As Guid, ByRef ppvObject As Accessibility.IAccessible) As Integer
    Private Declare Function AccessibleObjectFromPoint Lib "oleacc" (ByVal x As Integer, ByVal y As Integer, ByRef ppacc As Accessibility.IAccessible, ByRef pvarChild As Object) As Integer
    Private Declare Function AccessibleChildren Lib "oleacc" (ByVal paccContainer As Accessibility.IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <[In](), Out()> ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As Integer
    Private Declare Function WindowFromAccessibleObject Lib "oleacc" (ByVal pacc As Accessibility.IAccessible, ByRef phwnd As Integer) As Integer

    Private Delegate Function dEnumChildWindows(ByVal hwnd As Integer, ByVal lparam As Integer) As Boolean
    Private Delegate Function dLowLevelMouseProc(ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer

    Private Const WM_GETTEXT As Integer = &HD
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WH_MOUSE_LL As Integer = 14
    Private Const LB_GETTEXT As Integer = &H189
    Private Const LB_GETTEXTLEN As Integer = &H18A
    Private Const LB_GETCOUNT As Integer = &H18B
    Private Const LB_GETITEMRECT As Integer = &H198
    Private Const CB_GETLBTEXT As Integer = &H148
    Private Const CB_GETLBTEXTLEN As Integer = &H149
    Private Const CB_GETCOUNT As Integer = &H146
    Private Const MN_GETHMENU As Integer = &H1E1
    Private Const MF_BYPOSITION As Integer = &H400
    Private Const LVM_GETITEMCOUNT As Integer = &H1004
    Private Const LVM_GETITEMRECT As Integer = &H100E
    Private Const LVM_GETITEMTEXTA As Integer = &H102D
    Private Const TVM_GETITEMRECT As Integer = &H1104
    Private Const TVM_GETCOUNT As Integer = &H1105
    Private Const TVM_GETNEXTITEM As Integer = &H110A
    Private Const TVM_GETITEMA As Integer = &H110C
    Private Const TCM_GETITEMCOUNT As Integer = &H1304
    Private Const TCM_GETITEMA As Integer = &H1305
    Private Const TCM_GETITEMRECT As Integer = &H130A
    Private Const TB_GETBUTTON As Integer = &H417
    Private Const TB_GETITEMRECT As Integer = &H41D
    Private Const TB_GETBUTTONTEXTA As Integer = &H42D
    Private Const PROCESS_VM_ACCESS As Integer = &H38
    Private Const MEM_COMMIT As Integer = &H1000
    Private Const MEM_RELEASE As Integer = &H8000
    Private Const PAGE_READWRITE As Integer = 4
    Private Const SCORMCommandName As String = "RalsaVia_Live_Content_Command"

    <StructLayout(LayoutKind.Sequential)> Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure WINDOWINFO
        Public cbSize As Integer
        Public rcWindow As RECT
        Public rcClient As RECT
        Public dwStyle As Integer
        Public dwExStyle As Integer
        Public dwWindowStatus As Integer
        Public cxWindowBorders As Integer
        Public cyWindowBorders As Integer
        Public atomWindowType As Short
        Public wCreatorVersion As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure LVITEM
        Public mask As Integer
        Public iItem As Integer
        Public iSubItem As Integer
        Public state As Integer
        Public stateMask As Integer
        Public pszText As Integer
        Public cchTextMax As Integer
        Public iImage As Integer
        Public lParam As Integer
        Public iIndent As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure TVITEM
        Public mask As Integer
        Public hItem As Integer
        Public state As Integer
        Public stateMask As Integer
        Public pszText As Integer
        Public cchTextMax As Integer
        Public iImage As Integer
        Public iSelectedImage As Integer
        Public cChildren As Integer
        Public lParam As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure TCITEM
        Public mask As Integer
        Public dwState As Integer
        Public dwStateMask As Integer
        Public pszText As Integer
        Public cchTextMax As Integer
        Public iImage As Integer
        Public lParam As Integer
    End Structure

    ''' <summary>COMBOBOXEXITEM, as CBEM_GETITEMA reads it.</summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure CBITEM
        Public mask As Integer
        Public iItem As Integer
        Public pszText As Integer
        Public cchTextMax As Integer
        Public iImage As Integer
        Public iSelectedImage As Integer
        Public iOverlay As Integer
        Public iIndent As Integer
        Public lParam As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure MSLLHOOKSTRUCT
        Public x As Integer
        Public y As Integer
        Public mouseData As Integer
        Public flags As Integer
        Public time As Integer
        Public dwExtraInfo As Integer
    End Structure
#End Region

#Region " Types "
    Public Enum eFrom
        Mouse
        Java
    End Enum

    ''' <summary>An item found inside a list, tree, tab, combo box, menu or toolbar window: its text and screen bounds.</summary>
    Public Structure LISTITEM
        Public Text As String
        Public Bounds As Rectangle
        Public Index As Integer
    End Structure

    Public Structure TREEITEM
        Public Text As String
        Public Bounds As Rectangle
    End Structure

    Public Structure TABITEM
        Public Text As String
        Public Bounds As Rectangle
    End Structure

    Public Structure COMBOBOXITEM
        Public Text As String
        Public Bounds As Rectangle
        Public Index As Integer
    End Structure

    Public Structure MENUITEM
        Public Text As String
        Public Bounds As Rectangle
    End Structure

    Public Structure TOOLBARITEM
        Public Text As String
        Public Bounds As Rectangle
    End Structure

    ''' <summary>
    ''' A block of memory inside another process, so that control messages whose structures hold
    ''' pointers can be answered there and read back.
    ''' </summary>
    Private Class MemoryAllocation
        Public PH As IntPtr = IntPtr.Zero
        Public Memory As Integer = 0
        Public Size As Integer = 0

        Public Sub New(ByVal pid As Integer, ByVal size As Integer)
            Me.Size = size
            Try
                PH = OpenProcess(PROCESS_VM_ACCESS, False, pid)
                If PH <> IntPtr.Zero Then Memory = VirtualAllocEx(PH, 0, size, MEM_COMMIT, PAGE_READWRITE)
            Catch ex As Exception
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: MemoryAllocation: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
            End Try
        End Sub

        Public ReadOnly Property OK() As Boolean
            Get
                Return Memory <> 0
            End Get
        End Property

        ''' <summary>Zeroes the whole block.</summary>
        Public Function [Erase]() As Boolean
            Return OK AndAlso WriteProcessMemory(PH, Memory, New Byte(Size - 1) {}, Size, 0) <> 0
        End Function

        Public Sub Free()
            Try
                If OK Then VirtualFreeEx(PH, Memory, 0, MEM_RELEASE)
                If PH <> IntPtr.Zero Then CloseHandle(PH)
            Catch
            End Try
            Memory = 0
            PH = IntPtr.Zero
        End Sub

        ''' <summary>The ANSI text at the given address of the block.</summary>
        Public Function ReadText(ByVal address As Integer, ByVal length As Integer) As String
            Dim b(length - 1) As Byte
            If ReadProcessMemory(PH, address, b, length, 0) = 0 Then Return ""
            Dim s As String = Encoding.Default.GetString(b)
            If s.IndexOf(Chr(0)) >= 0 Then s = s.Substring(0, s.IndexOf(Chr(0)))
            Return s
        End Function
    End Class
#End Region

#Region " Fields "
    Public Shared Log As Global.RalsaVia.Classes.Log = Nothing
    Private Shared _Instances As New List(Of Monitor)

    Public Event [Event](ByVal o As Object, ByVal From As eFrom)
    Public Event BeforeCaptureImage()
    Public Event AfterCaptureImage()
    Public Event CrawlEvent(ByVal a As AccessibleObject, ByVal w As WindowInformation, ByVal p As Accessibility.IAccessible, ByVal v As Integer)

    ''' <summary>Set while a raised Event is being handled; no new Event is raised until the handler clears it.</summary>
    Public NoUpdate As Boolean = False

    Private _RecordTree As Boolean = False
    Private _FromConfiguration As Boolean = False
    Private _MouseHook As Integer = 0
    Private _MouseHookProc As dLowLevelMouseProc = Nothing
    Private _GetRectDelay As Integer = 500

    Private _ProcessNames As New Dictionary(Of Integer, String)
    Private _ProcessDescriptions As New Dictionary(Of Integer, String)
    Private Memory As New Dictionary(Of Integer, MemoryAllocation)

    Private _GetWindowIndexParent As Integer = 0
    Private _GetWindowIndexHandle As Integer = 0
    Private _ControlWindowIndex As Integer = -1
    Private _GetWindowIndexComplete As Boolean = False

    Private _RectChildWindowMain As Integer = 0
    Private _RectChildWindowChild As Boolean = False
    Private _RectChildWindowHandle As Integer = 0
    Private _RectChildWindowJava As Integer = 0
    Private _RectChildWindowInfo As WindowInformation = Nothing
    Private _RectChildWindowInfo2 As WindowInformation = Nothing
    Private _RectChildWindowInfoFindJava As Boolean = False
    Private _RectChildWindowData As Object() = Nothing
    Private _RectChildWindowClosesti As Integer = Integer.MaxValue
    Private _RectChildWindowClosestWI As WindowInformation = Nothing
    Private _RectChildWindowClosestData As Object() = Nothing
    Private _RectChildDebugCrawl As Integer = 0

    Private SAPSessions As New List(Of SAP_SELib.GuiSession)

    Private _JAB As RalsaVia.JAB.Managed = Nothing
    Private _JABAt As Date = Nothing
    Private _JABLast As RalsaVia.JAB.Info = Nothing

    Private Shared _BrowserClass As String = ""
    Private Shared _BrowserWindows As List(Of Integer) = Nothing
#End Region

#Region " Constructor, Dispose "
    ''' <summary>
    ''' Hooks the mouse (a click raises Event with the control under it) and the Java Access
    ''' Bridge (its mouse moves keep the last Java control for WindowInformationFromPoint).
    ''' </summary>
    Public Sub New(Optional ByVal FromConfiguration As Boolean = False)
        _FromConfiguration = FromConfiguration
        Try
            _JAB = New RalsaVia.JAB.Managed
            _JAB.AddHandler(RalsaVia.JAB.Managed.eHandlerType.MouseMoved, AddressOf JABMouseMoved)
        Catch ex As Exception
            _JAB = Nothing
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: Monitor JAB: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Try
            _MouseHookProc = New dLowLevelMouseProc(AddressOf MouseHookProc)
            _MouseHook = SetWindowsHookEx(WH_MOUSE_LL, _MouseHookProc, Marshal.GetHINSTANCE(GetType(Monitor).Module), 0)
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: Monitor hook: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        SyncLock _Instances
            _Instances.Add(Me)
        End SyncLock
    End Sub

    Private Sub JABMouseMoved(ByVal i As RalsaVia.JAB.Info)
        _JABLast = i
        _JABAt = Now
    End Sub

    Private Function MouseHookProc(ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer
        If nCode >= 0 AndAlso wParam = WM_LBUTTONDOWN AndAlso Not NoUpdate Then
            ThreadPool.QueueUserWorkItem(AddressOf RaiseEventAtPoint, New Point(lParam.x, lParam.y))
        End If
        Return CallNextHookEx(_MouseHook, nCode, wParam, lParam)
    End Function

    Private Sub RaiseEventAtPoint(ByVal p As Object)
        Dim wi As WindowInformation = WindowInformationFromPoint(CType(p, Point), RecordTree)
        If wi IsNot Nothing AndAlso Not NoUpdate Then
            NoUpdate = True
            RaiseEvent [Event](wi, eFrom.Mouse)
        End If
    End Sub

    Public Property RecordTree() As Boolean
        Get
            Return _RecordTree
        End Get
        Set(ByVal value As Boolean)
            _RecordTree = value
            If _JAB IsNot Nothing Then _JAB.RecordTree = value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If _MouseHook <> 0 Then UnhookWindowsHookEx(_MouseHook)
        Catch
        End Try
        _MouseHook = 0
        If _JAB IsNot Nothing Then
            _JAB.RemoveHandler(RalsaVia.JAB.Managed.eHandlerType.MouseMoved)
            _JAB = Nothing
        End If
        Reset()
        SyncLock _Instances
            _Instances.Remove(Me)
        End SyncLock
    End Sub

    Public Shared Sub DisposeAll()
        Dim l As Monitor()
        SyncLock _Instances
            l = _Instances.ToArray
        End SyncLock
        For Each m As Monitor In l
            m.Dispose()
        Next
    End Sub

    ''' <summary>Forgets what was cached about processes, windows and remote memory.</summary>
    Public Sub Reset()
        _ProcessNames.Clear()
        _ProcessDescriptions.Clear()
        For Each m As MemoryAllocation In Memory.Values
            m.Free()
        Next
        Memory.Clear()
        _RectChildWindowData = Nothing
        _RectChildWindowClosestData = Nothing
    End Sub

    ''' <summary>Milliseconds to wait before GetRectFromWI is tried again.</summary>
    Public Function GetRectDelay() As Integer
        Return _GetRectDelay
    End Function
#End Region

#Region " GetRectFromWI "
    ''' <summary>
    ''' Finds the recorded control on screen: the main window of each process of the recorded name
    ''' first, then the process's other top-level windows. Returns the control's rectangle and its
    ''' window in NewHandle, or an empty rectangle. WaitForWindow keeps looking for up to 5 s.
    ''' Citrix tells whether the window belongs to a Citrix client. DebugCrawl, when above 0, walks
    ''' that many accessibility levels and raises CrawlEvent for each object.
    ''' </summary>
    Public Function GetRectFromWI(ByVal WI As WindowInformation, ByRef NewHandle As Integer, Optional ByVal WaitForWindow As Boolean = False, Optional ByRef Citrix As Boolean = False, Optional ByVal DebugCrawl As Integer = 0) As Rectangle
        Citrix = False
        If WI Is Nothing Then Return Nothing

        Dim ts As Date = Now
        _RectChildWindowClosesti = Integer.MaxValue
        _RectChildWindowClosestWI = Nothing
        _RectChildWindowClosestData = Nothing
        Do
            _RectChildWindowInfo = WI
            _RectChildWindowData = Nothing
            _RectChildWindowHandle = 0
            _RectChildDebugCrawl = DebugCrawl
            _RectChildWindowInfoFindJava = _JAB IsNot Nothing AndAlso WI.ProccessName.ToLower.StartsWith("java")

            For Each name As String In GetAlternativeProcessNames(WI.ProccessName)
                If name.ToLower.EndsWith(".exe") Then name = name.Substring(0, name.Length - 4)
                For Each pr As Process In Process.GetProcessesByName(name)
                    Try
                        _RectChildWindowMain = CInt(pr.MainWindowHandle)
                        _RectChildWindowInfo2 = Nothing
                        If _RectChildWindowMain <> 0 Then
                            GetRectFromWIEnumCallback2(_RectChildWindowMain, -1)
                            If _RectChildWindowData Is Nothing AndAlso _RectChildWindowInfoFindJava Then
                                _RectChildWindowJava = 0
                                EnumChildWindows(_RectChildWindowMain, AddressOf GetRectFromWIFindJavaEnumCallback, 0)
                                If _RectChildWindowJava <> 0 Then
                                    Dim r As Rectangle = GetRectFromJava(_RectChildWindowJava, WI, WI.TopLevelWindowInformation)
                                    If r <> Nothing Then _RectChildWindowData = New Object() {r, _RectChildWindowJava}
                                End If
                            End If
                        End If
                        For Each t As ProcessThread In pr.Threads
                            If _RectChildWindowData IsNot Nothing Then Exit For
                            EnumThreadWindows(t.Id, AddressOf GetRectFromWIEnumCallback, 0)
                        Next
                    Catch ex As Exception
                        If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetRectFromWI: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
                    End Try
                    If _RectChildWindowData IsNot Nothing Then Exit For
                Next
                If _RectChildWindowData IsNot Nothing Then Exit For
            Next

            If _RectChildWindowData IsNot Nothing OrElse Not WaitForWindow OrElse Now.Subtract(ts).TotalMilliseconds > 5000 Then Exit Do
            Thread.Sleep(GetRectDelay())
        Loop

        ' Without an exact match, the closest object found on the way stands in for it.
        Dim data As Object() = If(_RectChildWindowData, _RectChildWindowClosestData)
        If data Is Nothing Then Return Nothing
        NewHandle = CInt(data(1))
        Citrix = RalsaVia.Virtualization.Citrix.Client.IsCitrix(GetProcessName(NewHandle))
        Return CType(data(0), Rectangle)
    End Function
#End Region

#Region " Window information "
    ''' <summary>
    ''' Windows whose accessibility is not asked: pop-ups that appear under the mouse without
    ''' being what the user points at (tool tips, menu shadows).
    ''' </summary>
    Private Function ClassDoesNotSupportAccessibility(ByVal ClassName As String, ByVal ProcessName As String) As Boolean
        Select Case ClassName.ToLower
            Case "tooltips_class32", "sysshadow"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>True for windows of this program itself (its toolbars, highlights and tips).</summary>
    Private Function IsClient(ByVal hwnd As Integer) As Boolean
        Return GetProcessID(hwnd) = Process.GetCurrentProcess.Id
    End Function

    ''' <summary>
    ''' Windows that accessibility describes poorly are recorded from their window handle: the
    ''' command line, remote desktop clients and Adobe Reader's document view. WindowMode is set
    ''' for them, so they are matched by position inside their window.
    ''' </summary>
    Private Function UseAlternativeCapture(ByVal ProcessName As String, ByVal ProcessDescription As String, ByVal ClassName As String, ByVal RecordTree As Boolean, ByRef WindowMode As Boolean) As Boolean
        Dim retval As Boolean = False
        Select Case ProcessName.ToLower
            Case "mstsc.exe"
                retval = True
            Case "acrord32.exe", "acrobat.exe"
                retval = (ClassName = "AVL_AVView")
        End Select
        If ClassName = "ConsoleWindowClass" Then retval = True
        If retval Then WindowMode = True
        Return retval
    End Function

    ''' <summary>
    ''' Describes a window from its handle: process, class, text, bounds and window index. A point
    ''' inside a tree or tab control narrows it to the item there. wc, when given, is filled in.
    ''' </summary>
    Private Function GetWIFromHWND(ByVal hwnd As Integer, ByVal x As Integer, ByVal y As Integer, ByVal wc As WindowInformation) As WindowInformation
        Dim wi As WindowInformation = If(wc, New WindowInformation)
        Try
            wi.hwnd = hwnd
            wi.ProccessName = GetProcessName(hwnd)
            wi.ProccessDescription = GetProcessDescription(hwnd)
            wi.ControlWindowName = GetClassName(hwnd)
            wi.ControlText = GetText(hwnd)
            wi.ControlName = wi.ControlText
            wi.ControlWindowIndex = GetWindowIndex(hwnd)
            wi.Role = AccessibleRole.Window
            wi.Bounds = GetWindowRectangle(hwnd)

            If x <> 0 OrElse y <> 0 Then
                Select Case wi.ControlWindowName
                    Case "SysTreeView32"
                        Dim item As TREEITEM = GetTreeItemFromHWND(hwnd, New Point(x, y))
                        If item.Text <> "" Then
                            wi.ControlName = item.Text
                            wi.Role = AccessibleRole.OutlineItem
                            wi.Bounds = item.Bounds
                        End If
                    Case "SysTabControl32"
                        Dim item As TABITEM = GetTabItemFromHWND(hwnd, New Point(x, y))
                        If item.Text <> "" Then
                            wi.ControlName = item.Text
                            wi.Role = AccessibleRole.PageTab
                            wi.Bounds = item.Bounds
                        End If
                End Select
            End If
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetWIFromHWND: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Return wi
    End Function

    ''' <summary>The address shown by Internet Explorer: the value of its document object.</summary>
    Private Function GetURL(ByVal hwnd As Integer) As String
        Try
            Dim top As Integer = hwnd
            While GetParent(top) <> 0
                top = GetParent(top)
            End While
            For Each h As Integer In GetClass("Internet Explorer_Server", top)
                Dim acc As Accessibility.IAccessible = GetiAcc(h)
                If acc IsNot Nothing AndAlso acc.accValue(0) <> "" Then Return acc.accValue(0)
            Next
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetURL: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Return ""
    End Function

    ''' <summary>The place of acc among its parent's children (same name and role), or -1.</summary>
    Private Function GetAccessibleIndex(ByVal acc As Object) As Integer
        Try
            Dim a As Accessibility.IAccessible = TryCast(acc, Accessibility.IAccessible)
            If a Is Nothing Then Return -1
            Dim children As Object() = GetAccessibleChildren(a.accParent)
            For i As Integer = 0 To children.Length - 1
                Dim c As Accessibility.IAccessible = TryCast(children(i), Accessibility.IAccessible)
                If c Is a OrElse (c IsNot Nothing AndAlso c.accName(0) = a.accName(0) AndAlso Object.Equals(c.accRole(0), a.accRole(0))) Then Return i
            Next
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetAccessibleIndex: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The children of an accessible object: objects, or child ids for simple elements. Without
    ''' oleacc the object's own accChild is asked for each child.
    ''' </summary>
    Private Shared Function GetAccessibleChildren(ByVal o As Object) As Object()
        Dim acc As Accessibility.IAccessible = TryCast(o, Accessibility.IAccessible)
        If acc Is Nothing Then Return New Object() {}
        Dim count As Integer = acc.accChildCount
        Dim children(count - 1) As Object
        Try
            Dim got As Integer = 0
            AccessibleChildren(acc, 0, count, children, got)
            If got < count Then ReDim Preserve children(got - 1)
        Catch ex As DllNotFoundException
            For i As Integer = 1 To count
                children(i - 1) = If(acc.accChild(i), i)
            Next
        End Try
        Return children
    End Function

    ''' <summary>No application known here needs its own identifier.</summary>
    Private Sub ApplicationSpecific(ByVal wc As WindowInformation, ByVal ProcessName As String, ByVal ClassName As String, ByVal acc As Accessibility.IAccessible)
    End Sub

    ''' <summary>No process known here needs its window activated before a highlight.</summary>
    Private Function ActivateWindowForBalloontip(ByVal ProcessName As String, ByVal ClassName As String) As Boolean
        Return False
    End Function
#End Region

#Region " Items inside controls "
    Private Function GetListItemFromHWND(ByVal h As Integer, ByVal m As MemoryAllocation, ByVal id As Integer) As LISTITEM
        Dim rv As New LISTITEM
        Try
            Dim address As Integer = m.Memory
            Dim textAddress As Integer = address + Marshal.SizeOf(GetType(LVITEM))
            Dim rectAddress As Integer = textAddress + 1024
            Dim item As New LVITEM With {.mask = 1, .iItem = id, .pszText = textAddress, .cchTextMax = 1024}
            WriteProcessMemory(m.PH, address, item, Marshal.SizeOf(GetType(LVITEM)), 0)
            SendMessage(h, LVM_GETITEMTEXTA, id, address)
            rv.Text = m.ReadText(textAddress, 1024)
            Dim r As New RECT
            WriteProcessMemory(m.PH, rectAddress, r, Marshal.SizeOf(GetType(RECT)), 0)
            If SendMessage(h, LVM_GETITEMRECT, id, rectAddress) <> 0 Then
                ReadProcessMemory(m.PH, rectAddress, r, Marshal.SizeOf(GetType(RECT)), 0)
                rv.Bounds = ToScreen(h, r)
            End If
            rv.Index = id
        Catch
        End Try
        Return rv
    End Function

    Private Function GetTreeItemFromHWND(ByVal h As Integer, ByVal m As MemoryAllocation, ByVal id As Integer) As TREEITEM
        Dim rv As New TREEITEM
        Try
            Dim address As Integer = m.Memory
            Dim textAddress As Integer = address + Marshal.SizeOf(GetType(TVITEM))
            Dim rectAddress As Integer = textAddress + 1024
            Dim item As New TVITEM With {.mask = &H11, .hItem = id, .pszText = textAddress, .cchTextMax = 1024}
            WriteProcessMemory(m.PH, address, item, Marshal.SizeOf(GetType(TVITEM)), 0)
            SendMessage(h, TVM_GETITEMA, 0, address)
            rv.Text = m.ReadText(textAddress, 1024)
            ' TVM_GETITEMRECT takes the item handle in the rectangle's first field.
            Dim r As New RECT With {.Left = id}
            WriteProcessMemory(m.PH, rectAddress, r, Marshal.SizeOf(GetType(RECT)), 0)
            If SendMessage(h, TVM_GETITEMRECT, 1, rectAddress) <> 0 Then
                ReadProcessMemory(m.PH, rectAddress, r, Marshal.SizeOf(GetType(RECT)), 0)
                rv.Bounds = ToScreen(h, r)
            End If
        Catch
        End Try
        Return rv
    End Function

    Private Function GetTabItemFromHWND(ByVal h As Integer, ByVal m As MemoryAllocation, ByVal id As Integer) As TABITEM
        Dim rv As New TABITEM
        Try
            Dim address As Integer = m.Memory
            Dim textAddress As Integer = address + Marshal.SizeOf(GetType(TCITEM))
            Dim rectAddress As Integer = textAddress + 1024
            Dim item As New TCITEM With {.mask = 1, .pszText = textAddress, .cchTextMax = 1024}
            WriteProcessMemory(m.PH, address, item, Marshal.SizeOf(GetType(TCITEM)), 0)
            SendMessage(h, TCM_GETITEMA, id, address)
            rv.Text = m.ReadText(textAddress, 1024)
            Dim r As New RECT
            If SendMessage(h, TCM_GETITEMRECT, id, rectAddress) <> 0 Then
                ReadProcessMemory(m.PH, rectAddress, r, Marshal.SizeOf(GetType(RECT)), 0)
                rv.Bounds = ToScreen(h, r)
            End If
        Catch
        End Try
        Return rv
    End Function

    Private Function GetListBoxItemFromHWND(ByVal h As Integer, ByVal id As String) As LISTITEM
        Dim rv As New LISTITEM
        Try
            Dim pid As Integer = -1
            GetWindowThreadProcessId(h, pid)
            If Not Memory.ContainsKey(pid) Then
                Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
            End If
            Dim count As Integer = SendMessage(h, LB_GETCOUNT, 0, 0)
            For i As Integer = 0 To count - 1
                Dim item As LISTITEM = GetListBoxItemFromHWND(h, Memory(pid), i)
                If item.Text = id Then
                    Dim r As New RECT
                    If SendMessage(h, LB_GETITEMRECT, i, r) <> -1 Then item.Bounds = ToScreen(h, r)
                    rv = item
                    Exit For
                End If
            Next
        Catch
        End Try
        Return rv
    End Function

    Private Function GetComboboxItemFromHWND(ByVal h As Integer, ByVal id As String) As COMBOBOXITEM
        Dim rv As New COMBOBOXITEM
        Try
            Dim pid As Integer = -1
            GetWindowThreadProcessId(h, pid)
            If Not Memory.ContainsKey(pid) Then
                Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(CBITEM)) + 1024))
            End If
            Dim TempMem As MemoryAllocation = Memory(pid)
            If TempMem.OK Then
                Dim count As Integer = SendMessage(h, CB_GETCOUNT, 0, 0)
                For i As Integer = 0 To count - 1
                    If TempMem.Erase Then
                        Dim item As COMBOBOXITEM = GetComboboxItemFromHWND(h, TempMem, i)
                        If item.Text = id Then
                            ' The item is chosen through the combo box itself.
                            item.Bounds = GetWindowRectangle(h)
                            rv = item
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch
        End Try
        Return rv
    End Function

    ''' <summary>The menu item at index in the menu window h (or in h's menu bar).</summary>
    Private Function GetMenuFromHWND(ByVal h As Integer, ByVal index As Integer) As MENUITEM
        Dim rv As New MENUITEM
        Try
            Dim hMenu As Integer = SendMessage(h, MN_GETHMENU, 0, 0)
            If hMenu = 0 Then hMenu = GetMenu(h)
            If hMenu <> 0 Then
                Dim r As New RECT
                If GetMenuItemRect(h, hMenu, index, r) Then rv.Bounds = New Rectangle(r.Left, r.Top, r.Right - r.Left, r.Bottom - r.Top)
                Dim sb As New StringBuilder(256)
                GetMenuString(hMenu, index, sb, 256, MF_BYPOSITION)
                ' As accessibility names it: without the accelerator text and the mnemonic marks.
                rv.Text = sb.ToString.Split(ControlChars.Tab)(0).Replace("&", "")
            End If
        Catch
        End Try
        Return rv
    End Function

    ''' <summary>The button at index in the toolbar window h.</summary>
    Private Function GetToolbarFromHWND(ByVal h As Integer, ByVal index As Integer) As TOOLBARITEM
        Dim rv As New TOOLBARITEM
        Try
            Dim pid As Integer = -1
            GetWindowThreadProcessId(h, pid)
            If Not Memory.ContainsKey(pid) Then
                Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
            End If
            Dim m As MemoryAllocation = Memory(pid)
            If m.OK AndAlso m.Erase Then
                Dim r As New RECT
                If SendMessage(h, TB_GETITEMRECT, index, m.Memory) <> 0 Then
                    ReadProcessMemory(m.PH, m.Memory, r, Marshal.SizeOf(GetType(RECT)), 0)
                    rv.Bounds = ToScreen(h, r)
                End If
                ' TBBUTTON: the command id follows the 4-byte image index.
                If SendMessage(h, TB_GETBUTTON, index, m.Memory) <> 0 Then
                    Dim b(3) As Byte
                    ReadProcessMemory(m.PH, m.Memory + 4, b, 4, 0)
                    If m.Erase AndAlso SendMessage(h, TB_GETBUTTONTEXTA, BitConverter.ToInt32(b, 0), m.Memory) > 0 Then
                        rv.Text = m.ReadText(m.Memory, 1024)
                    End If
                End If
            End If
        Catch
        End Try
        Return rv
    End Function

    ''' <summary>A rectangle in h's client coordinates, moved to the screen.</summary>
    Private Function ToScreen(ByVal h As Integer, ByVal r As RECT) As Rectangle
        MapWindowPoints(h, 0, r, 2)
        Return New Rectangle(r.Left, r.Top, r.Right - r.Left, r.Bottom - r.Top)
    End Function
#End Region

#Region " SAP "
    ''' <summary>Connects to SAP GUI scripting, when SAP GUI runs, and keeps its open sessions.</summary>
    Private Sub InitializeSAP()
        Try
            Dim app As SAP_SELib.GuiApplication = CType(GetObject("SAPGUI").GetScriptingEngine, SAP_SELib.GuiApplication)
            For Each c As SAP_SELib.GuiConnection In app.Connections
                For Each s As SAP_SELib.GuiSession In c.Sessions
                    SAPSessions.Add(s)
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes name, text, tool tip, bounds and the scripting id (as the application-specific id)
    ''' of the SAP control at the point, from the first session that has one there.
    ''' </summary>
    Private Sub SAPInspect(ByVal x As Integer, ByVal y As Integer, ByVal wc As WindowInformation)
        For Each s As SAP_SELib.GuiSession In SAPSessions
            Try
                Dim found As SAP_SELib.GuiCollection = s.FindByPosition(x, y, False)
                If found Is Nothing OrElse found.Count = 0 Then Continue For
                Dim c As SAP_SELib.GuiVComponent = CType(s.FindById(CStr(found.ElementAt(0))), SAP_SELib.GuiVComponent)
                wc.ControlName = c.Name
                wc.ControlText = c.Text
                wc.ControlDescription = c.Tooltip
                wc.Bounds = New Rectangle(c.ScreenLeft, c.ScreenTop, c.Width, c.Height)
                wc.ApplicationSpecificID = c.Id
                Exit For
            Catch ex As Exception
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: SAPInspect: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
            End Try
        Next
    End Sub
#End Region

#Region " SCORM through a browser "
    ' The content page holds an element named SCORMCommandName: a script written into its value
    ' runs in the page (on its default action), and the script leaves its answer in that value.

    Public Shared Function GetIEObject(ByVal URL As String, Optional ByRef h As Integer = 0) As Object
        Return GetBrowserObject("IEFrame", URL, h)
    End Function

    Public Shared Function GetFirefoxObject(ByVal URL As String, Optional ByRef hwnd As Integer = 0) As Object
        Return GetBrowserObject("MozillaWindowClass", URL, hwnd)
    End Function

    Public Shared Function GetChromeObject(ByVal URL As String, Optional ByRef hwnd As Integer = 0) As Object
        Return GetBrowserObject("Chrome_WidgetWin_1", URL, hwnd)
    End Function

    Public Shared Function GetIESCORMObjects(ByVal p As Object) As Object()
        Return GetSCORMObjects(p)
    End Function

    Public Shared Function GetFirefoxSCORMObjects(ByVal p As Object) As Object()
        Return GetSCORMObjects(p)
    End Function

    Public Shared Function GetChromeSCORMObjects(ByVal p As Object) As Object()
        Return GetSCORMObjects(p)
    End Function

    Public Shared Sub ExecIESCORM(ByVal s As Object, ByVal script As String)
        ExecSCORM(s, script)
    End Sub

    Public Shared Sub ExecFirefoxSCORM(ByVal s As Object, ByVal script As String)
        ExecSCORM(s, script)
    End Sub

    Public Shared Sub ExecChromeSCORM(ByVal s As Object, ByVal script As String)
        ExecSCORM(s, script)
    End Sub

    ''' <summary>
    ''' The document of the first top-level window of the class whose accessible value is the URL
    ''' (compared without case and "%20"); h receives that window.
    ''' </summary>
    Private Shared Function GetBrowserObject(ByVal ClassName As String, ByVal URL As String, ByRef h As Integer) As Object
        Try
            _BrowserClass = ClassName
            _BrowserWindows = New List(Of Integer)
            EnumChildWindows(0, AddressOf GetBrowserWindows, 0)
            For Each w As Integer In _BrowserWindows
                Dim doc As Accessibility.IAccessible = GetIAccChild(GetiAcc(w), Nothing, URL)
                If doc IsNot Nothing Then
                    h = w
                    Return doc
                End If
            Next
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetBrowserObject: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Return Nothing
    End Function

    Private Shared Function GetBrowserWindows(ByVal hwnd As Integer, ByVal lparam As Integer) As Boolean
        If GetParent(hwnd) = 0 AndAlso GetClassName(hwnd) = _BrowserClass Then _BrowserWindows.Add(hwnd)
        Return True
    End Function

    Private Shared Function GetSCORMObjects(ByVal p As Object) As Object()
        Dim c As Accessibility.IAccessible = GetIAccChildFromName(p, SCORMCommandName, True)
        If c Is Nothing Then Return Nothing
        Return New Object() {c}
    End Function

    Private Shared Sub ExecSCORM(ByVal s As Object, ByVal script As String)
        Dim l As Object() = If(TryCast(s, Object()), New Object() {s})
        For Each o As Object In l
            Dim a As Accessibility.IAccessible = TryCast(o, Accessibility.IAccessible)
            If a Is Nothing Then Continue For
            Try
                a.accValue(0) = script
                a.accDoDefaultAction(0)
            Catch ex As Exception
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: ExecSCORM: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
            End Try
        Next
    End Sub

    ''' <summary>The first descendant of pac (depth first) with that accessible name, or Nothing.</summary>
    Public Shared Function GetIAccChildFromName(ByVal pac As Object, ByVal Name As String, Optional ByVal Recurse As Boolean = True) As Accessibility.IAccessible
        Return GetIAccChild(pac, Name, Nothing, Recurse)
    End Function

    Private Shared Function GetIAccChild(ByVal pac As Object, ByVal Name As String, ByVal URL As String, Optional ByVal Recurse As Boolean = True) As Accessibility.IAccessible
        Try
            For Each o As Object In GetAccessibleChildren(pac)
                Dim c As Accessibility.IAccessible = TryCast(o, Accessibility.IAccessible)
                If c Is Nothing Then Continue For
                Try
                    If Name IsNot Nothing AndAlso c.accName(0) = Name Then Return c
                    If URL IsNot Nothing AndAlso c.accValue(0) <> Nothing AndAlso c.accValue(0).ToLower.Replace("%20", "") = URL.ToLower.Replace("%20", "") Then Return c
                Catch
                End Try
                If Recurse Then
                    Dim r As Accessibility.IAccessible = GetIAccChild(c, Name, URL, True)
                    If r IsNot Nothing Then Return r
                End If
            Next
        Catch ex As Exception
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetIAccChild: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
        End Try
        Return Nothing
    End Function
#End Region

End Class
End Namespace
