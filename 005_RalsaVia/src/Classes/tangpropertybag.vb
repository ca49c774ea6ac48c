' Exposes a fixed set of course options as read-only instance properties that hold no state and
' always return constants, so every instance reports the same values. Of the eight Boolean flags,
' only enableScoring_Property returns True. The three message and cut-off strings return fixed
' bracketed literals, both Integer properties return 0, and addQueryString returns an empty
' string.
Namespace Classes
Public Class TANGPropertyBag
    Public ReadOnly Property allowLearnerComments_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property allowLMSComments_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property enableProgress_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' None of these properties is Overridable or settable, so changing a value means editing its
    ''' constant here.
    ''' </summary>
    Public ReadOnly Property enableScoring_Property() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property enableBookmarking_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property bookmarkCutOff_Property() As String
        Get
            Return "[!BMCutOff!]"
        End Get
    End Property

    Public ReadOnly Property enableInteractions_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property tlaMessage_Property() As String
        Get
            Return "[!TLAMsg!]"
        End Get
    End Property

    Public ReadOnly Property debug_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ndc_Property() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property pdfh_Property() As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property pdfw_Property() As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property pemMessage_Property() As String
        Get
            Return "[!PEMMsg!]"
        End Get
    End Property

    Public ReadOnly Property addQueryString() As String
        Get
            Return ""
        End Get
    End Property
End Class
End Namespace
