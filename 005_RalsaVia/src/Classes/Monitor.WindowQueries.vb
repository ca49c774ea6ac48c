' Locates items inside list, tree, tab, listbox and combobox controls of other processes, and
' gathers window facts such as text, class, sibling index, process name, description, executable
' path and accessibility objects. The item lookups share the per-process MemoryAllocation cache in
' Memory, keyed by process id. Each lookup reads candidates one at a time through that shared
' block and returns the first match by text or by containing point. The sibling-index lookup runs
' a child-window enumeration on a worker thread that reports through the _GetWindowIndex* fields.
' Most helpers catch errors and return an empty or default value, logging only when Log is on.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Drawing
Imports System.ComponentModel
Imports System.Threading
Imports RalsaVia.Shared.Classes
Imports RalsaVia.Live.JAB
Imports Accessibility

Namespace Classes
Partial Public Class Monitor

#Region " Get List Items "
  ''' <summary>
  ''' Finds the first list item whose text equals id exactly, so with duplicate texts the lowest
  ''' index wins. If nothing matches, or anything throws, the empty LISTITEM made here is returned.
  ''' </summary>
  Private Function GetListItemFromHWND(ByVal h As Integer, ByVal id As String) As LISTITEM
    Dim rv As New LISTITEM()

    Try
      Dim TempMem As MemoryAllocation
      Dim pid As Integer = -1
      GetWindowThreadProcessId(h, pid)
      ' The block is sized for an item structure, a 1024-byte text area and a RECT. Whichever
      ' lookup first allocates for a process fixes that size for every later lookup in the same
      ' process, since an existing entry is reused as is.
      If Not Memory.ContainsKey(pid) Then
        Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LISTITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
      End If
      TempMem = Memory.Item(pid)
      If TempMem.OK Then
        ' A count of zero, or a failed message returning zero, skips the loop entirely.
        Dim count As Integer = SendMessage(h, LVM_GETITEMCOUNT, 0, 0)
        Dim i As Integer
        Dim item As LISTITEM
        For i = 0 To count - 1
          ' The shared block must report Erase as True before each read; an index where it does
          ' not is passed over rather than ending the search.
          If TempMem.Erase Then
            item = GetListItemFromHWND(h, TempMem, i)
            If item.Text = id Then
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
  ''' <summary>
  ''' Takes the listbox text straight from the control by index, using LB_GETTEXTLEN to size the
  ''' builder and LB_GETTEXT to fill it.
  ''' </summary>
  Private Function GetListBoxItemFromHWND(ByVal h As Integer, ByVal m As MemoryAllocation, ByVal id As Integer) As LISTITEM
    Dim rv As New LISTITEM
    Dim address As Integer = m.Memory

    Try
      Dim size As Integer = SendMessage(h, LB_GETTEXTLEN, id, 0)
      Dim sb As New StringBuilder(size, size)
      Dim success As Integer = SendMessage(h, LB_GETTEXT, id, sb)

      rv.Text = sb.ToString
      rv.Index = id
    Catch
    End Try

    Return rv
  End Function
