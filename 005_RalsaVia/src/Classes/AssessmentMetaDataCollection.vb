' Keeps AssessmentMetadata items with vetoable add and remove events and lookup by ID rather than
' by reference. Each stored item's GetAssessment request is relayed through this collection's own
' GetAssessment event, so one handler here can resolve assessments for every item. The
' subscription is made when an item is added and dropped when it is removed.
Namespace Classes
''' <summary>
'''     Provides the correct equality check for the AssessmentMetaData Guid
''' </summary>
Public Class AssessmentMetaDataCollection
    Inherits List(Of AssessmentMetadata)

    Public Event BeforeAssessmentMetdataRemoved(ByVal a As AssessmentMetadata, ByRef Cancel As Boolean)
    Public Event AssessmentMetdataRemoved()

    Public Event BeforeAssessmentAdded(ByVal a As AssessmentMetadata, ByRef Cancel As Boolean)
    Public Event AssessmentAdded(ByVal sender As Object, ByVal a As Assessment)
    Public Event AssessmentMetdataAdded()

    Public Event GetAssessment(ByVal sender As AssessmentMetadata, ByRef a As Assessment)

    Public Sub New()

    End Sub

    Private Sub AssessmentMetaData_GetAssessment(ByVal sender As AssessmentMetadata, ByRef a As Assessment)

        RaiseEvent GetAssessment(sender, a)

    End Sub

    ''' <summary>
    ''' Converts the Assessment with ToMetaData and adds it through the vetoable overload.
    ''' AssessmentAdded is raised afterwards whether or not that add went through.
    ''' </summary>
    Public Overloads Sub Add(ByVal a As Assessment)

        Add(a.ToMetaData)

        RaiseEvent AssessmentAdded(Me, a)

    End Sub

    Public Overloads Sub Add(ByVal a As AssessmentMetadata)

        Dim Cancel As Boolean = False

        RaiseEvent BeforeAssessmentAdded(a, Cancel)

        If Not Cancel Then

            AddHandler a.GetAssessment, AddressOf AssessmentMetaData_GetAssessment

            MyBase.Add(a)

            RaiseEvent AssessmentMetdataAdded()

        End If

    End Sub

    Public Overloads Sub Remove(ByVal a As AssessmentMetadata)

        Dim Cancel As Boolean = False

        RaiseEvent BeforeAssessmentMetdataRemoved(a, Cancel)

        If Not Cancel Then

            ' The stored item with the same ID is taken out, and no longer relays its requests here.
            Dim i As Integer = If(a Is Nothing, -1, IndexOf(a))
            If i >= 0 Then
                RemoveHandler Item(i).GetAssessment, AddressOf AssessmentMetaData_GetAssessment
                MyBase.RemoveAt(i)
            End If

            ' Raised after any removal that was not cancelled, including when no item with that ID
            ' was found.
            RaiseEvent AssessmentMetdataRemoved()

        End If

    End Sub

    ''' <summary>
    ''' Returns the position of the first item with a.ID, or -1; a must not be Nothing, because its
    ''' ID is read.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal a As AssessmentMetadata) As Integer

        Dim i As Integer = 0

        For Each ca As AssessmentMetadata In Me

            If ca.ID = a.ID Then

                Return i

            End If

            i += 1

        Next

        Return -1

    End Function

    Public Overloads Function Contains(ByVal g As Guid) As Boolean

        For Each a As AssessmentMetadata In Me

            If a.ID = g Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first item with that ID, or Nothing when none matches.
    ''' </summary>
    Public Function FromGuid(ByVal g As Guid) As AssessmentMetadata

        For Each a As AssessmentMetadata In Me
            If a.ID = g Then

                Return a

            End If

        Next

        Return Nothing

    End Function

End Class
End Namespace
