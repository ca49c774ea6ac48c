' Keeps a list of assessment history files that raises events on additions and removals and can
' look a file up by name.
Namespace Classes
Public Class AssessmentHistoryFiles
    Inherits List(Of AssessmentHistoryFile)

    Public Event FileAdded(ByVal f As AssessmentHistoryFile)
    Public Event FileRemoved(ByVal f As AssessmentHistoryFile)

    ''' <summary>
    ''' Shadows only hides the base method, so code holding this object as a List(Of
    ''' AssessmentHistoryFile) adds items without raising FileAdded.
    ''' </summary>
    Public Shadows Sub Add(ByVal f As AssessmentHistoryFile, Optional ByVal RaiseEvents As Boolean = True)
        MyBase.Add(f)
        If RaiseEvents Then RaiseEvent FileAdded(f)
    End Sub

    Public Shadows Sub Remove(ByVal f As AssessmentHistoryFile, Optional ByVal RaiseEvents As Boolean = True)
        MyBase.Remove(f)
        ' Raised whether or not f was in the list.
        If RaiseEvents Then RaiseEvent FileRemoved(f)
    End Sub

    ''' <summary>
    ''' Returns the first item whose Filename equals f, or Nothing if none does.
    ''' </summary>
    Public Function FromFile(ByVal f As String) As AssessmentHistoryFile
        For Each Item As AssessmentHistoryFile In Me
            If Item.Filename = f Then Return Item
        Next
        Return Nothing
    End Function
End Class
End Namespace
