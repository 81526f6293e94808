<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Main
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Main))
        Me.listView = New System.Windows.Forms.ListView()
        Me.clm_Item = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clm_ItemDeviation = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clm_ItemPolicy = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clm_ItemReason = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clm_ItemAction = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lbl_SubHeader = New System.Windows.Forms.Label()
        Me.pbx_ImageTitleRight = New System.Windows.Forms.PictureBox()
        Me.pbx_ImageTitleLeft = New System.Windows.Forms.PictureBox()
        Me.pbx_ImageTitleMiddle = New System.Windows.Forms.PictureBox()
        Me.statusStrip = New System.Windows.Forms.StatusStrip()
        Me.toolStripStatusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.toolStripProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.lbl_Footer = New System.Windows.Forms.Label()
        Me.statusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'listView
        '
        Me.listView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.listView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clm_Item, Me.clm_ItemDeviation, Me.clm_ItemPolicy, Me.clm_ItemReason, Me.clm_ItemAction})
        Me.listView.GridLines = True
        Me.listView.Location = New System.Drawing.Point(-1, 63)
        Me.listView.Name = "listView"
        Me.listView.Size = New System.Drawing.Size(565, 145)
        Me.listView.TabIndex = 5
        Me.listView.UseCompatibleStateImageBehavior = False
        Me.listView.View = System.Windows.Forms.View.Details
        '
        'clm_Item
        '
        Me.clm_Item.Text = "Application"
        Me.clm_Item.Width = 180
        '
        'clm_ItemDeviation
        '
        Me.clm_ItemDeviation.Text = "Deviation"
        Me.clm_ItemDeviation.Width = 70
        '
        'clm_ItemPolicy
        '
        Me.clm_ItemPolicy.Text = "Policy"
        Me.clm_ItemPolicy.Width = 70
        '
        'clm_ItemReason
        '
        Me.clm_ItemReason.Text = "Reason"
        Me.clm_ItemReason.Width = 130
        '
        'clm_ItemAction
        '
        Me.clm_ItemAction.Text = "Action"
        Me.clm_ItemAction.Width = 110
        '
        'lbl_SubHeader
        '
        Me.lbl_SubHeader.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lbl_SubHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.lbl_SubHeader.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbl_SubHeader.Location = New System.Drawing.Point(12, 39)
        Me.lbl_SubHeader.Name = "lbl_SubHeader"
        Me.lbl_SubHeader.Size = New System.Drawing.Size(539, 15)
        Me.lbl_SubHeader.TabIndex = 1
        Me.lbl_SubHeader.Text = "The following applications are in breach of the IT Security Policy and will be rem" & _
            "oved"
        Me.lbl_SubHeader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pbx_ImageTitleRight
        '
        Me.pbx_ImageTitleRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbx_ImageTitleRight.Image = Global.My.Resources.Resources.imageTitleRight
        Me.pbx_ImageTitleRight.Location = New System.Drawing.Point(268, 0)
        Me.pbx_ImageTitleRight.Name = "pbx_ImageTitleRight"
        Me.pbx_ImageTitleRight.Size = New System.Drawing.Size(295, 31)
        Me.pbx_ImageTitleRight.TabIndex = 8
        Me.pbx_ImageTitleRight.TabStop = False
        '
        'pbx_ImageTitleLeft
        '
        Me.pbx_ImageTitleLeft.Image = Global.My.Resources.Resources.imageTitleLeft
        Me.pbx_ImageTitleLeft.Location = New System.Drawing.Point(0, 0)
        Me.pbx_ImageTitleLeft.Name = "pbx_ImageTitleLeft"
        Me.pbx_ImageTitleLeft.Size = New System.Drawing.Size(295, 31)
        Me.pbx_ImageTitleLeft.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pbx_ImageTitleLeft.TabIndex = 6
        Me.pbx_ImageTitleLeft.TabStop = False
        '
        'pbx_ImageTitleMiddle
        '
        Me.pbx_ImageTitleMiddle.BackgroundImage = Global.My.Resources.Resources.imageTitleMiddle
        Me.pbx_ImageTitleMiddle.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbx_ImageTitleMiddle.Location = New System.Drawing.Point(0, 0)
        Me.pbx_ImageTitleMiddle.Name = "pbx_ImageTitleMiddle"
        Me.pbx_ImageTitleMiddle.Size = New System.Drawing.Size(563, 31)
        Me.pbx_ImageTitleMiddle.TabIndex = 7
        Me.pbx_ImageTitleMiddle.TabStop = False
        '
        'statusStrip
        '
        Me.statusStrip.AutoSize = False
        Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolStripStatusLabel, Me.toolStripProgressBar})
        Me.statusStrip.Location = New System.Drawing.Point(0, 256)
        Me.statusStrip.Name = "statusStrip"
        Me.statusStrip.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.statusStrip.Size = New System.Drawing.Size(563, 22)
        Me.statusStrip.TabIndex = 10
        Me.statusStrip.Text = "statusStrip"
        '
        'toolStripStatusLabel
        '
        Me.toolStripStatusLabel.Name = "toolStripStatusLabel"
        Me.toolStripStatusLabel.Size = New System.Drawing.Size(548, 17)
        Me.toolStripStatusLabel.Spring = True
        Me.toolStripStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'toolStripProgressBar
        '
        Me.toolStripProgressBar.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.toolStripProgressBar.Name = "toolStripProgressBar"
        Me.toolStripProgressBar.Size = New System.Drawing.Size(100, 16)
        Me.toolStripProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.toolStripProgressBar.Value = 100
        Me.toolStripProgressBar.Visible = False
        '
        'lbl_Footer
        '
        Me.lbl_Footer.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lbl_Footer.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.lbl_Footer.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lbl_Footer.Location = New System.Drawing.Point(22, 215)
        Me.lbl_Footer.Name = "lbl_Footer"
        Me.lbl_Footer.Size = New System.Drawing.Size(519, 35)
        Me.lbl_Footer.TabIndex = 11
        Me.lbl_Footer.Text = "While this process attempts to be as automated as possible, you may be required t" & _
            "o confirm some actions, such as the removal of certain applications."
        Me.lbl_Footer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frm_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(563, 278)
        Me.Controls.Add(Me.lbl_Footer)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.pbx_ImageTitleLeft)
        Me.Controls.Add(Me.pbx_ImageTitleRight)
        Me.Controls.Add(Me.lbl_SubHeader)
        Me.Controls.Add(Me.listView)
        Me.Controls.Add(Me.pbx_ImageTitleMiddle)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(534, 300)
        Me.Name = "frm_Main"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Software Compliance Tool"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.statusStrip.ResumeLayout(False)
        Me.statusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents listView As System.Windows.Forms.ListView
    Friend WithEvents clm_Item As System.Windows.Forms.ColumnHeader
    Friend WithEvents clm_ItemAction As System.Windows.Forms.ColumnHeader
    Friend WithEvents clm_ItemReason As System.Windows.Forms.ColumnHeader
    Friend WithEvents clm_ItemPolicy As System.Windows.Forms.ColumnHeader
    Friend WithEvents lbl_SubHeader As System.Windows.Forms.Label
    Friend WithEvents pbx_ImageTitleLeft As System.Windows.Forms.PictureBox
    Friend WithEvents pbx_ImageTitleMiddle As System.Windows.Forms.PictureBox
    Friend WithEvents pbx_ImageTitleRight As System.Windows.Forms.PictureBox
    Friend WithEvents statusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents toolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lbl_Footer As System.Windows.Forms.Label
    Friend WithEvents clm_ItemDeviation As System.Windows.Forms.ColumnHeader
    Friend WithEvents toolStripProgressBar As System.Windows.Forms.ToolStripProgressBar

End Class
