' Keeps a list of Assessment objects that lets listeners veto additions and removals and that
' finds items by their ID rather than by reference. Add and Remove raise a Before event carrying a
' ByRef Cancel flag. They change the list only if no handler set that flag, then raise an after
' event with no arguments.
Namespace Classes
''' <summary>
'''     Provides the correct equality check for the Assessment Guid
''' </summary>
Public Class AssessmentCollection
    Inherits List(Of Assessment)

    Public Event BeforeAssessmentRemoved(ByVal a As Assessment, ByRef Cancel As Boolean)
    Public Event AssessmentRemoved()

    Public Event BeforeAssessmentAdded(ByVal a As Assessment, ByRef Cancel As Boolean)
    Public Event AssessmentAdded()

    Public Overloads Sub Add(ByVal a As Assessment)

        Dim Cancel As Boolean = False

        RaiseEvent BeforeAssessmentAdded(a, Cancel)

        If Not Cancel Then

            MyBase.Add(a)

            RaiseEvent AssessmentAdded()

        End If


    End Sub

    ''' <summary>
    ''' Passing Raise as False skips both events, so the item is removed with no chance of a veto;
    ''' the history manager does this from inside its own BeforeAssessmentRemoved handler.
    ''' </summary>
    Public Overloads Sub Remove(ByVal a As Assessment, Optional ByVal Raise As Boolean = True)

        Dim Cancel As Boolean = False

        If Raise Then

            RaiseEvent BeforeAssessmentRemoved(a, Cancel)

        End If

        If Not Cancel Then

            MyBase.Remove(a)

            If Raise Then

                RaiseEvent AssessmentRemoved()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Scans in order and returns the position of the first item whose ID equals a.ID, or -1 when
    ''' none does.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal a As Assessment) As Integer

        Dim i As Integer = 0

        For Each ca As Assessment In Me

            If ca.ID = a.ID Then

                Return i

            End If

            i += 1

        Next

        Return -1

    End Function

    Public Overloads Function Contains(ByVal g As Guid) As Boolean

        For Each a As Assessment In Me

            If a.ID = g Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns the first item with that ID, or Nothing when no item has it.
    ''' </summary>
    Public Function FromGuid(ByVal g As Guid) As Assessment

        For Each a As Assessment In Me
            If a.ID = g Then

                Return a

            End If

        Next

        Return Nothing

    End Function

End Class
End Namespace
