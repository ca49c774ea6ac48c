Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientOptions
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmClientOptions))
        Me.lblStartup = New System.Windows.Forms.Label
        Me.picOptions1 = New System.Windows.Forms.PictureBox
        Me.lblOptions1 = New System.Windows.Forms.Label
        Me.tcContentInformation = New System.Windows.Forms.TabControl
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.lblFurtherText = New System.Windows.Forms.Label
        Me.lbl3 = New System.Windows.Forms.Label
        Me.lbl2 = New System.Windows.Forms.Label
        Me.trkTooltipSpeed = New System.Windows.Forms.TrackBar
        Me.tsOK = New System.Windows.Forms.ToolStrip
        Me.tsbOK = New System.Windows.Forms.ToolStripButton
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.picOptions1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tcContentInformation.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        CType(Me.trkTooltipSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsOK.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStartup
        '
        Me.lblStartup.AutoSize = True
        Me.lblStartup.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!)
        Me.lblStartup.ForeColor = System.Drawing.Color.DimGray
        Me.lblStartup.Location = New System.Drawing.Point(73, 19)
        Me.lblStartup.Name = "lblStartup"
        Me.lblStartup.Size = New System.Drawing.Size(171, 24)
        Me.lblStartup.TabIndex = 5
        Me.lblStartup.Text = "Global Help Tooltip"
        '
        'picOptions1
        '
        Me.picOptions1.BackgroundImage = Global.RalsaVia.My.Resources.Resources.WizardEdit
        Me.picOptions1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.picOptions1.Location = New System.Drawing.Point(16, 18)
        Me.picOptions1.Name = "picOptions1"
        Me.picOptions1.Size = New System.Drawing.Size(48, 48)
        Me.picOptions1.TabIndex = 6
        Me.picOptions1.TabStop = False
        '
        'lblOptions1
        '
        Me.lblOptions1.Location = New System.Drawing.Point(75, 45)
        Me.lblOptions1.Name = "lblOptions1"
        Me.lblOptions1.Size = New System.Drawing.Size(63, 36)
        Me.lblOptions1.TabIndex = 7
        Me.lblOptions1.Text = "Response Time:"
        Me.lblOptions1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tcContentInformation
        '
        Me.tcContentInformation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tcContentInformation.Controls.Add(Me.tabGeneral)
        Me.tcContentInformation.Location = New System.Drawing.Point(12, 7)
        Me.tcContentInformation.Name = "tcContentInformation"
        Me.tcContentInformation.SelectedIndex = 0
        Me.tcContentInformation.Size = New System.Drawing.Size(353, 155)
        Me.tcContentInformation.TabIndex = 9
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.lblOptions1)
        Me.tabGeneral.Controls.Add(Me.lblFurtherText)
        Me.tabGeneral.Controls.Add(Me.lbl3)
        Me.tabGeneral.Controls.Add(Me.lbl2)
        Me.tabGeneral.Controls.Add(Me.picOptions1)
        Me.tabGeneral.Controls.Add(Me.lblStartup)
        Me.tabGeneral.Controls.Add(Me.trkTooltipSpeed)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Padding = New System.Windows.Forms.Padding(3)
        Me.tabGeneral.Size = New System.Drawing.Size(345, 129)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = "General"
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'lblFurtherText
        '
        Me.lblFurtherText.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!)
        Me.lblFurtherText.ForeColor = System.Drawing.Color.DarkRed
        Me.lblFurtherText.Location = New System.Drawing.Point(75, 93)
        Me.lblFurtherText.Name = "lblFurtherText"
        Me.lblFurtherText.Size = New System.Drawing.Size(241, 29)
        Me.lblFurtherText.TabIndex = 10
        Me.lblFurtherText.Text = "Please note a decrease in system performance may result from fast tooltip respons" & _
            "e times."
        '
        'lbl3
        '
        Me.lbl3.AutoSize = True
        Me.lbl3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.lbl3.ForeColor = System.Drawing.Color.DimGray
        Me.lbl3.Location = New System.Drawing.Point(272, 74)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(30, 13)
        Me.lbl3.TabIndex = 9
        Me.lbl3.Text = "Slow"
        '
        'lbl2
        '
        Me.lbl2.AutoSize = True
        Me.lbl2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.lbl2.ForeColor = System.Drawing.Color.DimGray
        Me.lbl2.Location = New System.Drawing.Point(145, 74)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(27, 13)
        Me.lbl2.TabIndex = 9
        Me.lbl2.Text = "Fast"
        '
        'trkTooltipSpeed
        '
        Me.trkTooltipSpeed.BackColor = System.Drawing.Color.White
        Me.trkTooltipSpeed.LargeChange = 100
        Me.trkTooltipSpeed.Location = New System.Drawing.Point(141, 48)
        Me.trkTooltipSpeed.Maximum = 2000
        Me.trkTooltipSpeed.Minimum = 50
        Me.trkTooltipSpeed.Name = "trkTooltipSpeed"
        Me.trkTooltipSpeed.Size = New System.Drawing.Size(166, 45)
        Me.trkTooltipSpeed.SmallChange = 10
        Me.trkTooltipSpeed.TabIndex = 8
        Me.trkTooltipSpeed.TickFrequency = 50
        Me.trkTooltipSpeed.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkTooltipSpeed.Value = 50
        '
        'tsOK
        '
        Me.tsOK.AutoSize = False
        Me.tsOK.BackColor = System.Drawing.Color.White
        Me.tsOK.BackgroundImage = CType(resources.GetObject("tsOK.BackgroundImage"), System.Drawing.Image)
        Me.tsOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.tsOK.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tsOK.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsOK.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbOK})
        Me.tsOK.Location = New System.Drawing.Point(0, 175)
        Me.tsOK.Name = "tsOK"
        Me.tsOK.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsOK.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.tsOK.ShowItemToolTips = False
        Me.tsOK.Size = New System.Drawing.Size(377, 34)
        Me.tsOK.TabIndex = 35
        '
        'tsbOK
        '
        Me.tsbOK.Image = CType(resources.GetObject("tsbOK.Image"), System.Drawing.Image)
        Me.tsbOK.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tsbOK.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbOK.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tsbOK.Name = "tsbOK"
        Me.tsbOK.Padding = New System.Windows.Forms.Padding(2)
        Me.tsbOK.Size = New System.Drawing.Size(47, 34)
        Me.tsbOK.Text = "OK"
        Me.tsbOK.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmClientOptions
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(377, 209)
        Me.Controls.Add(Me.tsOK)
        Me.Controls.Add(Me.tcContentInformation)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(393, 245)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(393, 245)
        Me.Name = "frmClientOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Options"
        CType(Me.picOptions1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tcContentInformation.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabGeneral.PerformLayout()
        CType(Me.trkTooltipSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsOK.ResumeLayout(False)
        Me.tsOK.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picOptions1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblStartup As System.Windows.Forms.Label
    Friend WithEvents lblOptions1 As System.Windows.Forms.Label
    Friend WithEvents tcContentInformation As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tsOK As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbOK As System.Windows.Forms.ToolStripButton
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents lbl3 As System.Windows.Forms.Label
    Friend WithEvents lbl2 As System.Windows.Forms.Label
    Friend WithEvents trkTooltipSpeed As System.Windows.Forms.TrackBar
    Friend WithEvents lblFurtherText As System.Windows.Forms.Label
End Class
End Namespace
