' Defines two built-in multimedia templates and a form template that describes a form as a list of
' control descriptions plus scoring states. The Tang template stores its content as a short markup
' string holding a title and a url. Its editor rebuilds that string from two text boxes and parses
' it back into them, with a flag that stops the two directions from triggering each other. The web
' template builds a scaled icon and a redirect page. FormTemplate renders a preview image on a
' background thread the first time Image is read, then raises a shared event. It writes its own
' XML and reads either that format or, when the root has no Version attribute, the base
' serializer's format.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Drawing.Drawing2D

Namespace Templates
    <System.Serializable()> Public Class TangTemplate
        Inherits MultiMediaTemplate

        Public Sub New()
            MyBase.Icon = My.Resources.Head_s
            MyBase.Name = "TutorAuthor NG Content"
            ' The default content holds the two elements that UpdateControls reads back, the title
            ' and the url.
            MyBase.HTML = "<title>Instruction Name</title><url>Url to .tang file</url>"
            Me.Scoring = True
        End Sub

        ''' <summary>
        ''' Created on first access and cached. It is not serialized, so a deserialized template
        ''' builds a fresh editor.
        ''' </summary>
        <NonSerialized()> Private _Editor As MultiMediaTemplateEditor = Nothing
        Public Overrides ReadOnly Property Editor() As MultiMediaTemplateEditor
            Get
                If _Editor Is Nothing Then
                    _Editor = New TangTemplateEditor(Me)
                End If
                Return _Editor
            End Get
        End Property
        ''' <summary>
        ''' The RichTextBox only converts between plain text and RTF. The getter loads HTML as text
        ''' and returns its RTF. The setter parses the RTF and stores only the plain text in HTML,
        ''' so formatting is dropped.
        ''' </summary>
        <NonSerialized()> Private _RTF As New RichTextBox
        Public Overrides Property RTF() As String
            Get
                _RTF.Text = Me.HTML
                Return _RTF.Rtf
            End Get
            Set(ByVal value As String)
                _RTF.Rtf = value
                Me.HTML = _RTF.Text
            End Set
        End Property
        Public Overrides ReadOnly Property BuiltIn() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Class TangTemplateEditor
            Inherits MultiMediaTemplateEditor


            Private _Parent As TangTemplate = Nothing
            Public Sub New(ByVal parent As TangTemplate)
                MyBase.New(parent)
                Me._Parent = parent
                ' Hides the view-source link; this content is edited only through the name and url
                ' boxes.
                Me.llblViewSoruce.Visible = False
            End Sub

            ''' <summary>
            ''' Set by UpdateControls while it fills the text boxes, so their TextChanged events do
            ''' not rebuild the content from fields that are only partly updated.
            ''' </summary>
            Private _NoLoop As Boolean = False
            Protected Overrides Sub txt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
                If Me._NoLoop Then Exit Sub
                Dim rtf As New RichTextBox
                ' For example, name "Intro" and url "a.tang" give
                ' "<title>Intro</title><Url>a.tang</Url>".
                rtf.Text = "<title>" & Me.txtName.Text & "</title><Url>" & Me.txtUrl.Text & "</Url>"
                ' The text is converted to RTF first because the editor's Rtf property takes RTF,
                ' not plain text.
                Me.Rtf = rtf.Rtf
                rtf.Dispose()
            End Sub

            ''' <summary>
            ''' Does the reverse of txt_TextChanged: it parses the stored content back into the two
            ''' boxes while _NoLoop blocks the rebuild.
            ''' </summary>
            Public Overrides Sub UpdateControls()
                Me._NoLoop = True
                Me.txtName.Text = RalsaVia.Classes.HTML.GetTitle(Me.HTML)
                Me.txtUrl.Text = RalsaVia.Classes.HTML.GetElement(Me.HTML, "url")
                Me._NoLoop = False
            End Sub

        End Class
    End Class
    <System.Serializable()> Public Class HTMLTemplate
        Inherits MultiMediaTemplate

        Public Sub New()
            ' The icon height is fixed at 65 pixels and the width is scaled to keep the aspect
            ' ratio. For example, a 100x130 image gives (65/130)*100 = 50 pixels wide.
            Me.Icon = New System.Drawing.Bitmap(My.Resources.Blank, (65 / My.Resources.Blank.Height) * My.Resources.Blank.Width, 65)
            Dim g As Graphics = Graphics.FromImage(Me.Icon)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Overlays a 24x24 help image at (24,34), then draws a translucent dark 21x21 ring at
            ' (25,35) around it.
            g.DrawImage(My.Resources.help_icon1, New Rectangle(24, 34, 24, 24))
            g.DrawEllipse(New System.Drawing.Pen(Color.FromArgb(100, 0, 0, 0)), New Rectangle(25, 35, 21, 21))
            g.Dispose()
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("<html>")
            sb.AppendLine("    <head>")
            ' The #meta#...#/meta# markers surround the editable defaults. The script reads the
            ' url value and sends the window to it.
            sb.AppendLine("        <title> #meta#Instruction Name#/meta# </title>")
            sb.AppendLine("    </head>")
            sb.AppendLine("    <body class=""b"">")
            sb.AppendLine("        <script>")
            sb.AppendLine("            var url='#meta#http://www.vendor.example#/meta#';")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("            window.location=url;")
            sb.AppendLine("        </script>")
            sb.AppendLine("        <style>")
            sb.AppendLine("             body.b{margin:0;padding:0;overflow:hidden}")
            sb.AppendLine("        </style>")
            sb.AppendLine("    </body>")
            sb.AppendLine("<html>")
            Me.Html = sb.ToString
            MyBase.Name = "Web"

        End Sub
        Public Overrides ReadOnly Property BuiltIn() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class


    <System.Serializable()> Public Class FormTemplate
        Inherits Classes.XMLSerializer(Of FormTemplate)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The event is Shared, so handlers receive completions from every FormTemplate; the sender
        ''' tells which template finished.
        ''' </summary>
        Public Shared Event LoadImageComplete(ByVal sender As Object, ByVal e As System.EventArgs)


        Private _Controls As New List(Of FormTemplateControl)
        Public ReadOnly Property Controls() As List(Of FormTemplateControl)
            Get
                Return Me._Controls
            End Get
        End Property
        Private _Name As String = ""
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                Me._Name = value

            End Set
        End Property

        ''' <summary>
        ''' Not serialized. Setting it discards the cached image, so the next read of Image renders
        ''' again with or without the scoring overlays.
        ''' </summary>
        <System.NonSerialized()> Private _ImageShowScoring As Boolean = False
        Public Property ImageShowScoring() As Boolean
            Get
                Return Me._ImageShowScoring
            End Get
            Set(ByVal value As Boolean)
                Me._ImageShowScoring = value
                If Not Me._Image Is Nothing Then
                    Me._Image = Nothing
                End If
            End Set
        End Property
        <System.NonSerialized()> Private _Image As Image = Nothing
        ''' <summary>
        ''' On a first read this starts the background render and usually returns Nothing. Callers
        ''' get the finished image by reading again after LoadImageComplete.
        ''' </summary>
        Public ReadOnly Property Image() As Image
            Get
                If Me._Image Is Nothing Then
                    Me.LoadImage()
                End If
                Return Me._Image
            End Get
        End Property
        Private _PreferredSize As New Size
        Public Property PreferredSize() As Size
            Get
                Return Me._PreferredSize
            End Get
            Set(ByVal value As Size)
                Me._PreferredSize = value
            End Set
        End Property
        Private _BackColour As Color = Color.White
        Public Property BackColour() As Color
            Get
                Return Me._BackColour
            End Get
            Set(ByVal value As Color)
                Me._BackColour = value
            End Set
        End Property
        Private _ScoringAwardPercentage As Boolean = False
        Public Property ScoringAwardPercentage() As Boolean
            Get
                Return Me._ScoringAwardPercentage
            End Get
            Set(ByVal value As Boolean)
                Me._ScoringAwardPercentage = value
            End Set
        End Property
        Private _ScoringStates As New Dictionary(Of Integer, String)
        Public Property ScoringStates() As Dictionary(Of Integer, String)
            Get
                ' Recreates the dictionary when it has been set to Nothing, so callers never see a
                ' null collection.
                If Me._ScoringStates Is Nothing Then Me._ScoringStates = New Dictionary(Of Integer, String)
                Return Me._ScoringStates
            End Get
            Set(ByVal value As Dictionary(Of Integer, String))
                Me._ScoringStates = value
            End Set
        End Property
        <System.NonSerialized()> Private _Loading As Boolean = False
        ''' <summary>
        ''' _Loading keeps repeated reads of Image during a render from starting more threads.
        ''' </summary>
        Public Sub LoadImage()
            If Me._Loading Then Exit Sub
            Me._Loading = True
            Dim t As New System.Threading.Thread(AddressOf _LoadImage)
            t.Start()
        End Sub
        Private Sub _LoadImage()
            Try
                ' The bitmap takes its size from PreferredSize. A zero width or height makes the
                ' Bitmap constructor throw, which the Catch absorbs, so _Image stays Nothing.
                Dim img As New Bitmap(Me.PreferredSize.Width, Me.PreferredSize.Height)
                ' A plain host control stands in for the form; each control is added to it and the
                ' host is painted into the bitmap.
                Dim c As New Control
                c.Size = New Size(Me.PreferredSize.Width, Me.PreferredSize.Height)
                c.BackColor = Me.BackColour
                For Each fc As FormTemplateControl In Me.Controls
                    Dim ctrl As Control = fc.GetControl(True)
                    If Not ctrl Is Nothing Then c.Controls.Add(ctrl)
                    ' Uses reflection to clear the private _GetControl field on each description
                    ' right after its control has been added to the host.
                    GetType(FormTemplateControl).GetField("_GetControl", System.Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(fc, Nothing)
                Next
                Dim g As Graphics = Graphics.FromImage(img)
                Classes.[Shared].PaintControl(g, c)
                Dim sf As New System.Drawing.StringFormat
                sf.LineAlignment = StringAlignment.Center

                For Each fc As FormTemplateControl In Me.Controls
                    Dim ctrl As Control = fc.GetControl(False)
                    ' Only drop-down-list combo boxes have their text drawn over the painted
                    ' image, inset 2 pixels and centred vertically.
                    If TypeOf ctrl Is ComboBox Then
                        If CType(ctrl, ComboBox).DropDownStyle = ComboBoxStyle.DropDownList Then
                            Dim r As System.Drawing.Rectangle = ctrl.Bounds
                            r.Inflate(-2, -2)
                            g.DrawString(ctrl.Text, ctrl.Font, New System.Drawing.SolidBrush(ctrl.ForeColor), r, sf)
                        End If
                    End If

                    ' The scoring overlay is a rounded rectangle on the control's bounds, built
                    ' from four arcs in 4x4 corner boxes and closed into one path.
                    If Not ctrl Is Nothing AndAlso Me.ImageShowScoring Then
                        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        Dim gp As New Drawing2D.GraphicsPath
                        gp.AddArc(New Rectangle(ctrl.Bounds.Location, New Size(4, 4)), 180, 90)
                        gp.AddArc(New Rectangle(New Point(ctrl.Right - 5, ctrl.Top), New Size(4, 4)), 270, 90)
                        gp.AddArc(New Rectangle(New Point(ctrl.Right - 5, ctrl.Bottom - 5), New Size(4, 4)), 0, 90)
                        gp.AddArc(New Rectangle(New Point(ctrl.Left, ctrl.Bottom - 5), New Size(4, 4)), 90, 90)
                        gp.CloseFigure()
                        ' Ignored controls get a red fill at alpha 75 and a 2-pixel outline at
                        ' alpha 200. Other controls get the same in green, except labels, picture
                        ' boxes and buttons, which get no overlay.
                        If fc.ScoringInclusion = eFormTemplateControlScoringInclusion.Ignore Then
                            g.FillPath(New SolidBrush(Color.FromArgb(75, 150, 0, 0)), gp)
                            g.DrawPath(New Pen(Color.FromArgb(200, 150, 0, 0), 2), gp)
                        Else
                            If Not (TypeOf ctrl Is Global.System.Windows.Forms.Label OrElse _
                                    TypeOf ctrl Is Global.System.Windows.Forms.PictureBox OrElse _
                                    TypeOf ctrl Is Global.System.Windows.Forms.Button) Then
                                g.FillPath(New SolidBrush(Color.FromArgb(75, 0, 150, 0)), gp)
                                g.DrawPath(New Pen(Color.FromArgb(200, 0, 150, 0), 2), gp)
                            End If
                        End If
                    End If
                Next
                sf.Dispose()
                g.Dispose()

                c.Dispose()
                ' The image is published only after rendering completes; on an exception the
                ' earlier value stays.
                Me._Image = img
            Catch : End Try
            ' The flag is cleared and the event raised on failure too, so waiting callers are
            ' always notified and a later read can retry.
            Me._Loading = False
            RaiseEvent LoadImageComplete(Me, New System.EventArgs)
        End Sub

        ''' <summary>
        ''' Returns the highest scoring-state key, with a floor of 0. For example, keys {-1, 3, 10}
        ''' give 10; no keys or only negative keys give 0.
        ''' </summary>
        Public Function MaxScore() As Integer
            Dim i As Integer = 0
            For Each key As Integer In Me.ScoringStates.Keys
                If key > i Then
                    i = key
                End If
            Next
            Return i
        End Function
        ''' <summary>
        ''' Linear search that returns the first control with a matching ID, or Nothing if there is
        ''' none.
        ''' </summary>
        Public Function ControlFromID(ByVal ID As Guid) As FormTemplateControl
            For Each ctrl As FormTemplateControl In Me.Controls
                If ctrl.ID = ID Then
                    Return ctrl
                End If
            Next
            Return Nothing
        End Function
        Public Overrides Function ToXML() As String
            ' Name and the flag pass through EncodeName so characters such as spaces survive as
            ' attribute text. Size is written as "width,height" and the colour as its signed ARGB
            ' integer, for example -1 for white.
            Dim str As String = "<FormTemplate Version=""1"" Name=""" & Xml.XmlConvert.EncodeName(Me.Name) & """ ScoringAwardPercentage=""" & Xml.XmlConvert.EncodeName(Me.ScoringAwardPercentage.ToString) & """ PreferredSize=""" & Me.PreferredSize.Width.ToString & "," & Me.PreferredSize.Height.ToString & """ BackColour=""" & Me.BackColour.ToArgb.ToString & """>"
            str &= "<ScoringStates>"
            For Each key As Integer In Me.ScoringStates.Keys
                str &= "<ScoringState Score=""" & key.ToString & """>"
                ' State text is inserted as raw inner XML; FromXML reads it back through InnerXml.
                str &= Me.ScoringStates(key)
                str &= "</ScoringState>"
            Next
            str &= "</ScoringStates>"
            str &= "<Controls>"
            For Each ctrl As FormTemplateControl In Me.Controls
                str &= ctrl.ToXML
            Next
            str &= "</Controls>"
            str &= "</FormTemplate>"
            Return str

        End Function
        ''' <summary>
        ''' Shadows the base FromXML. A Version attribute on the root selects the format written by
        ''' ToXML; otherwise the text goes to the base serializer.
        ''' </summary>
        Public Shared Shadows Function FromXML(ByVal x As String) As FormTemplate
            Dim doc As New XmlDocument
            Try
                doc.LoadXml(x)
                If Not doc.DocumentElement.Attributes Is Nothing AndAlso Not doc.DocumentElement.Attributes("Version") Is Nothing Then
                    Dim ft As New FormTemplate
                    Try
                        ' Each attribute is read in its own Try, so a missing or malformed value
                        ' leaves that property at its default.
                        ft.PreferredSize = New Size(CInt(doc.DocumentElement.Attributes("PreferredSize").Value.Split(","c)(0)), CInt(doc.DocumentElement.Attributes("PreferredSize").Value.Split(","c)(1)))
                    Catch : End Try
                    Try
                        ft.Name = Xml.XmlConvert.DecodeName(doc.DocumentElement.Attributes("Name").Value)
                    Catch : End Try
                    Try
                        ft.ScoringAwardPercentage = CBool(Xml.XmlConvert.DecodeName(doc.DocumentElement.Attributes("ScoringAwardPercentage").Value))
                    Catch : End Try
                    Try
                        ft.BackColour = Color.FromArgb(CInt(doc.DocumentElement.Attributes("BackColour").Value))
                    Catch : End Try
                    Try
                        Dim Score As Integer
                        For Each node As XmlNode In doc.DocumentElement.SelectSingleNode("ScoringStates").ChildNodes
                            Try
                                Score = CInt(node.Attributes("Score").Value)
                                ' A duplicate score makes Add throw; the Catch skips it and keeps
                                ' the first entry.
                                ft.ScoringStates.Add(Score, node.InnerXml)
                            Catch : End Try
                        Next
                    Catch : End Try
                    Try
                        For Each node As XmlNode In doc.DocumentElement.SelectSingleNode("Controls").ChildNodes
                            Try
                                ' Each control is parsed on its own, so one bad entry is skipped
                                ' without losing the rest.
                                ft.Controls.Add(FormTemplateControl.FromXML(node.OuterXml))
                            Catch : End Try
                        Next
                    Catch : End Try
                    Return ft
                Else
                    ' Used for documents whose root has no Version attribute, handing the text to
                    ' the generic XML serializer.
                    Return Classes.XMLSerializer(Of FormTemplate).FromXML(x)
                End If
            Catch
            Finally
                doc = Nothing
                GC.Collect()
            End Try
            ' Reached when LoadXml or the base serializer throws, for example on text that is not
            ' well-formed XML.
            Return Nothing
        End Function
    End Class
End Namespace
