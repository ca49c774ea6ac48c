' Holds a learner's session, score and status values as plain strings and is rebuilt from XML text
' by Load, which parses the text and hands the root element to the inherited FromXML. Writable
' properties let callers update bookmark, time, progress, scores and statuses. The read-only
' properties expose fields that no member of this class writes. Values are never parsed or
' checked, so a score such as "abc" is stored as is.
Imports System.Xml

Namespace Classes
<Serializable()> _
Public Class TANGCommClass
    Inherits XMLSerializer(Of TANGCommClass)


    ''' <summary>
    ''' Every field starts as "" rather than Nothing, so a fresh instance reads empty strings.
    ''' Setters still accept Nothing.
    ''' </summary>
    Private _learner_id As String = ""
    Private _learner_name As String = ""
    Private _audio_level As String = ""
    Private _delivery_speed As String = ""
    Private _total_time As String = ""
    Private _max_time_allowed As String = ""
    Private _time_limit_action As String = ""
    Private _bm_location As String = ""
    Private _scaled_passing_score As String = ""
    Private _session_time As String = ""
    Private _progress_measure As String = ""
    Private _score_max As String = ""
    Private _score_min As String = ""
    Private _score_raw As String = ""
    Private _score_scaled As String = ""
    Private _success_status As String = ""
    Private _completion_status As String = ""

    Public Property learner_id() As String
        Get
            ' Reading fills an empty id with the Windows user name and stores it, so later reads
            ' return that name. Since Nothing = "" is True for VB strings, setting Nothing or ""
            ' makes the next read pick up the user name again.
            If _learner_id = "" Then
                _learner_id = System.Environment.UserName
            End If
            Return _learner_id
        End Get
        Set(ByVal value As String)
            _learner_id = value
        End Set
    End Property

    Public Property learner_name() As String
        Get
            Return _learner_name
        End Get
        Set(ByVal value As String)
            _learner_name = value
        End Set
    End Property

    Public ReadOnly Property audio_level() As String
        Get
            Return _audio_level
        End Get
    End Property

    Public ReadOnly Property delivery_speed() As String
        Get
            Return _delivery_speed
        End Get
    End Property

    Public ReadOnly Property total_time() As String
        Get
            Return _total_time
        End Get
    End Property

    Public ReadOnly Property max_time_allowed() As String
        Get
            Return _max_time_allowed
        End Get
    End Property

    Public ReadOnly Property time_limit_action() As String
        Get
            Return _time_limit_action
        End Get
    End Property

    Public Property bm_location() As String
        Get
            Return _bm_location
        End Get
        Set(ByVal value As String)
            _bm_location = value
        End Set
    End Property

    Public ReadOnly Property scaled_passing_score() As String
        Get
            Return _scaled_passing_score
        End Get
    End Property

    Public Property session_time() As String
        Get
            Return _session_time
        End Get
        Set(ByVal value As String)
            _session_time = value
        End Set
    End Property

    Public Property progress_measure() As String
        Get
            Return _progress_measure
        End Get
        Set(ByVal value As String)
            _progress_measure = value
        End Set
    End Property

    Public Property score_max() As String
        Get
            Return _score_max
        End Get
        Set(ByVal value As String)
            _score_max = value
        End Set
    End Property

    Public Property score_min() As String
        Get
            Return _score_min
        End Get
        Set(ByVal value As String)
            _score_min = value
        End Set
    End Property

    Public Property score_raw() As String
        Get
            Return _score_raw
        End Get
        Set(ByVal value As String)
            _score_raw = value
        End Set
    End Property

    Public Property score_scaled() As String
        Get
            Return _score_scaled
        End Get
        Set(ByVal value As String)
            _score_scaled = value
        End Set
    End Property

    Public Property success_status() As String
        Get
            Return _success_status
        End Get
        Set(ByVal value As String)
            _success_status = value
        End Set
    End Property

    Public Property completion_status() As String
        Get
            Return _completion_status
        End Get
        Set(ByVal value As String)
            _completion_status = value
        End Set
    End Property

    Public Sub Commit()

    End Sub

    Public Shared Function Load(ByVal x As String) As TANGCommClass
        Dim c As TANGCommClass = Nothing

        ' Any failure, from malformed XML to an exception inside FromXML, is swallowed and Load
        ' returns Nothing, so callers must check the result.
        Try
            Dim XML As New XmlDocument
            ' Setting XmlResolver to Nothing stops the parser from fetching external DTDs or
            ' entities that the text refers to.
            XML.XmlResolver = Nothing
            XML.InnerXml = x
            c = TANGCommClass.FromXML(XML.DocumentElement)
            XML = Nothing
            ' Forces a full garbage collection on every Load, which pauses the calling thread
            ' while it runs.
            GC.Collect()
        Catch

        End Try
        Return c
    End Function
End Class
End Namespace
