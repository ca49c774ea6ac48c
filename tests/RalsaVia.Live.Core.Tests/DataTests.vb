Imports System.IO
Imports System.Xml
Imports RalsaVia.Classes

''' <summary>Serializer and learner tracking, PDF/HTML helpers, window bounds and small utilities, WindowInformation.</summary>
Public Class DataTests

    <Fact>
    Public Sub SerializerAndLearnerTrackingRoundTrip()
        Dim t As New TANGCommClass With {.learner_name = "Ann", .score_raw = "7", .bm_location = "p3"}
        Dim back As TANGCommClass = TANGCommClass.Load(t.ToXML)
        Assert.Equal({"Ann", "7", "p3"}, {back.learner_name, back.score_raw, back.bm_location})
        Assert.Null(TANGCommClass.Load("<broken"))
        Dim f As String = Path.GetTempFileName
        t.Save(f)
        Assert.Equal("Ann", XMLSerializer(Of TANGCommClass).Load(f).learner_name)
        ' A type the project does not write there is not read, from a file or from text.
        Dim other As New XMLSerializer(Of Object)(New Version(1, 2))
        other.Save(f)
        Assert.Null(XMLSerializer(Of Object).Load(f))
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() XMLSerializer(Of Object).FromXML(other.ToXML))
        File.Delete(f)

        Dim ti As TrackingInformation = XMLSerializer(Of TrackingInformation).FromXML(New XMLSerializer(Of TrackingInformation)(New TrackingInformation("C1", "S1")).ToXML)
        Assert.Equal("S1", ti.SubCourseID)
        Dim a As New Assessment
        a.Tracking.TrackingMode = AssessmentTracking.eMode.Progress
        Assert.Equal(AssessmentTracking.eMode.Progress, a.Clone.Tracking.TrackingMode)
    End Sub

    <Fact>
    Public Sub PdfOutlineAndHtmlHelpers()
        ' The catalog and its two pages; each document adds its outline.
        Dim pages As String() = {"%PDF-1.4",
            "1 0 obj", "<< /Type /Catalog /Pages 2 0 R /Outlines 5 0 R >>", "endobj",
            "2 0 obj", "<< /Type /Pages /Kids [3 0 R 4 0 R] /Count 2 >>", "endobj",
            "3 0 obj", "<< /Type /Page /Parent 2 0 R >>", "endobj",
            "4 0 obj", "<< /Type /Page /Parent 2 0 R >>", "endobj"}
        Dim pdf As New PDF
        pdf.LoadText(String.Join(vbCrLf, pages.Concat({
            "5 0 obj", "<< /Type /Outlines /First 6 0 R /Last 7 0 R /Count 2 >>", "endobj",
            "6 0 obj", "<< /Dest [3 0 R /Fit] /Title (Intro) /Next 7 0 R >>", "endobj",
            "7 0 obj", "<< /Dest [4 0 R /Fit] /Title (Details) /Prev 6 0 R >>", "endobj", ""})))
        Assert.Equal({"Intro", "Details"}, pdf.DocumentOutline.Items.Select(Function(i) i.Title))
        Assert.Equal({"0", "1"}, pdf.DocumentOutline.Items.Select(Function(i) i.Destination))
        ' Nested items numbered between the top-level ones, and the document information (16) before item 6.
        pdf.LoadText(String.Join(vbCrLf, pages.Concat({
            "5 0 obj", "<< /Type /Outlines /First 6 0 R /Last 9 0 R /Count 2 >>", "endobj",
            "16 0 obj", "<< /Title (Handbook) /Author (Ann) >>", "endobj",
            "6 0 obj", "<< /Dest [3 0 R /Fit] /Title (Intro) /Parent 5 0 R /First 7 0 R /Last 8 0 R /Next 9 0 R >>", "endobj",
            "7 0 obj", "<< /Dest [3 0 R /Fit] /Title (Scope) /Parent 6 0 R /Next 8 0 R >>", "endobj",
            "8 0 obj", "<< /Dest [4 0 R /Fit] /Title (Terms) /Parent 6 0 R /Prev 7 0 R >>", "endobj",
            "9 0 obj", "<< /Dest [4 0 R /Fit] /Title (Details) /Parent 5 0 R /Prev 6 0 R >>", "endobj", ""})))
        Assert.Equal({"Intro", "Details"}, pdf.DocumentOutline.Items.Select(Function(i) i.Title))
        Assert.Equal({"Scope", "Terms"}, pdf.DocumentOutline.Items(0).Items.Select(Function(i) i.Title))
        Assert.Equal({"0", "1"}, pdf.DocumentOutline.Items(0).Items.Select(Function(i) i.Destination))

        Assert.Equal("Intro", HTML.GetTitle("<html><TITLE>Intro</TITLE></html>"))
        Assert.Equal("a.tang", HTML.GetElement("<title>x</title><url>a.tang</url>", "url"))
        Assert.Equal("'c:\d'", HTML.GetJavascriptVariable("url", "var url='c:\\d';"))
        Assert.Equal("'b'", HTML.GetJavascriptVariable("url", "var imgurl='a'; var url='b';"))
        Assert.Equal(24, HTML.GetJavascriptVariableIndex("url", "var imgurl='a'; var url='b';"))
        Assert.Equal("2", HTML.GetJavascriptVariable("$n", "var $n=2;"))
    End Sub

    <Fact>
    Public Sub WindowBoundsLogPanelAndKeys()
        Dim wm As New WindowManager
        wm.Add("Main Form", New Rectangle(10, 20, 100, 50))
        Dim x As New XmlDocument
        x.LoadXml(wm.ToXML)
        Assert.Equal(New Rectangle(10, 20, 100, 50), WindowManager.FromXML(x.DocumentElement)("Main Form"))
        Dim parsed As New WindowManager
        parsed.Parse(x)
        Assert.Equal(New Rectangle(10, 20, 100, 50), parsed("Main Form"))
        Assert.Equal(New Rectangle(0, 0, 100, 50), WindowManager.BringOnScreen(New Rectangle(-50, -20, 100, 50)))

        Dim f As String = Path.GetTempFileName
        Dim l As New Log With {.Filename = f}
        l.Add("hello")
        Assert.Contains("hello", File.ReadAllText(f))
        File.Delete(f)

        Using p As New RalsaVia.Classes.Panel With {.Size = New Size(20, 10), .BorderStyle = BorderStyle.FixedSingle, .BorderColour = Color.Red}
            Assert.Equal(Color.Red.ToArgb, p.ToBitmap.GetPixel(0, 5).ToArgb)
        End Using

        Dim k As New KeyInformation(65, True, True, False) With {.vk = 65}
        Assert.Equal("131072|65536|65|", k.ToString)
        Assert.Equal("Ctrl+Shift+A", k.KeyDisplayString)
        Assert.True(k.Equals(New KeyInformation(97, False, False, False) With {.vk = 65}))
    End Sub

    <Fact>
    Public Sub WindowInformationClonesNamesMatchesAndShowsRoles()
        Dim w As New WindowInformation With {.Role = AccessibleRole.PushButton, .ControlText = "Go", .ProccessName = "app.exe",
            .Parent = New WindowInformation With {.ControlName = "Main", .Role = AccessibleRole.Window}}
        Dim c As WindowInformation = w.Clone
        Assert.NotSame(w.Parent, c.Parent)
        Assert.Same(c, c.Parent.Child)
        Assert.Equal("Main", c.Parent.ControlName)

        Assert.Equal("Go", WindowInformation.GetID(w))
        Assert.Equal("PushButton (No Name)", WindowInformation.GetID(New WindowInformation With {.Role = AccessibleRole.PushButton}))
        Assert.Equal("Client PushButton", WindowInformation.GetID(New WindowInformation With {.ProccessName = "java.exe", .Role = AccessibleRole.PushButton,
            .Parent = New WindowInformation With {.Role = AccessibleRole.Client}}))

        Dim similarity As Integer
        Assert.True(w.Equals(c, similarity))
        Assert.Equal(12, similarity)
        c.ControlName = "Stop"
        Assert.False(w.Equals(c, similarity))
        Assert.Equal(1, similarity)

        Dim il As New ImageList
        Assert.Equal("PushButton", WindowInformation.GetImageKeyForRole(AccessibleRole.PushButton, il))
        Assert.True(il.Images.ContainsKey("PushButton"))
        Assert.Equal("Key", WindowInformation.GetImageKeyForRole(999, il))
        Assert.Equal(16, w.GetImage.Height)
    End Sub
End Class
