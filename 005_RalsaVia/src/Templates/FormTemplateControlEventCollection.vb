' Builds the list of event entries that a form template control exposes, keyed by event name.
' Adding a control checks its exact runtime type and appends an entry for each of that type's
' fixed event names that the list does not yet hold, so this path never adds a name twice.
' FromName is the lookup that both outside callers and that duplicate check depend on.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Templates
   <Serializable()> _
    Public Class FormTemplateControlEventCollection
        Inherits List(Of FormTemplateControlEvent)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Seeds the list from one control; the call resolves to the Control overload below, not to
        ''' the base List.Add.
        ''' </summary>
        Public Sub New(ByVal c As Control)
            Me.Add(c)
        End Sub

        ''' <summary>
        ''' Scans in order, skips Nothing entries and returns the first entry whose Name equals the
        ''' argument; it returns Nothing when none matches, which the Add overload takes as "not yet
        ''' present".
        ''' </summary>
        Public Function FromName(ByVal Name As String) As FormTemplateControlEvent
            For Each e As FormTemplateControlEvent In Me
                If Not e Is Nothing AndAlso e.Name = Name Then Return e
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' examines the control type and adds all natural events for the control type if they
        ''' don't already exist in the collection
        ''' </summary>
        Public Overloads Sub Add(ByVal c As System.Windows.Forms.Control)
            ' A Nothing control adds nothing instead of throwing.
            If Not c Is Nothing Then
                ' The test is on the exact type, so a subclass of Button, or any type not listed
                ' here, falls through every branch and adds no events.
                If c.GetType Is GetType(Button) Then
                    For Each s As String In New String() {"Click"}
                        ' Only missing names are appended, so adding a Button and then a Label
                        ' yields Click once and DoubleClick once.
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            ' Passing an event entry goes to the inherited List.Add, not back into
                            ' this overload.
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(TextBox) Then
                    For Each s As String In New String() {"TextChanged", "LostFocus"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(ListBox) OrElse c.GetType Is GetType(ComboBox) Then
                    For Each s As String In New String() {"SelectedIndexChanged"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(CheckBox) OrElse c.GetType Is GetType(RadioButton) Then
                    For Each s As String In New String() {"CheckedChanged"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(Label) Then
                    For Each s As String In New String() {"Click", "DoubleClick"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(NumericUpDown) Then
                    For Each s As String In New String() {"ValueChanged"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                ElseIf c.GetType Is GetType(PictureBox) Then
                    For Each s As String In New String() {"Click", "DoubleClick"}
                        If FromName(s) Is Nothing Then
                            Dim n As New FormTemplateControlEvent
                            n.Name = s
                            Me.Add(n)
                        End If
                    Next
                End If
            End If
        End Sub
    End Class
End Namespace
