Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The tests start this assembly as the installer's host (beside a copy of it) for its interactive
''' paths: it runs the installer's own Sub main and answers each message box, No to viewing the log
''' and Yes or OK to the rest.
''' </summary>
Module Driver
    Sub Main(ByVal args() As String)
        Dim answer As New Timer With {.Interval = 300}
        AddHandler answer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        For Each b In f.Controls.OfType(Of Button)()
                                            If b.Text.Replace("&", "") = If(f.Text = "View Log", "No", "Yes") OrElse b.Text = "OK" Then b.PerformClick() : Exit For
                                        Next
                                    Next
                                End Sub
        answer.Start()
        Assembly.Load("RalsaVia").EntryPoint.Invoke(Nothing, {args})
    End Sub
End Module
