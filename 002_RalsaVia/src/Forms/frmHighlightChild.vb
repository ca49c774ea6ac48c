Option Explicit On

Imports System.Drawing.Drawing2D
Imports RalsaVia.Core
Imports RalsaVia.Classes.Assessment
Imports System.Threading
Imports System.Runtime.InteropServices
Imports RalsaVia.Classes
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports RalsaVia.Player

Namespace Forms
Partial Public Class frmHighlightChild
    Inherits frmHighlightBase

    ''' <summary>
    ''' The frmHighlight window that this child sits on. ShowInstruction moves, hides and shows it,
    ''' Me_Paint copies its bitmap, and its own _Owner supplies the current instruction, the toolbar
    ''' and the manual-position callback.
    ''' </summary>
    Private _Owner As frmHighlight = Nothing

    '------ RTF Related Variables -------
    Private _RTF As New frmTooltip.RTF
    ''' <summary>
    ''' Maps each link's area, as a Region in the coordinates of the rendered RTF image, to that
    ''' link's plain text. RTF_SizeChanged rebuilds it, and RTF_MouseMove and RTF_MouseUp hit-test
    ''' against it.
    ''' </summary>
    Private _RTFLinks As New Dictionary(Of Region, String)
    ''' <summary>
    ''' The rendered image of _RTF that RTF_Paint draws. Setting it to Nothing makes RTF_SizeChanged
    ''' rebuild even when the panel size has not changed.
    ''' </summary>
    Private _RTFi As Bitmap = Nothing
    ''' <summary>
    ''' Content height reported by _RTF's ContentsResized event. RTF_SizeChanged resets it to 0 and
    ''' reloads the text so that the event refills it.
    ''' </summary>
    Private _RTFp As Integer = 0
    ''' <summary>
    ''' Content height of the scratch link box in RTF_SizeChanged, used as the height of every link
    ''' line rectangle.
    ''' </summary>
    Private _RTFp2 As Integer = 0
    Private _RTFh As Boolean = False
    ''' <summary>
    ''' Vertical placement of the text image when it is shorter than the panel: 2 puts it at the
    ''' bottom, any other positive value centres it, and 0 or less keeps it at the top margin.
    ''' </summary>
    Private _RTFv As Integer = 0
    ''' <summary>
    ''' Panel size at the last bitmap build, so that RTF_SizeChanged can skip repeat work for the
    ''' same size.
    ''' </summary>
    Private _RTFs As New Size
    ''' <summary>
    ''' A 1x1 panel inside _RTFPanel that RTF_SizeChanged moves to the bottom-right corner of the
    ''' rendered image, marking the extent of the drawn content.
    ''' </summary>
    Private _RTFc As Control = Nothing
    ''' <summary>
    ''' True from a mouse press on the text panel until its release. While it is set, mouse moves
    ''' drag the owner window instead of hit-testing links.
    ''' </summary>
    Private _RTFmd As Boolean = False
    ''' <summary>
    ''' Press point in panel coordinates, the reference for drag offsets.
    ''' </summary>
    Private _RTFmdp As New Point
    Private _RTFPanel As New Panel
    ''' <summary>
    ''' The location code last applied by ShowInstruction. A repeated code skips the preset
    ''' placement, and -2 marks that the last instruction was anchored to a control.
    ''' </summary>
    Private _InstructionLocation As Integer = 0

    ''' <summary>
    ''' Recreated for every instruction that is not "Text", and only added to the form in
    ''' ShowInstruction's final branch.
    ''' </summary>
    Friend WithEvents webMessage As WebBrowser

    ''' <summary>
    ''' The lesson address, with doubled backslashes collapsed to single ones.
    ''' </summary>
    Private _TANGUrl As String = ""
    Private _TANGLabel As Label = Nothing
    Private _TANGSize As Size = Nothing
    Private _TANGWebPlayer As TP_WebPlayer = Nothing
    Private _TANGXML As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Set by the download thread when it finishes, whether it succeeded or not. TANGDownloadXML
    ''' polls it.
    ''' </summary>
    Private _TANGXMLComplete As Boolean = False
    Private _TANGCommClass As TANGCommClass = Nothing
    ''' <summary>
    ''' Lesson details copied from the player after a successful LoadLesson. The -1 and empty values
    ''' mean that no lesson has been loaded.
    ''' </summary>
    Private _TANGFrameCount As Integer = -1
    Private _TANGFrameIndex As Integer = -1
    Private _TANGFrameID As String = ""
    Private _TANGLessonName As String = ""
    Private _TANGLessonID As String = ""

    '------- Variables originally from the highlight object (But that was used for both showing / highlighting an instruction, as well as the highlights, for positioning)_
    Friend _HighlightWI As WindowInformation = Nothing
    ''' <summary>
    ''' Screen rectangle of the control that the call-out points at, as returned by the monitor.
    ''' </summary>
    Friend _HighlightRect As Rectangle = Nothing
    ''' <summary>
    ''' Handle of the window that holds the target control, or 0 when it was not found.
    ''' </summary>
    Friend _HighlightWindow As Integer = Nothing
    ''' <summary>
    ''' Window rectangle captured when the target was found. The timer compares the current one with
    ''' it to detect a resize.
    ''' </summary>
    Private _HighlightWindowRect As Rectangle = Nothing
    Friend _HighlightCitrix As Boolean = False

    ''' <summary>
    ''' True when the instruction supplied its own offset. When it is False, ShowHighlightComplete
    ''' centres the call-out above the control.
    ''' </summary>
    Friend _HighlightOffsetSet As Boolean = False
    ''' <summary>
    ''' Call-out position relative to an anchor point of the target window, chosen by
    ''' _HighlightOffsetFrom.
    ''' </summary>
    Friend _HighlightOffset As Point = New Point
    ''' <summary>
    ''' Anchor on the target window, as used by the timer: 0 top-left, 1 top-centre, 2 top-right, 3
    ''' middle-left, 4 centre, 5 middle-right, 6 bottom-left, 7 bottom-centre, 8 bottom-right.
    ''' </summary>
    Friend _HighlightOffsetFrom As Integer = Nothing
    ''' <summary>
    ''' Repositions the call-out while it tracks a window. It is enabled by ShowHighlightComplete
    ''' and disabled on failure, on close, or when a new instruction arrives.
    ''' </summary>
    Friend _tmrHighlight As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Call-out size, taken from the instruction's box size in ShowInstruction. The timer forces
    ''' every new rectangle to this size.
    ''' </summary>
    Friend _HighlightSize As Size
    Friend _HighlightThread As Thread = Nothing
    ''' <summary>
    ''' True while a Show search is outstanding, so that ShowHighlight does not post a second one.
    ''' </summary>
    Friend _ShowingHighlight As Boolean = False
    ''' <summary>
    ''' Start time of the current search. Within 5000 ms of it, a miss is retried and a hit shows
    ''' the pointer.
    ''' </summary>
    Friend _ShowingHighlightAt As Date
    Friend _EventWorker As HighlightEventWorker = Nothing

    ''' <summary>
    ''' The instruction on display. ShowInstruction ignores a call that passes this same instance
    ''' again.
    ''' </summary>
    Dim _CurrentInstruction As Classes.Assessment.Instruction = Nothing

    Dim _TextMargin As New Padding

    Private _AssessmentManager As Classes.AssessmentManager = Nothing

    ''' <summary>
    ''' Win32 message and system-command identifiers. ProcessKeyEventArgs compares m.Msg against the
    ''' key-down and key-up ones.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = 256
    Private Const WM_SYSKEYDOWN As Integer = 260
    Private Const WM_KEYUP As Integer = 257
    Private Const WM_SYSKEYUP As Integer = 261
    Private Const WM_SYSCOMMAND As Integer = 274
    Private Const SC_CLOSE As Integer = 61536
    Private Const SC_KEYMENU As Integer = 61696
    Private Const SC_TASKLIST As Integer = 61744
    Private Const WM_CHAR As Integer = 258

    ''' <summary>
    ''' user32 imports used by ProcessKeyEventArgs to read the modifier state and turn a virtual key
    ''' into a character under the current layout.
    ''' </summary>
    Private Declare Function ToAsciiEx Lib "user32.dll" (ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByRef lpKeyState As Byte, ByRef lpChar As Short, ByVal uFlags As Integer, ByVal dwhkl As Integer) As Integer
    Private Declare Function GetKeyboardState Lib "user32.dll" (ByRef pbKeyState As Byte) As Integer
    Private Declare Function GetKeyboardLayout Lib "user32.dll" (ByVal dwLayout As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    Private Declare Function MapVirtualKey Lib "user32.dll" Alias "MapVirtualKeyA" (ByVal wCode As Integer, ByVal wMapType As Integer) As Integer
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Integer

    ''' <summary>
    ''' Builds the text panel that fills the form, wires its painting, resizing and mouse handlers,
    ''' and creates the positioning timer, which starts disabled.
    ''' </summary>
    Public Sub New(ByVal Owner As frmHighlight)
        _Owner = Owner

        _RTFc = New Panel
        _RTFc.Size = New Size(1, 1)
        _RTFPanel.Controls.Add(_RTFc)
        _RTFPanel.Dock = DockStyle.Fill
        AddHandler _RTFPanel.Paint, AddressOf RTF_Paint
        AddHandler _RTFPanel.SizeChanged, AddressOf RTF_SizeChanged
        AddHandler _RTF.ContentsResized, AddressOf RTF_ContentsResized
        AddHandler _RTFPanel.MouseDown, AddressOf RTF_MouseDown
        AddHandler _RTFPanel.MouseMove, AddressOf RTF_MouseMove
        AddHandler _RTFPanel.MouseUp, AddressOf RTF_MouseUp
        Me.Controls.Add(_RTFPanel)

        _tmrHighlight = New System.Windows.Forms.Timer
        AddHandler _tmrHighlight.Tick, AddressOf Me.tmrHighlight_Tick

    End Sub

    ''' <summary>
    ''' While this is Nothing, _ShowHighlight, ShowHighlightComplete and the timer all return
    ''' without doing anything. Close clears it.
    ''' </summary>
    Public Property AssessmentManager() As Classes.AssessmentManager
        Get
            Return _AssessmentManager
        End Get
        Set(ByVal value As Classes.AssessmentManager)
            _AssessmentManager = value
        End Set
    End Property

    ''' <summary>
    ''' Stops the event worker, drops the assessment manager so that any pending highlight work
    ''' returns early, and aborts the highlight thread before closing the form.
    ''' </summary>
    Public Shadows Sub Close()
        ' The worker is disposed only when TerminateWorkerThread reports True. Otherwise the
        ' reference is kept.
        If _EventWorker IsNot Nothing AndAlso _EventWorker.TerminateWorkerThread(Nothing) Then
            _EventWorker.Dispose()
            _EventWorker = Nothing
        End If
        AssessmentManager = Nothing
        If _HighlightThread IsNot Nothing Then
            Try
                ' Abort can throw, for example when the thread has already ended, so any error
                ' here is ignored.
                _HighlightThread.Abort()
            Catch
            End Try
            _HighlightThread = Nothing
        End If
        MyBase.Close()
    End Sub

    '--------------------------------------------------------------------------------------
    '
    '--------------------------------------------------------------------------------------
    Public Sub ShowInstruction(ByVal i As Classes.Assessment.Instruction)
        ' Callers may be on another thread, so the call is re-run on the form's thread through
        ' Invoke.
        If Me.InvokeRequired Then Me.Invoke(New dShowInstruction(AddressOf ShowInstruction), New Object() {i}) : Exit Sub
        If Me.IsDisposed Then Exit Sub
        If i Is Nothing OrElse i Is _CurrentInstruction Then Exit Sub
        ' Stops the timer from moving the previous instruction's call-out while the new one is set
        ' up.
        _tmrHighlight.Enabled = False

        If _Owner.Visible Then _Owner.Hide()
        _CurrentInstruction = i
        Dim showTitleBar As Boolean = True
        Dim showBorder As Boolean = True

        If webMessage IsNot Nothing Then webMessage.Visible = False

        ' The panel is detached and shrunk to zero. The following RTF_SizeChanged call then sees a
        ' changed size and rebuilds, so no stale image of the old text survives.
        If Me.Controls.Contains(_RTFPanel) Then Me.Controls.Remove(_RTFPanel)
        _RTFPanel.Visible = False
        _RTFPanel.Dock = DockStyle.None
        _RTFPanel.Size = New Size(0, 0)
        RTF_SizeChanged(Nothing, Nothing)

        _HighlightWI = i.InstructionOptions.LocationControl

        ' br starts with location (-1,-1), meaning "not placed yet", and with the instruction's
        ' size plus the owner's padding.
        Dim br As New Rectangle
        Dim data As String() = i.Data
        br = New Rectangle(-1, -1, i.InstructionOptions.Size.Width + _Owner.Padding.Left + _Owner.Padding.Right, i.InstructionOptions.Size.Height + _Owner.Padding.Top + _Owner.Padding.Bottom)

        ' An optional fifth field, "width,height", overrides the size. For example, "300,120"
        ' gives a box of 314 x 220.
        If data.Length > 4 Then
            br = New Rectangle(-1, -1, CInt(Split(data(4), ",")(0)) + 14, CInt(Split(data(4), ",")(1)) + 100)
        End If

        Dim BackColour As Color
        BackColour = i.InstructionOptions.BackColour
        _Owner.BackColour1 = BackColour

        If webMessage IsNot Nothing Then
            Try
                webMessage.Navigate("about:blank")
            Catch
            End Try
            Try
                webMessage.Dispose()
            Catch
            End Try
            webMessage = Nothing
        End If

        ' The first data field selects the content. "Text" is RTF drawn into _RTFPanel. Every
        ' other type gets a fresh hidden browser, and for lesson content TANGShowContent later
        ' hides that browser again.
        Select Case data(0)
            Case "Text"
                _RTFPanel.Size = New Size(1, 1)
                RTF_SizeChanged(Nothing, Nothing)
                Dim rtf As String = data(1)
                ' Compressed text is expanded before it is loaded. _RTFv is reset so that
                ' alignment defaults to the top unless field 2 sets it.
                If i.Compressed Then rtf = i.Decompress(rtf)
                _RTF.RTF = rtf
                _RTFv = 0
                _RTF.Size = _RTFPanel.Size
                Me.Controls.Add(_RTFPanel)
                _RTFPanel.Dock = DockStyle.Fill
                RTF_SizeChanged(Nothing, Nothing)

                ' Field 2 is either an alignment (0 to 2) or, when it is larger than 2, an ARGB
                ' background colour, in which case alignment goes back to the top. A negative
                ' number is kept in _RTFv, draws top-aligned and leaves the colour unchanged.
                If data.Length > 2 Then
                    If Integer.TryParse(data(2), _RTFv) Then
                        If _RTFv > 2 Then
                            _RTFv = 0
                            BackColour = Color.FromArgb(CInt(data(2)))
                        End If
                    End If
                End If

            Case Else
                If webMessage IsNot Nothing Then
                    Try
                        webMessage.Dispose()
                    Catch
                    End Try
                End If
                webMessage = New WebBrowser
                webMessage.Dock = DockStyle.Fill
                webMessage.MinimumSize = New Size(20, 20)
                webMessage.Name = "webMessage"
                webMessage.Visible = False
        End Select

        Dim p As New Point(-1, -1)
        Dim lp As New Point(-1, -1)

        br.Location = p

        ' A sixth data field overrides the instruction's location code. A code of -1 skips the
        ' preset placement.
        Dim LocationCode As Integer = i.InstructionOptions.Location
        If data.Length > 5 Then
            LocationCode = CInt(data(5))
        End If

        ' Preset placement runs only for free-floating boxes, and only when the code differs from
        ' the one applied last time.
        If (LocationCode <> -1) AndAlso (_InstructionLocation <> LocationCode) Then
            If i.InstructionOptions.LocationControl Is Nothing Then
                Dim Monitor As Integer = 0
                Dim Position As Integer = LocationCode
                ' A code packs the monitor and the position as monitor*9 + position. For example,
                ' 13 gives monitor 1 and position 4, the centre.
                While Position >= 9
                    Position -= 9
                    Monitor += 1
                End While
                Dim ba As Rectangle = Screen.PrimaryScreen.WorkingArea
                If Monitor > 0 AndAlso Monitor < Screen.AllScreens.Length Then

                    ' Monitors are keyed by the left edge of their working area and then sorted,
                    ' so index 0 is the leftmost. Screens that share a left edge collapse to one
                    ' entry.
                    Dim ReOrder As New Dictionary(Of Integer, Rectangle)
                    For Each scr As Screen In Screen.AllScreens
                        If Not ReOrder.ContainsKey(scr.WorkingArea.X) Then
                            ReOrder.Add(scr.WorkingArea.X, scr.WorkingArea)
                        End If
                    Next
                    'This sorts the monitors by their screen coordinates so they are in the order Windows monitor setup
                    Dim aL(ReOrder.Count - 1) As Integer
                    ReOrder.Keys.CopyTo(aL, 0)
                    Array.Sort(aL)
                    ' A monitor index beyond the sorted list keeps the primary screen's working
                    ' area.
                    If Monitor < aL.Length Then
                        ba = ReOrder(aL(Monitor))
                    End If
                End If
                Dim np As Point = lp
                ' Positions 0-2 are the left column (top, middle, bottom), 3-5 the centre column
                ' and 6-8 the right column, with 20 px kept from the right edge and 30 px from the
                ' bottom. For example, with a working area of 0,0,1920x1040 and a 400x200 box,
                ' position 8 gives (1500,810).
                Select Case Position
                    Case 0 : np = New Point(ba.X, ba.Top)
                    Case 1 : np = New Point(ba.X, ba.Top + (CInt(ba.Height / 2) - CInt(br.Height / 2)))
                    Case 2 : np = New Point(ba.X, ba.Bottom - br.Height - 30)
                    Case 3 : np = New Point(ba.X + (CInt(ba.Width / 2) - CInt(br.Width / 2)), ba.Top)
                    Case 4 : np = New Point(ba.X + (CInt(ba.Width / 2) - CInt(br.Width / 2)), ba.Top + (CInt(ba.Height / 2) - CInt(br.Height / 2)))
                    Case 5 : np = New Point(ba.X + (CInt(ba.Width / 2) - CInt(br.Width / 2)), ba.Bottom - br.Height - 30)
                    Case 6 : np = New Point(ba.Right - br.Width - 20, ba.Top)
                    Case 7 : np = New Point(ba.Right - br.Width - 20, ba.Top + (CInt(ba.Height / 2) - CInt(br.Height / 2)))
                    Case 8 : np = New Point(ba.Right - br.Width - 20, ba.Bottom - br.Height - 30)
                End Select
                ' np is still (-1,-1) only for negative codes other than -1, which match no case.
                ' br then stays unplaced.
                If np <> lp Then
                    br.Location = np
                End If
            End If
        End If

        Me._RTF.BackColor = BackColour
        Me._RTFPanel.BackColor = BackColour
        ' The panel is made transparent right after it is coloured, so the form's background shows
        ' behind the text.
        Me._RTFPanel.BackColor = Color.Transparent
        Me.BackColor = BackColour

        Me.Invalidate()

        _TextMargin = i.InstructionOptions.TextMargin

        If i.InstructionOptions.LocationControl Is Nothing Then
            ' When the last instruction was anchored to a control, the new box jumps straight to
            ' its place without the sliding steps.
            Dim ForcedPosition As Boolean = (_InstructionLocation = -2)
            _InstructionLocation = LocationCode

            ' An unplaced box is centred on the owner's current centre. For example, an owner of
            ' 300x100 at (500,400) and a box of 400x200 give dx 100 and dy 100, so the box goes to
            ' (450,350).
            If br.Location = lp Then
                Dim dx As Integer = br.Width - _Owner.Bounds.Width
                Dim dy As Integer = br.Height - _Owner.Bounds.Height
                br.Location = New Point(_Owner.Left - CInt(dx / 2), _Owner.Top - CInt(dy / 2))
            End If

            Dim MonitorPos As Rectangle = Classes.WindowManager.BringOnScreen(br)
            ' The owner moves towards the final bounds through 1/2, 1/1.5 and 1/1.1 of the
            ' difference, refreshing after each step, before it is set exactly. A 90 px shift
            ' passes through 45, 60 and 82, then 90.
            If MonitorPos <> _Owner.Bounds Then	'Move the rectangle back onto the screen
                Dim wdx As Integer = MonitorPos.X - _Owner.Bounds.X
                Dim wdy As Integer = MonitorPos.Y - _Owner.Bounds.Y
                Dim wdw As Integer = MonitorPos.Width - _Owner.Bounds.Width
                Dim wdh As Integer = MonitorPos.Height - _Owner.Bounds.Height
                Dim fs As New Rectangle(_Owner.Bounds.X + CInt(wdx / 2), _Owner.Bounds.Y + CInt(wdy / 2), _Owner.Bounds.Width + CInt(wdw / 2), _Owner.Bounds.Height + CInt(wdh / 2))
                Dim p3 As New Rectangle(_Owner.Bounds.X + CInt(wdx / 1.5), _Owner.Bounds.Y + CInt(wdy / 1.5), _Owner.Bounds.Width + CInt(wdw / 1.5), _Owner.Bounds.Height + CInt(wdh / 1.5))
                Dim p4 As New Rectangle(_Owner.Bounds.X + CInt(wdx / 1.1), _Owner.Bounds.Y + CInt(wdy / 1.1), _Owner.Bounds.Width + CInt(wdw / 1.1), _Owner.Bounds.Height + CInt(wdh / 1.1))
                If Not ForcedPosition Then
                    Me.Refresh()
                    _Owner.SetBounds(fs, True)
                    Me.Refresh()
                    _Owner.SetBounds(p3, True)
                    Me.Refresh()
                    _Owner.SetBounds(p4, True)
                    Me.Refresh()
                End If
                _Owner.SetBounds(MonitorPos, True)
                Me.Refresh()
            End If
        Else
            ' Anchored boxes are not placed here. Their size is saved for the call-out, and the
            ' timer or ShowHighlightComplete sets the real position later.
            _InstructionLocation = -2
            _HighlightSize = br.Size
            _Owner.SetBounds(br, False)
        End If
        ' Each call-out replaces the lesson or message of the one before it.
        If _TANGLabel IsNot Nothing Then _TANGLabel.Dispose() : _TANGLabel = Nothing
        If _TANGWebPlayer IsNot Nothing Then _TANGWebPlayer.Dispose() : _TANGWebPlayer = Nothing
        ' Shows the content that matches the type chosen above, now that the owner has its bounds.
        If data(0) = "Text" Then
            _RTFPanel.Show()
            _RTFPanel.BringToFront()
            _RTFi = Nothing
            RTF_SizeChanged(Nothing, Nothing)
        ElseIf data(0) = "TutorAuthor NG Content" Then
            showBorder = False
            ' The lesson address is read from the "url" element of field 1. On success, the
            ' player's size is written back into br through the ByRef parameter.
            TANGShowContent(HTML.GetElement(data(1), "url"), br)
        Else
            Me.Controls.Add(webMessage)
            webMessage.Refresh()
            webMessage.Navigate(New Uri("about:blank"))
            ' For browser content, field 1 is RTF whose plain text is HTML. It is converted to
            ' text and written into a blank document.
            Dim do_rtb As New Windows.Forms.RichTextBox
            do_rtb.Rtf = data(1)
            If webMessage.Document IsNot Nothing Then
                webMessage.Document.Write(do_rtb.Text)
            Else
                ' A browser without an engine (Mono's) gives no Document: the HTML goes in as its text.
                webMessage.DocumentText = do_rtb.Text
            End If
            webMessage.Show()
            webMessage.BringToFront()
        End If
        _HighlightOffset = i.InstructionOptions.HighlightOffset
        ' A Point compared with Nothing is compared with (0,0), so an offset of (0,0) counts as
        ' unset and ShowHighlightComplete computes a centred one.
        _HighlightOffsetSet = (i.InstructionOptions.HighlightOffset <> Nothing)
        _HighlightOffsetFrom = i.InstructionOptions.HighlightOffsetFrom

        ' With a target control, the owner stays hidden here. ShowHighlightComplete or the timer
        ' shows it once the control's rectangle is known.
        If _HighlightWI IsNot Nothing Then
            'If I am trying to highlight a figure (rectangle), then hide the instruction and display the highlight instead. 
            'Should not need to show the intruction box as the highlight will be a call-out liinked to it.
            ShowHighlight()
        Else
            _Owner.Show()
        End If

    End Sub
    Private Sub frmHighlightChild_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub
    ''' <summary>
    ''' Copies the owner's bitmap region that lies under this form, so that the child blends into
    ''' the owner's drawing. For example, a child at (110,130) over an owner at (100,100) draws the
    ''' source region starting at (10,30).
    ''' </summary>
    Private Sub Me_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If _Owner Is Nothing Then Exit Sub
        e.Graphics.DrawImage(_Owner.GetBitmap(Nothing), New Rectangle(0, 0, Me.Width, Me.Height), New Rectangle(Me.Left - _Owner.Left, Me.Top - _Owner.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)

    End Sub

#Region "Highlights Related Routines"
    '----------------------------------------- Highlight (Call-out) Section --------------------------------------

    Private Sub ShowHighlight()
        ' Ignored while a search is already pending. Both the flag and the start time are reset
        ' for each new search.
        If Not _ShowingHighlight Then
            _ShowingHighlightAt = Now()
            _ShowingHighlight = True

            ' The worker is created once and then reused for every Show and Update message. Close
            ' disposes it.
            If _EventWorker Is Nothing Then
                _EventWorker = New HighlightEventWorker
                _EventWorker.StartWorkerThread(ThreadPriority.Normal)
            End If
            Try
                ' The message runs _ShowHighlight on the worker thread through
                ' HighlightThreadEvent.Process. A failure to post is ignored.
                Dim mmsg As New HighlightThreadEvent(Me, HighlightThreadEvent.HighlightThreadEventType.Show, Nothing)
                _EventWorker.PostMonitorMessage(mmsg)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Delegate Sub dShowInstruction(ByVal i As Classes.Assessment.Instruction)
    Private Delegate Sub dShowHighlightComplete(ByVal r As Rectangle, ByVal h As Integer, ByVal ShowCallout As Boolean)

    ''' <summary>
    ''' Runs on the worker thread. It looks for the target control and, on success or after giving
    ''' up, hands the result to ShowHighlightComplete. It returns the monitor's GetRectDelay value
    ''' while paused or still searching, and 0 otherwise.
    ''' </summary>
    Private Function _ShowHighlight() As Integer
        Try
            ' This switches off cross-thread checks for the whole process, so that this worker
            ' thread can read form properties such as IsDisposed.
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            If AssessmentManager Is Nothing OrElse Me.IsDisposed Then Exit Function
            If AssessmentManager.Mode <> Classes.AssessmentManager.eMode.Paused Then
                Dim NewHandle As Integer = 0
                Dim ShowingFor As Date = Now()
                ' The process is brought forward by its name in lower case with ".exe" removed.
                AssessmentManager.Monitor.BringProcessToFront(_HighlightWI.ProccessName.ToLower().Replace(".exe", ""))
                ' Waiting for the window is asked for only after the first 5000 ms, and only when
                ' balloon tips are not suppressed.
                Dim WaitForWindow As Boolean = Not (ShowingFor.Subtract(_ShowingHighlightAt).TotalMilliseconds < 5000 OrElse (_Owner._Owner.CurrentInstruction IsNot Nothing AndAlso _Owner._Owner.CurrentInstruction.InstructionOptions IsNot Nothing AndAlso _Owner._Owner.CurrentInstruction.InstructionOptions.SupressBalloonTips))
                Dim r As Rectangle
                r = AssessmentManager.Monitor.GetRectFromWI(_HighlightWI, NewHandle, WaitForWindow, _HighlightCitrix, 0)
                ' A non-empty rectangle means the control was found. The pointer is shown only
                ' when it was found within the first 5000 ms.
                If r <> Nothing AndAlso Not Me.IsDisposed Then
                    ShowHighlightComplete(r, NewHandle, ShowingFor.Subtract(_ShowingHighlightAt).TotalMilliseconds < 5000)
                Else
                    ' Within the first 5000 ms a miss returns the retry delay and leaves
                    ' _ShowingHighlight set, so further Show requests are still ignored.
                    If ShowingFor.Subtract(_ShowingHighlightAt).TotalMilliseconds < 5000 Then
                        If Me.IsDisposed Then Exit Function
                        Return AssessmentManager.Monitor.GetRectDelay()
                    Else
                        ' After 5000 ms the call-out falls back to the toolbar's bounds, or to the
                        ' main window's display area, with no pointer. When balloon tips are
                        ' suppressed it gives up instead.
                        If _Owner._Owner.CurrentInstruction Is Nothing OrElse _Owner._Owner.CurrentInstruction.InstructionOptions Is Nothing OrElse Not _Owner._Owner.CurrentInstruction.InstructionOptions.SupressBalloonTips Then
                            r = _Owner._Owner.DisplayRectangle
                            If _Owner._Owner.Toolbar IsNot Nothing Then
                                r = _Owner._Owner.Toolbar.Bounds
                            End If
                            ShowHighlightComplete(r, NewHandle, False)
                        Else
                            ' Clearing the flag lets a later ShowHighlight start a new search.
                            _ShowingHighlight = False
                        End If
                    End If
                End If

            Else
                Return AssessmentManager.Monitor.GetRectDelay()
            End If
        Catch ex As Exception
        End Try
        ' Also reached after any exception, which is swallowed.
        Return 0

    End Function

    ''' <summary>
    ''' The control to point at is at r (in window h, 0 when it was not found and r is the toolbar's
    ''' bounds). Without an offset of its own, the call-out sits centred above the control; the timer
    ''' then keeps it with the window. With no window the call-out is placed once, without a pointer.
    ''' </summary>
    Private Sub ShowHighlightComplete(ByVal r As Rectangle, ByVal h As Integer, ByVal ShowCallout As Boolean)
        ' The worker thread calls this, so the body is re-run on the form's thread.
        If Me.InvokeRequired Then Me.Invoke(New dShowHighlightComplete(AddressOf ShowHighlightComplete), New Object() {r, h, ShowCallout}) : Exit Sub
        _ShowingHighlight = False
        If Me.IsDisposed OrElse AssessmentManager Is Nothing Then Exit Sub
        _HighlightRect = r
        _HighlightWindow = h
        _HighlightWindowRect = AssessmentManager.Monitor.GetWindowRectangle(h, _HighlightCitrix)
        If Not _HighlightOffsetSet Then
            ' The default offset centres the call-out horizontally over the control, with its
            ' bottom on the control's top, relative to the window. For example, with r
            ' (400,300,100,20), a 200x80 call-out and the window at (100,50): X = 400+50-100-100 =
            ' 250 and Y = 300-80-50 = 170.
            _HighlightOffset = New Point(r.X + CInt(r.Width / 2) - CInt(_HighlightSize.Width / 2) - _HighlightWindowRect.X, r.Y - _HighlightSize.Height - _HighlightWindowRect.Y)
            _HighlightOffsetFrom = 0
        End If
        _Owner.ShowCallout = ShowCallout
        ' Handle 0 means there is no window to follow. The offset is used as the screen position
        ' and the owner is shown once, while the timer stays off.
        If h = 0 Then
            _Owner.SetBounds(New Rectangle(New Point(_HighlightOffset.X, _HighlightOffset.Y), _HighlightSize), True)
            _Owner.Show()
        Else
            ' The timer now places and shows the owner on each tick.
            _tmrHighlight.Enabled = True
        End If
    End Sub

    Friend Sub StopHighlightPositioning()
        ' Returns at once while tmrHighlight_Tick is hiding the owner, so a call that arrives
        ' during that Hide leaves the timer running.
        If _NoLoop Then Exit Sub
        If _tmrHighlight IsNot Nothing Then _tmrHighlight.Enabled = False
        If _UpdateHighlightThread IsNot Nothing Then
            Try
                _UpdateHighlightThread.Abort()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Queues a new search on the worker thread. The timer calls this when the target window has
    ''' been resized.
    ''' </summary>
    Private Sub UpdateHighlight()
        Dim mmsg As New HighlightThreadEvent(Me, HighlightThreadEvent.HighlightThreadEventType.Update, Nothing)
        _EventWorker.PostMonitorMessage(mmsg)
    End Sub

    Dim _UpdateHighlightThread As Thread = Nothing
    ''' <summary>
    ''' Restarts the 5000 ms window and the monitor before searching again, so a resized window gets
    ''' a fresh search with a pointer.
    ''' </summary>
    Private Function _UpdateHighlight() As Object
        Dim r As Integer = 0
        Try
            _ShowingHighlightAt = Now()
            AssessmentManager.Monitor.Reset()
            r = _ShowHighlight()
        Catch
        Finally
            _UpdateHighlightThread = Nothing
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Extra shift applied in maximised WindowMode2 windows. One process name gets 34 px downwards,
    ''' and every other name, or no name, gets none.
    ''' </summary>
    Private Function HighlightMaximizeAdjust(ByVal p As String) As Point
        If p = Nothing Then
            Return Point.Empty
        End If
        Select Case p.ToLower
            Case "deltavw.exe" : Return New Point(0, 34)
            Case Else
                Return Point.Empty
        End Select
    End Function

    ''' <summary>
    ''' Set around the timer's own Hide calls so that StopHighlightPositioning ignores them.
    ''' </summary>
    Private _NoLoop As Boolean = False
    ''' <summary>
    ''' On each tick the call-out is placed from the target window's current rectangle, an anchor
    ''' and the offset. It is kept inside the screen's working area, its pointer corner is chosen,
    ''' and it is hidden when the pointer would land outside the target's process.
    ''' </summary>
    Private Sub tmrHighlight_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' When the target, the manager or the form is gone, the timer switches itself off.
            If _HighlightWI Is Nothing OrElse AssessmentManager Is Nothing OrElse Me.IsDisposed Then _tmrHighlight.Enabled = False : Exit Sub
            If AssessmentManager.Mode <> Classes.AssessmentManager.eMode.Paused Then
                If AssessmentManager IsNot Nothing AndAlso AssessmentManager.Monitor IsNot Nothing Then
                    '-------------------Current Window Rectangle --------------------------------------
                    Dim crect As Rectangle = AssessmentManager.Monitor.GetWindowRectangle(_HighlightWindow, _HighlightCitrix)
                    ' A change of more than 10 px in width or height starts a full re-search. This
                    ' tick still places the call-out against the new rectangle.
                    If Math.Abs(crect.Width - _HighlightWindowRect.Width) > 10 OrElse Math.Abs(crect.Height - _HighlightWindowRect.Height) > 10 Then
                        UpdateHighlight()
                    End If
                    '-------------------Offset Already in Window Rectangle?  --------------------------
                    Dim p As New Point(crect.X + _HighlightOffset.X, crect.Y + _HighlightOffset.Y)
                    ' In WindowMode2 the call-out is lifted by the instruction box's height plus
                    ' 20 px.
                    If _HighlightWI.WindowMode2 Then 'Need to move the highlight up for the status bar in Add/Drop and WebTrader windows.
                        p.Y -= (_CurrentInstruction.InstructionOptions.Size.Height + 20)
                    End If
                    ' Moves the base point to the chosen anchor. For example, anchor 4 with a
                    ' window of 800x600 at (0,0) and an offset of (10,-50) gives (410,250).
                    If _HighlightOffsetFrom = 1 Then
                        p.X += (crect.Width / 2)
                    ElseIf _HighlightOffsetFrom = 2 Then
                        p.X += crect.Width
                    ElseIf _HighlightOffsetFrom = 3 Then
                        p.Y += (crect.Height / 2)
                    ElseIf _HighlightOffsetFrom = 4 Then
                        p.Y += crect.Height / 2
                        p.X += crect.Width / 2
                    ElseIf _HighlightOffsetFrom = 5 Then
                        p.Y += crect.Height / 2
                        p.X += crect.Width
                    ElseIf _HighlightOffsetFrom = 6 Then
                        p.Y += crect.Height
                    ElseIf _HighlightOffsetFrom = 7 Then
                        p.X += crect.Width / 2
                        p.Y += crect.Height
                    ElseIf _HighlightOffsetFrom = 8 Then
                        p.X += crect.Width
                        p.Y += crect.Height
                    End If
                    '---------------------- Need a valid highlight location and shape -----------------
                    Dim newR1 As Rectangle = crect
                    Dim ptInstruction As Point = Nothing
                    Dim oldR2 As Rectangle = _HighlightRect
                    Dim newR2 As New Rectangle(p, _HighlightSize)
                    ' The working area of whichever screen holds the candidate rectangle. It
                    ' bounds the flips below.
                    Dim wa As Rectangle = Screen.GetWorkingArea(newR2)
                    ' A callout position of 0 means automatic placement. Any other value is a
                    ' fixed 1-based choice that the owner receives as value minus 1.
                    If _CurrentInstruction.CalloutPosition = 0 Then
                        '--------------------------------------- Callout Position is automatic ------------------------------------
                        If newR2.Top < wa.Top Then
                            'No room on Top put on Bottom
                            newR2.Y = p.Y + _HighlightSize.Height + _HighlightRect.Height
                            ' When the call-out would sit above the screen, it first goes below
                            ' the control. If that runs past the bottom, it sits one call-out
                            ' height below the base point instead.
                            If newR2.Y + _HighlightSize.Height > wa.Bottom Then
                                'Still no room, try again
                                newR2.Y = p.Y + _HighlightSize.Height
                            Else
                                ' When the instruction set its own offset, the flipped call-out
                                ' moves back up by the control height minus 28.
                                If _HighlightOffsetSet Then
                                    Select Case _HighlightOffsetFrom
                                        Case Else
                                            newR2.Y = newR2.Y - _HighlightRect.Height + 28
                                    End Select
                                End If
                            End If
                            ' Owner positions 0-2 put the call-out below the control with its
                            ' pointer at the top (0 left, 1 centre, 2 right). Positions 3-5 put it
                            ' above with the pointer at the bottom. Crossing a screen edge shifts
                            ' it by half its width (+10 to the left, -20 to the right) and picks
                            ' the side pointer.
                            If newR2.Right > wa.Right Then
                                newR2.X -= (_HighlightSize.Width / 2) + 10
                                _Owner.CalloutPosition = 2
                            ElseIf newR2.Left < wa.Left Then
                                newR2.X += (_HighlightSize.Width / 2) - 20
                                _Owner.CalloutPosition = 0
                            Else
                                _Owner.CalloutPosition = 1
                            End If
                        Else
                            If newR2.Right > wa.Right Then
                                newR2.X -= (_HighlightSize.Width / 2) + 10
                                _Owner.CalloutPosition = 5
                            ElseIf newR2.Left < wa.Left Then
                                newR2.X += (_HighlightSize.Width / 2) - 20
                                _Owner.CalloutPosition = 3
                            Else
                                _Owner.CalloutPosition = 4
                            End If
                        End If
                        ' The window covers the whole working area, so it is treated as maximised,
                        ' and WindowMode2 windows get the extra per-process shift.
                        If newR1.Contains(wa) OrElse newR1 = wa Then
                            If _HighlightWI.WindowMode2 Then 'Need to adjust the highlight for the status bar in Add/Drop and WebTrader windows.
                                newR2.Offset(HighlightMaximizeAdjust(_HighlightWI.ProccessName))
                            End If
                        End If
                    Else
                        ' Fixed positions: 0-2 drop the call-out by its own height, with 0 also
                        ' moving it right by half its width and 2 moving it left. Position 3 moves
                        ' it right by half its width and 5 moves it left. Position 4, and any
                        ' other value, keeps the automatic spot.
                        Select Case _CurrentInstruction.CalloutPosition - 1
                            Case 0 'Centre Top
                                newR2.Y += _HighlightSize.Height
                                newR2.X += (_HighlightSize.Width / 2)
                            Case 1 'Right Top
                                newR2.Y += _HighlightSize.Height
                            Case 2 'Centre Right
                                newR2.Y += _HighlightSize.Height
                                newR2.X -= (_HighlightSize.Width / 2)
                            Case 5
                                newR2.X -= (_HighlightSize.Width / 2)
                            Case 3
                                newR2.X += (_HighlightSize.Width / 2)
                        End Select
                        _Owner.CalloutPosition = _CurrentInstruction.CalloutPosition - 1
                    End If
                    newR2.Size = _HighlightSize		  'Fix the size to the saved size

                    ' The pointer tip defaults to the bottom centre, used for position 4. The
                    ' other positions move it to the matching corner or to the top edge.
                    ptInstruction = New Point(newR2.Left + (newR2.Width / 2), newR2.Bottom)
                    If _Owner.CalloutPosition = 3 Then
                        ptInstruction = New Point(newR2.Left, newR2.Bottom)
                    ElseIf _Owner.CalloutPosition = 5 Then
                        ptInstruction = New Point(newR2.Right, newR2.Bottom)
                    ElseIf _Owner.CalloutPosition = 1 Then
                        ptInstruction = New Point(newR2.Left + (newR2.Width / 2), newR2.Top)
                    ElseIf _Owner.CalloutPosition = 0 Then
                        ptInstruction = New Point(newR2.Left, newR2.Top)
                    ElseIf _Owner.CalloutPosition = 2 Then
                        ptInstruction = New Point(newR2.Right, newR2.Top)
                    End If

                    ' And binds tighter than OrElse. The call-out is hidden when its rectangle
                    ' equals _HighlightRect while a window handle is known, or whenever the
                    ' pointer tip is not over the target's process.
                    If newR2 = oldR2 AndAlso _HighlightWindow <> Nothing OrElse Not AssessmentManager.Monitor.IsSameProcess(ptInstruction, _HighlightWI) Then
                        If _Owner.Visible Then
                            ' _NoLoop brackets Hide so that StopHighlightPositioning ignores any
                            ' call made during it and the timer keeps running.
                            _NoLoop = True
                            _Owner.Hide()
                            _NoLoop = False
                        End If
                    Else
                        If Not _Owner.Visible Then _Owner.Show()
                        _Owner.SetBounds(newR2, False)
                    End If
                Else
                    ' Without a monitor there is nothing to track, so positioning stops.
                    _tmrHighlight.Enabled = False
                End If
            Else
                ' While paused the call-out is hidden but the timer keeps running, so the call-out
                ' returns after the pause.
                If _Owner.Visible Then
                    _NoLoop = True
                    _Owner.Hide()
                    _NoLoop = False
                End If
            End If
        Catch ex As Exception
            ' Any error stops the timer until the next ShowHighlightComplete enables it again.
            _tmrHighlight.Enabled = False
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Worker type for this form's queued Show and Update messages. All of its behaviour comes from
    ''' EventWorker.
    ''' </summary>
    Public Class HighlightEventWorker
        Inherits EventWorker
        '-------------------------------------------------
        'EventWorkerProcessor
        '   Define the message structure that this class will process
        '-------------------------------------------------
        Public Class EventWorkerProcessor
            Inherits EventWorker.EventWorkerData
        End Class

    End Class
    ''' <summary>
    ''' Raised from ProcessKeyEventArgs: TANGKeyDown when Ctrl, Alt or Shift is held, TANGKeyPress
    ''' otherwise, and TANGKeyUp on any release.
    ''' </summary>
    Public Event TANGKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs, ByVal KeyVal As System.Windows.Forms.Keys)
    Public Event TANGKeyDown(ByVal e As System.Windows.Forms.Keys, ByVal KeyChar As Char)
    Public Event TANGKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)

    ''' <summary>
    ''' A queued request tied to one form. Process runs on the worker thread and calls that form's
    ''' _ShowHighlight or _UpdateHighlight.
    ''' </summary>
    Public Class HighlightThreadEvent
        Inherits EventWorker.EventWorkerThreadEvent

        Public Enum HighlightThreadEventType As Integer
            Show
            Update
            Hide
        End Enum
        Private _Owner As frmHighlightChild
        Public Sub New(ByVal Owner As frmHighlightChild, ByVal type As HighlightThreadEventType, ByVal obj As Object)
            MyBase.New(type, obj)
            _Owner = Owner
        End Sub

        '
        '   Process - process events that need to run in the Main() thread
        Public Overloads Overrides Function Process(ByVal ewmsg As EventWorker.EventWorkerThreadEvent, Optional ByRef blnShutdown As Boolean = False) As Integer
            Dim wtmsg As HighlightThreadEvent = Nothing

            '---------------------------------------------------------------------
            'The only method used here. 
            'In future make the classes independent but as in this case, seems they are actually very tightly coupled.
            Dim RetVal As Integer = 0
            Try
                ' Anything other than a HighlightThreadEvent, an event with no type, an unknown
                ' type or an exception sets blnShutdown. Hide does nothing and keeps the worker
                ' running.
                If TypeOf ewmsg Is HighlightThreadEvent Then
                    wtmsg = ewmsg
                    If wtmsg._eventType IsNot Nothing Then
                        Select Case wtmsg._eventType
                            Case HighlightThreadEvent.HighlightThreadEventType.Show
                                RetVal = _Owner._ShowHighlight()
                            Case HighlightThreadEvent.HighlightThreadEventType.Update
                                RetVal = _Owner._UpdateHighlight()
                            Case HighlightThreadEvent.HighlightThreadEventType.Hide
                            Case Else
                                blnShutdown = True
                        End Select
                    Else
                        blnShutdown = True
                    End If
                Else
                    blnShutdown = True
                End If
            Catch ex As Exception
                blnShutdown = True
            End Try
            ' Passes the search's delay value, or 0, back to the worker.
            Return RetVal
        End Function

    End Class

    '----------------------------------------------------------------
    'TANG Premiere Player Code Starts here
    '----------------------------------------------------------------
    Public Sub TANGShowContent(ByVal u As String, ByRef o As Rectangle)
        ' Needs webMessage to exist. ShowInstruction always creates it for this content type
        ' before calling.
        _TANGUrl = u.Replace("\\", "\")
        _RTFPanel.Visible = False
        webMessage.Visible = False

        ' The download blocks until it finishes. On failure a message label takes the player's
        ' place.
        If TANGDownloadXML() Then
            If TANGInitializePlayer() Then
                ' Writes the player's natural size back through the ByRef rectangle.
                o.Size = _TANGSize
                Me.Controls.Add(_TANGWebPlayer)
            End If
        Else
            If _TANGLabel Is Nothing Then _TANGLabel = New Label
            With _TANGLabel
                .Text = "Could not load TutorAuthor NG content from """ & _TANGUrl & """."
                .Font = New Font(FontPicker.FontName, 10.0F + FontPicker.FontSizeAdjust)
                .ForeColor = Color.FromArgb(200, 150, 150)
                .TextAlign = ContentAlignment.MiddleCenter
                .Dock = DockStyle.Fill
                Me.Controls.Add(_TANGLabel)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Downloads on a separate thread while pumping window messages until that thread sets the
    ''' completion flag. It returns False when no document, or no root element, was loaded.
    ''' </summary>
    Private Function TANGDownloadXML() As Boolean
        _TANGXMLComplete = False
        _TANGXML = Nothing
        Dim t As New Thread(AddressOf _TANGDownloadXML)
        t.Start()
        While Not _TANGXMLComplete
            Application.DoEvents()
        End While
        If _TANGXML Is Nothing OrElse _TANGXML.DocumentElement Is Nothing Then
            Return False
        End If
        Return True

    End Function
    Private Sub _TANGDownloadXML()
        Try
            ' Any load or parse error is swallowed, which leaves _TANGXML as Nothing.
            Dim doc As Xml.XmlDocument = Classes.Shared.LoadXmlDocument(_TANGUrl)

            'Fix issue with corrupz escape charcters coommonion from RoboHelp based content
            doc.XmlResolver = Nothing
            doc.InnerXml = doc.OuterXml.Replace("Â", "")

            _TANGXML = doc
        Catch
        End Try
        ' Set whether the load worked or not, so the waiting loop always ends.
        _TANGXMLComplete = True
    End Sub

    ''' <summary>
    ''' Builds the player for the downloaded lesson and joins its events; False when it cannot play it.
    ''' </summary>
    Private Function TANGInitializePlayer() As Boolean
        ' The player's events are joined before the lesson loads. A lesson that fails to load
        ' disposes the player and leaves the field as Nothing.
        _TANGWebPlayer = New TP_WebPlayer
        _TANGWebPlayer.Dock = DockStyle.Fill
        AddHandler _TANGWebPlayer.NavigateClicked, AddressOf TANGNavigateClicked
        AddHandler _TANGWebPlayer.Error, AddressOf TANGError
        AddHandler _TANGWebPlayer.DoHyperlink, AddressOf TANGDoHyperlink
        AddHandler _TANGWebPlayer.ReadPreviewDelay, AddressOf TANGReadPreviewDelay
        AddHandler _TANGWebPlayer.WritePreviewDelay, AddressOf TANGWritePreviewDelay
        If Not _TANGWebPlayer.LoadLesson(_TANGXML) Then
            _TANGWebPlayer.Dispose()
            _TANGWebPlayer = Nothing
            Return False
        End If
        ' Lesson details are cached only after a successful load.
        _TANGSize = _TANGWebPlayer.PlayerSize
        _TANGLessonID = _TANGWebPlayer.LessonID
        _TANGLessonName = _TANGWebPlayer.LessonName
        _TANGFrameCount = _TANGWebPlayer.FrameCount
        _TANGFrameIndex = _TANGWebPlayer.FrameIndex
        _TANGFrameID = _TANGWebPlayer.CurrentFrame
        Return True
    End Function

    Public Const VK_CONTROL As Integer = 17
    Public Const VK_SHIFT As Long = 16
    Public Const VK_MENU As Long = 18
    ''' <summary>
    ''' Reads which modifiers are down from the high bit of GetAsyncKeyState, turns the key into a
    ''' character with ToAsciiEx under the current keyboard layout, and raises TANGKeyDown,
    ''' TANGKeyPress or TANGKeyUp.
    ''' </summary>
    Protected Overrides Function ProcessKeyEventArgs(ByRef m As System.Windows.Forms.Message) As Boolean

        Dim Shift As Boolean = False
        Dim Control As Boolean = False
        Dim Alt As Boolean = False
        Dim kc As Windows.Forms.KeyEventArgs
        Dim kp As Windows.Forms.KeyPressEventArgs
        Dim Keys_KeyVal As Windows.Forms.Keys = Nothing
        If GetAsyncKeyState(VK_CONTROL) And &H8000 Then
            Control = True
            Keys_KeyVal = Keys_KeyVal Or Windows.Forms.Keys.Control
        End If
        If GetAsyncKeyState(VK_MENU) And &H8000 Then
            Alt = True
            Keys_KeyVal = Keys_KeyVal Or Windows.Forms.Keys.Alt
        End If
        If GetAsyncKeyState(VK_SHIFT) And &H8000 Then
            Shift = True
            Keys_KeyVal = Keys_KeyVal Or Windows.Forms.Keys.Shift
        End If

        Dim nVirtKey As Integer
        Dim aKeyState(255) As Byte
        Dim nKbLayout As Integer
        Dim lp_Chr As Short

        ' Map type 0 turns the virtual key in WParam into its scan code for ToAsciiEx.
        nVirtKey = MapVirtualKey(CInt(m.WParam), 0)
        ' Combines the modifiers with the key code. Ctrl+A, for example, gives Keys.Control Or
        ' Keys.A.
        Keys_KeyVal = CType(Keys_KeyVal Or CInt(m.WParam), Windows.Forms.Keys)
        GetKeyboardState(aKeyState(0))
        nKbLayout = GetKeyboardLayout(0)
        ToAsciiEx(CInt(m.WParam), nVirtKey, aKeyState(0), lp_Chr, 0, nKbLayout)

        ' The 256-byte keyboard state copy is wiped once the character has been produced.
        Array.Clear(aKeyState, 0, aKeyState.Length)

        '
        'Key Down messages
        '
        If m.Msg = WM_KEYDOWN Or m.Msg = WM_SYSKEYDOWN Then ' Key Down event
            ' Ctrl+Alt+Shift+F1 shows the player's preview controls when a lesson is loaded.
            If Control = True And Alt = True And Shift = True Then
                If CInt(m.WParam) = Windows.Forms.Keys.F1 AndAlso _TANGWebPlayer IsNot Nothing Then
                    _TANGWebPlayer.ShowHidePreviewControls(True)
                End If
            End If
            '
            'Key Presses
            '

            kp = New System.Windows.Forms.KeyPressEventArgs(Chr(lp_Chr))

            ' Any held modifier sends the combined key with its character as TANGKeyDown. Plain
            ' keys go out as TANGKeyPress.
            If Control = True Or Alt = True Or Shift = True Then
                'Send If CTRL, ALT, or SHIFT is being pressed send the Keys Down event
                RaiseEvent TANGKeyDown(Keys_KeyVal, Chr(lp_Chr))

            Else

                RaiseEvent TANGKeyPress(kp, Keys_KeyVal)

            End If

        ElseIf m.Msg = WM_KEYUP Or m.Msg = WM_SYSKEYUP Then  ' or KeyUP event
            kc = New System.Windows.Forms.KeyEventArgs(Keys_KeyVal)
            RaiseEvent TANGKeyUp(kc)
        End If

    End Function
    ''' <summary>
    ''' Asks the player for tracking information, ignoring errors, then disposes it.
    ''' </summary>
    Private Sub TANGExit()
        Try
            _TANGWebPlayer.GetTrackingInfo()
        Catch
        End Try
        _TANGWebPlayer.Dispose()
        _TANGWebPlayer = Nothing
    End Sub
    Private Sub TANGNavigateClicked(ByVal f As TP_NavFrameInfo)
        ' Navigating to the "{ASSESSMENT}" frame closes the lesson player.
        If f.CurrentFrame = "{ASSESSMENT}" Then
            TANGExit()
        End If
    End Sub
    Private Sub TANGError(ByVal e As PlayerErrorMsg)

    End Sub
    Private Sub TANGDoHyperlink(ByVal Type As Integer, ByVal URL As String)

    End Sub
    ''' <summary>
    ''' DelayVal comes in ByRef, and this handler leaves it unchanged.
    ''' </summary>
    Private Sub TANGReadPreviewDelay(ByRef DelayVal As String)

    End Sub
    Private Sub TANGWritePreviewDelay(ByVal DelayVal As Integer)

    End Sub

    ''' <summary>
    ''' Draws the rendered text image with the form's back colour mapped to transparent, so the
    ''' owner's drawing shows around the glyphs. The vertical place follows _RTFv, and the offset
    ''' follows the panel's scroll position and the text margin.
    ''' </summary>
    Private Sub RTF_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        If _RTFi Is Nothing Then Exit Sub
        Dim cm As New ImageAttributes
        Dim r As New ColorMap
        r.OldColor = Me.BackColor
        r.NewColor = Color.Transparent
        cm.SetRemapTable(New ColorMap() {r})
        ' Alignment applies only when the image is shorter than the panel. For example, with a
        ' panel 200 high, an image 80 high and a bottom margin of 5, centring gives y = 100-40-5 =
        ' 55, and bottom alignment gives 120.
        If _RTFi.Height < _RTFPanel.Height AndAlso _RTFv > 0 Then
            If _RTFv = 2 Then
                e.Graphics.DrawImage(_RTFi, New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _RTFPanel.Height - _RTFi.Height, _RTFi.Width, _RTFi.Height), 0, 0, _RTFi.Width, _RTFi.Height, GraphicsUnit.Pixel, cm)
            Else
                e.Graphics.DrawImage(_RTFi, New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + CInt((_RTFPanel.Height / 2) - (_RTFi.Height / 2)) - _TextMargin.Bottom, _RTFi.Width, _RTFi.Height), 0, 0, _RTFi.Width, _RTFi.Height, GraphicsUnit.Pixel, cm)
            End If
        Else
            e.Graphics.DrawImage(_RTFi, New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _TextMargin.Top, _RTFi.Width, _RTFi.Height), 0, 0, _RTFi.Width, _RTFi.Height, GraphicsUnit.Pixel, cm)
        End If
        cm.Dispose()
    End Sub

    ''' <summary>
    ''' Re-lays out the text for the current panel width, renders it to _RTFi, and rebuilds the link
    ''' regions. ShowInstruction and the link hover code call it directly, as well as the resize
    ''' event.
    ''' </summary>
    Private Sub RTF_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Skipped when the panel size is unchanged and an image already exists. Clearing _RTFi or
        ' _RTFs forces a rebuild.
        If _RTFPanel.Size = _RTFs AndAlso _RTFi IsNot Nothing Then Exit Sub
        _RTFp = 0
        If _RTF Is Nothing Then Exit Sub
        ' The text box gets the panel's width minus the left and right margins.
        _RTF.Width = _RTFPanel.Width - _TextMargin.Left - _TextMargin.Right
        Dim r As String = _RTF.RTF
        ' Clearing and reloading the text makes ContentsResized fire and report the content height
        ' in _RTFp.
        _RTF.RTF = ""
        _RTF.RTF = r
        If _RTF.Text.Length > 0 Then
            r = _RTF.RTF
            ' The box height is set to the measured content height, and the text is loaded again
            ' at that size.
            _RTF.Height = _RTFp
            _RTF.RTF = r
        Else
            ' Empty text gets a 20 px box.
            _RTF.Height = 20
        End If
        _RTF.Select(0, 0)
        _RTFi = Classes.Shared.GetRTFBitmap(_RTF)
        _RTFs = _RTFPanel.Size

        If _RTFi IsNot Nothing Then
            ' Keeps the marker panel at the image's bottom-right corner.
            _RTFc.Location = New Point(_RTFi.Width + _RTFPanel.AutoScrollPosition.X, _RTFi.Height + _RTFPanel.AutoScrollPosition.Y)
        End If

        If _RTFLinks Is Nothing Then _RTFLinks = New Dictionary(Of Region, String)
        _RTFLinks.Clear()

        ' Links are hidden RTF text (\v) containing '#'. Only then are link regions searched for.
        If _RTF.RTF.Contains("\v") AndAlso _RTF.Text.Contains("#") Then
            ' Matches from a hidden run, skipping control words that begin with \vi, lazily
            ' through '#' to a \v0 and on to the next \v0.
            Dim iLink As New Regex("\\v[^i].*?#.*?\\v0.+?\\v0")
            Dim iMatch As Match
            iMatch = iLink.Match(_RTF.RTF)
            Dim rtf As New Windows.Forms.RichTextBox
            AddHandler rtf.ContentsResized, AddressOf RTF2_ContentsResized
            While iMatch.Success
                ' The fragment is wrapped in a minimal RTF header so that its plain text can be
                ' read. That text is then located in the main box by its first occurrence.
                rtf.Rtf = "{\rtf1\ansi\ansicpg1252\deff0\deflang2057{\fonttbl{\f0\fnil\fprq1\fcharset0 MS Reference Sans Serif;}}" & iMatch.Value & "}"
                ' The scratch box receives the real formatted run, and its 5000 px width keeps it
                ' on one line, so that ContentsResized reports one line height in _RTFp2.
                _RTF.Select(_RTF.Text.IndexOf(rtf.Text), rtf.Text.Length)
                rtf.Rtf = _RTF.SelectedRtf
                rtf.Width = 5000
                ' Lets the scratch box's resize event run before its height is used.
                Application.DoEvents()
                Dim p1 As Point = _RTF.GetPositionFromCharIndex(_RTF.Text.IndexOf(rtf.Text))
                Dim p2 As Point = _RTF.GetPositionFromCharIndex(_RTF.Text.IndexOf(rtf.Text) + rtf.Text.Length)
                Dim alLines As New List(Of Rectangle)
                ' Walks the characters from the link's start. Each time the text wraps to a lower
                ' line, or the link ends, it records one rectangle from the line start up to the
                ' previous character.
                For i As Integer = _RTF.Text.IndexOf(rtf.Text) To _RTF.Text.Length - 1
                    Dim ptTemp As Point = _RTF.GetPositionFromCharIndex(i)
                    If ptTemp.Y > p1.Y OrElse i = _RTF.Text.IndexOf(rtf.Text) + rtf.Text.Length Then
                        ptTemp = _RTF.GetPositionFromCharIndex(i - 1)
                        If i = _RTF.Text.Length - 1 Then
                            ptTemp = _RTF.GetPositionFromCharIndex(i - 1)
                        End If
                        alLines.Add(New Rectangle(p1, New Size(ptTemp.X - p1.X, _RTFp2)))
                        p1 = _RTF.GetPositionFromCharIndex(i)
                        If i = _RTF.Text.IndexOf(rtf.Text) + rtf.Text.Length Then Exit For
                    End If
                Next
                ' A link with no line break or end detected gets one rectangle spanning its start
                ' and end points.
                If alLines.Count = 0 Then
                    alLines.Add(New Rectangle(p1, New Size(p2.X - p1.X, _RTFp2)))
                End If
                Dim reg As New Region(alLines.Item(0))
                For i As Integer = 1 To alLines.Count - 1
                    reg.Union(New Region(alLines.Item(i)))
                Next
                ' Keyed by the merged Region. Every Region is a new object, so links with the same
                ' text do not collide.
                _RTFLinks.Add(reg, rtf.Text)
                iMatch = iMatch.NextMatch
            End While
        End If
        _RTFPanel.Refresh()
    End Sub

    Private Sub RTF_ContentsResized(ByVal sender As Object, ByVal e As System.Windows.Forms.ContentsResizedEventArgs)
        ' Records the main box's content height for RTF_SizeChanged.
        _RTFp = e.NewRectangle.Height
    End Sub

    Private Sub RTF2_ContentsResized(ByVal sender As Object, ByVal e As System.Windows.Forms.ContentsResizedEventArgs)
        ' Records the scratch box's height, used as the link line height.
        _RTFp2 = e.NewRectangle.Height
    End Sub

    ''' <summary>
    ''' Any press on the text panel starts a drag of the owner window.
    ''' </summary>
    Private Sub RTF_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        _RTFmd = True
        _RTFmdp = e.Location
    End Sub

    ''' <summary>
    ''' While dragging, the owner is offset by the mouse movement since the press. Because the panel
    ''' moves with the owner, the press point stays under the cursor. Otherwise the move is a hover
    ''' check over links.
    ''' </summary>
    Private Sub RTF_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _RTFmd Then
            Dim dx, dy As Integer
            dx = e.X - _RTFmdp.X
            dy = e.Y - _RTFmdp.Y
            Dim bnew As Rectangle = Owner.Bounds
            bnew.Offset(dx, dy)
            _Owner.SetBounds(bnew, False)
        Else
            ' Rebuilds the same text rectangle that RTF_Paint used, so hover points can be
            ' converted into image coordinates.
            Dim rTextbox As New Rectangle
            If _RTFi.Height < _RTFPanel.Height AndAlso _RTFv > 0 Then
                If _RTFv = 2 Then
                    rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _RTFPanel.Height - _RTFi.Height, _RTFi.Width, _RTFi.Height)
                Else
                    rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + CInt((_RTFPanel.Height / 2) - (_RTFi.Height / 2)) - _TextMargin.Bottom, _RTFi.Width, _RTFi.Height)
                End If
            Else
                rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _TextMargin.Top, _RTFi.Width, _RTFi.Height)
            End If
            With _RTF
                .Size = New Size(rTextbox.Width, rTextbox.Height - _TextMargin.Top - (0 - _TextMargin.Bottom))

                Try
                    If _RTF.RTF.Contains("\v") AndAlso _RTF.Text.Contains("#") Then
                        ' Mouse position relative to the drawn image, the coordinate space of the
                        ' link regions.
                        Dim ptRTF As New Point(e.X - rTextbox.X, e.Y - rTextbox.Y)
                        If _RTFLinks IsNot Nothing Then
                            Dim c As Cursor = Cursors.Default
                            For Each k As Region In _RTFLinks.Keys
                                If k.IsVisible(ptRTF) Then
                                    If _CurrentInstruction.InstructionOptions.HyperlinkBehaviour = Classes.Assessment.HyperlinkBehaviour.Launch AndAlso _RTFPanel.Cursor <> Cursors.Hand Then
                                        _RTF.Select(_RTF.Text.IndexOf(_RTFLinks(k)), _RTFLinks(k).Length)
                                        _RTF.SelectedRtf = _RTF.SelectedRtf.Replace("#\v0", "#\v0\ul")
                                        _RTF.Select(0, 0)
                                        _RTFi = Nothing
                                        RTF_SizeChanged(Nothing, Nothing)
                                        Me.Refresh()
                                    End If
                                    c = Cursors.Hand
                                    Exit For
                                End If
                            Next
                            If _RTFPanel.Cursor <> c Then
                                _RTFPanel.Cursor = c
                                ' Leaving a link removes the underline. Clearing _RTFs forces
                                ' RTF_SizeChanged to rebuild the image.
                                If c = Cursors.Default AndAlso _CurrentInstruction.InstructionOptions.HyperlinkBehaviour = Classes.Assessment.HyperlinkBehaviour.Launch Then
                                    _RTFs = Nothing
                                    _RTF.RTF = _RTF.RTF.Replace("#\ul\v0", "#\v0")
                                    RTF_SizeChanged(Nothing, Nothing)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag. If the release lands on a link, the link is opened on a new thread so the
    ''' form stays responsive. Every release after a press then reports the owner's position as
    ''' manually set.
    ''' </summary>
    Private Sub RTF_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _RTFmd Then
            Dim rTextbox As New Rectangle
            If _RTFi.Height < _RTFPanel.Height AndAlso _RTFv > 0 Then
                If _RTFv = 2 Then
                    rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _RTFPanel.Height - _RTFi.Height, _RTFi.Width, _RTFi.Height)
                Else
                    rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + CInt((_RTFPanel.Height / 2) - (_RTFi.Height / 2)) - _TextMargin.Bottom, _RTFi.Width, _RTFi.Height)
                End If
            Else
                rTextbox = New Rectangle(_RTFPanel.AutoScrollPosition.X + _TextMargin.Left, _RTFPanel.AutoScrollPosition.Y + _TextMargin.Top, _RTFi.Width, _RTFi.Height)
            End If

            _RTF.Size = rTextbox.Size

            If _RTF.RTF.Contains("\v") AndAlso _RTF.Text.Contains("#") Then
                Dim ptRTF As New Point(e.X - rTextbox.X, e.Y - rTextbox.Y)
                If _RTFLinks IsNot Nothing Then
                    For Each k As Region In _RTFLinks.Keys
                        If k.IsVisible(ptRTF) Then
                            Dim pts As New ParameterizedThreadStart(AddressOf Me.RTF_LinkClicked)
                            Dim th As New Thread(pts)
                            th.Start(_RTFLinks(k))
                            Exit For
                        End If
                    Next
                End If
            End If
            _RTFmd = False
            _Owner._Owner.HighlightManuallyPositioned(_Owner.Location)
        End If
    End Sub

    ''' <summary>
    ''' Takes the third '#'-separated part of the link text as the target, so "a#b#c" launches "c".
    ''' Text with only one '#' fails the index and ends in the error box.
    ''' </summary>
    Private Sub RTF_LinkClicked(ByVal o As Object)
        Dim sFile As String = o.ToString
        Try
            If sFile.Contains("#") Then
                sFile = sFile.Split(CChar("#"))(2)
            End If
            Process.Start(sFile)
        Catch ex As Exception
            MessageBox.Show("The resource '" & sFile & "' could not be launched." & vbCrLf & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
End Namespace
