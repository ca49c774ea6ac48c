' Starts the LMS stand-in (see Server.vb and Scorm.vb):
'   AiccLms.exe [port] [learner file]
' The learner file holds the learner's data as AICC text ([Core], Student_ID=…); the session made
' for it is printed as the aicc_sid/aicc_url pair to add to the content's launch URL.
'   AiccLms.exe port 1.2|2004 launch-URL learner-file [launch-URL learner-file …]
' SCORM: the learner's browser, one session for each launch URL, the LMS page holding the API of
' that version; each learner file holds cmi elements, one a line (cmi.core.student_name=…). The
' player finds these windows when the environment variable SCORM_LMS names the address printed.
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8086)
        Dim s As New Server(port)
        If args.Length > 1 AndAlso (args(1) = "1.2" OrElse args(1) = "2004") Then
            For n As Integer = 2 To args.Length - 2 Step 2
                Console.WriteLine("SCORM " & args(1) & " session " & s.AddScormSession(args(1), args(n), ScormSession.ReadLearner(args(n + 1))).Id & " launches " & args(n))
            Next
            s.Start()
            Console.WriteLine("SCORM LMS on " & s.Root & ": start the player with SCORM_LMS=" & s.Root)
        Else
            Dim learner As String = If(args.Length > 1, File.ReadAllText(args(1)), "[Core]" & vbCrLf & "Student_ID=learner" & vbCrLf & "Student_Name=Learner" & vbCrLf & "Lesson_Mode=Normal" & vbCrLf & "Credit=Credit" & vbCrLf)
            Dim sid As String = s.AddSession(learner)
            s.Start()
            Console.WriteLine("AICC LMS on " & s.Url & ": launch with aicc_sid=" & sid & "&aicc_url=" & Uri.EscapeDataString(s.Url))
        End If
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