#End Region
#Region " Get Tree Items "
  ''' <summary>
  ''' Returns the first tree item whose Bounds contain p, or an empty TREEITEM when none does. The
  ''' count check avoids allocating remote memory for an empty tree.
  ''' </summary>
  Private Function GetTreeItemFromHWND(ByVal h As Integer, ByVal p As Point) As TREEITEM
    Dim rv As New TREEITEM()

    Try
      Dim count As Integer = SendMessage(h, TVM_GETCOUNT, 0, 0)
      If count > 0 Then
        Dim TempMem As MemoryAllocation
        Dim pid As Integer = -1
        GetWindowThreadProcessId(h, pid)
        If Not Memory.ContainsKey(pid) Then
          Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
        End If
        TempMem = Memory(pid)
        If TempMem.OK Then
          ' Walking starts from the handle returned for flag 5 and steps with flag 6 from the
          ' current handle, stopping when zero comes back. Only items reached by that walk are
          ' tested.
          Dim hItem As Integer = SendMessage(h, TVM_GETNEXTITEM, 5, 0)
          Dim item As TREEITEM
          While hItem <> 0
            If TempMem.Erase Then
              item = GetTreeItemFromHWND(h, TempMem, hItem)
              ' The first hit ends the walk, so with overlapping bounds the item met earliest is
              ' returned.
              If item.Bounds.Contains(p) Then
                rv = item
                Exit While
              Else
                hItem = SendMessage(h, TVM_GETNEXTITEM, 6, hItem)
              End If
            Else
              ' An item that cannot be read is passed over, as in the list and tab lookups.
              hItem = SendMessage(h, TVM_GETNEXTITEM, 6, hItem)
            End If
          End While
        End If
      End If
    Catch
    End Try

    Return rv
  End Function
  ''' <summary>
  ''' Same walk as the point lookup, but matches on exact item text instead of bounds, with the
  ''' first match winning.
  ''' </summary>
  Private Function GetTreeItemFromHWND(ByVal h As Integer, ByVal id As String) As TREEITEM
    Dim rv As New TREEITEM()

    Try
      Dim TempMem As MemoryAllocation
      Dim pid As Integer = -1
      GetWindowThreadProcessId(h, pid)
      If Not Memory.ContainsKey(pid) Then
        Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
      End If
      TempMem = Memory.Item(pid)
      If TempMem.OK Then
        Dim hItem As Integer = SendMessage(h, TVM_GETNEXTITEM, 5, 0)
        Dim item As TREEITEM
        While hItem <> 0
          If TempMem.Erase Then
            item = GetTreeItemFromHWND(h, TempMem, hItem)
            If item.Text = id Then
              rv = item
              Exit While
            Else
              hItem = SendMessage(h, TVM_GETNEXTITEM, 6, hItem)
            End If
          Else
            hItem = SendMessage(h, TVM_GETNEXTITEM, 6, hItem)
          End If
        End While
      End If
    Catch
    End Try

    Return rv
  End Function
#End Region
#Region " Get Tab Items "
  ''' <summary>
  ''' Tabs are tested by index from 0 to count - 1. The first whose Bounds contain p is returned,
  ''' otherwise an empty TABITEM.
  ''' </summary>
  Private Function GetTabItemFromHWND(ByVal h As Integer, ByVal p As Point) As TABITEM
    Dim rv As New TABITEM()

    Try
      Dim count As Integer = SendMessage(h, TCM_GETITEMCOUNT, 0, 0)
      If count > 0 Then
        Dim TempMem As MemoryAllocation
        Dim pid As Integer = -1
        GetWindowThreadProcessId(h, pid)
        If Not Memory.ContainsKey(pid) Then
          Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
        End If
        TempMem = Memory(pid)
        If TempMem.OK Then
          Dim i As Integer
          Dim item As TABITEM
          For i = 0 To count - 1
            If TempMem.Erase Then
              item = GetTabItemFromHWND(h, TempMem, i)
              If item.Bounds.Contains(p) Then
                rv = item
                Exit For
              End If
            End If
          Next
        End If
      End If
    Catch
    End Try

    Return rv
  End Function
  ''' <summary>
  ''' Text-matching counterpart of the point lookup. Unlike it, the memory block is obtained before
  ''' the count is known, so it is allocated even for a control with no tabs.
  ''' </summary>
  Private Function GetTabItemFromHWND(ByVal h As Integer, ByVal id As String) As TABITEM
    Dim rv As New TABITEM()

    Try
      Dim TempMem As MemoryAllocation
      Dim pid As Integer = -1
      GetWindowThreadProcessId(h, pid)
      If Not Memory.ContainsKey(pid) Then
        Memory.Add(pid, New MemoryAllocation(pid, Marshal.SizeOf(GetType(LVITEM)) + 1024 + Marshal.SizeOf(GetType(RECT))))
      End If
      TempMem = Memory.Item(pid)
      If TempMem.OK Then
        Dim count As Integer = SendMessage(h, TCM_GETITEMCOUNT, 0, 0)
        Dim i As Integer
        Dim item As TABITEM
        For i = 0 To count - 1
          If TempMem.Erase Then
            item = GetTabItemFromHWND(h, TempMem, i)
            If item.Text = id Then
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
#End Region
#Region " Get Combobox Items "
  ''' <summary>
  ''' Uses m's remote block laid out as a CBITEM followed by a 1024-byte text area. The block must
  ''' therefore hold at least the size of CBITEM plus 1024 bytes.
  ''' </summary>
  Private Function GetComboboxItemFromHWND(ByVal h As Integer, ByVal m As MemoryAllocation, ByVal id As Integer) As COMBOBOXITEM
    Dim rv As New COMBOBOXITEM
    Dim address As Integer = m.Memory

    Try
      Dim success, size As Integer

      ' pszText points just past the structure inside the same remote block, so the control writes
      ' the text where the read below expects it.
      Dim item As New CBITEM With {
        .cchTextMax = 1024,
        .iItem = id,
        .pszText = address + Marshal.SizeOf(GetType(CBITEM)),
        .mask = 1
      }
      success = WriteProcessMemory(m.PH, address, item, Marshal.SizeOf(GetType(CBITEM)), 0) 'write the structure to memory
      ' SendMessage does not return until the target's window procedure has handled the request,
      ' so the text is in place before the read.
      success = SendMessage(h, CBEM_GETITEMA, 0, address) 'send the message to the process which then writes the contents back into memory
      ' A local unmanaged buffer receives the remote text; it is freed right after conversion.
      Dim buffer As Integer = CInt(Marshal.AllocHGlobal(1024))
      success = ReadProcessMemory(m.PH, address + Marshal.SizeOf(GetType(CBITEM)), buffer, 1024, 0) 'read the item's text from memory
      rv.Text = Marshal.PtrToStringAnsi(CType(buffer, IntPtr))
      Marshal.FreeHGlobal(CType(buffer, IntPtr))
      ' An empty result triggers a second attempt through CB_GETLBTEXTLEN and CB_GETLBTEXT, with
      ' the builder sized exactly to the reported length.
      If rv.Text = "" Then 'this is a workaround for item text being null for some weird reason.
        size = SendMessage(h, CB_GETLBTEXTLEN, id, 0)
        Dim sb As New StringBuilder(size, size)
        SendMessage(h, CB_GETLBTEXT, id, sb)
        rv.Text = sb.ToString
      End If
      rv.Index = id
    Catch
    End Try

    Return rv
  End Function
