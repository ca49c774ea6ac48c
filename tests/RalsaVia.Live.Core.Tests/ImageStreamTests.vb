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
End Class
