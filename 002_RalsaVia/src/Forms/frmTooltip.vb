Imports RalsaVia.Classes

Namespace Forms
    ''' <summary>
    ''' The player's overlay window. It is built hidden at start-up; its drop menu is the tray menu,
    ''' and stopping the content ends the player through Client.Exit. The running content's
    ''' call-out, toolbar and history belong to its child panel (frmAssessmentChild).
    ''' </summary>
    Public Class frmTooltip
        Inherits frmBase

        Public Event AssessmentStopped()
        Public Event SetTooltipBounds()
        ''' <summary>A run started: Manager's Monitor reports the learner's actions from now on.</summary>
        Public Event AssessmentStarted(ByVal Manager As AssessmentManager)
        Public Event AssessmentPreviewSizeClicked(ByVal i As Assessment.Instruction, ByVal s As Size)
        Public Event AssessmentPreviewHighlightClicked(ByVal i As Assessment.Instruction, ByVal p As Point)
        Public Event AssessmentPreviewInstructionChanged(ByVal i As Assessment.Instruction)

        Private _Client As Client
        Private _AssessmentChild As frmAssessmentChild

        Public Sub New(ByVal Client As Client)
            MyBase.New()
            _Client = Client
            AddHandler Menu.ItemClicked, AddressOf Menu_TrayItemClicked
        End Sub

        ''' <summary>
        ''' Runs inside frmBase's constructor, before this class's own constructor body.
        ''' </summary>
        Protected Overrides Sub CreateChildren()
            _AssessmentChild = New frmAssessmentChild(Me)
            Children.Add(_AssessmentChild)
        End Sub

        ''' <summary>
        ''' The window sits above the bottom right corner of the primary working area.
        ''' </summary>
        Protected Overrides Function GetBounds() As Rectangle
            RaiseEvent SetTooltipBounds()
            Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
            Return New Rectangle(wa.Right - 380, wa.Bottom - 320, 360, 300)
        End Function

        ''' <summary>
        ''' The drop menu shows the tray menu's items that are available; each carries its
        ''' ToolStripMenuItem, which is clicked when the entry is picked.
        ''' </summary>
        Public Overrides Sub UpdateMenu()
            Menu.Items.Clear()
            For Each tsi As ToolStripItem In Client.cmsNotify.Items
                If tsi.Available Then
                    Dim MMI As New DropMenu.DropMenuItem
                    MMI.Text = tsi.Text
                    MMI.Image = tsi.Image
                    MMI.Tag = tsi
                    Menu.Items.Add(MMI)
                End If
            Next
        End Sub

        Private Sub Menu_TrayItemClicked(ByVal sender As Object, ByVal item As DropMenu.DropMenuItem)
            If TypeOf item.Tag Is ToolStripItem Then CType(item.Tag, ToolStripItem).PerformClick()
        End Sub

        Public Sub StartAssessment(ByVal Path As String)
            StartAssessment(Assessment.Load(Path), 0)
        End Sub

        ''' <summary>
        ''' Runs a through an AssessmentManager from a.Instructions(InstructionIndex).
        ''' </summary>
        Public Sub StartAssessment(ByVal a As Assessment, ByVal InstructionIndex As Integer)
            If a Is Nothing Then Throw New ArgumentNullException("a", "The content could not be read.")
            _AssessmentChild.Start(a, InstructionIndex)
            If _AssessmentChild.Manager IsNot Nothing Then RaiseEvent AssessmentStarted(_AssessmentChild.Manager)
        End Sub

        ''' <summary>
        ''' Ends the running content, keeping its history (SaveBackup); Force ends the player even
        ''' when no content runs.
        ''' </summary>
        Public Sub StopAssessment(ByVal Force As Boolean)
            If _AssessmentChild.Manager Is Nothing AndAlso Not Force Then Exit Sub
            _AssessmentChild.Start(Nothing, -1)
            frmAssessmentChild.SaveBackup()
            RaiseEvent AssessmentStopped()
            _Client.Exit()
        End Sub

        ''' <summary>
        ''' Shows the history read from File, or the running content's when File is "".
        ''' </summary>
        Public Sub AssessmentDebugShowHistory(ByVal File As String)
            Dim h As Assessment.History = _AssessmentChild.History
            If File <> "" Then h = Assessment.History.FromXML(IO.File.ReadAllText(File))
            _AssessmentChild.ShowHistory(h)
            Show()
        End Sub

        Public Sub AssessmentDebugHideHistory()
            _AssessmentChild.ShowHistory(Nothing)
            Hide(eAnimation.None)
        End Sub

        ''' <summary>
        ''' Preview only: hands the current instruction and its call-out's size to the authoring tool.
        ''' </summary>
        Public Sub SetSize()
            Dim i As Assessment.Instruction = _AssessmentChild.CurrentInstruction
            If _Client.IsPreview AndAlso i IsNot Nothing Then RaiseEvent AssessmentPreviewSizeClicked(i, _AssessmentChild.InstructionSize)
        End Sub

        Private Sub OnInstructionChanged(ByVal i As Assessment.Instruction)
            RaiseEvent AssessmentPreviewInstructionChanged(i)
        End Sub

        Private Sub OnHighlightClicked(ByVal i As Assessment.Instruction, ByVal p As Point)
            If _Client.IsPreview Then RaiseEvent AssessmentPreviewHighlightClicked(i, p)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                DestroyChildren()
                Menu.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The text of an instruction. Where the platform reports no new size of the contents
        ''' (Mono's RichTextBox raises no ContentsResized), setting Rtf measures it from the last
        ''' character's position.
        ''' </summary>
        Public Class RTF
            Inherits RichTextBox

            Private _Resized As Boolean = False

            Public Sub New()
                BorderStyle = Windows.Forms.BorderStyle.None
                ScrollBars = RichTextBoxScrollBars.None
            End Sub

            Public Shadows Property Rtf() As String
                Get
                    Return MyBase.Rtf
                End Get
                Set(ByVal value As String)
                    ' The layout that GetPositionFromCharIndex reads exists once the handle does.
                    If Not IsHandleCreated Then CreateHandle()
                    _Resized = False
                    MyBase.Rtf = value
                    If _Resized OrElse TextLength = 0 Then Exit Property
                    ' The caret stays where it is: moving it would scroll the box.
                    OnContentsResized(New ContentsResizedEventArgs(New Rectangle(0, 0, Width, GetPositionFromCharIndex(TextLength - 1).Y + SelectionFont.Height)))
                End Set
            End Property

            Protected Overrides Sub OnContentsResized(ByVal e As ContentsResizedEventArgs)
                _Resized = True
                MyBase.OnContentsResized(e)
            End Sub
        End Class

        ''' <summary>
        ''' The panel of the running content. It runs the content through an AssessmentManager and
        ''' shows the current instruction as a call-out (frmHighlight), the toolbar of the
        ''' instruction's buttons (frmToolbar, with the auto-advance progress), the buttons' tooltip
        ''' and the gallery of the step's instructions; it lists a history when asked. Running is
        ''' the panel whose run SaveBackup keeps.
        ''' </summary>
        Public Class frmAssessmentChild
            Inherits frmChildBase

            Private Shared _Running As frmAssessmentChild = Nothing
            Private _Parent As frmTooltip
            Private _HistoryList As New ListBox
            Private _LastHistory As Assessment.History = Nothing
            Private WithEvents _Manager As AssessmentManager = Nothing
            Private _Highlight As frmHighlight = Nothing
            Private _Toolbar As frmToolbar = Nothing
            Private _ToolbarTooltip As frmToolbarTooltip = Nothing
            Private _Gallery As frmToolbarGallery = Nothing
            Private WithEvents _InstructionList As ListBox = Nothing
            Private _Buttons As New List(Of ClientButton)
            Private WithEvents _tmrProgress As New Timer With {.Interval = 250}

            Public Sub New(ByVal Parent As frmTooltip)
                _Parent = Parent
                _HistoryList.Dock = DockStyle.Fill
                _HistoryList.Visible = False
                Controls.Add(_HistoryList)
            End Sub

            Public ReadOnly Property Manager() As AssessmentManager
                Get
                    Return _Manager
                End Get
            End Property
            Public ReadOnly Property Assessment() As Assessment
                Get
                    If _Manager Is Nothing Then Return Nothing
                    Return _Manager.Assessment
                End Get
            End Property
            Public ReadOnly Property CurrentInstruction() As Assessment.Instruction
                Get
                    If _Manager Is Nothing Then Return Nothing
                    Return _Manager.Instruction
                End Get
            End Property
            ''' <summary>The running content's history, or the last run's once it has stopped.</summary>
            Public ReadOnly Property History() As Assessment.History
                Get
                    If _Manager IsNot Nothing Then Return _Manager.History
                    Return _LastHistory
                End Get
            End Property
            Public ReadOnly Property Toolbar() As frmToolbar
                Get
                    Return _Toolbar
                End Get
            End Property
            ''' <summary>The size of the call-out's content, as the learner may have left it.</summary>
            Public ReadOnly Property InstructionSize() As Size
                Get
                    If _Highlight Is Nothing OrElse Not _Highlight.Visible Then Return CurrentInstruction.InstructionOptions.Size
                    Return New Size(_Highlight.Width - _Highlight.Padding.Left - _Highlight.Padding.Right, _Highlight.Height - _Highlight.Padding.Top - _Highlight.Padding.Bottom)
                End Get
            End Property

            ''' <summary>
            ''' Stops the run there is, then runs a (when not Nothing) from its instruction
            ''' InstructionIndex.
            ''' </summary>
            Public Sub Start(ByVal a As Assessment, ByVal InstructionIndex As Integer)
                Dim m As AssessmentManager = _Manager
                _Manager = Nothing
                If m IsNot Nothing Then
                    m.Stop()
                    _LastHistory = m.History
                End If
                _tmrProgress.Enabled = False
                If _Highlight IsNot Nothing Then _Highlight.Close() : _Highlight = Nothing
                If _Toolbar IsNot Nothing Then _Toolbar.Hide() : _Gallery.Hide() : _ToolbarTooltip.Hide()
                If a Is Nothing Then Exit Sub
                If _Toolbar Is Nothing Then CreateToolbar()
                _Manager = New AssessmentManager(a) With {.LaunchURL = _Parent._Client.CommandLineAssessment}
                _Highlight = New frmHighlight(Me, _Manager)
                _Running = Me
                _Manager.Start(InstructionIndex)
            End Sub

            ''' <summary>
            ''' The toolbar holds Previous, Next, Pause, Close and the gallery's button, each with
            ''' its name in the tooltip; the gallery lists the step's instructions.
            ''' </summary>
            Private Sub CreateToolbar()
                _Toolbar = New frmToolbar With {.Border = New Padding(8, 8, 8, 8), .CornerSize = 10, .AutoNaivgateLabel = "%"}
                _ToolbarTooltip = New frmToolbarTooltip
                _Gallery = New frmToolbarGallery With {.Size = New Size(220, 160)}
                _InstructionList = New ListBox With {.Dock = DockStyle.Fill, .BorderStyle = Windows.Forms.BorderStyle.None, .BackColor = _Gallery.Child.BackColor, .ForeColor = Color.White, .Font = _Gallery.Font}
                _Gallery.Child.Controls.Add(_InstructionList)
                For Each Name As String In {"Previous", "Next", "Pause", "Close", "Instructions"}
                    Dim b As New ClientButton With {.Size = New Size(30, 30), .Tag = Name, .PaintHandler = AddressOf Button_Paint}
                    AddHandler b.Click, AddressOf Button_Click
                    AddHandler b.MouseEnter, AddressOf Button_MouseEnter
                    AddHandler b.MouseLeave, AddressOf Button_MouseLeave
                    _Buttons.Add(b)
                    _Toolbar.Child.Controls.Add(b)
                Next
            End Sub

            ''' <summary>
            ''' Shows the instruction's buttons on the toolbar, at the bottom right of the working
            ''' area, with the auto-advance strip when the instruction moves on by itself.
            ''' </summary>
            Private Sub UpdateToolbar(ByVal i As Assessment.Instruction)
                _Gallery.Hide()
                If i Is Nothing OrElse Not i.InstructionOptions.ToolbarShow Then _Toolbar.Hide() : _tmrProgress.Enabled = False : Exit Sub
                Dim Shown() As Boolean = {i.InstructionOptions.ShowPreviousButton, i.InstructionOptions.ShowNextButton, i.InstructionOptions.ShowPauseButton, i.InstructionOptions.ShowCloseButton, _Manager.CurrentInstructions.Count > 1}
                Dim x As Integer = 0
                For n As Integer = 0 To _Buttons.Count - 1
                    _Buttons(n).Visible = Shown(n)
                    If Shown(n) Then _Buttons(n).Location = New Point(x, 0) : x += 34
                Next
                _Toolbar.AutoNaivgateMax = Math.Max(0, i.SectionTimer)
                _Toolbar.AutoNaivgateIn = _Manager.AutoAdvanceIn
                _tmrProgress.Enabled = i.SectionTimer > 0
                Dim s As New Size(Math.Max(30, x - 4) + 16, 46 + If(i.SectionTimer > 0, 16, 0))
                Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
                _Toolbar.Bounds = New Rectangle(wa.Right - s.Width - 20, wa.Bottom - s.Height - 20, s.Width, s.Height)
                _Toolbar.Show()
            End Sub

            Private Sub Button_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
                Dim b As ClientButton = CType(sender, ClientButton)
                Dim c As New PointF(b.Width / 2.0F, b.Height / 2.0F)
                Dim p As New Pen(Color.White, 2)
                Select Case CStr(b.Tag)
                    Case "Previous", "Next" : e.Graphics.FillPath(Brushes.White, ClientButton.GetArrow(c, 10, CStr(b.Tag) = "Next"))
                    Case "Pause"
                        If b.Checked Then
                            e.Graphics.FillPath(Brushes.White, ClientButton.GetArrow(c, 10))
                        Else
                            e.Graphics.DrawLine(p, c.X - 3, c.Y - 5, c.X - 3, c.Y + 5) : e.Graphics.DrawLine(p, c.X + 3, c.Y - 5, c.X + 3, c.Y + 5)
                        End If
                    Case "Close" : e.Graphics.DrawLine(p, c.X - 5, c.Y - 5, c.X + 5, c.Y + 5) : e.Graphics.DrawLine(p, c.X - 5, c.Y + 5, c.X + 5, c.Y - 5)
                    Case Else
                        For y As Integer = -4 To 4 Step 4
                            e.Graphics.DrawLine(p, c.X - 6, c.Y + y, c.X + 6, c.Y + y)
                        Next
                End Select
                p.Dispose()
            End Sub

            ''' <summary>Close asks as the tray's Exit does; a preview started with quick exit ends at once.</summary>
            Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
                Dim m As AssessmentManager = _Manager
                If m Is Nothing Then Exit Sub
                Dim b As ClientButton = CType(sender, ClientButton)
                Select Case CStr(b.Tag)
                    Case "Previous" : m.PreviousInstruction()
                    Case "Next" : m.NextInstruction()
                    Case "Pause"
                        If m.Mode = AssessmentManager.eMode.Paused Then m.Resume() Else m.Pause()
                        b.Checked = (m.Mode = AssessmentManager.eMode.Paused)
                        _tmrProgress.Enabled = (m.AutoAdvanceIn > 0)
                        b.Refresh()
                    Case "Close"
                        If _Parent._Client._AssessmentPreviewQuickExit Then _Parent.StopAssessment(True) Else Client.cmsNotify.Items("tsmiExit").PerformClick()
                    Case Else
                        _InstructionList.Items.Clear()
                        For Each i As Assessment.Instruction In m.CurrentInstructions
                            _InstructionList.Items.Add(If(i.Name <> "", i.Name, "Instruction " & (_InstructionList.Items.Count + 1)))
                        Next
                        _InstructionList.SelectedIndex = m.CurrentInstruction
                        _Gallery.Text = "Step " & (m.CurrentStep + 1)
                        _Gallery.Bounds = New Rectangle(_Toolbar.Right - _Gallery.Width, _Toolbar.Top - _Gallery.Height, _Gallery.Width, _Gallery.Height)
                        _Gallery.Show()
                End Select
            End Sub

            ''' <summary>An instruction picked in the gallery is reached with Next and Previous.</summary>
            Private Sub InstructionList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _InstructionList.Click
                Dim m As AssessmentManager = _Manager
                Dim n As Integer = _InstructionList.SelectedIndex
                _Gallery.Hide()
                Do While m IsNot Nothing AndAlso m.Mode = AssessmentManager.eMode.Running AndAlso n >= 0 AndAlso m.CurrentInstruction <> n
                    If m.CurrentInstruction < n Then m.NextInstruction() Else m.PreviousInstruction()
                Loop
            End Sub

            Private Sub Button_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
                Dim b As ClientButton = CType(sender, ClientButton)
                _ToolbarTooltip.Text = CStr(b.Tag)
                Dim p As Point = b.PointToScreen(Point.Empty)
                _ToolbarTooltip.Location = New Point(p.X + b.Width \ 2 - _ToolbarTooltip.Width \ 2, _Toolbar.Top - _ToolbarTooltip.Height)
                _ToolbarTooltip.Show()
            End Sub

            Private Sub Button_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
                _ToolbarTooltip.Hide()
            End Sub

            Private Sub tmrProgress_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _tmrProgress.Tick
                If _Manager Is Nothing OrElse Not _Toolbar.Visible Then Exit Sub
                _Toolbar.AutoNaivgateIn = _Manager.AutoAdvanceIn
                _Toolbar.Refresh()
            End Sub

            Private Sub Manager_InstructionChanged(ByVal i As Assessment.Instruction) Handles _Manager.InstructionChanged
                If i Is Nothing Then _Highlight.Hide() Else _Highlight.Child.ShowInstruction(i)
                UpdateToolbar(i)
                _Parent.OnInstructionChanged(i)
            End Sub

            ''' <summary>The run reached its end (or was stopped): the player stops with it.</summary>
            Private Sub Manager_Stopped(ByVal Completed As Boolean) Handles _Manager.Stopped
                _Parent.StopAssessment(False)
            End Sub

            ''' <summary>The learner dragged the call-out to p; the authoring tool keeps it in preview.</summary>
            Public Sub HighlightManuallyPositioned(ByVal p As Point)
                _Parent.OnHighlightClicked(CurrentInstruction, p)
            End Sub

            Public Sub ShowHistory(ByVal h As Assessment.History)
                _HistoryList.Items.Clear()
                _HistoryList.Visible = h IsNot Nothing
                If h Is Nothing Then Exit Sub
                For Each hi As Assessment.History.HistoryItem In h
                    _HistoryList.Items.Add(hi.Time.ToString("HH:mm:ss") & "  " & hi.Type.ToString & "  " & hi.CurrentStep)
                Next
            End Sub

            ''' <summary>
            ''' Writes the running (or last) content's history to Backup.xml in the per-user data
            ''' folder's parent (beside Launch.log); it reads back with /h.
            ''' </summary>
            Public Shared Sub SaveBackup()
                Dim r As frmAssessmentChild = _Running
                If r Is Nothing OrElse r.History Is Nothing Then Exit Sub
                IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(Application.UserAppDataPath), "Backup.xml"), r.History.ToXML)
            End Sub

            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                If disposing Then
                    _tmrProgress.Dispose()
                    If _Highlight IsNot Nothing Then _Highlight.Close()
                    For Each f As Form In {_Toolbar, _ToolbarTooltip, _Gallery}
                        If f IsNot Nothing Then f.Close()
                    Next
                End If
                MyBase.Dispose(disposing)
            End Sub

            Public Overrides ReadOnly Property Icon() As Image
                Get
                    Return Nothing
                End Get
            End Property
            Public Overrides ReadOnly Property IconMO() As Image
                Get
                    Return Nothing
                End Get
            End Property
            Public Overrides ReadOnly Property IconCHK() As Image
                Get
                    Return Nothing
                End Get
            End Property
            Public Overrides ReadOnly Property IconCHKMO() As Image
                Get
                    Return Nothing
                End Get
            End Property
        End Class

    End Class
End Namespace
