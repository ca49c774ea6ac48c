Imports RalsaVia.Renderers

Namespace Forms
Public Class frmClientOptions

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tsOK.RenderMode = ToolStripRenderMode.Professional
        Dim tsMenuRenderer As New MenuRenderer
        tsMenuRenderer.PaintTopBorder = True
        ' Must follow InitializeComponent, which sets the System renderer; this replaces it.
        tsOK.Renderer = tsMenuRenderer
    End Sub

    Private Sub frmClientOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub tsbOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbOK.Click
        ' Set before Close so ShowDialog returns OK rather than Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
End Namespace
