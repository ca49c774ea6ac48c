' Supplies shared font settings: FontName always returns "Segoe UI", and FontSizeAdjust returns a
' shared value that starts at 0.0.
Namespace Classes
Public Class FontPicker
    Private Shared _FontName As String = ""
    Private Shared _FontSizeAdjust As Single = 0.0

    Public Shared ReadOnly Property FontName() As String
        Get
            Return "Segoe UI"
        End Get
    End Property

    Public Shared ReadOnly Property FontSizeAdjust() As Single
        Get
            Return _FontSizeAdjust
        End Get
    End Property

End Class
End Namespace
