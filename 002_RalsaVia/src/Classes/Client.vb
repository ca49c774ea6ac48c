' Runs a tray-icon host that plays content. Entry reads the command line, builds a Client, and
' runs a Windows Forms message loop that has no main form. A Client builds the shared tray menu
' and creates the tooltip form that plays content. It starts the content named by /a, or
' Content.tlc beside the executable, and follows the running content's Monitor, re-raising what it
' reports as the shared KeywordSelected event. In preview mode, a nested PreviewManager swaps XML
' messages with an authoring tool through one watched file and hands them to a dispatch thread,
' and the Client runs each requested tooltip-form method on the form's thread. Exit tears this
' down and ends the process with End.
Imports System.IO
Imports Accessibility
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Threading
Imports System.Reflection
Imports System.ComponentModel

Namespace Classes
''' <summary>
''' Not a Form: the tray icon, the shared context menu and the tooltip form are separate objects
''' that this class creates and wires together, and it keeps the shared switches parsed from the
''' command line.
''' </summary>
Public Class Client

    Private components As System.ComponentModel.IContainer

    Private Declare Function SetPriorityClass Lib "kernel32.dll" (ByVal hProcess As Integer, ByVal dwPriorityClass As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Const REALTIME_PRIORITY_CLASS As Integer = &H100

    Private Const WS_VSCROLL As Integer = &H200000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_TILEDWINDOW As Integer = &HCF0000
    Private Const WS_TILED As Integer = 0
    Private Const WS_THICKFRAME As Integer = &H40000
    Private Const WS_TABSTOP As Integer = &H10000
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const WS_SIZEBOX As Integer = &H40000
    Private Const WS_POPUPWINDOW As Integer = &H80880000
    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_OVERLAPPEDWINDOW As Integer = &HCF0000
    Private Const WS_OVERLAPPED As Integer = 0
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_MINIMIZE As Integer = &H20000000
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MAXIMIZE As Integer = &H1000000
    Private Const WS_ICONIC As Integer = &H20000000
    Private Const WS_HSCROLL As Integer = &H100000
    Private Const WS_GT As Integer = &H30000
    Private Const WS_GROUP As Integer = &H20000
    Private Const WS_EX_WINDOWEDGE As Integer = &H100
    Private Const WS_EX_TRANSPARENT As Integer = &H20
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_STATICEDGE As Integer = &H20000
    Private Const WS_EX_RTLREADING As Integer = &H2000
    Private Const WS_EX_RIGHTSCROLLBAR As Integer = 0
    Private Const WS_EX_RIGHT As Integer = &H1000
    Private Const WS_EX_PALETTEWINDOW As Integer = &H188
    Private Const WS_EX_OVERLAPPEDWINDOW As Integer = &H300
    Private Const WS_EX_NOPARENTNOTIFY As Integer = &H4
    Private Const WS_EX_NOINHERITLAYOUT As Integer = &H100000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_MDICHILD As Integer = &H40
    Private Const WS_EX_LTRREADING As Integer = 0
    Private Const WS_EX_LEFTSCROLLBAR As Integer = &H4000
    Private Const WS_EX_LEFT As Integer = 0
    Private Const WS_EX_LAYOUTRTL As Integer = &H400000
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_DLGMODALFRAME As Integer = &H1
    Private Const WS_EX_CONTROLPARENT As Integer = &H10000
    Private Const WS_EX_CONTEXTHELP As Integer = &H400
    Private Const WS_EX_CLIENTEDGE As Integer = &H200
    Private Const WS_EX_APPWINDOW As Integer = &H40000
    Private Const WS_EX_ACCEPTFILES As Integer = &H10
    Private Const WS_DLGFRAME As Integer = &H400000
    Private Const WS_DISABLED As Integer = &H8000000
    Private Const WS_CLIPSIBLINGS As Integer = &H4000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const WS_CHILDWINDOW As Integer = &H40000000
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_CAPTION As Integer = &HC00000
    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_ACTIVECAPTION As Integer = &H1

#Region "Entry"

    ''' <summary>
    ''' Shared guard. While it is True, MonitorEvent returns without acting. It is set around menu
    ''' building and around raising KeywordSelected, so monitor events raised in the middle of
    ''' either are dropped.
    ''' </summary>
    Private Shared _NoLoop As Boolean = False
    Public Shared ShowToolbarAfterMenuClosed As Boolean = True

    ''' <summary>
    ''' Parsed command-line values are cached here. The sentinels are "" for strings and -1 for
    ''' integers. QuickExit has its own Got flag because False is also a valid parsed result.
    ''' </summary>
    Private Shared _CommandLinePreviewFilename As String = ""
    Private Shared _CommandLinePreviewManagerFilename As String = ""
    Private Shared _CommandLinePreviewCurrentFilename As String = ""
    Private Shared _CommandLinePreviewCurrentInstruction As Integer = -1
    Private Shared _CommandLinePreviewQuickExit As Boolean = False
    Private Shared _CommandLinePreviewQuickExitGot As Boolean = False
    Private Shared _CommandLinePreviewForceScore As Integer = -1

#End Region

