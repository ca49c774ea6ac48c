''' <summary>
''' Normal is 0, so an unset eLog value means Normal.
''' </summary>
Public Enum eLog As Integer
    Normal = 0
    Verbose = 1
End Enum

Public Delegate Sub dLog(ByVal Sender As Object, ByVal e As LogEventArgs)
