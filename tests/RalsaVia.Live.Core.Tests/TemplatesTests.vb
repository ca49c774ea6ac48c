Imports RalsaVia.Classes
Imports RalsaVia.Templates

''' <summary>Lesson templates: multimedia and built-in templates, form snapshots, simulation controls.</summary>
Public Class TemplatesTests

    Private Shared Function RoundTrip(ByVal t As MultiMediaTemplate) As MultiMediaTemplate
        Return XMLSerializer(Of MultiMediaTemplate).FromXML(New XMLSerializer(Of MultiMediaTemplate)(t).ToXML)
    End Function

    Private Shared Sub SupplyEditor(ByVal t As MultiMediaTemplate, ByRef e As MultiMediaTemplate.MultiMediaTemplateEditor)
        e = New MultiMediaTemplate.MultiMediaTemplateEditor(t)
    End Sub

    <Fact>
    Public Sub MultimediaTemplatesEditAndRoundTrip()
        Dim web As New HTMLTemplate
        Assert.Equal(New Size(65, 65), web.Icon.Size)
        Assert.Contains("var url='http://www.vendor.example';", web.RemoveMeta)
        Using box As New RichTextBox With {.Rtf = web.RTF}
            Assert.Contains("<title> Instruction Name </title>", box.Text)
            Assert.DoesNotContain("#meta#", box.Text)
        End Using
        Dim ed As MultiMediaTemplate.MultiMediaTemplateEditor = web.Editor
        ed.UpdateControls()
        Assert.Equal({"Instruction Name", "http://www.vendor.example"}, {ed.txtName.Text, ed.txtUrl.Text})
        ed.txtName.Text = "Lesson 1"
        Assert.Equal("Lesson 1", HTML.GetTitle(ed.HTML).Trim)
        Assert.Equal("Web", RoundTrip(web).Name)

        AddHandler MultiMediaTemplate.GetEditor, AddressOf SupplyEditor
        Try
            Assert.Same(GetType(FlashTemplate), New FlashTemplate().Editor.Template.GetType)
        Finally
            RemoveHandler MultiMediaTemplate.GetEditor, AddressOf SupplyEditor
        End Try
        Assert.Null(New VideoTemplate().Editor)

        Dim tang As New TangTemplate
        tang.Editor.UpdateControls()
        Assert.Equal("Url to .tang file", tang.Editor.txtUrl.Text)
        For Each t As MultiMediaTemplate In {New FlashTemplate, New VideoTemplate, New AudioTemplate, tang}
            Dim back As MultiMediaTemplate = RoundTrip(t)
            Assert.Equal({t.Name, t.GetType.Name}, {back.Name, back.GetType.Name})
            Assert.Equal(t.Icon.Size, back.Icon.Size)
        Next
    End Sub

    <Fact>
    Public Sub FormTemplateSnapshotsAFormAndPaintsItsPreview()
        Dim tb As New TextBox With {.Name = "answer", .Text = "1250.00", .Location = New Point(5, 5), .Font = New Font(FontFamily.GenericSansSerif, 14)}
        Dim cb As New CheckBox With {.Name = "sure", .Checked = True, .Location = New Point(5, 40)}
        Dim ft As New FormTemplate With {.Name = "Quiz", .PreferredSize = New Size(120, 80)}
        Dim s As SimulationTemplateControl
        ' The design form is on screen when its controls are taken, so the text box has its text
        ' selected.
        Using f As New Form
            f.Controls.AddRange({tb, cb})
            f.Show()
            Application.DoEvents()
            ft.Controls.Add(New FormTemplateControl(tb))
            ft.Controls.Add(New FormTemplateControl(cb))
            s = SimulationTemplateControl.FromXML(New SimulationTemplateControl(tb).ToXML)
        End Using
        ft.ScoringStates.Add(5, "half")
        ft.ScoringStates.Add(10, "all")
        Dim back As FormTemplate = FormTemplate.FromXML(ft.ToXML)
        Assert.Equal("Quiz", back.Name)
        Assert.Equal(10, back.MaxScore)
        Dim answer As Control = back.ControlFromID(ft.Controls(0).ID).GetControl()
        Assert.Equal("1250.00", answer.Text)
        Assert.Equal(14, answer.Font.Size)
        Assert.True(CType(back.ControlFromID(ft.Controls(1).ID).GetControl(), CheckBox).Checked)

        ' The caller reads Image, which starts drawing it, and reads it again on LoadImageComplete.
        Dim done As New Threading.ManualResetEvent(False)
        Dim loaded As FormTemplate.LoadImageCompleteEventHandler = Sub() done.Set()
        AddHandler FormTemplate.LoadImageComplete, loaded
        Dim started As Image = back.Image
        Assert.True(done.WaitOne(20000))
        RemoveHandler FormTemplate.LoadImageComplete, loaded
        Dim preview As Bitmap = CType(back.Image, Bitmap)
        Assert.Equal(New Size(120, 80), preview.Size)
        Assert.Equal(Color.White.ToArgb, preview.GetPixel(110, 75).ToArgb)
        ' The text box's text is drawn inside its bounds.
        Assert.Contains(Enumerable.Range(5, 100).SelectMany(Function(x) Enumerable.Range(5, 25).Select(Function(y) preview.GetPixel(x, y))), Function(p) p.GetBrightness < 0.5)

        Assert.Equal({"1250.00", "14"}, {s.GetControl().Text, s.GetControl().Font.Size.ToString})

        ' The events seeded for a control are ones it has.
        For Each c As Control In New Control() {cb, New RadioButton, New ListBox, New ComboBox}
            For Each seeded As FormTemplateControlEvent In New FormTemplateControlEventCollection(c)
                Assert.NotNull(c.GetType.GetEvent(seeded.Name))
            Next
        Next
        ' An event's data is read back when it is a value the project writes there, and not otherwise.
        Dim ev As New FormTemplateControl With {.Name = "go"}
        ev.Events.Add(New FormTemplateControlEvent("Click", 0) With {.Data = "next"})
        Assert.Equal("next", FormTemplateControl.FromXML(ev.ToXML).Events.Single.Data)
        ev.Events(0).Data = New Version(1, 2)
        Assert.Empty(FormTemplateControl.FromXML(ev.ToXML).Events)
    End Sub
End Class
