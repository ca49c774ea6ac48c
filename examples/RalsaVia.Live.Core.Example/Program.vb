Imports System.IO
Imports RalsaVia.Classes

''' <summary>
''' One run through RalsaVia.Live.Core: lesson content (.tlc), results files saved locally and on a
''' results server, and a screen recording (.tls). Files go to the folder given (default: here).
'''   RalsaVia.Live.Core.Example.exe [results server URL, default http://127.0.0.1:8085/] [folder]
''' The results server here is the stand-in in stubs/ResultsServer.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim server As String = If(args.Length > 0, args(0), "http://127.0.0.1:8085/")
        Dim folder As String = Path.GetFullPath(If(args.Length > 1, args(1), "."))

        ' Content: a lesson with one step (a click, or pressing Enter as its alternative) and its
        ' instruction, saved as a .tlc file and loaded back.
        Dim lesson As New Assessment With {.Name = "Example lesson", .Author = "Example"}
        Dim s As New Assessment.Step
        s.Actions.Add(New Assessment.Action(Assessment.Action.eType.Click) With {.Data = New WindowInformation("notepad", "Notepad", "Untitled - Notepad", "Untitled - Notepad", "", "", "", "OK", "OK", "", "", Windows.Forms.AccessibleRole.PushButton, Windows.Forms.AccessibleRole.PushButton, 0, 0)})
        Dim alternative As New Assessment.Step
        alternative.Actions.Add(New Assessment.Action(Assessment.Action.eType.KeyPress) With {.Data = New KeyInformation(Windows.Forms.Keys.Enter, False, False, False)})
        s.Alternatives.Add(alternative)
        lesson.Steps.Add(s)
        Dim instruction As New Assessment.Instruction({"Text", "{\rtf1 Click the OK button.}"})
        instruction.InstructionOptions.Size = New Size(260, 70)
        lesson.Instructions.Add(instruction)
        lesson.UpdateMaxScore()
        Dim tlc As String = Path.Combine(folder, "example.tlc")
        lesson.Save(tlc)
        Dim loaded As Assessment = Assessment.Load(tlc)
        Console.WriteLine("Content: saved {0} and loaded back ""{1}"": {2} step(s), {3} instruction(s), alternative is the ""{4}"", maximum score {5}.",
                          tlc, loaded.Name, loaded.Steps.Count, loaded.Instructions.Count, loaded.Steps(0).Alternatives(0).Type, loaded.MaximumScore)

        ' Results: one completed run of the lesson, saved to a local file and uploaded to the server.
        Dim run As New Assessment.History(lesson.ID)
        run.Add(New Assessment.History.HistoryItem(s.Actions(0), 0))
        run.Add(New Assessment.History.HistoryItem(Assessment.History.HistoryItem.eHistoryType.Completed, 0))
        Dim results As New AssessmentHistoryFile(Path.Combine(folder, "example-results.xml"))
        results.Assessments.Add(lesson)
        results.History.Add(run)
        results.Save()
        Console.WriteLine("Results: saved {0}.", results.Filename)
        Try
            Dim u As New Uri(server)
            Using c As New Net.Sockets.TcpClient(u.Host, u.Port)
            End Using
            results.SaveAs(server & "example-results.asp")
            Dim back As New AssessmentHistoryFile(server & "example-results.asp")
            back.Load()
            Console.WriteLine("Results: uploaded to {0}example-results.asp and loaded back: {1} lesson(s), {2} run(s), {3} item(s) in the run.",
                              server, back.Assessments.Count, back.History.Count, back.History(0).Count)
        Catch ex As Net.Sockets.SocketException
            Console.WriteLine("Results: no results server at {0} ({1}); start stubs/ResultsServer first.", server, ex.Message)
        End Try

        ' Screen recording: three frames (a square moving right) encoded to a .tls file and decoded.
        Dim tls As String = Path.Combine(folder, "example.tls")
        Dim rec As New ImageStream(tls)
        rec.Open(eImageStreamOpenType.Encoding)
        For i As Integer = 0 To 2
            Dim b As New Bitmap(64, 48, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Blue, 8 + i * 16, 16, 16, 16)
            End Using
            rec.EncodeFrame(New ImageStreamFrame(b, i, i * 40, New Rectangle(0, 0, 64, 48), New Point(16 + i * 16, 24)))
        Next
        rec.Close()
        Dim play As New ImageStream(tls)
        play.Open(eImageStreamOpenType.Decoding)
        Console.WriteLine("Recording: {0} holds {1} frame(s), {2} ms.", tls, play.Header.TotalFrames, play.Header.Duration)
        Dim last As Bitmap = Nothing
        Dim f As ImageStreamFrame = play.DecodeFrame()
        Do While f IsNot Nothing
            f.ComposeBitmap(last)
            last = f.Bitmap
            Console.WriteLine("  frame at {0} ms: {1}, {2} bytes, {3}x{4}, cursor {5}", f.TimeStamp, f.Type, f.Data.Length, f.Bitmap.Width, f.Bitmap.Height, f.Cursor)
            f = play.DecodeFrame()
        Loop
    End Sub
End Module
