' Holds an assessment's ID and revision number, reads them from an XML fragment, and asks a
' handler to supply the full Assessment.
Imports System.Xml
Imports System.Text.RegularExpressions

Namespace Classes
Public Class AssessmentMetadata

    Public ID As Guid = Guid.Empty
    Public Revision As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal ID As Guid, ByVal Revision As Integer)

        Me.ID = ID
        Me.Revision = Revision

    End Sub

    Public Event GetAssessment(ByVal sender As AssessmentMetadata, ByRef a As Assessment)

    ''' <summary>
    ''' Returns whatever a GetAssessment handler assigns, or Nothing when no handler sets it.
    ''' </summary>
    Public Function ToAssessment() As Assessment

        Dim a As Assessment = Nothing

        RaiseEvent GetAssessment(Me, a)

        Return a

    End Function

    Public Shared Function FromXML(ByVal XML As String) As AssessmentMetadata

        Try
            ' ID must come before Revision in the same tag, matched case-insensitively; for
            ' example, Revision="3" yields revision 3. No match, an unparsable Guid or a
            ' non-integer revision all return Nothing.
            Dim r As New Regex("ID\=""(?'i'[^""]+)""[^>]*Revision\=""(?'r'[^""]+)""", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim m As Match = r.Match(XML)

            If m.Success Then

                Dim g As New Guid(m.Groups("i").Value)

                Return New AssessmentMetadata(g, CType(m.Groups("r").Value, Integer))

            End If

        Catch

        End Try

        Return Nothing

    End Function

End Class
End Namespace
