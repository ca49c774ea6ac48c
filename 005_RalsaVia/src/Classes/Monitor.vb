Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

#If _X64_VER = 0 Then
#Const _9000_ver = True
#Const _JAB = True
#End If

Namespace Classes
Partial Public Class Monitor

    ''' <summary>
    ''' Returns a WindowInformation object for the app, control (including control name, text, role, etc...) at the given point. Will optionally record the parents of the window at the point. Will use Accessibility to obtain information when possible. Will use SAP eventing when SAP screen is active. 
    ''' </summary>
    ''' <param name="p">The x and y coordinates of the location to record</param>
    ''' <param name="RecordTree">Boolean value to specify whether you want to record parental information for the window or not. Parental information includes information about the parents of the parent down to the  root window (Desktop). For example, if you record the control at p, the program name, type, text, etc... for the control will be added. The program name, type, text, etc... for the parent of the control will be added, as well as the program name, type, text, etc... for the first parent (grandparent to the control) and so on until the  root window.</param>
    ''' <returns>The WindowInformation object for the program and control at the given point.</returns>
    ''' <remarks>If the point given is located in a window that halts on a form and the item under the mouse pointer is a control on that form, the information for the form (and ALL of it's parents) will also be added.</remarks>
    Public Function WindowInformationFromPoint(ByVal p As Point, Optional ByVal RecordTree As Boolean = False) As WindowInformation

        Dim DateTimeAtFunctionStart As Date = Now

        Try
            ' The instance setting Me.RecordTree forces tree recording even when the caller passes
            ' False; a caller cannot turn it off for a single call.
            RecordTree = RecordTree Or Me.RecordTree
            Dim hwnd As Integer = WindowFromPoint(p.X, p.Y)
            Dim ControlWindowName As String = GetClassName(hwnd)
            Dim ProccessName As String = GetProcessName(hwnd)

            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** WindowInformationFromPoint: " & ProccessName & "", 1)

#If _9000_ver Then
            If RalsaVia.Virtualization.Citrix.Client.IsCitrix(ProccessName) Then
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                             IS CITRIX, calling plugin..", 1)

                Dim variantParameters(1) As Object

                variantParameters(0) = p
                variantParameters(1) = RecordTree

                Dim retval As Object = RalsaVia.Virtualization.Citrix.Client.Call(variantParameters)

                If Log IsNot Nothing AndAlso Log.On Then
                    If Not retval Is Nothing Then
                        Log.Add("                                                             Citrix plugin returned type: " & retval.ToString(), 1)
                    Else
                        Log.Add("                                                             Citrix plugin returned NULL", 1)

                        If RalsaVia.Virtualization.Citrix.Client.LastError IsNot Nothing Then
                            Log.Add("                                                             Citrix plugin last error: " & RalsaVia.Virtualization.Citrix.Client.LastError.ToString(), 1)
                        Else
                            Log.Add("                                                             Citrix plugin last error NULL", 1)
                        End If
                    End If
                End If

                ' The plugin result is returned as is, so a Nothing from the plugin becomes the
                ' result. None of the local steps below, SAP inspection and SetID included, run
                ' for Citrix windows. If retval is another type, CType throws and the Catch
                ' returns Nothing.
                Return CType(retval, WindowInformation)
            Else
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                             NOT CITRIX", 1)
            End If
#End If

            ' Excluded classes, and windows for which IsClient is True, get Nothing before any
            ' WindowInformation is built.
            If ClassDoesNotSupportAccessibility(ControlWindowName, ProccessName) OrElse IsClient(hwnd) Then Return Nothing

            Dim wc As New WindowInformation

            wc.ProccessName = ProccessName
            wc.ProccessDescription = GetProcessDescription(hwnd)
            ' ControlText starts as the class name. The accessibility branch overwrites it with
            ' ao.Value, and the Java branch keeps it.
            wc.ControlText = ControlWindowName
            wc.ControlWindowName = ControlWindowName

            ' For chrome.exe, WM_GETOBJECT goes to the window under the point and to each ancestor
            ' until GetParent returns 0. This runs before any accessibility query below.
            If ProccessName = "chrome.exe" Then
                Dim phwnd As Integer = hwnd
                While phwnd <> 0
                    SendMessage(phwnd, Enums.WindowsMessages.WM_GETOBJECT, 0, 1)
                    phwnd = GetParent(phwnd)
                End While
            End If

            If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ProccessName = " & wc.ProccessName, 1)
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ProccessDescription = " & wc.ProccessDescription, 1)
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlText = " & wc.ControlText, 1)
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlWindowName = " & wc.ControlWindowName, 1)

            If Me.UseAlternativeCapture(wc.ProccessName, wc.ProccessDescription, ControlWindowName, RecordTree, wc.WindowMode) Then
                'Adobe Acrobat (*some* controls), HP RDP (RDC), the windows command line

                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            UseAlternativeCapture = TRUE", 1)

                'use the command line method for now/
                wc = Me.GetWIFromHWND(hwnd, p.X, p.Y, wc)

                'fix the proccess name after our intelligent retry in case we changed it
                wc.ProccessName = ProccessName
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ProccessName AC = " & wc.ProccessName, 1)

                ' Same restore as for the process name: whatever GetWIFromHWND put in the
                ' description is replaced with the one read from the original hwnd.
                wc.ProccessDescription = Me.GetProcessDescription(hwnd)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ProccessDescription AC = " & wc.ProccessDescription, 1)

                If RecordTree Then
                    ' In this branch the tree comes from the window-handle chain, not from
                    ' accessibility.
                    wc.Parent = GetTree(hwnd)
                End If

#If _JAB Then
            ElseIf _JAB IsNot Nothing AndAlso _JAB.IsJava(hwnd) Then
                'Java 
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            IsJab = TRUE", 1)

                Dim StartDT As Date = Now

                ' Polls every 1 ms for up to 250 ms until _JABAt is later than StartDT, that is,
                ' until an update arrives after this call began. On timeout the code goes on with
                ' whatever _JABLast holds, which may be Nothing.
                Do Until _JABAt > StartDT OrElse Now.Subtract(StartDT).TotalMilliseconds > 250
                    Thread.Sleep(1)
                Loop

                If _JABLast IsNot Nothing Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            _JABLast = [Not NULL]", 1)

                    wc.ControlName = _JABLast.name
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlName JAB = " & wc.ControlName, 1)

                    wc.ControlDescription = _JABLast.description
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlDescription JAB = " & wc.ControlDescription, 1)

                    wc.Role = _JABLast.role
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.Role JAB = " & wc.Role.ToString, 1)

                    wc.Bounds = New Rectangle(CType(_JABLast.x, Integer), CType(_JABLast.y, Integer), CType(_JABLast.width, Integer), CType(_JABLast.height, Integer))
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.Bounds JAB = " & wc.Bounds.ToString, 1)

                    If RecordTree Then
                        wc.Parent = GetTree(_JABLast.Parent, wc)
                    End If
                Else
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            _JABLast = NOTHING", 1)
                End If

                ' Clearing _JABAt makes it Date.MinValue, which never passes the > StartDT test.
                ' The next call therefore waits for an update newer than its own start, or for the
                ' timeout, instead of reusing this one.
                _JABAt = Nothing
                _JABLast = Nothing
#End If
            Else
                'Mozilla

                Dim acc As Accessibility.IAccessible = Nothing
                ' acc starts as Nothing. The tree functions below return Nothing while it stays
                ' Nothing, and GetAccessibleIndex and ApplicationSpecific receive it as is.
                Dim ao As AccessibleObject = GetAccessibleObject(p.X, p.Y, acc)

                '**************************************************
                'kludge for IEP bug
                If ProccessName = "iexplore.exe" Then
                    ' For iexplore.exe, an object with role Text is replaced by its parent when the
                    ' parent has role Link and a trimmed name containing the child's trimmed name.
                    ' Exceptions here are ignored, and the lookup goes on with whatever ao and acc
                    ' hold.
                    Try
                        If ao.Role = AccessibleRole.Text Then
                            Dim parentAo As New AccessibleObject(CType(acc.accParent, Accessibility.IAccessible), True, -1, False)
                            If parentAo.Role = AccessibleRole.Link AndAlso parentAo.Name.Trim.Contains(ao.Name.Trim) Then
                                ao = parentAo
                                acc = parentAo
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                '**************************************************

                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            a = " & IIf(ao Is Nothing, "NULL", "NOT NULL"), 1)

                Dim pao As AccessibleObject = GetAccessibleObject(GetParent(hwnd))
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            pa = " & IIf(pao Is Nothing, "NULL", "NOT NULL"), 1)

                ' If GetAccessibleObject returned Nothing, this read throws and the outer Catch
                ' returns Nothing for the whole call.
                wc.ControlName = ao.Name
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlName ACC = " & wc.ControlName, 1)

                wc.ControlDescription = ao.Description
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlDescription ACC = " & wc.ControlDescription, 1)

                wc.Role = ao.Role
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.Role ACC = " & wc.Role, 1)

                wc.ControlText = ao.Value
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlText ACC = " & wc.ControlText, 1)

                wc.ControlWindowIndex = GetWindowIndex(hwnd)
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.ControlWindowIndex ACC = " & wc.ControlWindowIndex, 1)

                wc.Bounds = ao.Bounds
                ' Comparing a Rectangle with Nothing compares it with Rectangle.Empty, so a
                ' zero-size rectangle at 0, 0 is also logged as NULL.
                If wc.Bounds <> Nothing Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            wi.Bounds ACC = " & wc.Bounds.ToString, 2)
                Else
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** WindowInformationFromPoint: " & vbCrLf & "wi.Bounds ACC = NULL", 1)
                End If

                ' URL is read only when the process name is iexplore.exe in any letter case.
                If wc.ProccessName.ToLower = "iexplore.exe" Then
                    wc.URL = GetURL(hwnd)
                End If


                ' With RecordTree the whole accessibility ancestor chain is stored. Without it,
                ' Parent holds one node: the first ancestor with role Window whose bounds differ
                ' from the control's, or Nothing.
                If RecordTree Then
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("                                                            RecordTree = TRUE", 1)
                    wc.Parent = GetTree(acc)
                    If Log IsNot Nothing AndAlso Log.On Then Log.Add("  **** wi.Parent: wi.Parent = " & IIf(wc.Parent Is Nothing, "NULL", "NOT NULL"), 1)
                    GetTreeApplicationSpecific(wc)
                Else
                    wc.Parent = GetTreeForWindowMode2(acc, wc)
                End If

                ' ControlIndex is looked up only when the accessible object reports index 0.
                ' ParentControlIndex is set only for URLs containing ".enterprise.", and a failure
                ' there leaves it unset.
                If ao.Index = 0 Then
                    wc.ControlIndex = GetAccessibleIndex(acc)
                    If wc.URL <> "" Then
                        Try
                            If wc.URL.ToLower.Contains(".enterprise.") AndAlso acc IsNot Nothing Then
                                wc.ParentControlIndex = GetAccessibleIndex(acc.accParent)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Errors from application-specific adjustments are ignored so that the information
                ' already gathered is still returned.
                Try
                    Me.ApplicationSpecific(wc, wc.ProccessName, ControlWindowName, acc)
                Catch ex As Exception

                End Try

            End If

            '###############################################################################################

            wc.AdjustedBounds = New Rectangle(p.X - wc.Bounds.X, p.Y - wc.Bounds.Y, 0, 0)
            ' AdjustedBounds, set just above, stores the cursor's offset from the control's
            ' top-left as a zero-size rectangle: cursor (500, 300) over bounds at (450, 280) gives
            ' (50, 20, 0, 0). The parent gets its own offset only when it is the single node from
            ' GetTreeForWindowMode2.
            If Not RecordTree AndAlso wc.Parent IsNot Nothing Then
                'if record tree is false, then _wi.Parent is being set from a single call to WindowInformationFromPoint
                wc.Parent.AdjustedBounds = New Rectangle(p.X - wc.Parent.Bounds.X, p.Y - wc.Parent.Bounds.Y, 0, 0)
            End If

            wc.Image = Nothing

            ' SAP setup is retried on every call while no sessions are known; once any exist it is
            ' not repeated.
            If SAPSessions.Count = 0 Then
                InitializeSAP()
            End If

            ' SAPInspect is skipped for controls whose role is MenuItem.
            If SAPSessions.Count > 0 AndAlso wc.Role <> AccessibleRole.MenuItem Then
                SAPInspect(p.X, p.Y, wc)
            End If

            ' SetID runs only for objects built here; the Citrix return and the early Nothing
            ' returns skip it.
            wc.SetID()

            Return wc

        Catch ex As Exception
            ' Any exception during the lookup yields Nothing rather than a partial object.
            If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: WindowInformationFromPoint: " & vbCrLf & ex.ToString & vbCrLf & vbCrLf)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the image for the top most control of the given point as a bitmap object. Will optionally capture the x, y, width, height and cursor x and y coordinates of the object. 
    ''' Will set x, y, width, height to the x, y, width, and height of the parent control given the cursor is over the edge of a control.
    ''' Will also fill white over parts of the image that are not contained within the parent control if the cursor is over the edge of a control. 
    ''' </summary>
    ''' <param name="x">The x coordinate of the top left corner of the image of the parent control</param>
    ''' <param name="y">The y coordinate of the top left corner of the image of the parent control</param>
    ''' <param name="w">The width of the parent control</param>
    ''' <param name="h">The height of the parent control</param>
    ''' <param name="cx">The x coordinate of the cursor location in relation to the parent control window</param>
    ''' <param name="cy">The y coordinate of the cursor location in relation to the parent control window</param>
    ''' <returns>Returns a bitmap of the control at the cursor location</returns>
    ''' <remarks>See note above that explains filling white over portions of the image when the cursor is over the edge of the parent control.</remarks>
    Public Function CaptureImageForCursorLocation(Optional ByRef x As Integer = Nothing, Optional ByRef y As Integer = Nothing, Optional ByRef w As Integer = Nothing, Optional ByRef h As Integer = Nothing, Optional ByRef cx As Integer = Nothing, Optional ByRef cy As Integer = Nothing) As Bitmap

        Dim gp As System.Drawing.Drawing2D.GraphicsPath = Nothing

        ' cx and cy are always overwritten with the current mouse position in screen coordinates,
        ' and any values passed in are ignored. x, y, w and h receive the bounds of the window
        ' found for that point.
        cx = Windows.Forms.Control.MousePosition.X
        cy = Windows.Forms.Control.MousePosition.Y

        Dim wc As WindowInformation = WindowInformatonForImageAtPoint(New Point(cx, cy), gp)

        Dim r As Rectangle = wc.Bounds

        x = r.X
        y = r.Y
        w = r.Width
        h = r.Height

        ' GetImage returns Nothing when the width or height is zero or negative.
        Dim b As Bitmap = GetImage(r)

        If gp IsNot Nothing Then

            'cannot use WindowInformation.AdjustedBounds for this.

            Dim g As System.Drawing.Graphics = Graphics.FromImage(b)

            Dim region As New Region(gp)
            ' Exclude clips away the rectangles in gp. The fill therefore paints white only the
            ' parts of the bitmap outside every collected window rectangle.
            g.SetClip(region, Drawing2D.CombineMode.Exclude)
            g.FillRectangle(Brushes.White, New Rectangle(0, 0, b.Width, b.Height))

            g.Dispose()
            region.Dispose()

            gp.Dispose()
        End If

        Return b

    End Function

    ''' <summary>
    ''' Returns the WindowInformation object for the control at the given point that controls the image. Makes sure the parent control to detect is the topmost parent that is the same bounds as the lowmost parent. (Basically makes sure the parent control that is returned has an actual image.)
    ''' </summary>
    ''' <param name="p">The point to detect the WindowInformation for</param>
    ''' <param name="gp">This is a helper object that is set to a GraphicsPath object that describes portions of the windows that are hidden behind other windows above it. This will only be set if one of the parents of the control at point p is covered by another window over the control at p. Every rectangle that has to be included as part of a bitmap image, to the GraphicsPath will be added so it can be used in future.</param>
    ''' <returns>Returns the WindowInformation object for the control at the given point that controls the image</returns>
    ''' <remarks>Checks whether the x and y bounds of a parent control of p is within the edges of the parent control if they are then the parent control is checked and so on. Basically makes sure the parent control returned has a valid image associated with their control. Covered windows are information we normally do not want. Additionally, (even partially) covered windows usually are not captured correctly in screenshots and when converting to tutorials, these portions should be taken out of the parent control window image.</remarks>
    Public Function WindowInformatonForImageAtPoint(ByVal p As Point, Optional ByRef gp As System.Drawing.Drawing2D.GraphicsPath = Nothing) As WindowInformation
        'CLOSED: 3571

        Dim rects As New List(Of Rectangle)

        Dim child As Integer = WindowFromPoint(Windows.Forms.Control.MousePosition.X, Windows.Forms.Control.MousePosition.Y)
        Dim r As Rectangle = GetWindowRectangle(child, False)

        rects.Add(r)

        Dim dt As Date = Now
        Dim previousChild As Integer = -1

        ' Walks up until the parent is the desktop or missing (zero or negative), a parent equals
        ' the previous child, or 4 seconds pass. A broken parent chain therefore cannot hang the
        ' capture.
        While GetParent(child) <> GetDesktopWindow() AndAlso GetParent(child) > 0 AndAlso child <> previousChild AndAlso Now.Subtract(dt).TotalSeconds < 4 '1/23/13 there is abackdoor exe that is holding the mouse at 0, 0.
            'BUG: 3571: YouTube video: When capturing a tutorial, no images are being captured in the tutorial.
            'YouTube is capturing videos in a hidden browser window. Somewhere midst the finding the parent and framing as the image for the control, 
            'we have flipped a sign from positive to negative on a width or height and we are over capturing. The image that is making it into the 
            'converted tutorial (in Author) is 5300x1000 because of this. Apparently no other application cares.

            previousChild = child

            child = GetParent(child)

            Dim pr As Rectangle = GetWindowRectangle(child, False)

            ' A rectangle is dropped once the new parent wholly contains it. So rects keeps only
            ' windows that stick out of the parent above them, and those are what the loop below
            ' tests.
            If pr.Contains(rects(rects.Count - 1)) Then rects.RemoveAt(rects.Count - 1)

            rects.Add(pr)

            ' Grows r to the union of itself and the parent rectangle. Example: r = (10, 10, 100,
            ' 50) and pr = (0, 20, 80, 80) give ux = 0, uy = 10, uw = Max(80, 110) = 110, uh =
            ' Max(90, 50) = 90, so r becomes (0, 10, 110, 90).
            Dim ux As Integer = Math.Min(pr.X, r.X)
            Dim uy As Integer = Math.Min(pr.Y, r.Y)
            Dim uw As Integer = Math.Max(pr.Right - ux, r.Right - ux)
            Dim uh As Integer = Math.Max(pr.Bottom - uy, r.Bottom - uy)

            r = New Rectangle(ux, uy, uw, uh)
        End While

        ' Bounds is the union of every window walked, while hwnd is the last ancestor reached.
        Dim wc As New WindowInformation

        wc.ProccessDescription = GetProcessDescription(child)
        wc.ProccessName = GetProcessName(child)
        wc.ControlName = ""
        wc.Role = AccessibleRole.Window
        wc.hwnd = child
        wc.Bounds = r

        '***

        gp = New System.Drawing.Drawing2D.GraphicsPath

        ' Winding fills areas where rectangles overlap. With Alternate, a spot covered by two
        ' rectangles would count as outside and be painted white.
        gp.FillMode = Drawing2D.FillMode.Winding

        Dim halted As Boolean = False

        For i As Integer = 0 To rects.Count - 1
            Dim rp As Rectangle = rects(i)

            ' halted becomes True when any earlier rectangle is not inside the last one kept. Only
            ' then is gp handed back, and the caller paints white everything outside the
            ' rectangles.
            If i < rects.Count - 1 AndAlso rects(rects.Count - 1).Contains(rp) = False Then halted = True

            ' Rectangles are shifted by r's top-left corner so the path is in the bitmap
            ' coordinates of the image captured from r.
            gp.AddRectangle(New Rectangle(rp.X - r.X, rp.Y - r.Y, rp.Width, rp.Height))
        Next

        If halted = False Then gp = Nothing

        '***

        Return wc

    End Function

    Public Function GetImage(ByVal r As Rectangle) As Bitmap

        If r.Width > 0 AndAlso r.Height > 0 Then

            Dim b As New Bitmap(r.Width, r.Height)
            Dim g As Graphics = Graphics.FromImage(b)

            ' Handlers run synchronously right before and right after the screen copy.
            ' CopyFromScreen takes whatever pixels are on screen at that moment, including any
            ' windows overlapping r.
            RaiseEvent BeforeCaptureImage()
            g.CopyFromScreen(r.Location, New Point(0, 0), r.Size)
            RaiseEvent AfterCaptureImage()

            g.Dispose()

            Return b
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds the ancestor chain of i starting at its parent, so i itself is not included. Tree is
    ''' the nearest ancestor, and each node's Parent points one level up. Returns Nothing for a
    ''' Nothing i or when i has no parent.
    ''' </summary>
    Private Function GetTree(ByVal i As Accessibility.IAccessible) As WindowInformation

        Dim Tree As WindowInformation = Nothing

        If i IsNot Nothing Then
            Try
                Dim a As Accessibility.IAccessible = i.accParent
                Dim wi_parent As WindowInformation = Nothing

                While a IsNot Nothing
                    Dim ao As AccessibleObject = New AccessibleObject(a, False, -1, False)
                    Dim hwnd As Integer = 0

                    WindowFromAccessibleObject(a, hwnd)

                    Dim wi As New WindowInformation

                    wi.ControlName = ao.Name
                    wi.ControlDescription = ao.Description

                    If TypeOf ao.Role Is Integer Then
                        wi.Role = CType(ao.Role, Integer)
                    End If

                    wi.ControlWindowIndex = GetWindowIndex(hwnd)

                    wi.Bounds = ao.Bounds

                    ' The same builder is reused, so GetClassName overwrites the window text read
                    ' just before.
                    Dim sb As New System.Text.StringBuilder(1028)

                    GetWindowText(hwnd, sb, 1028)
                    wi.ControlText = sb.ToString.Trim

                    GetClassName(hwnd, sb, 1028)
                    wi.ControlWindowName = sb.ToString.Trim

                    If Tree Is Nothing Then
                        Tree = wi
                    Else
                        If wi_parent Is Nothing Then
                            wi_parent = wi

                            Tree.Parent = wi_parent
                        Else
                            wi_parent.Parent = wi
                            wi_parent = wi
                        End If
                    End If

                    '************************************************

                    a = a.accParent

                    ' Looks ahead at the next ancestor's window class for the root test below; if
                    ' that lookup fails, sb stays empty.
                    Try

                        sb = New System.Text.StringBuilder(1028)

                        hwnd = 0

                        WindowFromAccessibleObject(a, hwnd)
                        GetClassName(hwnd, sb, 1028)

                    Catch ex As Exception

                    End Try

                    ' The loop ends when there is no further ancestor, or when the next one is a
                    ' root node matched by one of these names together with its role or class.
                    ' That root is never added to the chain.
                    If a Is Nothing OrElse _
                        (a.accName = "Desktop" OrElse a.accName = "Skrivebord" OrElse a.accName = "Bureaublad") AndAlso _
                            (a.accRole = AccessibleRole.Window OrElse a.accRole = AccessibleRole.Client OrElse sb.ToString.Trim = "#32769") Then Exit While
                End While

            Catch ex As Exception
                ' On an error the chain built so far is returned.
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetTree: " & vbCrLf & ex.ToString)
            End Try
        End If

        Return Tree
    End Function

    ''' <summary>
    ''' Returns a single node, not a chain: the first ancestor with role Window and bounds different
    ''' from wc.Bounds. Its Parent is left unset, and the result is Nothing if the root is reached
    ''' first.
    ''' </summary>
    Private Function GetTreeForWindowMode2(ByVal i As Accessibility.IAccessible, ByVal wc As WindowInformation) As WindowInformation
        'GetTreeForWindowMode2 is basically the same as GetTree but returns the first parent that is different from the current parent
        '(samely bounded or contains the samely bounded parent).

        Dim windowMode2Parent As WindowInformation = Nothing

        If i IsNot Nothing Then
            Try
                Dim a As Accessibility.IAccessible = i.accParent
                Dim wi_parent As WindowInformation = Nothing

                While a IsNot Nothing
                    Dim ao As AccessibleObject = New AccessibleObject(a, False, -1, False)
                    Dim hwnd As Integer = 0

                    WindowFromAccessibleObject(a, hwnd)

                    Dim wi As New WindowInformation

                    wi.ControlName = ao.Name
                    wi.ControlDescription = ao.Description

                    If TypeOf ao.Role Is Integer Then
                        wi.Role = CType(ao.Role, Integer)
                    End If

                    wi.ControlWindowIndex = GetWindowIndex(hwnd)

                    wi.Bounds = ao.Bounds

                    Dim sb As New System.Text.StringBuilder(1028)

                    GetWindowText(hwnd, sb, 1028)
                    wi.ControlText = sb.ToString.Trim

                    GetClassName(hwnd, sb, 1028)
                    wi.ControlWindowName = sb.ToString.Trim

                    If wc.Bounds <> wi.Bounds AndAlso wi.Role = AccessibleRole.Window Then
                        windowMode2Parent = wi
                        Exit While
                    End If

                    a = a.accParent

                    Try

                        sb = New System.Text.StringBuilder(1028)

                        hwnd = 0

                        WindowFromAccessibleObject(a, hwnd)
                        GetClassName(hwnd, sb, 1028)

                    Catch ex As Exception

                    End Try

                    If a Is Nothing OrElse _
                        (a.accName = "Desktop" OrElse a.accName = "Skrivebord" OrElse a.accName = "Bureaublad") AndAlso _
                            (a.accRole = AccessibleRole.Window OrElse a.accRole = AccessibleRole.Client OrElse sb.ToString.Trim = "#32769") Then
                        Exit While
                    End If
                End While

            Catch ex As Exception
                If Log IsNot Nothing AndAlso Log.On Then Log.Add("  ERROR: GetTree: " & vbCrLf & ex.ToString)
            End Try
        End If

        Return windowMode2Parent
    End Function

    Private Sub GetTreeApplicationSpecific(ByRef WI As WindowInformation)
        If WI Is Nothing Then Exit Sub

        Select Case WI.ProccessName.ToLower
            Case "pdfplus.exe"
                'pdf plus >tutorial>start tutorial
                If WI.AccessibleRole = AccessibleRole.MenuItem Then
                    'In the case of PDF plus, returning wi.Parent removes the options for "start tutorial" also known as HOTPDFQUIZ.
                    'A second level menu pops up to the right of the first level menu when you hover over tutorial that allows for the
                    'selection of which pdf to make a tutorial on. If you select the only listed pdf document for creating a tutorial over,
                    'the second level menu is replaced with another second level menu. The result is that the parent window of start tutorial
                    'doesn't choose the window that builds the menu, but the window that gets replaced by the other window. The workaround
                    'is to find the parent window of start tutorial from the MenuItem. If that succeeds, WI.Parent is replaced by the parent
                    'window in the Accessibility tree instead of by in the process of detecting the window at a point. WI.AdjustedBounds is
                    'already calculated based on what the mouse point is in relation to the start tutorial window. GetRooCollectionInformation
                    'concludes that start tutorial is a menu option of a tutorial creation menu and sets the RootCollection to tutorial, which
                    'allows for being able to glid start tutorial.

                    Dim hwnd As Integer

                    ' Takes the window at the centre of the menu item's bounds: bounds (100, 200,
                    ' 80, 20) give the point (140, 210).
                    hwnd = WindowFromPoint(WI.Bounds.X + CInt(WI.Bounds.Width / 2), WI.Bounds.Y + CInt(WI.Bounds.Height / 2))

                    Dim a As Accessibility.IAccessible = Nothing

                    Dim guid As New Guid("{618736E0-3C3D-11CF-810C-00AA00389B71}")

                    AccessibleObjectFromWindow(hwnd, Enums.Accessible.OBJID_WINDOW, guid, a)

                    Dim ao As AccessibleObject = New AccessibleObject(a, False, -1, False)

                    Dim menuWindow As New WindowInformation

                    menuWindow.ControlName = ao.Name
                    menuWindow.ControlDescription = ao.Description
                    menuWindow.Role = CType(ao.Role, Integer)

                    menuWindow.ControlWindowIndex = GetWindowIndex(hwnd)
                    menuWindow.Bounds = ao.Bounds

                    Dim sb As New System.Text.StringBuilder(1028)

                    GetWindowText(hwnd, sb, 1028)
                    menuWindow.ControlText = sb.ToString.Trim

                    GetClassName(hwnd, sb, 1028)
                    menuWindow.ControlWindowName = sb.ToString.Trim

                    ' menuWindow is inserted between WI and its former parent, with Child links
                    ' set on both sides. WI.Parent must be read here, before it is replaced below.
                    menuWindow.Parent = WI.Parent

                    If WI.Parent IsNot Nothing Then
                        WI.Parent.Child = menuWindow
                    End If

                    menuWindow.Child = WI
                    WI.Parent = menuWindow

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Chain of window-handle ancestors starting at GetParent(h), so h itself is not included.
    ''' Stops at handle 0, a window that is its own parent, a repeated handle, or after 5 seconds.
    ''' If an exception occurs, the chain built so far is returned.
    ''' </summary>
    Private Function GetTree(ByVal h As Integer) As WindowInformation

        Dim p As Integer = GetParent(h)
        Dim Tree As WindowInformation = Nothing

        Try
            Dim wi_parent As WindowInformation = Nothing
            Dim ts As Date = Now
            Dim hwnds As New List(Of Integer)

            While p <> 0 AndAlso Now.Subtract(ts).TotalMilliseconds < 5000
                hwnds.Add(p)

                Dim wi As WindowInformation = GetWIFromHWND(p, 0, 0, Nothing)

                If Tree Is Nothing Then
                    Tree = wi
                Else
                    If wi_parent Is Nothing Then
                        wi_parent = wi

                        Tree.Parent = wi_parent
                    Else
                        wi_parent.Parent = wi
                        wi_parent = wi
                    End If
                End If

                p = GetParent(p)

                If p = 0 Then Exit While
                If GetParent(p) = p Then Exit While
                If hwnds.Contains(p) Then Exit While
            End While

        Catch ex As Exception

        End Try

        Return Tree

    End Function


#If _JAB Then
    ''' <summary>
    ''' Each node copies the process and window fields from clone and takes name, description and
    ''' role from the Java node. The walk follows j.Parent until Nothing, and an exception returns
    ''' what was built.
    ''' </summary>
    Private Function GetTree(ByVal j As RalsaVia.JAB.Info, ByVal clone As WindowInformation) As WindowInformation

        Dim Tree As WindowInformation = Nothing
        Dim Tail As WindowInformation = Nothing

        Try
            While j IsNot Nothing

                Dim wc As New WindowInformation

                wc.ProccessName = clone.ProccessName
                wc.ProccessDescription = clone.ProccessDescription
                wc.ControlText = clone.ControlText
                wc.ControlWindowName = clone.ControlWindowName

                wc.ControlName = j.name
                wc.ControlDescription = j.description
                wc.Role = j.role

                If Tree Is Nothing Then
                    Tree = wc
                Else
                    Tail.Parent = wc
                End If
                Tail = wc

                j = j.Parent
            End While
        Catch ex As Exception

        End Try

        Return Tree
    End Function
#End If

End Class
End Namespace
