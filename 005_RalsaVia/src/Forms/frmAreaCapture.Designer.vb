Namespace Forms
Partial Class frmAreaCapture
  Inherits System.Windows.Forms.Form

  Private Sub InitializeComponent()
    Me.SuspendLayout()
    Me.Cursor = System.Windows.Forms.Cursors.SizeAll
    Me.BackColor = System.Drawing.Color.White
    Me.ClientSize = New System.Drawing.Size(216, 208)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmAreaCapture"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.TopMost = True
    Me.ResumeLayout(False)
  End Sub

End Class
End Namespace
