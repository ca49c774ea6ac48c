Namespace Classes
    ''' <summary>
    ''' Runs one piece of content: the instructions shown step by step, the learner's actions as the
    ''' Monitor reports them, the toolbar's Next and Previous, auto-advance, and the History of the
    ''' run. A step is done when the last action of its preferred path or of one of its alternatives
    ''' is performed; the instructions at the next position (Instruction.Position) are shown then.
    ''' </summary>
    Public Class AssessmentManager

        Public Enum eMode
            Stopped
            Running
            Paused
        End Enum

        ''' <summary>The instruction now shown, or Nothing when the step holds none.</summary>
        Public Event InstructionChanged(ByVal i As Assessment.Instruction)
        ''' <summary>The run ended: Completed is True when it reached its end, False when stopped.</summary>
        Public Event Stopped(ByVal Completed As Boolean)

        Private _Assessment As Assessment = Nothing
        Private _History As Assessment.History = Nothing
        Private _Mode As eMode = eMode.Stopped
        Private _CurrentStep As Integer = 0
        Private _CurrentInstructions As New List(Of Assessment.Instruction)
        Private _CurrentInstruction As Integer = 0
        Private _Path As Assessment.Step = Nothing
        Private _ActionIndex As Integer = 0
        Private WithEvents _Monitor As Monitor = Nothing
        Private WithEvents _tmrAutoAdvance As New Timer
        Private _AutoAdvanceAt As Date = Nothing
        Private _Context As Threading.SynchronizationContext = Nothing
        Private _Tracking As AssessmentTrackingManager = Nothing

        ''' <summary>The URL the content was launched from, if any: Start picks the LMS tracking for it.</summary>
        Public Property LaunchURL As String = ""
        ''' <summary>The run's LMS tracking (AICC, SCORM or none), told the result when the run ends.</summary>
        Public ReadOnly Property Tracking() As AssessmentTrackingManager
            Get
                Return _Tracking
            End Get
        End Property

        Public Sub New(ByVal a As Assessment)
            _Assessment = a
        End Sub

        Public ReadOnly Property Assessment() As Assessment
            Get
                Return _Assessment
            End Get
        End Property
        Public ReadOnly Property History() As Assessment.History
            Get
                Return _History
            End Get
        End Property
        Public ReadOnly Property Mode() As eMode
            Get
                Return _Mode
            End Get
        End Property
        ''' <summary>The index of the step the learner is to perform next.</summary>
        Public ReadOnly Property CurrentStep() As Integer
            Get
                Return _CurrentStep
            End Get
        End Property
        ''' <summary>The instructions of the current step (FromPositionExact).</summary>
        Public ReadOnly Property CurrentInstructions() As List(Of Assessment.Instruction)
            Get
                Return _CurrentInstructions
            End Get
        End Property
        ''' <summary>The index in CurrentInstructions of the instruction shown.</summary>
        Public ReadOnly Property CurrentInstruction() As Integer
            Get
                Return _CurrentInstruction
            End Get
        End Property
        Public ReadOnly Property Instruction() As Assessment.Instruction
            Get
                If _CurrentInstruction < _CurrentInstructions.Count Then Return _CurrentInstructions(_CurrentInstruction)
                Return Nothing
            End Get
        End Property
        ''' <summary>The Monitor the player follows: its Event is the learner's click on a control.</summary>
        Public ReadOnly Property Monitor() As Monitor
            Get
                Return _Monitor
            End Get
        End Property
        ''' <summary>Seconds left before the shown instruction advances by itself (0: it does not).</summary>
        Public ReadOnly Property AutoAdvanceIn() As Double
            Get
                If Not _tmrAutoAdvance.Enabled Then Return 0
                Return Math.Max(0, _AutoAdvanceAt.Subtract(Now).TotalSeconds)
            End Get
        End Property

#Region " Running "

        ''' <summary>
        ''' Starts the run at Assessment.Instructions(InstructionIndex) (0 when out of range), with a
        ''' new History and the Monitor that reports the learner's actions.
        ''' </summary>
        Public Sub Start(ByVal InstructionIndex As Integer)
            _Context = Threading.SynchronizationContext.Current
            _History = New Assessment.History(_Assessment.ID)
            _Mode = eMode.Running
            If LaunchURL <> "" Then _Tracking = AssessmentTrackingManager.GetCompatibleType(LaunchURL)
            _Path = Nothing
            _ActionIndex = 0
            _Monitor = New Monitor
            If InstructionIndex < 0 OrElse InstructionIndex >= _Assessment.Instructions.Count Then InstructionIndex = 0
            If _Assessment.Instructions.Count = 0 Then
                _CurrentStep = 0
                _CurrentInstructions = New List(Of Assessment.Instruction)
                _CurrentInstruction = 0
                ShowInstruction()
            Else
                Dim i As Assessment.Instruction = _Assessment.Instructions(InstructionIndex)
                _CurrentStep = i.Position
                _CurrentInstructions = _Assessment.Instructions.FromPositionExact(_CurrentStep)
                _CurrentInstruction = Math.Max(0, _CurrentInstructions.IndexOf(i))
                ShowInstruction()
            End If
        End Sub

        ''' <summary>The toolbar's Next: the next instruction, past the current step when it has no more.</summary>
        Public Sub NextInstruction()
            If _Mode = eMode.Running Then MoveNext(Assessment.History.HistoryItem.eHistoryType.NextButtonClicked)
        End Sub

        ''' <summary>The toolbar's Previous: the instruction before the shown one in the same step.</summary>
        Public Sub PreviousInstruction()
            If _Mode <> eMode.Running OrElse _CurrentInstruction = 0 Then Exit Sub
            _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.PreviousButtonClicked))
            _CurrentInstruction -= 1
            ShowInstruction()
        End Sub

        Public Sub Pause()
            If _Mode <> eMode.Running Then Exit Sub
            _Mode = eMode.Paused
            _tmrAutoAdvance.Enabled = False
            _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.Paused))
        End Sub

        Public Sub [Resume]()
            If _Mode <> eMode.Paused Then Exit Sub
            _Mode = eMode.Running
            _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.Resumed))
            StartAutoAdvance()
        End Sub

        ''' <summary>Ends the run before its end.</summary>
        Public Sub [Stop]()
            If _Mode = eMode.Stopped Then Exit Sub
            _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.Stopped))
            Finish(False)
        End Sub

        ''' <summary>
        ''' The learner performed a: when it is the next action of the current step's preferred path
        ''' or of one of its alternatives, it is recorded, and the step is done with its path's last
        ''' action. Returns whether it was one of them.
        ''' </summary>
        Public Function Perform(ByVal a As Assessment.Action) As Boolean
            If _Mode <> eMode.Running OrElse _CurrentStep >= _Assessment.Steps.Count Then Return False
            Dim s As Assessment.Step = _Assessment.Steps(_CurrentStep)
            Dim Paths As New List(Of Assessment.Step)(s.Alternatives)
            Paths.Insert(0, s)
            For Each p As Assessment.Step In Paths
                If p.Actions.Count > _ActionIndex AndAlso (_ActionIndex = 0 OrElse p Is _Path) AndAlso p.Actions(_ActionIndex) = a Then
                    _History.Add(New Assessment.History.HistoryItem(p.Actions(_ActionIndex), _CurrentStep) With {.CurrentInstruction = GlobalIndex()})
                    _Path = p
                    _ActionIndex += 1
                    If _ActionIndex = p.Actions.Count Then StepDone()
                    Return True
                End If
            Next
            Return False
        End Function

        Private Sub StepDone()
            _Path = Nothing
            _ActionIndex = 0
            _CurrentStep += 1
            Dim l As List(Of Assessment.Instruction) = _Assessment.Instructions.FromPositionExact(_CurrentStep, True)
            If l.Count > 0 Then
                _CurrentInstructions = l
                _CurrentInstruction = 0
                ShowInstruction()
            ElseIf _CurrentStep >= _Assessment.Steps.Count AndAlso Not InstructionsAfter(_CurrentStep) Then
                Complete()
            End If
        End Sub

        Private Sub MoveNext(ByVal t As Assessment.History.HistoryItem.eHistoryType)
            _History.Add(NewItem(t))
            If _CurrentInstruction + 1 < _CurrentInstructions.Count Then
                _CurrentInstruction += 1
                ShowInstruction()
                Exit Sub
            End If
            Dim st As Integer = _CurrentStep
            Do While InstructionsAfter(st) OrElse st < _Assessment.Steps.Count
                st += 1
                Dim l As List(Of Assessment.Instruction) = _Assessment.Instructions.FromPositionExact(st)
                If l.Count > 0 Then
                    _CurrentStep = st
                    _Path = Nothing
                    _ActionIndex = 0
                    _CurrentInstructions = l
                    _CurrentInstruction = 0
                    ShowInstruction()
                    Exit Sub
                End If
            Loop
            _CurrentStep = st
            Complete()
        End Sub

        Private Function InstructionsAfter(ByVal p As Integer) As Boolean
            For Each i As Assessment.Instruction In _Assessment.Instructions
                If i.Position > p Then Return True
            Next
            Return False
        End Function

        Private Sub ShowInstruction()
            _tmrAutoAdvance.Enabled = False
            Dim i As Assessment.Instruction = Instruction
            If i IsNot Nothing Then
                _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.Instruction))
                StartAutoAdvance()
            End If
            RaiseEvent InstructionChanged(i)
            If i Is Nothing AndAlso _Assessment.Steps.Count = 0 Then Complete()
        End Sub

        Private Sub Complete()
            _History.Add(NewItem(Assessment.History.HistoryItem.eHistoryType.Completed))
            AutoScore(_History, _Assessment, Nothing)
            Finish(True)
        End Sub

        Private Sub Finish(ByVal Completed As Boolean)
            _Mode = eMode.Stopped
            _tmrAutoAdvance.Enabled = False
            If _Monitor IsNot Nothing Then _Monitor.Dispose()
            If _Tracking IsNot Nothing Then _Tracking.Finish(Me)
            RaiseEvent Stopped(Completed)
        End Sub

        Private Function NewItem(ByVal t As Assessment.History.HistoryItem.eHistoryType) As Assessment.History.HistoryItem
            Return New Assessment.History.HistoryItem(t, _CurrentStep) With {.CurrentInstruction = GlobalIndex()}
        End Function

        Private Function GlobalIndex() As Integer
            Return _Assessment.Instructions.IndexOf(Instruction)
        End Function

        ''' <summary>An instruction with a SectionTimer moves on by itself after that many seconds.</summary>
        Private Sub StartAutoAdvance()
            Dim i As Assessment.Instruction = Instruction
            If i Is Nothing OrElse i.SectionTimer <= 0 Then Exit Sub
            _AutoAdvanceAt = Now.AddSeconds(i.SectionTimer)
            _tmrAutoAdvance.Interval = i.SectionTimer * 1000
            _tmrAutoAdvance.Enabled = True
        End Sub

        Private Sub tmrAutoAdvance_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _tmrAutoAdvance.Tick
            _tmrAutoAdvance.Enabled = False
            If _Mode <> eMode.Running Then Exit Sub
            If Instruction IsNot Nothing AndAlso Instruction.IsSection Then
                MoveNext(Assessment.History.HistoryItem.eHistoryType.AutoAdvancedSection)
            Else
                MoveNext(Assessment.History.HistoryItem.eHistoryType.AutoAdvanced)
            End If
        End Sub

        ''' <summary>
        ''' A click the Monitor reports is the learner's action; it is handled on the thread that
        ''' started the run, and the Monitor reports again once it is handled.
        ''' </summary>
        Private Sub Monitor_Event(ByVal o As Object, ByVal From As Monitor.eFrom) Handles _Monitor.Event
            Try
                Dim wi As WindowInformation = TryCast(o, WindowInformation)
                If TypeOf o Is WindowInformation() Then wi = CType(o, WindowInformation())(0)
                If wi Is Nothing Then Exit Sub
                Dim a As New Assessment.Action(Assessment.Action.eType.Click) With {.Data = wi}
                If _Context IsNot Nothing Then
                    _Context.Send(Sub(x) Perform(a), Nothing)
                Else
                    Perform(a)
                End If
            Catch
            Finally
                If _Monitor IsNot Nothing Then _Monitor.NoUpdate = False
            End Try
        End Sub