#Region "Constructors"

    Public Shared Sub Entry()
        ' A non-empty /pf switch selects preview mode; every other preview setting is read from
        ' its own switch.
        If CommandLinePreviewFilename <> "" Then
            ' With a debugger attached, no Try wraps the constructor or the loop, so an exception
            ' stops in the debugger. Otherwise it goes to Application.OnThreadException, which
            ' raises Application.ThreadException or shows the standard error dialog.
            If System.Diagnostics.Debugger.IsAttached = True Then
                Dim X As New Client(CommandLinePreviewFilename, CommandLinePreviewManagerFilename, CommandLinePreviewCurrentFilename, CommandLinePreviewCurrentInstruction, CommandLinePreviewQuickExit, CommandLinePreviewForceScore)
                ' Application.Run with no form pumps messages until the process ends, which Exit
                ' forces with End.
                System.Windows.Forms.Application.Run()
            Else
                Try
                    Dim X As New Client(CommandLinePreviewFilename, CommandLinePreviewManagerFilename, CommandLinePreviewCurrentFilename, CommandLinePreviewCurrentInstruction, CommandLinePreviewQuickExit, CommandLinePreviewForceScore)
                    System.Windows.Forms.Application.Run()
                Catch ex As Exception
                    ' Nothing runs after this call except returning from Entry.
                    System.Windows.Forms.Application.OnThreadException(ex)
                End Try
            End If
        Else

            If System.Diagnostics.Debugger.IsAttached = True Then
                Dim X As New Client()
                System.Windows.Forms.Application.Run()
            Else
                Try
                    Dim X As New Client()
                    System.Windows.Forms.Application.Run()
                Catch ex As Exception
                    System.Windows.Forms.Application.OnThreadException(ex)
                End Try
            End If
        End If

    End Sub

    Public Sub New()
        MyBase.New()

        ' Sets the hook timeout before Initialize creates the tooltip form and starts any content.
        AddMouseLLWindows7Fix()
        Initialize()

    End Sub

    Public Sub New(ByVal ContentPath As String, ByVal ApplicationName As String, ByVal URL As Boolean, Optional ByVal AllowKeywordsAcrossDomain As Boolean = False, Optional ByVal CaptureAll As Boolean = False, Optional ByVal CaptureAllOfRole As Integer = 0, Optional ByVal ProcessName As String = "", Optional ByVal Parent As IAccessible = Nothing, Optional ByVal ActiveProcessID As Integer = -1, Optional ByVal CaptureAny As Boolean = False)
        MyBase.New()

        ' This flag makes Load leave the tray icon hidden. This constructor also creates no
        ' tooltip form, so NotifyIcon_MouseClick returns at once.
        _FromConfiguration = True

        ' InitializeMenus must come before Load, because Load sets the image on tsmiExit, which is
        ' created there.
        InitializeMenus()
        Me.Icon = Icon.FromHandle(GetIcon.GetHicon)
        NotifyIcon.Icon = Me.Icon
        Load()

        ' Removing the handler before adding it keeps exactly one subscription, however many times
        ' this sequence runs.
        RemoveHandler NotifyIcon.MouseClick, AddressOf NotifyIcon_MouseClick
        AddHandler NotifyIcon.MouseClick, AddressOf NotifyIcon_MouseClick

    End Sub

    Public Sub New(ByVal InitializeComponent As Boolean)
        MyBase.New()

        If InitializeComponent = True Then
            ' Only the menus are built here, with _NoLoop held so that no monitor event is acted
            ' on meanwhile. GetCMSNotify relies on this constructor to create the shared menu.
            _NoLoop = True
            InitializeMenus()
            _NoLoop = False
        End If
    End Sub

    Public Sub New(ByVal f As String, ByVal pmf As String, ByVal cf As String, ByVal Instruction As Integer, ByVal QuickExit As Boolean, ByVal ForceScore As Integer)
        MyBase.New()

        ' Set first. The Filename setter disposes the shared watcher, so Register later builds a
        ' new one for this file's folder.
        PreviewManager.Filename = pmf

        AddMouseLLWindows7Fix()

        ' IsPreview now reports True. This changes the path that UserAppDataPath returns, and
        ' makes Exit notify the preview manager.
        _FromAssessmentPreview = True
        _AssessmentPreviewCurrentFilename = cf
        ' The loaded assessment is kept because PreviewManager's size, highlight and instruction
        ' handlers look up instruction indexes in it.
        _AssessmentPreviewAssessment = Assessment.Load(f)
        _AssessmentPreviewManager = New PreviewManager(Me)
        _AssessmentPreviewQuickExit = QuickExit
        _AssessmentPreviewForceScore = ForceScore

        ' Initialize creates _ToolTipForm. Register must run after it, because Register wires the
        ' form's preview events only when that form exists.
        Initialize(False)
        CType(_AssessmentPreviewManager, PreviewManager).Register()

        ' When the previewed content stops, Exit runs and the whole process ends.
        AddHandler _ToolTipForm.AssessmentStopped, AddressOf AssessmentPreivew_AssessmentStopped
        ' Playback begins at the instruction index taken from /pci, which is -1 when that switch
        ' is absent or unreadable.
        _ToolTipForm.StartAssessment(_AssessmentPreviewAssessment, Instruction)

    End Sub

    Public Sub New(ByVal a As Assessment, ByVal Manager As Object, ByVal Instruction As Integer, ByVal QuickExit As Boolean, ByVal ForceScore As Integer)
        MyBase.New()

        AddMouseLLWindows7Fix()

        _FromAssessmentPreview = True
        ' The manager object is used as given, and Register is not called here. Exit reaches the
        ' manager only by invoking a non-public AssessmentPreview_Exiting on it through
        ' reflection, so any type that declares such a method works. _AssessmentPreviewAssessment
        ' and the current filename keep their defaults.
        _AssessmentPreviewManager = Manager
        _AssessmentPreviewQuickExit = QuickExit
        _AssessmentPreviewForceScore = ForceScore

        Initialize(False)

        AddHandler _ToolTipForm.AssessmentStopped, AddressOf AssessmentPreivew_AssessmentStopped
        _ToolTipForm.StartAssessment(a, Instruction)

    End Sub

    Public Sub Run()
        Application.Run()
    End Sub

    Private Sub AddMouseLLWindows7Fix()
        Try
            ' Spaces are removed before matching, so an OS name such as "Microsoft Windows 7
            ' Professional" contains "Windows7".
            If My.Computer.Info.OSFullName.Replace(" ", "").Contains("Windows7") = True Then
                Dim Key As Microsoft.Win32.RegistryKey
                ' If OpenSubKey returns Nothing, the next line throws, and the empty Catch skips
                ' the change.
                Key = My.Computer.Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
                ' LowLevelHooksTimeout is a DWORD in milliseconds under HKCU Control
                ' Panel\Desktop. 10000 gives low-level hook callbacks ten seconds before Windows
                ' stops waiting for them.
                Key.SetValue("LowLevelHooksTimeout", 10000, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "Controls"

    Friend WithEvents tsmiExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiShowHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiSetInstrucitonSize As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' These are created together with each Client. _ToolTipForm stays Nothing until Initialize
    ''' runs, so members that use it must not be called earlier.
    ''' </summary>
    Private WithEvents NotifyIcon As New System.Windows.Forms.NotifyIcon
    Private WithEvents _fsw As New IO.FileSystemWatcher
    Private WithEvents TmrUpdate As New System.Windows.Forms.Timer
    Public WithEvents _ToolTipForm As RalsaVia.Forms.frmTooltip = Nothing

#End Region

#Region "Properties And Fields"

    Public Property Icon As System.Drawing.Icon
        Get
            Return _Icon
        End Get
        Set(ByVal value As System.Drawing.Icon)
            _Icon = value
        End Set
    End Property

    ''' <summary>
    ''' These are public because the nested PreviewManager reads them through its _Client reference.
    ''' </summary>
    Public _FromConfiguration As Boolean = False
    Public _FromAssessmentPreview As Boolean = False
    Public _AssessmentPreviewQuickExit As Boolean = False
    Public _AssessmentPreviewForceScore As Integer = -1
    Public _AssessmentPreviewCurrentFilename As String = ""
    Public _AssessmentPreviewAssessment As Assessment = Nothing
    Public _AssessmentPreviewManager As Object = Nothing
    Friend _AssessmentShowHistory As System.Windows.Forms.ToolStripMenuItem = Nothing

    ''' <summary>
    ''' One menu is shared by all Clients. Every InitializeMenus call replaces it, so it belongs to
    ''' the Client that called last.
    ''' </summary>
    Friend Shared WithEvents _cmsNotify As System.Windows.Forms.ContextMenuStrip
    Public Shared ReadOnly Property cmsNotify As System.Windows.Forms.ContextMenuStrip
        Get
            Return GetCMSNotify()
        End Get
    End Property

    Private Shared Function GetCMSNotify() As System.Windows.Forms.ContextMenuStrip

        ' A throwaway Client(True) runs only InitializeMenus, which fills the shared field. Its
        ' menu items stay in the menu after the instance is dropped.
        If _cmsNotify Is Nothing Then
            Dim X As New Client(True)
            X = Nothing
        End If

        ' If another thread asks, the call re-enters itself on the menu's owning thread through
        ' the dGetCMSNotify delegate and returns that thread's result.
        If _cmsNotify.InvokeRequired Then
            Return _cmsNotify.Invoke(New dGetCMSNotify(AddressOf GetCMSNotify))
        Else
            Return _cmsNotify
        End If
    End Function

    Private _NotificationBounds As New System.Drawing.Rectangle
    Private _OptionsForm As Forms.frmClientOptions = Nothing
    ''' <summary>
    ''' This is the Monitor of the content now playing. ToolTipForm_AssessmentStarted replaces it,
    ''' and Exit and Dispose dispose it.
    ''' </summary>
    Private _Monitor As Monitor = Nothing
    Private _Icon As System.Drawing.Icon = Nothing

    Private _ToobarBackgroundImage As System.Drawing.Bitmap = Nothing
    Private _ToobarBackgroundImageBackColour1 As New System.Drawing.Color
    Public ReadOnly Property ToobarBackgroundImage() As System.Drawing.Bitmap
        Get
            ' The 30x30 round toolbar background is cached and redrawn only when the form's
            ' BackColour1 changes, compared by ARGB. _ToolTipForm must already exist.
            If _ToobarBackgroundImage Is Nothing OrElse _ToobarBackgroundImageBackColour1.ToArgb <> _ToolTipForm.BackColour1.ToArgb Then
                _ToobarBackgroundImage = New System.Drawing.Bitmap(30, 30)
                _ToobarBackgroundImageBackColour1 = _ToolTipForm.BackColour1
                Dim Gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(_ToobarBackgroundImage)
                Gfx.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim P As New System.Drawing.Drawing2D.GraphicsPath
                P.AddEllipse(New Drawing.Rectangle(3, 3, 22, 22))

                ' Each channel is darkened by 35, then clamped to 0..210 so that adding 45 stays
                ' at most 255. For example, R 20 gives -15, which becomes 0, and the gradient runs
                ' 0 to 45. R 250 gives 215; 215+45 exceeds 255, so it becomes 210, and the
                ' gradient runs 210 to 255.
                Dim R As Integer = _ToolTipForm.BackColour1.R - 35
                If R < 0 Then R = 0
                If R + 45 > 255 Then R = 210

                Dim g As Integer = _ToolTipForm.BackColour1.G - 35
                If g < 0 Then g = 0
                If g + 45 > 255 Then g = 210

                Dim B As Integer = _ToolTipForm.BackColour1.B - 35
                If B < 0 Then B = 0
                If B + 45 > 255 Then B = 210

                ' A vertical gradient over 28x28 fills a 22x22 circle inset 3 px. The outline is
                ' drawn 25 above the base, for example 35 for a base of 10.
                Dim LG1 As New System.Drawing.Drawing2D.LinearGradientBrush(New Drawing.Rectangle(0, 0, 28, 28), System.Drawing.Color.FromArgb(R, g, B), System.Drawing.Color.FromArgb(R + 45, g + 45, B + 45), Drawing.Drawing2D.LinearGradientMode.Vertical)
                Gfx.FillPath(LG1, P)
                Gfx.DrawPath(New System.Drawing.Pen(System.Drawing.Color.FromArgb(R + 25, g + 25, B + 25)), P)
                LG1.Dispose()
                Gfx.Dispose()
            End If

            Return _ToobarBackgroundImage
        End Get
    End Property

    Private _ToobarBackgroundImageMO As System.Drawing.Bitmap = Nothing
    Private _ToobarBackgroundImageMOBackColour1 As New System.Drawing.Color
    Public ReadOnly Property ToobarBackgroundImageMO() As System.Drawing.Bitmap
        Get
            ' This is the mouse-over variant. It is cached separately but invalidated the same
            ' way.
            If _ToobarBackgroundImageMO Is Nothing OrElse _ToobarBackgroundImageMOBackColour1.ToArgb <> _ToolTipForm.BackColour1.ToArgb Then
                _ToobarBackgroundImageMO = New System.Drawing.Bitmap(30, 30)
                _ToobarBackgroundImageMOBackColour1 = _ToolTipForm.BackColour1
                Dim Gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(_ToobarBackgroundImageMO)
                Gfx.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim P As New System.Drawing.Drawing2D.GraphicsPath
                P.AddEllipse(New Drawing.Rectangle(3, 3, 22, 22))

                ' Here the clamp is at 200, because the brightest stop adds 55. For example, R 100
                ' gives a base of 65, a gradient from 75 to 120 and an outline of 85.
                Dim R As Integer = _ToolTipForm.BackColour1.R - 35
                If R < 0 Then R = 0
                If R + 55 > 255 Then R = 200

                Dim g As Integer = _ToolTipForm.BackColour1.G - 35
                If g < 0 Then g = 0
                If g + 55 > 255 Then g = 200

                Dim B As Integer = _ToolTipForm.BackColour1.B - 35
                If B < 0 Then B = 0
                If B + 55 > 255 Then B = 200

                Dim LG1 As New System.Drawing.Drawing2D.LinearGradientBrush(New Drawing.Rectangle(0, 0, 28, 28), System.Drawing.Color.FromArgb(R + 10, g + 10, B + 10), System.Drawing.Color.FromArgb(R + 55, g + 55, B + 55), Drawing.Drawing2D.LinearGradientMode.Vertical)

                Gfx.FillPath(LG1, P)
                Gfx.DrawPath(New System.Drawing.Pen(System.Drawing.Color.FromArgb(R + 20, g + 20, B + 20)), P)
                LG1.Dispose()
                Gfx.Dispose()
            End If

            Return _ToobarBackgroundImageMO
        End Get
    End Property

    Public ReadOnly Property IsPreview() As Boolean
        Get
            Return _FromAssessmentPreview
        End Get
    End Property

    Public ReadOnly Property UserAppDataPath() As String
        Get
            ' In preview, the folder name ending in " Manager" is cut back to the name without
            ' that suffix. The returned path then differs from the running assembly's own
            ' UserAppDataPath. Outside preview it is returned unchanged.
            If IsPreview = True Then
                Return System.Windows.Forms.Application.UserAppDataPath.Replace("Global Help On Demand Manager", "Global Help On Demand")
            Else
                Return System.Windows.Forms.Application.UserAppDataPath
            End If
        End Get
    End Property

    Private _ForceClosed As Boolean = False
    Public Property ForceClosed() As Boolean
        Get
            Return _ForceClosed
        End Get
        Set(ByVal value As Boolean)
            _ForceClosed = value
        End Set
    End Property

#Region "Command Line"

    Private _CommandLineAssessment As String = ""
    Public ReadOnly Property CommandLineAssessment() As String
        Get
            ' Only a non-empty result is cached, so an empty result means the command line is
            ' parsed again on the next read.
            If _CommandLineAssessment = "" Then
                Try
                    ' The path is the text after /a and its opening quote, up to the next quote.
                    ' For example, /a "C:\c\x.tlc" gives C:\c\x.tlc. A missing closing quote makes
                    ' Substring throw, and the value stays "".
                    If Environment.CommandLine.IndexOf("/a """) <> -1 Then
                        Dim C As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/a """) + 4)
                        C = C.Substring(0, C.IndexOf(""""))
                        _CommandLineAssessment = C
                        Return C
                    Else
                        ' Without /a, Content.tlc beside the executable is used when that file
                        ' exists.
                        If System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "Content.tlc")) = True Then
                            _CommandLineAssessment = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "Content.tlc")
                        End If
                    End If
                Catch
                End Try
            End If
            Return _CommandLineAssessment
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewFilename() As String
        Get
            If _CommandLinePreviewFilename = "" Then
                Try
                    ' The search includes the opening quote, so /pf does not also match /pfs. The
                    ' offset comes from the search string's length.
                    If Environment.CommandLine.IndexOf("/pf """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pf """) + "/pf """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        _CommandLinePreviewFilename = B
                    End If
                Catch
                End Try
            End If
            Return _CommandLinePreviewFilename
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewManagerFilename() As String
        Get
            If _CommandLinePreviewManagerFilename = "" Then
                Try
                    ' Here the value is the preview manager's message file, which the preview
                    ' constructor assigns to PreviewManager.Filename.
                    If Environment.CommandLine.IndexOf("/pmf """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pmf """) + "/pmf """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        _CommandLinePreviewManagerFilename = B
                    End If
                Catch
                End Try
            End If
            Return _CommandLinePreviewManagerFilename
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewCurrentFilename() As String
        Get
            If _CommandLinePreviewCurrentFilename = "" Then
                Try
                    ' The value is passed as-is to the preview constructor and stored there as
                    ' _AssessmentPreviewCurrentFilename.
                    If Environment.CommandLine.IndexOf("/pcf """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pcf """) + "/pcf """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        _CommandLinePreviewCurrentFilename = B
                    End If
                Catch
                End Try
            End If
            Return _CommandLinePreviewCurrentFilename
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewCurrentInstruction() As Integer
        Get
            If _CommandLinePreviewCurrentInstruction = -1 Then
                Try
                    If Environment.CommandLine.IndexOf("/pci """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pci """) + "/pci """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        ' Assigning the string to an Integer converts it implicitly. Text that is
                        ' not numeric throws, and the value stays -1. Because -1 is also the
                        ' sentinel, such a value is parsed again on every read.
                        _CommandLinePreviewCurrentInstruction = B
                    End If
                Catch
                End Try
            End If
            Return _CommandLinePreviewCurrentInstruction
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewQuickExit() As Boolean
        Get
            If _CommandLinePreviewQuickExitGot = False Then
                Try
                    ' The Got flag is set before parsing, so the command line is examined only
                    ' once, even when the value cannot be read.
                    _CommandLinePreviewQuickExitGot = True
                    If Environment.CommandLine.IndexOf("/pqe """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pqe """) + "/pqe """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        ' Text such as "True" or "False" converts to Boolean. Any other text
                        ' throws, leaving False.
                        _CommandLinePreviewQuickExit = B
                    End If
                Catch
                End Try
            End If

            Return _CommandLinePreviewQuickExit
        End Get
    End Property

    Public Shared ReadOnly Property CommandLinePreviewForceScore() As Integer
        Get
            If _CommandLinePreviewForceScore = -1 Then
                Try
                    If Environment.CommandLine.IndexOf("/pfs """) <> -1 Then
                        Dim B As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/pfs """) + "/pfs """.Length)
                        B = B.Substring(0, B.IndexOf(""""))
                        ' As with the instruction index, -1 means not given, and it doubles as the
                        ' cache sentinel.
                        _CommandLinePreviewForceScore = B
                    End If
                Catch
                End Try
            End If
            Return _CommandLinePreviewForceScore
        End Get
    End Property

    Private _CommandLineHistory As String = ""
    Public ReadOnly Property CommandLineHistory() As String
        Get
            If _CommandLineHistory = "" Then
                Try
                    ' Takes the same quoted form as /a. Initialize uses it only when no content is
                    ' to be started.
                    If Environment.CommandLine.IndexOf("/h """) <> -1 Then
                        Dim C As String = Environment.CommandLine.Substring(Environment.CommandLine.IndexOf("/h """) + 4)
                        C = C.Substring(0, C.IndexOf(""""))
                        _CommandLineHistory = C
                        Return C
                    End If
                Catch
                End Try
            End If
            Return _CommandLineHistory
        End Get
    End Property
#End Region

#End Region

#Region "Events"

    Public Event ApplicationSelected(ByVal ApplicationName As String, ByVal ProcessName As String)
    ''' <summary>
    ''' This event is Shared, so every subscriber receives the KeywordSelected events of every
    ''' Client. Only ControlOfSameApplication raises it.
    ''' </summary>
    Public Shared Event KeywordSelected(ByVal WI As WindowInformation)

    Public Shared Event EndCapture()

    Public Event Exiting(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region "Methods"

    Public Sub Initialize(Optional ByVal Startup As Boolean = True)

        ' _NoLoop is held True while the menus are built, so MonitorEvent ignores any events
        ' raised meanwhile.
        _NoLoop = True
        InitializeMenus()
        _NoLoop = False
        ' These go through the cmsNotify property, which marshals to the menu's owning thread when
        ' needed.
        Client.cmsNotify.Font = New System.Drawing.Font("Microsoft Sans Serif", 9)
        Client.cmsNotify.Renderer = New RalsaVia.Renderers.MenuRenderer

        ' The icon is drawn once here and shared by the tray icon, the Exit menu item and the
        ' tooltip form.
        Me.Icon = Icon.FromHandle(GetIcon.GetHicon)
        NotifyIcon.Icon = Me.Icon

        ' Load comes after InitializeMenus, because it sets the image on tsmiExit.
        Load()

        ' The form receives this Client. The bounds and toolbar handlers attach before any content
        ' starts, so the first AssessmentStarted already reaches ToolTipForm_AssessmentStarted.
        _ToolTipForm = New RalsaVia.Forms.frmTooltip(Me)
        AddHandler _ToolTipForm.SetTooltipBounds, AddressOf SetTooltipBounds
        AddHandler _ToolTipForm.Toolbars.OnGetBounds, AddressOf Toolbars_OnGetBounds
        AddHandler _ToolTipForm.AssessmentStarted, AddressOf ToolTipForm_AssessmentStarted

        _ToolTipForm.Icon = Me.Icon

        RemoveHandler NotifyIcon.MouseClick, AddressOf NotifyIcon_MouseClick
        AddHandler NotifyIcon.MouseClick, AddressOf NotifyIcon_MouseClick

        ' The value comes from the /a switch or the Content.tlc fallback.
        If CommandLineAssessment <> "" Then
            Try
                _ToolTipForm.StartAssessment(CommandLineAssessment)
            Catch ex As Exception
                Try
                    ' Launch.log sits in the parent folder of Application.UserAppDataPath, not in
                    ' the preview-adjusted path from this class's UserAppDataPath property. Any
                    ' old log is replaced.
                    If System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.UserAppDataPath), "Launch.log")) = True Then
                        System.IO.File.Delete(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.UserAppDataPath), "Launch.log"))
                    End If
                    ' The log holds Assessment.LastData, followed by the full exception text.
                    ' Failures while writing are ignored, so the message box below still appears.
                    System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.UserAppDataPath), "Launch.log"), "Downloaded Data:" + vbCrLf + vbCrLf + Assessment.LastData + vbCrLf + vbCrLf + ex.ToString)
                Catch
                End Try

                Select Case MessageBox.Show("The content could not be started. Please contact the author of this content for assistance." + vbCrLf + vbCrLf + ex.ToString + ", " + Err.Erl.ToString + vbCrLf + vbCrLf + "If this problem persists please contact RalsaVia Support (support@vendor.example). Would you like to view the event log?", "Assessment Failure", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                    Case Windows.Forms.DialogResult.Yes
                        Try
                            ' Yes opens the log in Notepad. If that fails, a second box shows the
                            ' path.
                            Process.Start("notepad.exe", System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.UserAppDataPath), "Launch.log"))
                        Catch ex2 As Exception
                            Try
                                MessageBox.Show("Could not open log from """ + System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.UserAppDataPath), "Launch.log") + """!", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Catch
                            End Try
                        End Try
                End Select

                ' After any start failure, the partly started content is stopped with True.
                _ToolTipForm.StopAssessment(True)
            End Try
        Else
            ' The /h history is shown only when there is no content to start.
            If CommandLineHistory <> "" Then
                _ToolTipForm.AssessmentDebugShowHistory(CommandLineHistory)
            End If
        End If

    End Sub

    Private Sub Load()

        NotifyIcon.BalloonTipIcon = ToolTipIcon.Info
        NotifyIcon.BalloonTipText = "RalsaVia Live Content"
        NotifyIcon.BalloonTipTitle = "RalsaVia Live Content"
        NotifyIcon.Text = "RalsaVia Live Content"
        ' The tray icon becomes visible only when this Client was not made by the configuration
        ' constructor and GHODComClass.GHODObject is Nothing.
        If _FromConfiguration = False AndAlso GHODComClass.GHODObject Is Nothing Then
            NotifyIcon.Visible = True
        End If

        ' tsmiExit must already exist, so InitializeMenus has to run before this.
        tsmiExit.Image = Me.Icon.ToBitmap()
    End Sub

    Private Function HasControlsAssembly() As Boolean
        Try
            ' Any exception while building or checking the path counts as the assembly being
            ' absent.
            Return IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "ralsavia.live.controls.dll"))
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the Shared _cmsNotify each time it runs, so the menu belongs to the last Client
    ''' that called it. Show History is hidden for command-line content when
    ''' ralsavia.live.controls.dll is absent. Any argument that starts with /pf, including /pfs,
    ''' shows Save Instruction Size.
    ''' </summary>
    Private Sub InitializeMenus()

        _cmsNotify = New System.Windows.Forms.ContextMenuStrip
        ' These fields are WithEvents, so assigning new items moves their Handles-clause click
        ' handlers onto the new instances.
        Me.tsmiExit = New System.Windows.Forms.ToolStripMenuItem
        Me.tsmiShowHistory = New System.Windows.Forms.ToolStripMenuItem
        Me.tsmiSetInstrucitonSize = New System.Windows.Forms.ToolStripMenuItem
        _cmsNotify.SuspendLayout()

        ' The order shown is Show History, Save Instruction Size, then Exit. ResetCMS later cuts
        ' this down to Exit alone.
        _cmsNotify.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiShowHistory, Me.tsmiSetInstrucitonSize, Me.tsmiExit})
        _cmsNotify.Name = "cmsNotify"
        _cmsNotify.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        _cmsNotify.Size = New System.Drawing.Size(153, 98)
        _cmsNotify.Text = "RalsaVia Live Content"

        Me.tsmiExit.Name = "tsmiExit"
        Me.tsmiExit.Size = New System.Drawing.Size(152, 22)
        Me.tsmiExit.Text = "Exit"

        Me.tsmiShowHistory.Name = "tsmiShowHistory"
        Me.tsmiShowHistory.Size = New System.Drawing.Size(152, 22)
        Me.tsmiShowHistory.Text = "Show History"
        Me.tsmiShowHistory.Visible = Not (CommandLineAssessment <> "" AndAlso HasControlsAssembly() = False)

        Me.tsmiSetInstrucitonSize.Name = "tsmiSetInstrucitonSize"
        Me.tsmiSetInstrucitonSize.Size = New System.Drawing.Size(152, 22)
        Me.tsmiSetInstrucitonSize.Text = "Save Instruction Size"
        Me.tsmiSetInstrucitonSize.Visible = (Environment.CommandLine.IndexOf("/pf") <> -1)

        _cmsNotify.ResumeLayout(False)

    End Sub

    Private Sub MonitorEvent(ByVal o As Object, ByVal From As Monitor.eFrom)

        Dim WindowInformation As WindowInformation = Nothing
        ' The monitor may pass one WindowInformation or an array of them. Only the first element
        ' of an array is used.
        If TypeOf (o) Is WindowInformation Then
            WindowInformation = CType(o, WindowInformation)
        ElseIf TypeOf (o) Is WindowInformation() Then
            WindowInformation = CType(o, WindowInformation())(0)
        End If

        ' The guard is checked after the argument is unpacked, so events that arrive while menus
        ' are being built or KeywordSelected is being raised are dropped here.
        If _NoLoop = True Then Exit Sub

        If WindowInformation Is Nothing Then Exit Sub

        ControlOfSameApplication(WindowInformation)

        ' NoUpdate is cleared on the current Monitor after each event is handled.
        _Monitor.NoUpdate = False

    End Sub
    Private Sub ControlOfSameApplication(ByVal WindowInformation As WindowInformation)

        ' This is held True while subscribers run, so monitor events that their code raises are
        ' ignored. Finally clears it even when a handler throws, and the empty Catch swallows that
        ' exception.
        _NoLoop = True

        Try

            RaiseEvent KeywordSelected(WindowInformation)

        Catch
        Finally
            _NoLoop = False
        End Try

    End Sub
    Private Sub ControlNotOfSameApplication()

    End Sub

    Public Sub SetTooltipBounds()

    End Sub

    ''' <summary>
    ''' The running content's Monitor is the one the player follows.
    ''' </summary>
    Private Sub ToolTipForm_AssessmentStarted(ByVal Manager As AssessmentManager)
        ' Unhooking the old Monitor first stops the previous content's events from reaching
        ' MonitorEvent.
        If _Monitor IsNot Nothing Then RemoveHandler _Monitor.Event, AddressOf MonitorEvent
        _Monitor = Manager.Monitor
        AddHandler _Monitor.Event, AddressOf MonitorEvent
    End Sub

    ''' <summary>
    ''' The authoring tool calls the tooltip form's own public methods by name (StopAssessment,
    ''' SetSize …), the message's Params being the arguments in order. Command is raised on the
    ''' preview manager's thread, so the call runs on the form's.
    ''' </summary>
    Private Sub PreviewManager_Command(ByVal sender As Object, ByVal e As PreviewManagerEventArgs)
        Try
            ' Only function messages are acted on. A message of any other Type is ignored.
            If e.Type <> PreviewManagerEventType.Function Then Exit Sub
            ' DeclaredOnly leaves out members inherited from Form. The first public method whose
            ' name and parameter count match is chosen, so among overloads with the same count,
            ' whichever reflection lists first wins.
            Dim m As MethodInfo = GetType(Forms.frmTooltip).GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).FirstOrDefault(Function(x) x.Name = e.Name AndAlso x.GetParameters.Length = e.Params.Count)
            If m Is Nothing Then Exit Sub
            ' Each string value is converted to its parameter's type in order. For example, a
            ' Param with the value "3" for an Integer parameter becomes 3. A value that cannot be
            ' converted throws, and the empty Catch drops the whole message.
            Dim args() As Object = m.GetParameters.Select(Function(p, n) Convert.ChangeType(e.Params(n).Value, p.ParameterType)).ToArray
            ' Invoke blocks the dispatch thread until the method has run on the form's thread.
            _ToolTipForm.Invoke(New dParameterless(Sub() m.Invoke(_ToolTipForm, args)))
        Catch
        End Try
    End Sub

    Private Function GetIcon() As System.Drawing.Bitmap
        ' Drawing on a copy leaves the shared resource bitmap untouched.
        Dim B As New System.Drawing.Bitmap(My.Resources.gh)
        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(B)

        G.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        G.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality

        ' A black ring at alpha 100 outlines the image. Width and height are reduced by 1 so the
        ' one-pixel stroke stays inside the bitmap.
        G.DrawEllipse(New System.Drawing.Pen(System.Drawing.Color.FromArgb(100, 0, 0, 0)), New System.Drawing.Rectangle(0, 0, My.Resources.gh.Width - 1, My.Resources.gh.Height - 1))

        G.Dispose()

        Return B
    End Function

    ''' <summary>
    ''' dParameterless carries Exit and the reflected calls onto the form's thread. dGetCMSNotify
    ''' lets GetCMSNotify call itself through Invoke.
    ''' </summary>
    Private Delegate Sub dParameterless()
    Private Delegate Sub dWindowInformation(ByVal WindowInformation As WindowInformation)
    Private Delegate Sub dDisplayForm(ByVal WI As WindowInformation, ByVal Key As String, ByVal Content As List(Of String()), ByVal from As Monitor.eFrom)
    Private Delegate Function dEnumThreadWindow(ByVal Handle As Integer, ByVal lparam As Integer) As Boolean
    Private Delegate Function dGetCMSNotify() As System.Windows.Forms.ContextMenuStrip


    Private Function GetWindowIcon(ByVal Handle As Integer) As System.Drawing.Bitmap

        Dim H As Integer = 0
        ' The first try asks the window for its small icon, waiting at most 1000 ms and giving up
        ' at once if the window is hung. H stays 0 if there is no answer.
        Monitor.SendMessageTimeout(Handle, Enums.WindowsMessages.WM_GETICON, Enums.WindowsMessages.ICON_SMALL, 0, Enums.WindowsMessages.SMTO_ABORTIFHUNG, 1000, H)

        If H = 0 Then
            ' If there is no answer, the small icon registered with the window's class is used.
            H = Monitor.GetClassLong(Handle, Enums.WindowsMessages.GCL_HICONSM)
        End If
        If H = 0 Then
            ' The last fallback is the drag icon. If every step gives 0, the result is Nothing.
            Monitor.SendMessageTimeout(Handle, Enums.WindowsMessages.WM_QUERYDRAGICON, 0, 0, Enums.WindowsMessages.SMTO_ABORTIFHUNG, 1000, H)
        End If

        If H <> 0 Then
            Try
                ' FromHicon failing on a bad handle also gives Nothing.
                Return System.Drawing.Bitmap.FromHicon(New System.IntPtr(H))
            Catch
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

    End Function

    Private Sub ResetCMS()
        ' Show History and Save Instruction Size are dropped, so the shared menu keeps only Exit.
        _cmsNotify.Items.Clear()
        _cmsNotify.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiExit})
    End Sub

    Public Sub [Exit]()
        Try
            ' A call from another thread re-runs Exit on the form's thread and returns. The
            ' Finally block still runs on every path out of the Try, including that Exit Sub.
            If _ToolTipForm IsNot Nothing AndAlso _ToolTipForm.InvokeRequired Then
                _ToolTipForm.Invoke(New dParameterless(AddressOf [Exit]))
                Exit Sub
            End If
            ' The tray icon is hidden before the process ends.
            NotifyIcon.Visible = False
            ' The form and Monitor are disposed before the preview manager is told. Errors in this
            ' cleanup are swallowed, so the Finally steps always run.
            If _ToolTipForm IsNot Nothing Then _ToolTipForm.Dispose()
            If _Monitor IsNot Nothing Then _Monitor.Dispose()
        Catch ex As Exception
        Finally
            Try
                If IsPreview Then
                    ' In preview, the manager's non-public AssessmentPreview_Exiting is invoked by
                    ' name through reflection, with no arguments. For a PreviewManager, that
                    ' writes a last message to the authoring tool.
                    _AssessmentPreviewManager.GetType.InvokeMember("AssessmentPreview_Exiting", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod, Nothing, _AssessmentPreviewManager, {})
                End If
            Catch
            End Try
            Try
                ' Every Monitor is disposed, then End stops the process at once. Nothing placed
                ' after Exit ever runs.
                Monitor.DisposeAll()
            Catch
            End Try
            End
        End Try
    End Sub
    ''' <summary>
    ''' Removes the click handler, so tray clicks do nothing until a constructor or Initialize adds it
    ''' again.
    ''' </summary>
    Public Sub AssessmentDisableIcon(ByVal Text As String)
        NotifyIcon.Text = Text
        RemoveHandler NotifyIcon.MouseClick, AddressOf NotifyIcon_MouseClick
    End Sub

    Public Sub Dispose()
        ' The Monitor handler is detached first, so no event arrives at this Client while the
        ' Monitor is being disposed.
        If _Monitor IsNot Nothing Then
            RemoveHandler _Monitor.Event, AddressOf MonitorEvent
            _Monitor.Dispose()
        End If
    End Sub

    Private Sub Toolbars_OnGetBounds(ByVal sender As Object, ByRef e As Forms.frmBase.ToolbarManager.GetBoundsEventArgs)
        ' Only the main toolbar is positioned: a 28x28 square 42 px left of the owner's right edge
        ' and 36 px below its top. For example, an owner with Right 500 and Top 100 gives 458,136,
        ' leaving a 14 px margin on the right.
        If e.Toolbar Is _ToolTipForm.MainToolbar Then
            e.ToolbarBounds = New System.Drawing.Rectangle(e.OwnerBounds.Right - 42, e.OwnerBounds.Top + 36, 28, 28)
        End If
    End Sub

    Private Sub AssessmentPreivew_AssessmentStopped()
        ' The previewed content has stopped, so the process ends through Exit.
        [Exit]()
    End Sub

    Private Sub NotifyIcon_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' A Client made by the configuration constructor has no form, so clicks do nothing.
            If _ToolTipForm Is Nothing Then Exit Sub

            ' A left click shows the form only while it is hidden, with StartPosition Manual so
            ' that it keeps its last bounds.
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso _ToolTipForm.Visible = False Then

                _ToolTipForm.StartPosition = Windows.Forms.FormStartPosition.Manual
                Dim InScreen As Boolean = False
                Dim S As System.Windows.Forms.Screen
                For Each S In System.Windows.Forms.Screen.AllScreens
                    If S.Bounds.Contains(_ToolTipForm.Bounds) = True Then
                        InScreen = True
                        Exit For
                    End If
                Next
                ' The form is shown wherever its bounds already are, whatever the screen loop
                ' found.
                _ToolTipForm.Show()

                Exit Sub
            End If

            If e.Button = Windows.Forms.MouseButtons.Right Then
                _ToolTipForm.Update()
                ' A right click shows the form's own menu, not the shared context menu, detached
                ' from the form and owned by it.
                _ToolTipForm.Menu.Owner = _ToolTipForm

                _ToolTipForm.Menu.BindToForm = False
                _ToolTipForm.Menu.Text = "RalsaVia Live Content"
                ' The width is set to 1 before UpdateMenu and SetItemBounds run, and Show reads
                ' the size that results.
                _ToolTipForm.Menu.Size = New System.Drawing.Size(1, _ToolTipForm.Menu.Size.Height)
                ' Removing the handler before adding it keeps one MenuClosed subscription across
                ' repeated right clicks.
                RemoveHandler _ToolTipForm.Menu.Closed, AddressOf MenuClosed
                AddHandler _ToolTipForm.Menu.Closed, AddressOf MenuClosed
                _ToolTipForm.UpdateMenu()
                _ToolTipForm.Menu.SetItemBounds()

                ' The menu is anchored at the bottom-right of the primary screen's working area
                ' and pushed 5 px past it. For example, working area Right 1920 and Bottom 1040
                ' with a 200x300 menu give 1725,745.
                _ToolTipForm.Menu.Show(New System.Drawing.Point(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Right - _ToolTipForm.Menu.Size.Width + 5, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Bottom - _ToolTipForm.Menu.Size.Height + 5))

                _ToolTipForm.Menu.Activate()
            End If
        Catch ex As Exception
            ' Exceptions break into an attached debugger. Otherwise they are swallowed.
            If Debugger.IsAttached = True Then Debugger.Break()
        End Try
    End Sub

    Private Sub MenuClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        ' After the detached menu closes because one of its buttons was clicked, a synthetic left
        ' click brings the form back. That click does nothing if the form is already visible.
        If _ToolTipForm.Menu.BindToForm = False AndAlso _ToolTipForm.Menu.Visible = False AndAlso _ToolTipForm.Menu.ButtonClicked = True Then
            NotifyIcon_MouseClick(Me, New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 0, 0, 0))
        End If
        RemoveHandler _ToolTipForm.VisibleChanged, AddressOf MenuClosed
    End Sub

    Private Sub tsmiAssessmentShowHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsmiShowHistory.Click
        ' Each click toggles the check mark, and the new state chooses whether history is shown or
        ' hidden.
        CType(sender, System.Windows.Forms.ToolStripMenuItem).Checked = Not CType(sender, System.Windows.Forms.ToolStripMenuItem).Checked

        If CType(sender, System.Windows.Forms.ToolStripMenuItem).Checked Then
            ' An empty argument shows history without naming a file, unlike the /h path passed in
            ' Initialize.
            _ToolTipForm.AssessmentDebugShowHistory("")
        Else
            _ToolTipForm.AssessmentDebugHideHistory()
        End If
    End Sub

    Private Sub tsmiSetInstructionSize_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsmiSetInstrucitonSize.Click
        ' This item is visible only when the command line contains /pf.
        _ToolTipForm.SetSize()
    End Sub

    Private Sub tsmiExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsmiExit.Click
        ' TopMost is dropped while the confirmation box is open, then set again whatever the
        ' answer.
        _ToolTipForm.TopMost = False
        If MessageBox.Show("Are you sure you want to end the content?", "RalsaVia Live Content", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' StopAssessment(True) ends the content. In preview, this raises AssessmentStopped,
            ' which leads to Exit.
            _ToolTipForm.StopAssessment(True)
        End If

        _ToolTipForm.TopMost = True
    End Sub

#End Region

#Region "Active Object"
    ''' <summary>
    ''' Looks up objects registered in the COM Running Object Table, either by ProgID or by a
    ''' substring of the moniker display name.
    ''' </summary>
    Public Class ROT
        <DllImport("ole32.dll")> _
        Private Shared Function GetRunningObjectTable(ByVal reserved As Int32, ByRef prot As IRunningObjectTable) As Int32
        End Function

        <DllImport("ole32.dll")> _
        Private Shared Function CreateBindCtx(ByVal reserved As Int32, ByRef ppbc As IBindCtx) As Int32
        End Function

        ''' <summary>
        ''' With PreserveSig False, a failing HRESULT is thrown as an exception, which
        ''' ConvertProgIdToClassId uses to fall back.
        ''' </summary>
        <DllImport("ole32.dll", PreserveSig:=False)> _
        Private Shared Sub CLSIDFromProgIDEx(<MarshalAs(UnmanagedType.LPWStr)> ByVal progId As String, ByRef clsid As Guid)
        End Sub

        <DllImport("ole32.dll", PreserveSig:=False)> _
        Private Shared Sub CLSIDFromProgID(<MarshalAs(UnmanagedType.LPWStr)> ByVal progId As String, ByRef clsid As Guid)
        End Sub

        ''' <summary>
        ''' PreserveSig is left at its default here, so a failure returns an HRESULT instead of
        ''' throwing, and the ProgID stays Nothing.
        ''' </summary>
        <DllImport("ole32.dll")> _
        Private Shared Function ProgIDFromCLSID(<[In]()> ByRef clsid As Guid, <MarshalAs(UnmanagedType.LPWStr)> ByRef lplpszProgID As String) As Integer
        End Function

        Public Shared Function ConvertProgIdToClassId(ByVal progID As String) As String
            Dim clsid As Guid
            Try
                ' The Ex variant is tried first, then the plain one. If both throw, the input
                ' string is returned unchanged.
                CLSIDFromProgIDEx(progID, clsid)
            Catch
                Try
                    CLSIDFromProgID(progID, clsid)
                Catch
                    Return progID
                End Try
            End Try
            ' Guid.ToString gives the 36-character hyphenated form without braces, which is then
            ' upper-cased.
            Return clsid.ToString.ToUpper
        End Function

        Public Shared Function ConvertClassIdToProgId(ByVal classID As String) As String
            Dim clsid As Guid
            ' Every "!" is removed before parsing. Text that is still not a GUID throws from the
            ' Guid constructor, before the Try.
            clsid = New Guid(classID.Replace("!", ""))
            Dim ProgId As String = Nothing
            Try
                ProgIDFromCLSID(clsid, ProgId)
            Catch ex As Exception
                Return Nothing
            End Try
            Return ProgId
        End Function

        Public Shared Function GetActiveObjectList(ByVal filter As String) As Hashtable
            Dim returnObjectList As New Hashtable
            Dim ptrNumberFetched As IntPtr = System.IntPtr.Zero
            Dim objTable As IRunningObjectTable = Nothing
            Dim monikerEnumerator As IEnumMoniker = Nothing
            ' A one-element array, because Next is asked for one moniker at a time.
            Dim monikers() As IMoniker = New IMoniker(0) {}

            GetRunningObjectTable(0, objTable)
            objTable.EnumRunning(monikerEnumerator)
            monikerEnumerator.Reset()
            Dim bindCtx As IBindCtx
            ' Next returns 0 while it still fetches a moniker. Any other value ends the walk.
            Do While monikerEnumerator.Next(1, monikers, ptrNumberFetched) = 0

                ' Every entry gets a new bind context, needed to read its display name.
                CreateBindCtx(0, bindCtx)
                Dim progID As String
                monikers(0).GetDisplayName(bindCtx, Nothing, progID)

                Dim objReference As Object
                objTable.GetObject(monikers(0), objReference)
                ' A Nothing or empty filter keeps every entry. Otherwise a display name must
                ' contain the filter, compared case-sensitively.
                If filter Is Nothing OrElse filter.Length = 0 OrElse progID.IndexOf(filter) <> -1 Then
                    ' The Hashtable is keyed by display name, so a later entry with the same name
                    ' replaces an earlier one.
                    returnObjectList.Item(progID) = objReference
                End If
            Loop
            Return returnObjectList
        End Function

        Public Shared Function GetActiveObject(ByVal progId As String) As Object
            Dim ptrNumberFetched As IntPtr
            Dim bindCtx As IBindCtx
            Dim Name As String
            Dim obj As Object
            Dim clss As String
            ' The ProgID is turned into an upper-case class ID string. If that fails, the ProgID
            ' itself is searched for.
            clss = ConvertProgIdToClassId(progId)

            Dim objTable As IRunningObjectTable = Nothing
            Dim monikerEnumerator As IEnumMoniker = Nothing
            Try
                ptrNumberFetched = System.IntPtr.Zero
                GetRunningObjectTable(0, objTable)
                objTable.EnumRunning(monikerEnumerator)
                monikerEnumerator.Reset()
                Dim monikers(0) As IMoniker
                ' The first running object whose display name contains that string is returned,
                ' and Nothing if none does.
                Do While monikerEnumerator.Next(1, monikers, ptrNumberFetched) = 0
                    CreateBindCtx(0, bindCtx)
                    monikers(0).GetDisplayName(bindCtx, Nothing, Name)
                    ' The bind context is released on every pass, while the table and enumerator
                    ' are released once in Finally, including on the early Return.
                    Marshal.ReleaseComObject(bindCtx)
                    If Name.IndexOf(clss) <> -1 Then
                        objTable.GetObject(monikers(0), obj)
                        Return obj
                    End If
                Loop
                Return Nothing
            Finally
                If Not objTable Is Nothing Then Marshal.ReleaseComObject(objTable)
                If Not monikerEnumerator Is Nothing Then Marshal.ReleaseComObject(monikerEnumerator)
            End Try
        End Function
    End Class
#End Region

#Region "Preview Manager"

    ''' <summary>
    ''' Function, value 1, matches the Type attribute that WriteFunction writes and that Dispatch
    ''' parses.
    ''' </summary>
    Public Enum PreviewManagerEventType
        None = 0
        [Function] = 1
    End Enum

    ''' <summary>
    ''' Exchanges XML messages with the authoring tool through a single file. Writes replace the
    ''' whole file. The shared watcher queues each change, and a dispatch thread parses the queued
    ''' text and raises Command.
    ''' </summary>
    Public Class PreviewManager

        Private _Client As Client = Nothing
        ''' <summary>
        ''' Shared, so every instance and the shared watcher use the same message file.
        ''' </summary>
        Private Shared _Filename As String = ""
        Public Shared Property Filename() As String
            Get
                If _Filename = "" Then
                    Try
                        ' By default, a file named by a new GUID, with no extension, is placed in
                        ' the parent folder of UserAppDataPath. It is made once and cached.
                        _Filename = IO.Path.Combine(IO.Path.GetDirectoryName(System.Windows.Forms.Application.UserAppDataPath), Guid.NewGuid.ToString)
                    Catch
                    End Try
                End If
                Return _Filename
            End Get
            Set(ByVal value As String)
                ' The setter disposes the shared watcher and clears it, so the next Register
                ' creates one for the new file's folder.
                _Filename = value
                Try
                    If FSW IsNot Nothing Then FSW.Dispose()
                Catch
                End Try
                FSW = Nothing
            End Set
        End Property
        Public Shared Property FSW() As IO.FileSystemWatcher = Nothing

        ''' <summary>
        ''' Synchronized, because FSW_Changed enqueues on the watcher's threads while Dispatch
        ''' dequeues on its own thread.
        ''' </summary>
        Private _Queue As System.Collections.Queue = System.Collections.Queue.Synchronized(New System.Collections.Queue)
        Private _Dispatch As Thread = Nothing

        ''' <summary>
        ''' Raised on the dispatch thread, never on the UI thread.
        ''' </summary>
        Public Event Command(ByVal sender As Object, ByVal e As PreviewManagerEventArgs)

        Public Sub New()

        End Sub

        Public Sub New(ByVal Client As Client)
            _Client = Client
        End Sub

        Private Sub AssessmentPreviewSizeClicked(ByVal i As Assessment.Instruction, ByVal s As System.Drawing.Size)
            ' An instruction is identified to the authoring tool by its index in Instructions.
            Dim InstructionIndex As Integer = _Client._AssessmentPreviewAssessment.Instructions.IndexOf(i)

            If InstructionIndex = -1 AndAlso _Client._AssessmentPreviewAssessment.ScoreSheets IsNot Nothing AndAlso _Client._AssessmentPreviewAssessment.ScoreSheets.Count > 0 Then
                Dim HashtableKeys(_Client._AssessmentPreviewAssessment.ScoreSheets.Count - 1) As Integer
                _Client._AssessmentPreviewAssessment.ScoreSheets.Keys.CopyTo(HashtableKeys, 0)
                For Index As Integer = 0 To HashtableKeys.Length - 1
                    If _Client._AssessmentPreviewAssessment.ScoreSheets(HashtableKeys(Index)) Is i Then
                        ' A score sheet instead is sent as -2 minus its integer key, so -1 still
                        ' means not found. For example, key 0 gives -2 and key 3 gives -5.
                        InstructionIndex = -2 - HashtableKeys(Index)
                        Exit For
                    End If
                Next
            End If


            ' The size is sent as width,height, for example "300,200", under the parameter names i
            ' and Size.
            WriteFunction("AssessmentPreviewSizeClicked", New System.Collections.Generic.KeyValuePair(Of String, String)() {New System.Collections.Generic.KeyValuePair(Of String, String)("i", InstructionIndex.ToString), New System.Collections.Generic.KeyValuePair(Of String, String)("Size", s.Width & "," & s.Height)})

        End Sub

        Private Sub AssessmentPreviewHighlightClicked(ByVal i As Assessment.Instruction, ByVal s As System.Drawing.Point)

            ' Only Instructions are searched here, so an instruction that is not in that list is
            ' sent with i as -1. The point is sent as x,y.
            WriteFunction("AssessmentPreviewHighlightClicked", New System.Collections.Generic.KeyValuePair(Of String, String)() {New System.Collections.Generic.KeyValuePair(Of String, String)("i", _Client._AssessmentPreviewAssessment.Instructions.IndexOf(i).ToString), New System.Collections.Generic.KeyValuePair(Of String, String)("Point", s.X & "," & s.Y)})

        End Sub

        Private Sub AssessmentPreviewInstructionChanged(ByVal i As Assessment.Instruction)

            ' The tool is told the index of the instruction that is now current.
            WriteFunction("AssessmentPreviewInstructionChanged", New System.Collections.Generic.KeyValuePair(Of String, String)() {New System.Collections.Generic.KeyValuePair(Of String, String)("i", _Client._AssessmentPreviewAssessment.Instructions.IndexOf(i).ToString)})

        End Sub

        ''' <summary>
        ''' Exit calls this by name as the player ends: the authoring tool is told.
        ''' </summary>
        Private Sub AssessmentPreview_Exiting()
            [Call]("AssessmentPreview_Exiting")
        End Sub

        Public Sub [Call](ByVal func As String)
            ' Uses an empty parameter array, so the message has an empty Params element.
            WriteFunction(func, New System.Collections.Generic.KeyValuePair(Of String, String)() {})
        End Sub

        Public Sub [Call](ByVal func As String, ByVal params() As System.Collections.Generic.KeyValuePair(Of String, String))
            WriteFunction(func, params)
        End Sub

        Private Sub WriteFunction(ByVal Func As String, ByVal parms() As System.Collections.Generic.KeyValuePair(Of String, String))

            ' The message is one root element with Type 1. It holds a Name child with the function
            ' name and a Params child with one Param per pair, each Param holding Name and Value
            ' elements. Keys and values are inserted as given.
            Dim Output As String = "<RalsaVia.Live.Content.PreviewManager Type=""1""><Name>" & Func & "</Name><Params>"

            For Each kvp As System.Collections.Generic.KeyValuePair(Of String, String) In parms
                Output &= "<Param><Name>" & kvp.Key & "</Name><Value>" & kvp.Value & "</Value></Param>"
            Next

            Output &= "</Params></RalsaVia.Live.Content.PreviewManager>"

            Write(Output)

        End Sub

        Public Sub Write(ByVal X As System.Xml.XmlDocument)
            Try
                ' The file is overwritten whole. The 250 ms sleep blocks the caller, so
                ' back-to-back writes are at least that far apart.
                IO.File.WriteAllText(Filename, X.OuterXml)
                System.Threading.Thread.Sleep(250)
            Catch
            End Try
        End Sub

        Public Sub Write(ByVal X As String)
            Try
                ' Errors are swallowed, so a failed write is lost without notice.
                IO.File.WriteAllText(Filename, X)
                System.Threading.Thread.Sleep(250)
            Catch
            End Try
        End Sub

        Private Sub FSW_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)

            ' Only Changed events for this exact file count, with the path compared
            ' case-insensitively. Other files in the watched folder are ignored.
            If e.ChangeType = IO.WatcherChangeTypes.Changed Then
                Try
                    If e.FullPath.ToLower = Filename.ToLower Then
                        ' The whole file text is queued. If the read throws, that change is
                        ' skipped.
                        _Queue.Enqueue(IO.File.ReadAllText(Filename))
                    End If
                Catch
                End Try
            End If

        End Sub

        Public Sub Create()

            ' Any old file is deleted, then an empty one is created and its handle closed at once.
            ' Each step's errors are ignored independently.
            Try
                If IO.File.Exists(PreviewManager.Filename) Then
                    IO.File.Delete(PreviewManager.Filename)
                End If
            Catch
            End Try
            Try
                IO.File.Create(PreviewManager.Filename).Close()
            Catch
            End Try

        End Sub

        Public Sub Register()

            ' The watcher covers the message file's whole folder, and FSW_Changed filters it down
            ' to the one file.
            If FSW Is Nothing Then
                FSW = New IO.FileSystemWatcher(IO.Path.GetDirectoryName(Filename))
            End If

            FSW.EnableRaisingEvents = True

            ' Removing the handler before adding it keeps one subscription on the shared watcher
            ' across repeated Register calls.
            RemoveHandler FSW.Changed, AddressOf FSW_Changed
            AddHandler FSW.Changed, AddressOf FSW_Changed

            Try
                ' Any earlier dispatch thread is aborted before a new one starts, so only one
                ' thread drains the queue.
                If _Dispatch IsNot Nothing Then
                    _Dispatch.Abort()
                End If
            Catch
            End Try

            ' The new Thread is a foreground thread, so it keeps the process alive until
            ' UnRegister clears _Dispatch or End ends the process.
            _Dispatch = New System.Threading.Thread(AddressOf Dispatch)
            _Dispatch.Start()

            ' The form's preview events are wired only when a Client with a tooltip form exists.
            ' That is why the preview constructor calls Register after Initialize.
            If _Client IsNot Nothing AndAlso _Client._ToolTipForm IsNot Nothing Then
                RemoveHandler _Client._ToolTipForm.AssessmentPreviewSizeClicked, AddressOf AssessmentPreviewSizeClicked
                AddHandler _Client._ToolTipForm.AssessmentPreviewSizeClicked, AddressOf AssessmentPreviewSizeClicked
                RemoveHandler _Client._ToolTipForm.AssessmentPreviewHighlightClicked, AddressOf AssessmentPreviewHighlightClicked
                AddHandler _Client._ToolTipForm.AssessmentPreviewHighlightClicked, AddressOf AssessmentPreviewHighlightClicked
                RemoveHandler _Client._ToolTipForm.AssessmentPreviewInstructionChanged, AddressOf AssessmentPreviewInstructionChanged
                AddHandler _Client._ToolTipForm.AssessmentPreviewInstructionChanged, AddressOf AssessmentPreviewInstructionChanged
                ' Commands go to the Client's handler, which marshals each call onto the form's
                ' thread.
                RemoveHandler Command, AddressOf _Client.PreviewManager_Command
                AddHandler Command, AddressOf _Client.PreviewManager_Command
            End If

        End Sub

        Private Sub Dispatch()

            Do While True
                ' Prevent error if Unregistered
                Try

                    ' Polls every 100 ms while the queue is empty. The wait also ends once
                    ' UnRegister sets _Dispatch to Nothing.
                    Do While _Queue.Count = 0 AndAlso Me._Dispatch IsNot Nothing
                        System.Threading.Thread.Sleep(100)
                    Loop

                    If _Queue.Count > 0 Then
                        Dim RawData As String = _Queue.Dequeue
                        Dim Xml As New Xml.XmlDocument
                        ' Text that is not well-formed XML throws here. The outer Catch drops that
                        ' message, and the loop goes on.
                        Xml.LoadXml(RawData)
                        Dim e As New Client.PreviewManagerEventArgs(RawData)
                        ' The root must have a Type attribute. Without it, the message is dropped.
                        e.Type = CInt(Xml.DocumentElement.Attributes("Type").Value)
                        If e.Type = PreviewManagerEventType.Function Then
                            Try
                                ' A missing Name element leaves Name as "", which matches no form
                                ' method.
                                e.Name = Xml.DocumentElement.SelectSingleNode("Name").InnerText
                            Catch
                            End Try

                            Try
                                ' For function messages, Params is always a list, possibly empty.
                                ' Params are parsed only for function messages.
                                e.Params = New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))

                                Try
                                    For Each PN As Xml.XmlNode In Xml.DocumentElement.SelectSingleNode("Params").ChildNodes
                                        Try
                                            ' A Param without both a Name and a Value element is
                                            ' skipped, and the rest are kept.
                                            e.Params.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(PN.SelectSingleNode("Name").InnerText, PN.SelectSingleNode("Value").InnerText))
                                        Catch
                                        End Try
                                    Next
                                Catch
                                End Try
                            Catch
                            End Try
                        End If


                        ' Command is raised even for messages whose Type is not Function. The
                        ' Client's handler ignores those.
                        RaiseEvent Command(Me, e)
                    End If
                Catch
                End Try

                ' This is checked after every message or wait, so the loop ends soon after
                ' UnRegister.
                If Me._Dispatch Is Nothing Then
                    Exit Do
                End If
            Loop

        End Sub

        Public Sub UnRegister()

            ' Only this instance's handler is removed. The shared watcher itself stays alive for
            ' other instances.
            If FSW IsNot Nothing Then
                RemoveHandler FSW.Changed, AddressOf FSW_Changed
            End If

            Try
                If _Dispatch IsNot Nothing Then
                    _Dispatch.Abort()
                End If
            Catch
            End Try

            ' Clearing the field also ends the Dispatch loop if Abort did not. Clearing the queue
            ' drops messages not yet handled.
            _Dispatch = Nothing
            _Queue.Clear()

        End Sub

    End Class

    ''' <summary>
    ''' One message, as Dispatch parses it or as a caller builds it. RawData keeps the original XML
    ''' text.
    ''' </summary>
    Public Class PreviewManagerEventArgs

        Public RawData As String = ""
        Public Name As String = ""
        Public Params As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)) = Nothing
        Public Type As PreviewManagerEventType = PreviewManagerEventType.None

        Public Sub New()
        End Sub

        Public Sub New(ByVal RawData As String)
            Me.RawData = RawData
        End Sub

        ''' <summary>
        ''' Builds a function message directly, without going through XML.
        ''' </summary>
        Public Sub New(ByVal Func As String, ByVal Params As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)))
            Type = PreviewManagerEventType.Function
            Name = Func
            Me.Params = Params
        End Sub

        Public Sub New(ByVal Type As PreviewManagerEventType)
            Me.Type = Type
        End Sub

    End Class
#End Region

End Class
End Namespace
