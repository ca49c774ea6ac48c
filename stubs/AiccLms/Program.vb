' Starts the AICC LMS stand-in (see Server.vb): AiccLms.exe [port] [learner file]
' The learner file holds the learner's data as AICC text ([Core], Student_ID=…); the session made
' for it is printed as the aicc_sid/aicc_url pair to add to the content's launch URL.
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8086)
        Dim learner As String = If(args.Length > 1, File.ReadAllText(args(1)), "[Core]" & vbCrLf & "Student_ID=learner" & vbCrLf & "Student_Name=Learner" & vbCrLf & "Lesson_Mode=Normal" & vbCrLf & "Credit=Credit" & vbCrLf)
        Dim s As New Server(port)
        Dim sid As String = s.AddSession(learner)
        s.Start()
        Console.WriteLine("AICC LMS on " & s.Url & ": launch with aicc_sid=" & sid & "&aicc_url=" & Uri.EscapeDataString(s.Url))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