#End Region
#Region " Get Window Index "
  ''' <summary>
  ''' Returns the zero-based position of Handle among the direct children of its parent, in
  ''' enumeration order, or -1 when it has no parent. The result is shared through fields, so
  ''' overlapping calls would overwrite each other's state.
  ''' </summary>
  Private Function GetWindowIndex(ByVal Handle As Integer) As Integer
    Try
      _GetWindowIndexParent = GetParent(Handle)
      _ControlWindowIndex = -1
      _GetWindowIndexHandle = Handle
      _GetWindowIndexComplete = False
      ' Counting starts at 0 and the callback adds one per earlier sibling. With siblings A and B
      ' before the target, the result is 2.
      If _GetWindowIndexParent <> 0 Then
        _ControlWindowIndex = 0
        'initialize the thread
        Dim t As New Thread(New ThreadStart(AddressOf _GetWindowIndex))
        t.Start()
        Dim d As DateTime = Now
        ' UI messages keep being pumped while waiting, for at most 2000 ms. On timeout, the count
        ' reached so far is returned.
        While _GetWindowIndexComplete = False AndAlso Now.Subtract(d).TotalMilliseconds <= 2000
          Application.DoEvents()
        End While
      End If
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetWindowIndex: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
    End Try
    Return _ControlWindowIndex
  End Function
  ''' <summary>
  ''' Worker body: enumerates every descendant of the parent and passes the target handle as lparam
  ''' to the callback. The completion flag is set only when the enumeration returns without an
  ''' exception.
  ''' </summary>
  Private Sub _GetWindowIndex()
    Try
      EnumChildWindows(_GetWindowIndexParent, New dEnumChildWindows(AddressOf GetWindowIndex_Callback), _GetWindowIndexHandle) 'start enumerating from parenthwnd child windows...
      _GetWindowIndexComplete = True
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: _GetWindowIndex: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
    End Try
  End Sub
  ''' <summary>
  ''' Returning False stops the enumeration at the target. If the target is never seen, the index
  ''' ends as the number of direct children.
  ''' </summary>
  Private Function GetWindowIndex_Callback(ByVal hwnd As Integer, ByVal lparam As Integer) As Boolean
    Try
      ' EnumChildWindows also visits grandchildren, so only windows whose parent is the saved
      ' parent are counted.
      If GetParent(hwnd) = _GetWindowIndexParent Then
        'if hwnd equals lParam it means that we've gone through all the windows, from front to back, to get to our target control, and we can use this window index to locate it when creating the control description...
        If hwnd = lparam Then
          Return False
        Else
          _ControlWindowIndex = _ControlWindowIndex + 1
        End If
      End If
      Return True
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetWindowIndex_Callback: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return False
    End Try
  End Function
