' Stores two serializable settings for assessment tracking: a path string, defaulting to empty,
' and a mode, defaulting to Scoring.
Namespace Classes
<System.Serializable()> _
Public Class AssessmentTracking

    Public Enum eMode
        Progress
        Scoring
        None
        ''' <summary>
        ''' Percentage, Quiz and Lesson only alias Scoring or Progress, so a stored mode cannot
        ''' tell, for example, Quiz from Scoring.
        ''' </summary>
        Percentage = Scoring
        Quiz = Scoring
        Lesson = Progress
    End Enum

#Region " Properties "

    Private _TrackingPath As String = ""
    Public Property TrackingPath() As String
        Get
            Return _TrackingPath
        End Get
        Set(ByVal Value As String)
            _TrackingPath = Value
        End Set
    End Property

    Private _TrackingMode As eMode = eMode.Scoring
    Public Property TrackingMode() As eMode
        Get
            Return _TrackingMode
        End Get
        Set(ByVal Value As eMode)
            _TrackingMode = Value
        End Set
    End Property

#End Region

End Class
End Namespace
