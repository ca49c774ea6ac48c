' Declares what a form must offer to take assessment actions, one at a time with an integer or as
' nested lists, and repeats Windows Forms members so callers need only this interface.
Namespace Classes
Public Interface IAssessmentHistoryForm

    Sub Add(ByVal a As Assessment.Action, ByVal s As Int32)
    Sub AddCurrentActions(ByVal ca As List(Of List(Of Assessment.Action)))

    Event FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)

    Property WindowState() As System.Windows.Forms.FormWindowState
    Property WindowInformation() As WindowInformation

#Region "Forms methods"
    Sub Show()
    Sub BringToFront()
    ''' <summary>
    ''' Invoke and InvokeRequired match the Windows Forms members used to run calls on the form's
    ''' own thread.
    ''' </summary>
    Function Invoke(ByVal method As [Delegate], ByVal params() As Object) As Object
    Function Invoke(ByVal method As [Delegate]) As Object
    Function InvokeRequired() As Boolean

    ReadOnly Property IsDisposed As Boolean
    Sub Dispose()
#End Region

End Interface
End Namespace
