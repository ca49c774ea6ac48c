' Holds a course identifier and a sub-course identifier as a serializable pair of strings, set
' either through the two-argument constructor or through the properties.
Namespace Classes

    <Serializable()> _
    Public Class TrackingInformation
        ''' <summary>
        ''' Both fields start as empty strings, so a parameterless instance returns "" rather than
        ''' Nothing.
        ''' </summary>
        Dim _CourseID As String = ""
        Dim _SubCourseID As String = ""

        Sub New()

        End Sub

        ''' <summary>
        ''' Stores both arguments as given, without validation, so Nothing is kept.
        ''' </summary>
        Sub New(ByVal CourseID As String, ByVal SubCourseID As String)
            _CourseID = CourseID
            _SubCourseID = SubCourseID
        End Sub

        Public Property CourseID() As String
            Get
                Return _CourseID
            End Get
            Set(ByVal Value As String)
                _CourseID = Value
            End Set
        End Property

        Public Property SubCourseID() As String
            Get
                Return _SubCourseID
            End Get
            Set(ByVal Value As String)
                _SubCourseID = Value
            End Set
        End Property

    End Class
End Namespace
