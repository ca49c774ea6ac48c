Partial Public Class Client

	Partial Public Class Forms

		Partial Public Class frmClientLicenseInfo
			Inherits System.Windows.Forms.Form

			Friend WithEvents pnlBanner As RalsaVia.Classes.Panel
			Friend WithEvents lbl1 As System.Windows.Forms.Label
			Friend WithEvents lbl2 As System.Windows.Forms.Label
			Friend WithEvents lbl3 As System.Windows.Forms.Label
			Friend WithEvents lbl4 As System.Windows.Forms.Label
			Friend WithEvents lbl1Text As System.Windows.Forms.Label
			Friend WithEvents lbl2Text As System.Windows.Forms.Label
			Friend WithEvents lbl3Text As System.Windows.Forms.Label
			Friend WithEvents lbl4Text As System.Windows.Forms.Label
			Friend WithEvents lbltitle As System.Windows.Forms.Label
			Friend WithEvents llblDetails As System.Windows.Forms.LinkLabel
			Friend WithEvents wzdOK As RalsaVia.Classes.WizardButton

			'NOTE: The following procedure is required by the Windows Form Designer
			'It can be modified using the Windows Form Designer.  
			'Do not modify it using the code editor.
			Private Sub InitializeComponent()
				Me.pnlBanner = New RalsaVia.Classes.Panel
				Me.lbl1 = New System.Windows.Forms.Label
				Me.wzdOK = New RalsaVia.Classes.WizardButton
				Me.lbl2 = New System.Windows.Forms.Label
				Me.lbl3 = New System.Windows.Forms.Label
				Me.lbl1Text = New System.Windows.Forms.Label
				Me.lbl2Text = New System.Windows.Forms.Label
				Me.lbl3Text = New System.Windows.Forms.Label
				Me.lbl4 = New System.Windows.Forms.Label
				Me.lbl4Text = New System.Windows.Forms.Label
				Me.lbltitle = New System.Windows.Forms.Label
				Me.llblDetails = New System.Windows.Forms.LinkLabel
				Me.SuspendLayout()
				'
				'pnlBanner
				'
				Me.pnlBanner.AutoScroll = True
				Me.pnlBanner.BackgroundImage = My.Resources.vtvheader
				Me.pnlBanner.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
				Me.pnlBanner.Dock = System.Windows.Forms.DockStyle.Top
				Me.pnlBanner.Location = New System.Drawing.Point(0, 0)
				Me.pnlBanner.Name = "pnlBanner"
				Me.pnlBanner.Size = New System.Drawing.Size(448, 78)
				Me.pnlBanner.TabIndex = 1
				'
				'lbl1
				'
				Me.lbl1.AutoSize = True
				Me.lbl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.lbl1.ForeColor = System.Drawing.Color.DimGray
				Me.lbl1.Location = New System.Drawing.Point(29, 144)
				Me.lbl1.Name = "lbl1"
				Me.lbl1.Size = New System.Drawing.Size(76, 15)
				Me.lbl1.TabIndex = 3
				Me.lbl1.Text = "Licence Key:"
				'
				'wzdOK
				'
				Me.wzdOK.ArrowDirection = RalsaVia.Classes.WizardButton.eArrowDirection.Right
				Me.wzdOK.ArrowPosition = RalsaVia.Classes.WizardButton.eArrowPosition.Right
				Me.wzdOK.Image = Nothing
				Me.wzdOK.ImageOffsetX = 0
				Me.wzdOK.Location = New System.Drawing.Point(291, 261)
				Me.wzdOK.Name = "wzdOK"
				Me.wzdOK.OrderIndex = 0
				Me.wzdOK.ShowArrow = True
				Me.wzdOK.Size = New System.Drawing.Size(145, 50)
				Me.wzdOK.TabIndex = 6
				Me.wzdOK.Text = "Close this window"
				Me.wzdOK.TextOffset = 2
				Me.wzdOK.Title = "Ok"
				'
				'lbl2
				'
				Me.lbl2.AutoSize = True
				Me.lbl2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.lbl2.ForeColor = System.Drawing.Color.DimGray
				Me.lbl2.Location = New System.Drawing.Point(29, 169)
				Me.lbl2.Name = "lbl2"
				Me.lbl2.Size = New System.Drawing.Size(98, 15)
				Me.lbl2.TabIndex = 3
				Me.lbl2.Text = "Licence Method:"
				'
				'lbl3
				'
				Me.lbl3.AutoSize = True
				Me.lbl3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.lbl3.ForeColor = System.Drawing.Color.DimGray
				Me.lbl3.Location = New System.Drawing.Point(29, 194)
				Me.lbl3.Name = "lbl3"
				Me.lbl3.Size = New System.Drawing.Size(81, 15)
				Me.lbl3.TabIndex = 3
				Me.lbl3.Text = "Licence Path:"
				'
				'lbl1Text
				'
				Me.lbl1Text.AutoEllipsis = True
				Me.lbl1Text.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
				Me.lbl1Text.ForeColor = System.Drawing.Color.DarkBlue
				Me.lbl1Text.Location = New System.Drawing.Point(135, 144)
				Me.lbl1Text.Name = "lbl1Text"
				Me.lbl1Text.Size = New System.Drawing.Size(276, 21)
				Me.lbl1Text.TabIndex = 3
				Me.lbl1Text.Text = "Evaluation"
				'
				'lbl2Text
				'
				Me.lbl2Text.AutoEllipsis = True
				Me.lbl2Text.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
				Me.lbl2Text.ForeColor = System.Drawing.Color.DarkBlue
				Me.lbl2Text.Location = New System.Drawing.Point(135, 169)
				Me.lbl2Text.Name = "lbl2Text"
				Me.lbl2Text.Size = New System.Drawing.Size(276, 21)
				Me.lbl2Text.TabIndex = 3
				Me.lbl2Text.Text = "Web Licensing"
				'
				'lbl3Text
				'
				Me.lbl3Text.AutoEllipsis = True
				Me.lbl3Text.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
				Me.lbl3Text.ForeColor = System.Drawing.Color.DarkBlue
				Me.lbl3Text.Location = New System.Drawing.Point(135, 194)
				Me.lbl3Text.Name = "lbl3Text"
				Me.lbl3Text.Size = New System.Drawing.Size(276, 21)
				Me.lbl3Text.TabIndex = 3
				Me.lbl3Text.Text = "RalsaVia Licence Server"
				'
				'lbl4
				'
				Me.lbl4.AutoSize = True
				Me.lbl4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.lbl4.ForeColor = System.Drawing.Color.DimGray
				Me.lbl4.Location = New System.Drawing.Point(29, 218)
				Me.lbl4.Name = "lbl4"
				Me.lbl4.Size = New System.Drawing.Size(97, 15)
				Me.lbl4.TabIndex = 3
				Me.lbl4.Text = "Licence Expires:"
				'
				'lbl4Text
				'
				Me.lbl4Text.AutoEllipsis = True
				Me.lbl4Text.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
				Me.lbl4Text.ForeColor = System.Drawing.Color.DarkBlue
				Me.lbl4Text.Location = New System.Drawing.Point(135, 218)
				Me.lbl4Text.Name = "lbl4Text"
				Me.lbl4Text.Size = New System.Drawing.Size(276, 21)
				Me.lbl4Text.TabIndex = 3
				Me.lbl4Text.Text = "0/0/0000 00:00:00"
				'
				'lbltitle
				'
				Me.lbltitle.AutoSize = True
				Me.lbltitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.lbltitle.ForeColor = System.Drawing.Color.DarkRed
				Me.lbltitle.Location = New System.Drawing.Point(29, 104)
				Me.lbltitle.Name = "lbltitle"
				Me.lbltitle.Size = New System.Drawing.Size(221, 15)
				Me.lbltitle.TabIndex = 3
				Me.lbltitle.Text = "Global Help on Demand is not licensed"
				'
				'llblDetails
				'
				Me.llblDetails.AutoSize = True
				Me.llblDetails.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
				Me.llblDetails.Location = New System.Drawing.Point(256, 104)
				Me.llblDetails.Name = "llblDetails"
				Me.llblDetails.Size = New System.Drawing.Size(45, 15)
				Me.llblDetails.TabIndex = 7
				Me.llblDetails.TabStop = True
				Me.llblDetails.Text = "Details"
				'
				'frmClientLicenseInfo
				'
				Me.BackColor = System.Drawing.Color.White
				Me.ClientSize = New System.Drawing.Size(448, 323)
				Me.Controls.Add(Me.llblDetails)
				Me.Controls.Add(Me.wzdOK)
				Me.Controls.Add(Me.lbl4Text)
				Me.Controls.Add(Me.lbl3Text)
				Me.Controls.Add(Me.lbl4)
				Me.Controls.Add(Me.lbl3)
				Me.Controls.Add(Me.lbl2Text)
				Me.Controls.Add(Me.lbl2)
				Me.Controls.Add(Me.lbl1Text)
				Me.Controls.Add(Me.lbltitle)
				Me.Controls.Add(Me.lbl1)
				Me.Controls.Add(Me.pnlBanner)
				Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
				Me.MaximizeBox = False
				Me.MinimizeBox = False
				Me.Name = "frmClientLicenseInfo"
				Me.ShowIcon = False
				Me.ShowInTaskbar = False
				Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
				Me.ResumeLayout(False)
				Me.PerformLayout()

			End Sub

		End Class

	End Class

End Class
