Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports RalsaVia.Classes

''' <summary>
''' The tests start this assembly as a child process ("exit", "crash", or a PlayerTests scenario)
''' for the paths that end the process: Exit ends with End, a crash on a worker thread ends the
''' runtime.
''' </summary>
Module Driver
    Sub Main(ByVal args() As String)
        Select Case args(0)
            Case "exit" : RunExit()
            Case "crash" : RunCrash()
            Case Else : PlayerTests.RunScenario(args(0))
        End Select
    End Sub

    ''' <summary>
    ''' The tray's drop menu is opened with a right click, its Exit entry picked, the confirmation
    ''' answered Yes; at process exit the tray and the form's state are written out.
    ''' </summary>
    Private Sub RunExit()
        Dim c As New Client()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                              Console.WriteLine("tray " & CType(Member(c, "NotifyIcon"), NotifyIcon).Visible & ", form disposed " & c._ToolTipForm.IsDisposed)
                                                              Console.Out.Flush()
                                                          End Sub
        ' A timer does not tick again while its own Tick runs, so a second one answers the box.
        Dim Answer As New Timer With {.Interval = 500}
        AddHandler Answer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        Dim b As Button = FindYes(f)
                                        If b IsNot Nothing Then b.PerformClick()
                                    Next
                                End Sub
        Dim t As New Timer With {.Interval = 500}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Answer.Start()
                               Member(c, "NotifyIcon_MouseClick", c, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                               Dim m As Forms.frmBase.DropMenu = c._ToolTipForm.Menu
                               Dim r As Rectangle = Member(m.Items.First(Function(i) i.Text = "Exit"), "Bounds")
                               GetType(Form).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m, {New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)})
                           End Sub
        t.Start()
        Application.Run()
    End Sub

    Private Function FindYes(ByVal c As Control) As Button
        For Each cc As Control In c.Controls
            If TypeOf cc Is Button AndAlso cc.Text.Replace("&", "") = "Yes" Then Return cc
            Dim b As Button = FindYes(cc)
            If b IsNot Nothing Then Return b
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the player's own Sub Main; once it runs, an assembly from ext\ and "Shared" are asked
    ''' for by name, then an exception is thrown on the UI thread, then one on a worker thread.
    ''' </summary>
    Private Sub RunCrash()
        Dim n As Integer = 0
        Dim t As New Timer With {.Interval = 1500}
        AddHandler t.Tick, Sub()
                               n += 1
                               If n = 1 Then
                                   Console.WriteLine(Assembly.Load("Plugin").Location & ", " & Assembly.Load("Shared, Version=1.0.0.0").GetName().Name)
                                   Throw New InvalidOperationException("crash on the UI thread")
                               End If
                               t.Stop()
                               CrashWorker()
                           End Sub
        t.Start()
        Assembly.Load("RalsaVia.Live.Content").EntryPoint.Invoke(Nothing, Nothing)
        CrashWorker()
    End Sub

    Private Sub CrashWorker()
        Dim w As New Threading.Thread(Sub() Throw New InvalidOperationException("crash on a worker thread"))
        w.Start()
        w.Join()
        Threading.Thread.Sleep(5000)
    End Sub

    ''' <summary>
    ''' Reads a non-public field or property, or calls a non-public method, by name.
    ''' </summary>
    Friend Function Member(ByVal o As Object, ByVal Name As String, ByVal ParamArray args() As Object) As Object
        Return o.GetType.InvokeMember(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or If(args.Length > 0, BindingFlags.InvokeMethod, BindingFlags.GetField Or BindingFlags.GetProperty), Nothing, o, args)
    End Function
End Module