#End Region

#Region " Scoring "

        ''' <summary>
        ''' Scores a run: each step gets the AutoScoring value of the best path (the preferred one
        ''' or an alternative, by Step.Type) whose last action the History holds for it, or the
        ''' action's own Score when it has one; a step not done gets 0. The maximum is the
        ''' assessment's MaximumScore when set, else the high score for every step. An alternative
        ''' taken sets ReviewRequired.
        ''' </summary>
        Public Shared Sub AutoScore(ByVal h As Assessment.History, ByVal a As Assessment, ByVal Log As Log)
            Dim Scores As List(Of Double) = StepScores(h, a)
            Dim Score As Double = 0
            For n As Integer = 0 To Scores.Count - 1
                Score += Scores(n)
                If Log IsNot Nothing Then Log.Add("Step " & (n + 1).ToString & ": " & Scores(n).ToString & "/" & a.HighScore.ToString)
            Next
            h.Score = Score
            h.MaximumScore = If(a.MaximumScore > 0, a.MaximumScore, a.HighScore * a.Steps.Count)
            h.ScoreState = Assessment.History.eScoreState.AutoScored
        End Sub

        Private Shared Function StepScores(ByVal h As Assessment.History, ByVal a As Assessment) As List(Of Double)
            Dim RVal As New List(Of Double)
            h.ReviewRequired = False
            For n As Integer = 0 To a.Steps.Count - 1
                Dim Done As List(Of Assessment.History.HistoryItem) = h.ForStep(n)
                Dim Paths As New List(Of Assessment.Step)(a.Steps(n).Alternatives)
                Paths.Insert(0, a.Steps(n))
                Dim Best As Double = 0
                For Each p As Assessment.Step In Paths
                    If p.Actions.Count = 0 Then Continue For
                    Dim Last As Assessment.Action = p.Actions(p.Actions.Count - 1)
                    If Not Done.Exists(Function(hi) hi.Action = Last) Then Continue For
                    Dim v As Double = 0
                    If Last.Score >= 0 Then
                        v = Last.Score
                    ElseIf Not a.AutoScoring.TryGetValue(p.Type, v) Then
                        v = 0
                    End If
                    If p IsNot a.Steps(n) Then h.ReviewRequired = True
                    Best = Math.Max(Best, v)
                Next
                RVal.Add(Best)
            Next
            Return RVal
        End Function

#End Region

        ''' <summary>
        ''' The learner's data as an LMS keeps it (AICC getparam/putparam names). The four fields an
        ''' LMS gives are Protected, so a subclass reading the LMS's reply finds them by reflection.
        ''' </summary>
        Public Class Data
            Protected _student_id As String = ""
            Protected _student_name As String = ""
            Protected _lesson_mode As String = ""
            Protected _credit As String = ""

            Public Sub New()
            End Sub

            Public ReadOnly Property student_id() As String
                Get
                    Return _student_id
                End Get
            End Property
            Public ReadOnly Property student_name() As String
                Get
                    Return _student_name
                End Get
            End Property
            Public ReadOnly Property lesson_mode() As String
                Get
                    Return _lesson_mode
                End Get
            End Property
            Public ReadOnly Property credit() As String
                Get
                    Return _credit
                End Get
            End Property
            Public Property time As String = ""
            Public Property max_time_allowed As String = ""
            Public Property time_limit_action As String = ""
            Public Property lesson_location As String = ""
            ''' <summary>The mastery score when read from the LMS, the score when sent; "0" when none.</summary>
            Public Property score As String = "0"
            Public Property lesson_status As String = ""
            Public Property scoreinfo As String = ""

            ''' <summary>Sets time as HH:MM:SS (AICC time, SCORM 1.2 CMITimespan): 1 h 2 min 5 s gives "01:02:05".</summary>
            Public Overridable Sub SetTime(ByVal t As TimeSpan)
                time = Math.Min(9999, Math.Floor(t.TotalHours)).ToString("00") & ":" & t.Minutes.ToString("00") & ":" & t.Seconds.ToString("00")
            End Sub

            ''' <summary>Sets scoreinfo to the run's score per step, as "10,8,0".</summary>
            Public Sub SetScoringInfo(ByVal Manager As AssessmentManager)
                scoreinfo = String.Join(",", StepScores(Manager.History, Manager.Assessment).ConvertAll(Function(d) d.ToString).ToArray)
            End Sub
        End Class

    End Class
End Namespace
