Imports RalsaVia.Classes

Namespace Forms
    ''' <summary>
    ''' The player's overlay window. It is built hidden at start-up; its drop menu is the tray menu,
    ''' and stopping the content ends the player through Client.Exit.
    ''' </summary>
    Public Class frmTooltip
        Inherits frmBase

        Public Event AssessmentStopped()
        Public Event SetTooltipBounds()
        Public Event AssessmentPreviewSizeClicked(ByVal i As Assessment.Instruction, ByVal s As Size)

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
            _AssessmentChild = New frmAssessmentChild
            Children.Add(_AssessmentChild)
        End Sub

        ''' <summary>
        ''' The window sits above the bottom right corner of the primary working area.
        ''' </summary>
        Protected Overrides Function GetBounds() As Rectangle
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

        Public Sub StartAssessment(ByVal a As Assessment, ByVal InstructionIndex As Integer)
            If a Is Nothing Then Throw New ArgumentNullException("a", "The content could not be read.")
            _AssessmentChild.Start(a, InstructionIndex)
        End Sub

        ''' <summary>
        ''' Ends the running content; Force ends the player even when no content runs.
        ''' </summary>
        Public Sub StopAssessment(ByVal Force As Boolean)
            If _AssessmentChild.Assessment Is Nothing AndAlso Not Force Then Exit Sub
            _AssessmentChild.Start(Nothing, -1)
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
            If _AssessmentChild.Assessment Is Nothing Then Hide(eAnimation.None)
        End Sub

        ''' <summary>
        ''' Preview only: hands the current instruction and its size to the authoring tool.
        ''' </summary>
        Public Sub SetSize()
            Dim i As Assessment.Instruction = _AssessmentChild.CurrentInstruction
            If _Client.IsPreview AndAlso i IsNot Nothing Then RaiseEvent AssessmentPreviewSizeClicked(i, i.InstructionOptions.Size)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                DestroyChildren()
                Menu.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The panel of the running content: the content, its current instruction and the history
        ''' of the run. Running is the panel whose run SaveBackup keeps.
        ''' </summary>
        Public Class frmAssessmentChild
            Inherits frmChildBase

            Private Shared _Running As frmAssessmentChild = Nothing
            Private _HistoryList As New ListBox

            Public Property Assessment As Assessment = Nothing
            Public Property CurrentInstruction As Assessment.Instruction = Nothing
            Public Property History As Assessment.History = Nothing

            Public Sub New()
                _HistoryList.Dock = DockStyle.Fill
                _HistoryList.Visible = False
                Controls.Add(_HistoryList)
            End Sub

            Public Sub Start(ByVal a As Assessment, ByVal InstructionIndex As Integer)
                Assessment = a
                CurrentInstruction = Nothing
                History = Nothing
                If a Is Nothing Then
                    If _Running Is Me Then _Running = Nothing
                    Exit Sub
                End If
                If InstructionIndex >= 0 AndAlso InstructionIndex < a.Instructions.Count Then CurrentInstruction = a.Instructions(InstructionIndex)
                History = New Assessment.History(a.ID)
                _Running = Me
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
            ''' Writes the running content's history to Backup.xml in the per-user data folder's
            ''' parent (beside Launch.log); it reads back with /h.
            ''' </summary>
            Public Shared Sub SaveBackup()
                Dim r As frmAssessmentChild = _Running
                If r Is Nothing OrElse r.History Is Nothing Then Exit Sub
                IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(Application.UserAppDataPath), "Backup.xml"), r.History.ToXML)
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
