<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
#Region "Windows Form Designer generated code "
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing And Not IsDisposed Then
			If Not (m_serverConnect Is Nothing) Then
				m_serverConnect.Dispose()
			End If
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
		Dim Label1 As System.Windows.Forms.Label
		Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
		Me.btnCredentials = New System.Windows.Forms.Button
		Me.cmdHelpRSA = New System.Windows.Forms.Button
		Me.btnDownloadBatches = New System.Windows.Forms.Button
		Me.txtStatus = New System.Windows.Forms.TextBox
		Me.btnCheckLater = New System.Windows.Forms.Button
		Me.tmrStatusCheck = New System.Windows.Forms.Timer(Me.components)
		Me.btnSend = New System.Windows.Forms.Button
		Me.btnHide = New System.Windows.Forms.Button
		Me.btnGetBatchClasses = New System.Windows.Forms.Button
		Me.cmdHelpInteractive = New System.Windows.Forms.Button
		Me.btnCheckNow = New System.Windows.Forms.Button
		Me.lblLastStatus = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.lblLastSend = New System.Windows.Forms.Label
		Me.mainContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.closeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
		Me.statusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
		Me.aboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
		Label1 = New System.Windows.Forms.Label
		Me.mainContextMenuStrip.SuspendLayout()
		Me.SuspendLayout()
		'
		'Label1
		'
		resources.ApplyResources(Label1, "Label1")
		Label1.BackColor = System.Drawing.SystemColors.Control
		Label1.Cursor = System.Windows.Forms.Cursors.Default
		Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
		Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Label1.Name = "Label1"
		'
		'btnCredentials
		'
		resources.ApplyResources(Me.btnCredentials, "btnCredentials")
		Me.btnCredentials.BackColor = System.Drawing.SystemColors.Control
		Me.btnCredentials.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnCredentials.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnCredentials.Name = "btnCredentials"
		Me.btnCredentials.UseVisualStyleBackColor = True
		'
		'cmdHelpRSA
		'
		resources.ApplyResources(Me.cmdHelpRSA, "cmdHelpRSA")
		Me.cmdHelpRSA.BackColor = System.Drawing.SystemColors.Control
		Me.cmdHelpRSA.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdHelpRSA.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdHelpRSA.Name = "cmdHelpRSA"
		Me.cmdHelpRSA.UseVisualStyleBackColor = True
		'
		'btnDownloadBatches
		'
		resources.ApplyResources(Me.btnDownloadBatches, "btnDownloadBatches")
		Me.btnDownloadBatches.BackColor = System.Drawing.SystemColors.Control
		Me.btnDownloadBatches.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnDownloadBatches.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnDownloadBatches.Name = "btnDownloadBatches"
		Me.btnDownloadBatches.UseVisualStyleBackColor = True
		'
		'txtStatus
		'
		Me.txtStatus.AcceptsReturn = True
		Me.txtStatus.BackColor = System.Drawing.SystemColors.Window
		Me.txtStatus.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtStatus.ForeColor = System.Drawing.SystemColors.WindowText
		resources.ApplyResources(Me.txtStatus, "txtStatus")
		Me.txtStatus.Name = "txtStatus"
		Me.txtStatus.ReadOnly = True
		'
		'btnCheckLater
		'
		Me.btnCheckLater.BackColor = System.Drawing.SystemColors.Control
		Me.btnCheckLater.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnCheckLater, "btnCheckLater")
		Me.btnCheckLater.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnCheckLater.Name = "btnCheckLater"
		Me.btnCheckLater.UseVisualStyleBackColor = True
		'
		'tmrStatusCheck
		'
		Me.tmrStatusCheck.Interval = 60000
		'
		'btnSend
		'
		resources.ApplyResources(Me.btnSend, "btnSend")
		Me.btnSend.BackColor = System.Drawing.SystemColors.Control
		Me.btnSend.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnSend.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnSend.Name = "btnSend"
		Me.btnSend.UseVisualStyleBackColor = True
		'
		'btnHide
		'
		resources.ApplyResources(Me.btnHide, "btnHide")
		Me.btnHide.BackColor = System.Drawing.SystemColors.Control
		Me.btnHide.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnHide.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnHide.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnHide.Name = "btnHide"
		Me.btnHide.UseVisualStyleBackColor = True
		'
		'btnGetBatchClasses
		'
		resources.ApplyResources(Me.btnGetBatchClasses, "btnGetBatchClasses")
		Me.btnGetBatchClasses.BackColor = System.Drawing.SystemColors.Control
		Me.btnGetBatchClasses.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnGetBatchClasses.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnGetBatchClasses.Name = "btnGetBatchClasses"
		Me.btnGetBatchClasses.UseVisualStyleBackColor = True
		'
		'cmdHelpInteractive
		'
		Me.cmdHelpInteractive.BackColor = System.Drawing.SystemColors.Control
		Me.cmdHelpInteractive.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.cmdHelpInteractive, "cmdHelpInteractive")
		Me.cmdHelpInteractive.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdHelpInteractive.Name = "cmdHelpInteractive"
		Me.cmdHelpInteractive.UseVisualStyleBackColor = True
		'
		'btnCheckNow
		'
		Me.btnCheckNow.BackColor = System.Drawing.SystemColors.Control
		Me.btnCheckNow.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnCheckNow, "btnCheckNow")
		Me.btnCheckNow.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnCheckNow.Name = "btnCheckNow"
		Me.btnCheckNow.UseVisualStyleBackColor = True
		'
		'lblLastStatus
		'
		resources.ApplyResources(Me.lblLastStatus, "lblLastStatus")
		Me.lblLastStatus.BackColor = System.Drawing.SystemColors.Control
		Me.lblLastStatus.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblLastStatus.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblLastStatus.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblLastStatus.Name = "lblLastStatus"
		'
		'Label2
		'
		resources.ApplyResources(Me.Label2, "Label2")
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Name = "Label2"
		'
		'lblLastSend
		'
		resources.ApplyResources(Me.lblLastSend, "lblLastSend")
		Me.lblLastSend.BackColor = System.Drawing.SystemColors.Control
		Me.lblLastSend.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblLastSend.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblLastSend.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblLastSend.Name = "lblLastSend"
		'
		'mainContextMenuStrip
		'
		Me.mainContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.closeToolStripMenuItem, Me.statusToolStripMenuItem, Me.aboutToolStripMenuItem})
		Me.mainContextMenuStrip.Name = "ContextMenuStrip1"
		Me.mainContextMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
		Me.mainContextMenuStrip.ShowImageMargin = False
		resources.ApplyResources(Me.mainContextMenuStrip, "mainContextMenuStrip")
		'
		'closeToolStripMenuItem
		'
		Me.closeToolStripMenuItem.Name = "closeToolStripMenuItem"
		resources.ApplyResources(Me.closeToolStripMenuItem, "closeToolStripMenuItem")
		'
		'statusToolStripMenuItem
		'
		Me.statusToolStripMenuItem.Name = "statusToolStripMenuItem"
		resources.ApplyResources(Me.statusToolStripMenuItem, "statusToolStripMenuItem")
		'
		'aboutToolStripMenuItem
		'
		Me.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem"
		resources.ApplyResources(Me.aboutToolStripMenuItem, "aboutToolStripMenuItem")
		'
		'frmMain
		'
		resources.ApplyResources(Me, "$this")
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ContextMenuStrip = Me.mainContextMenuStrip
		Me.Controls.Add(Me.btnCredentials)
		Me.Controls.Add(Me.cmdHelpRSA)
		Me.Controls.Add(Me.btnDownloadBatches)
		Me.Controls.Add(Me.txtStatus)
		Me.Controls.Add(Me.btnSend)
		Me.Controls.Add(Me.btnHide)
		Me.Controls.Add(Me.btnGetBatchClasses)
		Me.Controls.Add(Me.lblLastStatus)
		Me.Controls.Add(Label1)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.lblLastSend)
		Me.Controls.Add(Me.btnCheckLater)
		Me.Controls.Add(Me.cmdHelpInteractive)
		Me.Controls.Add(Me.btnCheckNow)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.KeyPreview = True
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmMain"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.mainContextMenuStrip.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents mainContextMenuStrip As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents closeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents statusToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents aboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
	Public toolTip As System.Windows.Forms.ToolTip
	Public WithEvents btnCredentials As System.Windows.Forms.Button
	Public WithEvents cmdHelpRSA As System.Windows.Forms.Button
	Public WithEvents btnDownloadBatches As System.Windows.Forms.Button
	Public WithEvents txtStatus As System.Windows.Forms.TextBox
	Public WithEvents btnCheckLater As System.Windows.Forms.Button
	Public WithEvents tmrStatusCheck As System.Windows.Forms.Timer
	Public WithEvents btnSend As System.Windows.Forms.Button
	Public WithEvents btnHide As System.Windows.Forms.Button
	Public WithEvents btnGetBatchClasses As System.Windows.Forms.Button
	Public WithEvents cmdHelpInteractive As System.Windows.Forms.Button
	Public WithEvents btnCheckNow As System.Windows.Forms.Button
    Public WithEvents lblLastStatus As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents lblLastSend As System.Windows.Forms.Label
#End Region
End Class