#End Region
#Region " Get Text "
  Private Function GetText(ByVal Hwnd As Integer) As String
    Try
      Dim i As Integer = GetWindowTextLength(Hwnd)
      ' One extra slot is reserved for the terminating null, so the full text fits.
      Dim sb As New StringBuilder(i + 1)
      GetWindowText(Hwnd, sb, i + 1)
      Return sb.ToString
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetText: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Fetches text with WM_GETTEXT into a fixed 200-byte buffer read as ANSI, so longer text is cut
  ''' off. Surrounding whitespace is trimmed.
  ''' </summary>
  Private Function GetText2(ByVal Hwnd As Integer) As String
    Dim buffer As IntPtr = Marshal.AllocHGlobal(200)
    SendMessage(Hwnd, WM_GETTEXT, 200, CInt(buffer))
    Dim strres As String = Marshal.PtrToStringAnsi(buffer)
    Marshal.FreeHGlobal(buffer)
    Return strres.Trim
  End Function
#End Region
#Region " Get Class Name, Process ID, Executable Name "
  ''' <summary>
  ''' Calls the API overload with a 256-character buffer and trims the result.
  ''' </summary>
  Private Shared Function GetClassName(ByVal Hwnd As Integer) As String
    Try
      Dim sb As New StringBuilder(256)
      GetClassName(Hwnd, sb, 256)
      Return sb.ToString.Trim
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetClassName: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Returns -1 when the lookup throws.
  ''' </summary>
  Private Function GetProcessID(ByVal Hwnd As Integer) As Integer
    Try
      Dim pid As Integer = -1
      GetWindowThreadProcessId(Hwnd, pid)
      Return pid
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetProcessID: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return -1
    End Try
  End Function
  ''' <summary>
  ''' Returns the image name plus ".exe", cached per window handle, so a handle reused by another
  ''' process keeps its first name. Any failure, including a missing process, returns "" without
  ''' caching.
  ''' </summary>
  Private Function GetProcessName(ByVal Hwnd As Integer) As String
    Try
      If Not _ProcessNames.ContainsKey(Hwnd) Then
        Dim id As Integer = GetProcessID(Hwnd)
        Dim p As Process = Process.GetProcessById(id)
        Try
          If id > -1 Then
            _ProcessNames.Add(Hwnd, p.ProcessName & ".exe")
          Else
            _ProcessNames.Add(Hwnd, "")
          End If
        Catch
        End Try
      End If
      Return _ProcessNames(Hwnd)
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetProcessName: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Cached per window handle. If the path lookup or version read throws, nothing is cached, so the
  ''' next call tries again.
  ''' </summary>
  Private Function GetProcessDescription(ByVal Hwnd As Integer) As String
    Try
      If Not _ProcessDescriptions.ContainsKey(Hwnd) Then
        Dim temp As String
        With FileVersionInfo.GetVersionInfo(GetExecutablePath(Hwnd))
          temp = .FileDescription
        End With
        _ProcessDescriptions.Add(Hwnd, temp)
      End If
      Return _ProcessDescriptions(Hwnd)
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetProcessDescription: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Returns the full path of the executable that owns hwnd, or an empty string when it cannot be
  ''' found.
  ''' </summary>
  Public Shared Function GetExecutablePath(ByVal hwnd As Integer) As String
    If hwnd = Nothing Then Return String.Empty

    Dim pid As UInteger
    GetWindowThreadProcessId(hwnd, pid)
    ' A zero process id makes the lookup use the foreground window's process instead.
    If pid = Nothing Then
      hwnd = GetForegroundWindow()
      GetWindowThreadProcessId(hwnd, pid)
    End If

    Dim hProc As IntPtr = OpenProcess(1024, False, pid)
    If hProc = Nothing Then Return String.Empty

    Try
      Dim size As Integer = 1024
      Dim returnedSize As Integer = size
      Dim sb As New System.Text.StringBuilder(size)
      ' On Windows major version 6 and later, the full image name is asked for first. Both a
      ' failure and a zero length fall through to the device-path route below.
      If Environment.OSVersion.Version.Major >= 6 Then
        If QueryFullProcessImageName(hProc, Nothing, sb, returnedSize) AndAlso returnedSize > 0 Then
          Return sb.ToString
        End If
      End If

      ' This route yields an NT device path rather than a drive path, so each logical drive's
      ' device name is looked up and matched as a prefix.
      Dim len As UInteger = GetProcessImageFileName(hProc, sb, size)
      If len = Nothing Then Return String.Empty

      Dim trimmedDev As String = sb.ToString
      Dim drivePaths As String() = Environment.GetLogicalDrives
      For Each drive In drivePaths
        len = QueryDosDevice(drive.TrimEnd("\"c), sb, size)
        If len = Nothing Then
          Continue For
        End If

        ' On a prefix match, the device part is swapped for the drive root. Drives whose device
        ' query fails are skipped.
        If trimmedDev.StartsWith(sb.ToString) Then
          Return drive & trimmedDev.Remove(0, sb.Length)
        End If
      Next
    Finally
      ' The process handle is closed on every exit from the Try, including the early returns
      ' inside it.
      CloseHandle(hProc)
    End Try

    Return String.Empty
  End Function
#End Region
#Region " Accessible Objects "
  ''' <summary>
  ''' Wraps the window's IAccessible and flags whether the owning process is named iexplore.exe,
  ''' compared in lower case. Child id is -1 and the last argument is False. Errors give an empty
  ''' AccessibleObject.
  ''' </summary>
  Public Function GetAccessibleObject(ByVal Hwnd As Integer) As AccessibleObject
    Try
      Dim iacc As Accessibility.IAccessible = Nothing
      AccessibleObjectFromWindow(Hwnd, Enums.Accessible.OBJID_WINDOW, New Guid("618736E0-3C3D-11CF-810C-00AA00389B71"), iacc)
      Return New AccessibleObject(iacc, GetProcessName(Hwnd).ToLower = "iexplore.exe", -1, False)
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetAccessibleObject: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return New AccessibleObject()
    End Try
  End Function
  ''' <summary>
  ''' Returns the raw IAccessible at the screen point, discarding the child id, or Nothing on error.
  ''' </summary>
  Private Function GetiAcc(ByVal x As Integer, ByVal y As Integer) As Accessibility.IAccessible
    Try
      Dim iacc As Accessibility.IAccessible = Nothing
      Dim temp As Object = New Object()
      AccessibleObjectFromPoint(x, y, iacc, temp)
      Return iacc
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetiAcc: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Raw IAccessible for the whole window, using the same object id and interface id as
  ''' GetAccessibleObject.
  ''' </summary>
  Private Shared Function GetiAcc(ByVal hwnd As Integer) As Accessibility.IAccessible
    Try
      Dim iacc As Accessibility.IAccessible = Nothing
      AccessibleObjectFromWindow(hwnd, Enums.Accessible.OBJID_WINDOW, New Guid("618736E0-3C3D-11CF-810C-00AA00389B71"), iacc)
      Return iacc
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetiAcc: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return New AccessibleObject()
    End Try
  End Function
  ''' <summary>
  ''' Point-based wrapper. It passes the child id found at the point and the _FromConfiguration
  ''' setting, and also hands the raw interface back through iacc.
  ''' </summary>
  Private Function GetAccessibleObject(ByVal x As Integer, ByVal y As Integer, Optional ByRef iacc As Accessibility.IAccessible = Nothing) As AccessibleObject
    Try
      iacc = Nothing
      Dim childId As Object = New Object()
      ' childId receives the child ID at the point, which is converted with CInt below. The process
      ' name is taken from the window under the same point.
      AccessibleObjectFromPoint(x, y, iacc, childId)
      Dim hwnd As Integer = WindowFromPoint(x, y)
      Return New AccessibleObject(iacc, GetProcessName(hwnd).ToLower = "iexplore.exe", CInt(childId), _FromConfiguration)
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetAccessibleObject: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return New AccessibleObject()
    End Try
  End Function
  ''' <summary>
  ''' Gets the accessible object at the point as the parent and asks for all of its children.
  ''' </summary>
  Private Function GetAccessibleChildren(ByVal x As Integer, ByVal y As Integer) As AccessibleObject()
    Try
      Dim iacc As Accessibility.IAccessible = Nothing
      Dim iParent As Accessibility.IAccessible = Nothing
      Dim temp As Object = New Object()
      AccessibleObjectFromPoint(x, y, iParent, temp)

      Dim count As Integer
      ' The upper bound accChildCount - 1 gives exactly accChildCount slots. count receives how
      ' many children were actually filled in.
      Dim objlist(iParent.accChildCount - 1) As Object
      AccessibleChildren(iParent, 0, iParent.accChildCount, objlist, count)
      Return Nothing
    Catch ex As Exception
      If Not Log Is Nothing AndAlso Log.On Then Log.Add("  ERROR: GetAccessibleChildren: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
      Return Nothing
    End Try
  End Function
#End Region

End Class
End Namespace
