' Stand-in for the TutorAuthor NG web player control (Player.TP_WebPlayer, with TP_NavFrameInfo and
' PlayerErrorMsg), which 002 hosts for "TutorAuthor NG Content" instructions. A plain control: it
' shows a lesson from the XML the host downloaded one frame at a time, with Back and Next:
'   <lesson id="L1" name="Lesson" width="400" height="300">
'     <frame id="F1" url="optional link">text</frame> ...
'   </lesson>
' Each move raises NavigateClicked; Next on the last frame moves to the "{ASSESSMENT}" frame. A
' frame's url shows as a link that raises DoHyperlink. The preview controls (the preview delay)
' read and write the delay through the host.

''' <summary>The frame the learner moved to.</summary>
Public Class TP_NavFrameInfo
    Public Property CurrentFrame As String = ""
    Public Property FrameIndex As Integer = -1
End Class

''' <summary>An error of the player, such as a lesson it cannot read.</summary>
Public Class PlayerErrorMsg
    Public Property Message As String = ""
End Class

Public Class TP_WebPlayer
    Inherits UserControl

    Public Event NavigateClicked(ByVal f As TP_NavFrameInfo)
    Public Event [Error](ByVal e As PlayerErrorMsg)
    Public Event DoHyperlink(ByVal Type As Integer, ByVal URL As String)
    Public Event ReadPreviewDelay(ByRef DelayVal As String)
    Public Event WritePreviewDelay(ByVal DelayVal As Integer)

    Private _Frames As New List(Of Xml.XmlElement)
    Private _FrameIndex As Integer = -1
    Private _Visited As New List(Of Integer)
    Private _Text As New Label With {.Dock = DockStyle.Fill}
    Private _Link As New LinkLabel With {.Dock = DockStyle.Bottom, .Visible = False}
    Private _Nav As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 30, .FlowDirection = FlowDirection.RightToLeft}
    Private _Preview As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30, .Visible = False}
    Private _Delay As New NumericUpDown With {.Maximum = 600}
    Private _ReadingDelay As Boolean = False
    Private _PreviewShown As Boolean = False

    Public Sub New()
        ' A font of its own: the host's call-out window has a 1 px one.
        Font = New Font("Segoe UI", 8.25!)
        Dim bNext As New Button With {.Text = "Next"}
        Dim bBack As New Button With {.Text = "Back"}
        AddHandler bNext.Click, Sub() Navigate(_FrameIndex + 1)
        AddHandler bBack.Click, Sub() If _FrameIndex > 0 Then Navigate(_FrameIndex - 1)
        _Nav.Controls.AddRange(New Control() {bNext, bBack})
        _Preview.Controls.AddRange(New Control() {New Label With {.Text = "Preview delay (s)", .AutoSize = True}, _Delay})
        AddHandler _Delay.ValueChanged, Sub() If Not _ReadingDelay Then RaiseEvent WritePreviewDelay(CInt(_Delay.Value))
        AddHandler _Link.LinkClicked, Sub() RaiseEvent DoHyperlink(0, _Link.Text)
        Controls.AddRange(New Control() {_Text, _Link, _Nav, _Preview})
    End Sub

    Public Property LessonID As String = ""
    Public Property LessonName As String = ""
    ''' <summary>The size the lesson asks for (its width and height), 400x300 when it gives none.</summary>
    Public Property PlayerSize As New Size(400, 300)

    Public ReadOnly Property FrameCount As Integer
        Get
            Return _Frames.Count
        End Get
    End Property
    Public ReadOnly Property FrameIndex As Integer
        Get
            Return _FrameIndex
        End Get
    End Property
    Public ReadOnly Property CurrentFrame As String
        Get
            If _FrameIndex < 0 OrElse _FrameIndex >= _Frames.Count Then Return "{ASSESSMENT}"
            Return _Frames(_FrameIndex).GetAttribute("id")
        End Get
    End Property

    ''' <summary>Reads the lesson and shows its first frame; a document that is no lesson raises Error.</summary>
    Public Function LoadLesson(ByVal doc As Xml.XmlDocument) As Boolean
        _Frames.Clear()
        _Visited.Clear()
        _FrameIndex = -1
        Dim le As Xml.XmlElement = If(doc Is Nothing, Nothing, doc.DocumentElement)
        If le IsNot Nothing AndAlso le.Name = "lesson" Then
            For Each f As Xml.XmlElement In le.SelectNodes("frame")
                _Frames.Add(f)
            Next
        End If
        If _Frames.Count = 0 Then
            RaiseEvent [Error](New PlayerErrorMsg With {.Message = "The document holds no lesson frames."})
            Return False
        End If
        LessonID = le.GetAttribute("id")
        LessonName = le.GetAttribute("name")
        Dim w, h As Integer
        If Integer.TryParse(le.GetAttribute("width"), w) AndAlso Integer.TryParse(le.GetAttribute("height"), h) Then PlayerSize = New Size(w, h)
        ShowFrame(0)
        Return True
    End Function

    Private Sub ShowFrame(ByVal n As Integer)
        _FrameIndex = n
        If n < _Frames.Count Then
            If Not _Visited.Contains(n) Then _Visited.Add(n)
            _Text.Text = _Frames(n).InnerText
            _Link.Text = _Frames(n).GetAttribute("url")
            _Link.Visible = _Link.Text <> ""
        End If
    End Sub

    Private Sub Navigate(ByVal n As Integer)
        ShowFrame(Math.Min(n, _Frames.Count))
        RaiseEvent NavigateClicked(New TP_NavFrameInfo With {.CurrentFrame = CurrentFrame, .FrameIndex = _FrameIndex})
    End Sub

    ''' <summary>True shows the preview controls when hidden and hides them when shown; False hides them.</summary>
    Public Sub ShowHidePreviewControls(ByVal Toggle As Boolean)
        _PreviewShown = Toggle AndAlso Not _PreviewShown
        _Preview.Visible = _PreviewShown
        If Not _PreviewShown Then Exit Sub
        Dim d As String = _Delay.Value.ToString
        RaiseEvent ReadPreviewDelay(d)
        _ReadingDelay = True
        _Delay.Value = Math.Max(0, Math.Min(_Delay.Maximum, CDec(Val(d))))
        _ReadingDelay = False
    End Sub

    ''' <summary>The learner's progress through the lesson as XML.</summary>
    Public Function GetTrackingInfo() As String
        Return "<tracking lesson=""" & Security.SecurityElement.Escape(LessonID) & """ frame=""" & Security.SecurityElement.Escape(CurrentFrame) & """ visited=""" & _Visited.Count & """ frames=""" & _Frames.Count & """/>"
    End Function
End Class
