<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrowse
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents btnOK As System.Windows.Forms.Button
	Public WithEvents txtPath As System.Windows.Forms.TextBox
	Public WithEvents dirPath As Microsoft.VisualBasic.Compatibility.VB6.DirListBox
	Public WithEvents drvPath As Microsoft.VisualBasic.Compatibility.VB6.DriveListBox
	Public WithEvents lblDrive As System.Windows.Forms.Label
	Public WithEvents lblDir As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBrowse))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.txtPath = New System.Windows.Forms.TextBox
        Me.dirPath = New Microsoft.VisualBasic.Compatibility.VB6.DirListBox
        Me.drvPath = New Microsoft.VisualBasic.Compatibility.VB6.DriveListBox
        Me.lblDrive = New System.Windows.Forms.Label
        Me.lblDir = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.SystemColors.Control
        Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtPath
        '
        Me.txtPath.AcceptsReturn = True
        Me.txtPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPath.ForeColor = System.Drawing.SystemColors.WindowText
        resources.ApplyResources(Me.txtPath, "txtPath")
        Me.txtPath.Name = "txtPath"
        '
        'dirPath
        '
        Me.dirPath.BackColor = System.Drawing.SystemColors.Window
        Me.dirPath.Cursor = System.Windows.Forms.Cursors.Default
        Me.dirPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.dirPath.FormattingEnabled = True
        resources.ApplyResources(Me.dirPath, "dirPath")
        Me.dirPath.Name = "dirPath"
        '
        'drvPath
        '
        Me.drvPath.BackColor = System.Drawing.SystemColors.Window
        Me.drvPath.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.drvPath, "drvPath")
        Me.drvPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.drvPath.FormattingEnabled = True
        Me.drvPath.Name = "drvPath"
        '
        'lblDrive
        '
        resources.ApplyResources(Me.lblDrive, "lblDrive")
        Me.lblDrive.BackColor = System.Drawing.SystemColors.Control
        Me.lblDrive.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDrive.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblDrive.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDrive.Name = "lblDrive"
        '
        'lblDir
        '
        resources.ApplyResources(Me.lblDir, "lblDir")
        Me.lblDir.BackColor = System.Drawing.SystemColors.Control
        Me.lblDir.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDir.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblDir.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDir.Name = "lblDir"
        '
        'frmBrowse
        '
        Me.AcceptButton = Me.btnOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtPath)
        Me.Controls.Add(Me.dirPath)
        Me.Controls.Add(Me.drvPath)
        Me.Controls.Add(Me.lblDrive)
        Me.Controls.Add(Me.lblDir)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBrowse"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
