Imports System.IO
Imports RalsaVia.Classes

Public Class ImageStreamTests
    <Fact>
    Public Sub EncodesFramesToATlsFileAndDecodesThemBack()
        Dim p As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".tls")
        Dim s As New ImageStream(p)
        Assert.True(s.Open(eImageStreamOpenType.Encoding))
        For i = 1 To 2
            Dim b As New Bitmap(32, 32, Imaging.PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(b)
                g.Clear(Color.Red)
                If i = 2 Then g.FillRectangle(Brushes.Blue, 0, 0, 8, 8)
            End Using
            Assert.True(s.EncodeFrame(New ImageStreamFrame(b, i, i * 100, New Rectangle(0, 0, 32, 32), New Point(i, i))))
        Next
        Assert.True(s.Close())
        Dim r As New ImageStream(p)
        Assert.True(r.Open(eImageStreamOpenType.Decoding))
        Assert.Equal(2L, r.Header.TotalFrames)
        Assert.Equal(200L, r.Header.Duration)
        Dim f1 = r.DecodeFrame(), f2 = r.DecodeFrame()
        Assert.Null(r.DecodeFrame())
        Assert.True(f1.ComposeBitmap(Nothing))
        Assert.True(f2.ComposeBitmap(f1.Bitmap))
        Assert.Equal({eImageStreamFrameType.IFrame, eImageStreamFrameType.PFrame}, {f1.Type, f2.Type})
        Assert.Equal(New Point(2, 2), f2.Cursor)
        Assert.Equal(Color.Red.ToArgb, f1.Bitmap.GetPixel(20, 20).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, f2.Bitmap.GetPixel(1, 1).ToArgb)
        ' An unchanged area of the P-frame shows the previous picture.
        Assert.Equal(Color.Red.ToArgb, f2.Bitmap.GetPixel(20, 20).ToArgb)
        File.Delete(p)
    End Sub

    <Fact>
    Public Sub FramesFromSeveralThreadsAreAllWritten()
        For round = 1 To 10
            Dim p As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".tls")
            Dim s As New ImageStream(p)
            Assert.True(s.Open(eImageStreamOpenType.Encoding))
            Dim go As New Threading.Barrier(12)
            Dim threads = Enumerable.Range(0, 12).Select(Function(t) New Threading.Thread(
                Sub()
                    go.SignalAndWait()
                    For i = 0 To 49
                        s.EncodeFrame(New ImageStreamFrame(New Bitmap(8, 8, Imaging.PixelFormat.Format32bppArgb), i, t * 1000 + i, New Rectangle(0, 0, 8, 8), Point.Empty))
                    Next
                End Sub)).ToList
            threads.ForEach(Sub(t) t.Start())
            threads.ForEach(Sub(t) t.Join())
            Assert.Equal(eImageStreamStatus.OpenForEncoding, s.Status)
            Assert.Equal(600L, s.Header.TotalFrames)
            Assert.True(s.Close())
            File.Delete(p)
        Next
    End Sub
End Class
