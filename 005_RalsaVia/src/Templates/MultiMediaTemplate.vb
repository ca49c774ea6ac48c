' Defines reusable media templates, each holding a small HTML page whose editable spots are
' wrapped in #meta# and #/meta# markers, plus a WinForms editor control for filling those spots
' in. The RTF getter turns the marked HTML into coloured rich text once and caches it, and the RTF
' setter turns rich text back into plain HTML. The nested editor reads that RTF, shows the page
' title and the JavaScript url value in two text boxes, and writes typed values back into a hidden
' RichTextBox. It then publishes the result as new RTF through the RTFChanged event. The derived
' templates supply ready-made pages. Two of them get their editor from whoever handles the shared
' GetEditor event.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports RalsaVia.Classes
Namespace Templates
    ''' <summary>
    ''' Serializable template whose Html and RTF hold the same page in two forms. The editor is
    ''' excluded from serialization, so it is rebuilt lazily after the template is deserialized.
    ''' </summary>
    <Serializable()> Public Class MultiMediaTemplate
        Inherits Template
        ''' <summary>
        ''' Raw page source, which may still contain #meta# and #/meta# markers around editable
        ''' text.
        ''' </summary>
        Dim _Html As String = ""
        Dim _Icon As Image = Nothing
        ''' <summary>
        ''' Cached rich-text form of the page. An empty string means "not built yet", and the RTF
        ''' getter rebuilds it from Html.
        ''' </summary>
        Dim _RTF As String = ""
        ''' <summary>
        ''' Kept out of serialization because a Control cannot be serialized. The Editor property
        ''' recreates it on demand.
        ''' </summary>
        <NonSerialized()> Dim _Editor As MultiMediaTemplateEditor = Nothing
        Dim _Scoring As Boolean = False
        Public Property Html() As String
            Get
                Return _Html
            End Get
            Set(ByVal value As String)
                _Html = value
            End Set
        End Property
        Public Property Icon() As Image
            Get
                Return _Icon
            End Get
            Set(ByVal value As Image)
                _Icon = value
            End Set
        End Property
        ''' <summary>
        ''' Lets built-in subclasses report True; templates of this base type report False.
        ''' </summary>
        Public Overridable ReadOnly Property BuiltIn() As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Overridable so subclasses can change how the rich text is produced or stored.
        ''' </summary>
        Public Overridable Property RTF() As String
            Get
                ' Builds the RTF only once: after the first build, _RTF is non-empty and is
                ' returned unchanged until the setter replaces it.
                If _RTF = "" AndAlso Html <> "" Then

                    ' Maps the start of each marked span in the marker-free text to that span's
                    ' length.
                    Dim RTFMetaCodePoints As New Dictionary(Of Integer, Integer)
                    Dim strHtml As String = Html
                    Dim index As Integer = 0
                    ' Each pass removes one #meta# opener and its following closer, so IndexOf
                    ' always finds the next remaining pair.
                    Dim i As Integer = strHtml.IndexOf("#meta#")
                    Dim c As Integer = 0
                    While i <> -1
                        ' Counts carriage returns up to the marker, and the key is shifted left by
                        ' that count. The RichTextBox holds the text with one character per line
                        ' break, so positions taken from the CRLF source would otherwise drift by
                        ' one per line.
                        For z As Integer = index To i
                            If strHtml.Substring(z, 1) = vbCr Then c += 1
                        Next
                        ' The opener is cut first, so t below is already measured in the shortened
                        ' string, and t - i is the span length. Example: "<title>
                        ' #meta#Name#/meta# </title>" gives i = 8; after the cut, t = 12, so the
                        ' span is 4 characters ("Name") starting at 8.
                        strHtml = strHtml.Substring(0, i) & strHtml.Substring(i + "#meta#".Length)
                        Dim t As Integer = strHtml.IndexOf("#/meta")
                        If t <> -1 Then
                            strHtml = strHtml.Substring(0, t) & strHtml.Substring(t + "#/meta#".Length)
                            ' A closer that is never found leaves that span unrecorded, so its
                            ' text stays in the plain grey style.
                            If Not RTFMetaCodePoints.ContainsKey(i) Then RTFMetaCodePoints.Add(i - c, t - i)
                        End If
                        ' Remembers where this marker was so the next pass counts only the
                        ' carriage returns that follow it.
                        index = i
                        i = strHtml.IndexOf("#meta#")
                    End While

                    ' A temporary, never-shown RichTextBox is used only to produce RTF markup; it
                    ' is disposed right after.
                    Dim box As New RichTextBox
                    ' Body text is grey at 10 points plus the user's size adjustment; marked spans
                    ' below become blue, bold and 2 points larger.
                    box.Font = New Font(FontPicker.FontName, 10 + FontPicker.FontSizeAdjust)

                    box.ForeColor = Color.FromArgb(120, 120, 120)
                    box.Text = strHtml
                    For Each spos As Integer In RTFMetaCodePoints.Keys
                        box.Select(spos, RTFMetaCodePoints.Item(spos))
                        box.SelectionColor = Color.FromArgb(50, 100, 150)
                        box.SelectionFont = New Font(FontPicker.FontName, 12 + FontPicker.FontSizeAdjust, FontStyle.Bold)
                    Next
                    ' Caches the result so later reads skip the whole conversion.
                    _RTF = box.Rtf
                    box.Dispose()
                End If
                Return _RTF
            End Get
            Set(ByVal value As String)
                ' Keeps the supplied RTF as the cache and derives Html from its plain text. Html
                ' produced this way no longer carries #meta# markers, so the markers exist only in
                ' the original source.
                _RTF = value
                Dim box As New RichTextBox
                box.Rtf = value
                Html = box.Text
                box.Dispose()
            End Set
        End Property
        ''' <summary>
        ''' Lazily creates one editor per template instance and reuses it on later reads.
        ''' </summary>
        Public Overridable ReadOnly Property Editor() As MultiMediaTemplateEditor
            Get
                If _Editor Is Nothing Then _Editor = New MultiMediaTemplateEditor(Me)
                Return _Editor
            End Get
        End Property
        Public Property Scoring() As Boolean
            Get
                Return _Scoring
            End Get
            Set(ByVal value As Boolean)
                _Scoring = value
            End Set
        End Property
        ''' <summary>
        ''' Shared across all instances. A handler supplies an editor for the passed template
        ''' through the ByRef argument, and with no handler the argument stays Nothing.
        ''' </summary>
        Public Shared Event GetEditor(ByVal t As MultiMediaTemplate, ByRef e As MultiMediaTemplateEditor)
        ''' <summary>
        ''' Returns the page with every marker removed but the enclosed text kept, for example
        ''' "&lt;title&gt; #meta#Name#/meta# &lt;/title&gt;" becomes "&lt;title&gt; Name
        ''' &lt;/title&gt;".
        ''' </summary>
        Public Function RemoveMeta() As String
            Return Html.Replace("#meta#", "").Replace("#/meta#", "")
        End Function
        ''' <summary>
        ''' Raises GetEditor and returns whatever a handler stored, or Nothing if no handler set it.
        ''' </summary>
        Protected Function OnGetEditor() As MultiMediaTemplateEditor
            Dim editor As MultiMediaTemplateEditor = Nothing
            RaiseEvent GetEditor(Me, editor)
            Return editor
        End Function
        ''' <summary>
        ''' Editor control that keeps its own working RTF copy and only pulls the parent's RTF while
        ''' its copy is empty. Hosts listen to RTFChanged to receive edits and to EditSource for the
        ''' "Edit Source" link.
        ''' </summary>
        Public Class MultiMediaTemplateEditor
            Inherits Control
            ''' <summary>
            ''' Protected so derived editors can add their own controls to the same panel.
            ''' </summary>
            Protected _pnlControls As New Panel
            Private _picIcon As New PictureBox
            Private _lblTitle As New Label
            Private _lblSubTitle As New Label
            Private _lblName As New Label
            Private _lblUrl As New Label
            ''' <summary>
            ''' Set while UpdateControls fills the text boxes, so the TextChanged handlers do not
            ''' write the same values straight back into the document.
            ''' </summary>
            Private _NoLoop As Boolean = False
            ''' <summary>
            ''' Tracks edits made by the user. Programmatic refreshes leave it False, as
            ''' txt_TextChanged explains.
            ''' </summary>
            Private _blnChanged As Boolean = False

            Private _txtName As New TextBox
            Private _txtUrl As New TextBox
            Private _llblViewSoruce As New LinkLabel
            ''' <summary>
            ''' Hidden working document. Reading the HTML property reloads it from RTF, and
            ''' txt_TextChanged then edits it in place by selection.
            ''' </summary>
            Private _HTML As New RichTextBox
            ''' <summary>
            ''' The editor's own RTF copy. An empty string makes the getter fall back to the parent
            ''' template's RTF.
            ''' </summary>
            Private _RTF As String = ""
            Private _Parent As MultiMediaTemplate = Nothing
            Public ReadOnly Property txtName() As TextBox
                Get
                    Return _txtName
                End Get
            End Property

            Public ReadOnly Property txtUrl() As TextBox
                Get
                    Return _txtUrl
                End Get
            End Property
            Public Property Changed() As Boolean
                Get
                    Return _blnChanged
                End Get
                Set(ByVal Value As Boolean)
                    _blnChanged = Value
                End Set
            End Property

            Public ReadOnly Property llblViewSoruce() As LinkLabel
                Get
                    Return _llblViewSoruce
                End Get
            End Property

            ''' <summary>
            ''' Reading this has a side effect: it overwrites the hidden box with the current RTF.
            ''' Positions found in the returned text therefore index straight into _HTML.
            ''' </summary>
            Public ReadOnly Property HTML() As String
                Get
                    _HTML.Rtf = RTF
                    Return _HTML.Text
                End Get
            End Property
            ''' <summary>
            ''' The optional Update flag lets a caller store new RTF without refreshing the text
            ''' boxes. The RTFChanged event is raised either way.
            ''' </summary>
            Public Property RTF(Optional ByVal Update As Boolean = True) As String
                Get
                    ' Copies the parent's RTF once. After that, edits live only in this editor
                    ' until a host takes them from RTFChanged.
                    If _RTF = "" AndAlso _Parent IsNot Nothing Then
                        _RTF = _Parent.RTF
                    End If
                    Return _RTF
                End Get
                Set(ByVal value As String)
                    _RTF = value
                    ' Refreshing is skipped when the change came from the text boxes themselves,
                    ' which avoids rewriting the box the user is typing in.
                    If Update Then UpdateControls()
                    RaiseEvent RTFChanged(Me, New EventArgs)
                End Set
            End Property
            Public ReadOnly Property Template() As MultiMediaTemplate
                Get
                    Return _Parent
                End Get
            End Property
            ''' <summary>
            ''' Lays out a fixed 400 by 150 panel. The icon box is only sized and filled when the
            ''' parent has an icon, but it is always added, so the title and subtitle still start at
            ''' its right edge.
            ''' </summary>
            Public Sub New(ByVal Parent As MultiMediaTemplate)
                _Parent = Parent
                Size = New Size(400, 150)
                _pnlControls.SetBounds(0, 0, Width, Height)
                ' With no anchoring, the panel keeps its size and position when the control is
                ' resized.
                _pnlControls.Anchor = AnchorStyles.None
                Controls.Add(_pnlControls)

                _picIcon.Location = New Point(10, 10)
                If Not _Parent.Icon Is Nothing Then
                    _picIcon.Width = 50
                    _picIcon.Height = 50
                    _picIcon.BackgroundImage = _Parent.Icon
                    _picIcon.BackgroundImageLayout = ImageLayout.Zoom
                End If
                _pnlControls.Controls.Add(_picIcon)

                ' The title is built from the template's Name, so for example "Video" shows "Video
                ' Instruction".
                _lblTitle.Text = _Parent.Name & " Instruction"
                _lblTitle.Font = New Font(FontPicker.FontName, 12)
                _lblTitle.Location = New Point(_picIcon.Right + 10, 10)
                _lblTitle.Width = 300
                _pnlControls.Controls.Add(_lblTitle)

                _lblSubTitle.Text = "Please complete the fields below"
                _lblSubTitle.ForeColor = Color.FromArgb(100, 100, 100)
                _lblSubTitle.Font = New Font(FontPicker.FontName, 8.25!)
                _lblSubTitle.Location = New Point(_picIcon.Right + 10, 30)
                _lblSubTitle.Width = 300
                _pnlControls.Controls.Add(_lblSubTitle)
                _lblSubTitle.BringToFront()

                _lblName.Text = "Name"
                _lblName.Location = New Point(20, 70)
                _lblName.ForeColor = Color.FromArgb(100, 100, 100)
                _lblName.Font = New Font(FontPicker.FontName, 9)
                _pnlControls.Controls.Add(_lblName)

                _txtName.Location = New Point(70, 67)
                _txtName.Font = New Font(FontPicker.FontName, 10)
                _txtName.Width = 300
                _pnlControls.Controls.Add(_txtName)
                _txtName.BringToFront()
                ' Both text boxes share one handler, so any keystroke in either box rewrites both
                ' the title and the url in the working document.
                AddHandler _txtName.TextChanged, AddressOf txt_TextChanged

                _lblUrl.Text = "URL"
                _lblUrl.Location = New Point(20, 100)
                _lblUrl.ForeColor = Color.FromArgb(100, 100, 100)
                _lblUrl.Font = New Font(FontPicker.FontName, 9)
                _pnlControls.Controls.Add(_lblUrl)

                _txtUrl.Location = New Point(70, 97)
                _txtUrl.Font = New Font(FontPicker.FontName, 10)
                _txtUrl.Width = 300
                _pnlControls.Controls.Add(_txtUrl)
                _txtUrl.BringToFront()
                AddHandler _txtUrl.TextChanged, AddressOf txt_TextChanged

                _llblViewSoruce.Text = "Edit Source"
                ' Right-aligns the link roughly under the end of the URL box.
                _llblViewSoruce.Location = New Point(_txtUrl.Right - 65, 125)
                _llblViewSoruce.Font = New Font(FontPicker.FontName, 8)
                _llblViewSoruce.LinkColor = Color.FromArgb(50, 100, 150)
                _llblViewSoruce.LinkBehavior = LinkBehavior.HoverUnderline
                _pnlControls.Controls.Add(_llblViewSoruce)
                _llblViewSoruce.BringToFront()
                ' The editor does not open a source view itself; it only raises EditSource for its
                ' host to act on.
                AddHandler _llblViewSoruce.Click, AddressOf llbl_Click

            End Sub
            ''' <summary>
            ''' Fills both boxes from the current document, guarded by _NoLoop. Overridable so
            ''' derived editors can refresh extra fields the same way.
            ''' </summary>
            Public Overridable Sub UpdateControls()
                _NoLoop = True
                _txtUrl.Text = RalsaVia.Classes.HTML.GetJavascriptVariable("url", HTML).Replace("'", "").Trim
                _txtName.Text = RalsaVia.Classes.HTML.GetTitle(HTML).Trim
                _NoLoop = False
            End Sub

            Public Event RTFChanged(ByVal sender As Object, ByVal e As EventArgs)

            ''' <summary>
            ''' Each time the editor is shown, it reloads the fields, focuses Name and re-applies
            ''' them to the document.
            ''' </summary>
            Private Sub Me_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
                If Me.Visible Then
                    UpdateControls()
                    _txtName.Focus()
                    ' Passing Nothing for sender and e re-applies the current values without
                    ' marking the editor as changed.
                    txt_TextChanged(Nothing, Nothing)
                End If
            End Sub
            ''' <summary>
            ''' Replaces the current title text and the url literal in the working document with the
            ''' box contents, then stores the result as RTF without refreshing the boxes.
            ''' </summary>
            Protected Overridable Sub txt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
                If _NoLoop Then Exit Sub
                ' Calling HTML here also reloads _HTML from RTF, so every edit starts from the
                ' last stored document rather than from earlier, unsaved selections.
                Dim index As Integer = RalsaVia.Classes.HTML.GetTitleIndex(HTML)
                Dim Word As String = RalsaVia.Classes.HTML.GetTitle(HTML)
                If index <> -1 Then
                    ' The selected range is restyled before it is replaced, so the inserted text
                    ' takes on the highlight style.
                    _HTML.Select(index, Word.Length)
                    _HTML.SelectionColor = Color.FromArgb(50, 100, 150)
                    _HTML.SelectionFont = New Font(FontPicker.FontName, 12 + FontPicker.FontSizeAdjust, FontStyle.Bold)
                    ' Pads the name with spaces, matching the "<title> Name </title>" spacing of
                    ' the built-in pages so that UpdateControls' Trim gives back the typed name.
                    _HTML.SelectedText = " " & txtName.Text & " "
                End If
                ' Reads _HTML.Text rather than HTML, because the title replacement above has
                ' already shifted positions in the working document.
                Word = RalsaVia.Classes.HTML.GetJavascriptVariable("url", _HTML.Text).Replace("\", "\\")
                index = RalsaVia.Classes.HTML.GetJavascriptVariableIndex("url", _HTML.Text)
                If index <> -1 Then
                    _HTML.Select(index, Word.Length)
                    _HTML.SelectionColor = Color.FromArgb(50, 100, 150)
                    _HTML.SelectionFont = New Font(FontPicker.FontName, 12 + FontPicker.FontSizeAdjust, FontStyle.Bold)
                    ' Writes the url as a quoted JavaScript string with each backslash doubled, so
                    ' a path such as C:\a becomes 'C:\\a'.
                    _HTML.SelectedText = "'" & txtUrl.Text.Replace("\", "\\") & "'"
                End If
                ' Update is False because the boxes already hold these values, and refreshing them
                ' would move the caret while the user types.
                RTF(False) = _HTML.Rtf
                ' Only a real TextChanged event, which carries a non-null sender and e, marks the
                ' editor as changed.
                If sender IsNot Nothing And e IsNot Nothing Then _blnChanged = True
            End Sub
            Private Sub llbl_Click(ByVal sender As Object, ByVal e As System.EventArgs)
                RaiseEvent EditSource(Me, New EventArgs)
            End Sub
            Public Event EditSource(ByVal sender As Object, ByVal e As EventArgs)
        End Class
    End Class

    ''' <summary>
    ''' Built-in template whose page writes an embedded plug-in object that plays the address held
    ''' in the url variable.
    ''' </summary>
    <Serializable()> Public Class FlashTemplate
        Inherits MultiMediaTemplate
        ''' <summary>
        ''' This field shadows the base field, so this class caches its own editor, obtained from
        ''' the GetEditor event.
        ''' </summary>
        <NonSerialized()> Dim _Editor As MultiMediaTemplateEditor = Nothing
        Public Sub New()
            Icon = My.Resources.flash50
            Dim HTM As New Text.StringBuilder
            HTM.AppendLine("<html>")
            HTM.AppendLine("    <head>")
            HTM.AppendLine("        <title> #meta#Instruction Name#/meta# </title>")
            HTM.AppendLine("    </head>")
            HTM.AppendLine("    <body class=""b"">")
            HTM.AppendLine("        <script>")
            ' Only the url value and the title are wrapped in markers, so these are the only parts
            ' the editor's two fields rewrite.
            HTM.AppendLine("            var url='#meta# http://www.url.to/flash.swf #/meta#';")
            HTM.AppendLine("")
            HTM.AppendLine("")
            HTM.AppendLine("")
            ' The url variable is spliced into both the object and the embed markup, so one edited
            ' value updates both.
            HTM.AppendLine("            document.write('<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,40,0"" WIDTH=""100%"" HEIGHT=""100%""><PARAM NAME=movie VALUE=""' + url + '""><PARAM NAME=quality VALUE=high><PARAM NAME=bgcolor VALUE=#FFFFFF><EMBED src=""' + url + '"" quality=high WIDTH=""100%"" HEIGHT=""100%"" ALIGN="""" TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/go/getflashplayer""></EMBED></OBJECT> ');")
            HTM.AppendLine("        </script>")
            HTM.AppendLine("        <style>")
            HTM.AppendLine("             body.b{margin:0;padding:0;overflow:hidden}")
            HTM.AppendLine("        </style>")
            HTM.AppendLine("    </body>")
            HTM.AppendLine("<html>")
            ' Name is set after Html. Neither step touches RTF, which stays empty until first read
            ' and is then built from this Html.
            Html = HTM.ToString
            Name = "Flash"
        End Sub
        Public Overrides ReadOnly Property BuiltIn() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Asks GetEditor handlers for the editor instead of building the base editor. If no
        ''' handler supplies one, the result is Nothing and the event is raised again on the next
        ''' read.
        ''' </summary>
        Public Overrides ReadOnly Property Editor() As MultiMediaTemplateEditor
            Get
                If _Editor Is Nothing Then _Editor = OnGetEditor()
                Return _Editor
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Built-in template whose page shows a centred loading status until its embedded player starts
    ''' playing, then reveals the player.
    ''' </summary>
    <Serializable()> Public Class VideoTemplate
        Inherits MultiMediaTemplate
        <NonSerialized()> Dim _Editor As MultiMediaTemplateEditor = Nothing
        Public Sub New()
            Icon = My.Resources.video60
            Dim htm As New Text.StringBuilder
            htm.AppendLine("<html>")
            htm.AppendLine("    <head>")
            htm.AppendLine("        <title> #meta#Instruction Name#/meta# </title>")
            htm.AppendLine("    </head>")
            htm.AppendLine("    <body class=""b"">")
            ' The table with id t holds the spinner span i and the status text. The script removes
            ' it once playback starts.
            htm.AppendLine("     <div id=""t""><table  style=""z-index:100""><tr><td /><td /><td /></tr><tr valign=""middle""><td /><td class=""c""><span class=""i"" id=""i""></span>&nbsp;<span class=""c"" id=""status"">Loading, Please Wait..</span></td><td /></tr><tr><td /><td /><td /></tr></table></div>")
            htm.AppendLine("        <script>")
            ' Unlike the other built-in page, this one has no spaces inside the markers, so the
            ' url stays exactly as entered.
            htm.AppendLine("             var url='#meta#http://www.url.to/video.wmv#/meta#';")
            htm.AppendLine("")
            htm.AppendLine("")
            htm.AppendLine("")
            htm.AppendLine("             document.write('<object classid=""CLSID:22d6f312-b0f6-11d0-94ab-0080c74c7e95"" codebase=""http://activex.microsoft.com/activex/controls/mplayer/en/nsmp2inf.cab#Version=5,1,52,701"" width=""100%"" height=""100%"" id=""player"" style=""visibility:hidden""><param name=""filename"" value=""' + url + '""><param name=""showControls""  value=""false""><param name=""autoStart"" value=""true""><embed  src=""' + url + '"" width=""100%"" height=""100%"" type=""application/x-mplayer2"" pluginspage=""http://microsoft.com/windows/mediaplayer/en/download""></embed></object> ');")
            ' Hooks the player's playStateChange and endOfStream events to the psc and eos
            ' functions defined below.
            htm.AppendLine("             var player = document.getElementById('player');")
            htm.AppendLine("             player.attachEvent(""playStateChange"", psc);")
            htm.AppendLine("             player.attachEvent(""endOfStream"", eos);")
            ' Pause and Resume are plain page functions, so the hosting browser can call them by
            ' name.
            htm.AppendLine("             function Pause(){")
            htm.AppendLine("                 var player = document.getElementById('player');")
            htm.AppendLine("                 player.pause();")
            htm.AppendLine("             }")
            htm.AppendLine("             function Resume(){")
            htm.AppendLine("                 var player = document.getElementById('player');")
            htm.AppendLine("                 player.play();")
            htm.AppendLine("             }")
            ' Calls the host's MediaEnded method only when window.external exposes it, so the page
            ' also runs without that host.
            htm.AppendLine("             function eos(){")
            htm.AppendLine("                 if (window.external && window.external.MediaEnded)window.external.MediaEnded();")
            htm.AppendLine("             }")
            ' Maps the player's playState to a status message. State 0 shows a red failure message
            ' and hides the spinner.
            htm.AppendLine("             function psc(){")
            htm.AppendLine("                  var player = document.getElementById('player');")
            htm.AppendLine("                  var status = document.getElementById('status');")
            htm.AppendLine("                  var image = document.getElementById('i');")
            htm.AppendLine("                  var t = document.getElementById('t');")
            ' Returns early once the status element is gone, so later state changes after the
            ' overlay is removed do nothing.
            htm.AppendLine("                  if (!status) return;")
            htm.AppendLine("                  var s = ""Loading"";")
            htm.AppendLine("                  switch (player.playState){")
            htm.AppendLine("                      case 0:")
            htm.AppendLine("                         status.innerHTML=""Media failed to load."";")
            htm.AppendLine("                         image.style.visibility=""hidden"";")
            htm.AppendLine("                         status.style.color=""#aa5555"";")
            htm.AppendLine("                         return;")
            htm.AppendLine("                      case 1:")
            htm.AppendLine("                          s = ""Stopped"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 2:")
            htm.AppendLine("                          s = ""Playing"";")
            htm.AppendLine("                          t.parentElement.removeChild(t);")
            ' The player is made visible after a 10 ms timeout, which runs after the overlay table
            ' has been removed.
            htm.AppendLine("                          window.setTimeout('document.getElementById(""player"").style.visibility = ""visible""',10);")
            htm.AppendLine("                          return;")
            htm.AppendLine("                      case 3:")
            htm.AppendLine("                          s = ""Playing"";")
            htm.AppendLine("                          t.parentElement.removeChild(t);")
            htm.AppendLine("                          window.setTimeout('document.getElementById(""player"").style.visibility = ""visible""',10);")
            htm.AppendLine("                          return;")
            htm.AppendLine("                      case 4:")
            htm.AppendLine("                          s = ""Scanning Forward"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 5:")
            htm.AppendLine("                          s = ""Scanning Backward"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 6:")
            htm.AppendLine("                          s = ""Buffering"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 7:")
            htm.AppendLine("                          s = ""Waiting"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 8:")
            htm.AppendLine("                          s = ""Media Ended"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 9:")
            htm.AppendLine("                          s = ""Transitioning"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 10:")
            htm.AppendLine("                          s = ""Ready"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                      case 11:")
            htm.AppendLine("                          s = ""Reconnecting"";")
            htm.AppendLine("                          break;")
            htm.AppendLine("                  }")
            htm.AppendLine("                  status.innerHTML=s + "", Please Wait.."";")
            htm.AppendLine("              }")
            htm.AppendLine("              /*Revision 1.00*/")
            htm.AppendLine("        </script>")
            htm.AppendLine("        <style>")
            htm.AppendLine("              body.b{margin:0;padding:0;overflow:hidden}")
            htm.AppendLine("              table {width:100%;height:100%;border:none;padding:0;margin:0;font-family:Segoe UI;} ")
            htm.AppendLine("              td.c {width:222px;height:30px;background-repeat:no-repeat;} ")
            htm.AppendLine("              span.c {font-size:18px;color:555;height:30px;width:200px;overflow:hidden}   ")
            htm.AppendLine("              span.i{position:relative;top:-3px;width:17px;height:17px;font-size:0px;background-image:url('data:image/gif;base64,R0lGODlhEAAQAPYAAP///1VVVeLi4re3t5SUlH9/f4KCgp6ensDAwOfn58LCwmxsbG9vb3R0dHh4eH5+fpubm9DQ0GdnZ6CgoPLy8vPz89bW1rCwsIqKipOTk9PT09/f33t7e2NjY7KyssbGxpKSkqenp+vr666url5eXpqamry8vJiYmM7OzoODg1tbW8rKyri4uGRkZFhYWO/v7/f396SkpKysrPj4+Kurq8TExPv7+/z8/NTU1Nvb2/r6+uPj48jIyPT09ODg4Ozs7Ojo6N7e3tjY2NLS0urq6uTk5Pb29ubm5qampszMzMvLy4eHh4uLi5CQkJaWloCAgHx8fNfX16Ojo3Z2dvDw8HBwcLOzs4+Pj3JycmhoaL+/v4iIiGBgYK+vr5eXl3d3d9ra2tzc3O7u7s/Pz6ioqLa2tr6+vo6OjrS0tIaGhoSEhGtra8PDw19fX1xcXMfHx1dXV7u7u25ubmJiYnp6eqKionNzc1paWp+fn2pqaoyMjJycnKqqqgAAAAAAAAAAACH+GkNyZWF0ZWQgd2l0aCBhamF4bG9hZC5pbmZvACH5BAAKAAAAIf8LTkVUU0NBUEUyLjADAQAAACwAAAAAEAAQAAAHjYAAgoOEhYUbIykthoUIHCQqLoI2OjeFCgsdJSsvgjcwPTaDAgYSHoY2FBSWAAMLE4wAPT89ggQMEbEzQD+CBQ0UsQA7RYIGDhWxN0E+ggcPFrEUQjuCCAYXsT5DRIIJEBgfhjsrFkaDERkgJhswMwk4CDzdhBohJwcxNB4sPAmMIlCwkOGhRo5gwhIGAgAh+QQACgABACwAAAAAEAAQAAAHjIAAgoOEhYU7A1dYDFtdG4YAPBhVC1ktXCRfJoVKT1NIERRUSl4qXIRHBFCbhTKFCgYjkII3g0hLUbMAOjaCBEw9ukZGgidNxLMUFYIXTkGzOmLLAEkQCLNUQMEAPxdSGoYvAkS9gjkyNEkJOjovRWAb04NBJlYsWh9KQ2FUkFQ5SWqsEJIAhq6DAAIBACH5BAAKAAIALAAAAAAQABAAAAeJgACCg4SFhQkKE2kGXiwChgBDB0sGDw4NDGpshTheZ2hRFRVDUmsMCIMiZE48hmgtUBuCYxBmkAAQbV2CLBM+t0puaoIySDC3VC4tgh40M7eFNRdH0IRgZUO3NjqDFB9mv4U6Pc+DRzUfQVQ3NzAULxU2hUBDKENCQTtAL9yGRgkbcvggEq9atUAAIfkEAAoAAwAsAAAAABAAEAAAB4+AAIKDhIWFPygeEE4hbEeGADkXBycZZ1tqTkqFQSNIbBtGPUJdD088g1QmMjiGZl9MO4I5ViiQAEgMA4JKLAm3EWtXgmxmOrcUElWCb2zHkFQdcoIWPGK3Sm1LgkcoPrdOKiOCRmA4IpBwDUGDL2A5IjCCN/QAcYUURQIJIlQ9MzZu6aAgRgwFGAFvKRwUCAAh+QQACgAEACwAAAAAEAAQAAAHjIAAgoOEhYUUYW9lHiYRP4YACStxZRc0SBMyFoVEPAoWQDMzAgolEBqDRjg8O4ZKIBNAgkBjG5AAZVtsgj44VLdCanWCYUI3txUPS7xBx5AVDgazAjC3Q3ZeghUJv5B1cgOCNmI/1YUeWSkCgzNUFDODKydzCwqFNkYwOoIubnQIt244MzDC1q2DggIBACH5BAAKAAUALAAAAAAQABAAAAeJgACCg4SFhTBAOSgrEUEUhgBUQThjSh8IcQo+hRUbYEdUNjoiGlZWQYM2QD4vhkI0ZWKCPQmtkG9SEYJURDOQAD4HaLuyv0ZeB4IVj8ZNJ4IwRje/QkxkgjYz05BdamyDN9uFJg9OR4YEK1RUYzFTT0qGdnduXC1Zchg8kEEjaQsMzpTZ8avgoEAAIfkEAAoABgAsAAAAABAAEAAAB4iAAIKDhIWFNz0/Oz47IjCGADpURAkCQUI4USKFNhUvFTMANxU7KElAhDA9OoZHH0oVgjczrJBRZkGyNpCCRCw8vIUzHmXBhDM0HoIGLsCQAjEmgjIqXrxaBxGCGw5cF4Y8TnybglprLXhjFBUWVnpeOIUIT3lydg4PantDz2UZDwYOIEhgzFggACH5BAAKAAcALAAAAAAQABAAAAeLgACCg4SFhjc6RhUVRjaGgzYzRhRiREQ9hSaGOhRFOxSDQQ0uj1RBPjOCIypOjwAJFkSCSyQrrhRDOYILXFSuNkpjggwtvo86H7YAZ1korkRaEYJlC3WuESxBggJLWHGGFhcIxgBvUHQyUT1GQWwhFxuFKyBPakxNXgceYY9HCDEZTlxA8cOVwUGBAAA7AAAAAAAAAAAA');}")
            htm.AppendLine("        </style>")
            htm.AppendLine("    </body>")
            htm.AppendLine("<html>")
            ' Stored the same way as in the other built-in page, so RTF is built lazily from this
            ' Html on first read.
            Html = htm.ToString
            Name = "Video"
        End Sub
        Public Overrides ReadOnly Property BuiltIn() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property Editor() As MultiMediaTemplateEditor
            Get
                If _Editor Is Nothing Then _Editor = OnGetEditor()
                Return _Editor
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Built-in template that sets only an icon and a name. Its Html stays empty, so its RTF getter
    ''' returns an empty string.
    ''' </summary>
    <Serializable()> Public Class AudioTemplate
        Inherits MultiMediaTemplate
        ''' <summary>
        ''' It does not override Editor, so it uses the base editor created directly with this
        ''' template as its parent.
        ''' </summary>
        Public Sub New()
            Icon = My.Resources.audio80
            Name = "Audio"
        End Sub
        Public Overrides ReadOnly Property BuiltIn() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class


End Namespace
