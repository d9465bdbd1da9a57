<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBIEEdit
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
  Public WithEvents btnHelp As System.Windows.Forms.Button
    Public WithEvents btnBrowsePDF As System.Windows.Forms.Button
    Public WithEvents txtPDFDir As System.Windows.Forms.TextBox
  Public WithEvents lblRelDirPDF As System.Windows.Forms.Label
  Public WithEvents FramePFFFiles As System.Windows.Forms.GroupBox
  Public WithEvents btnOK As System.Windows.Forms.Button
  Public WithEvents DCCombo As System.Windows.Forms.ComboBox
  Public WithEvents btnCancel As System.Windows.Forms.Button
  Public WithEvents btnApply As System.Windows.Forms.Button
  Public WithEvents txtConnStr As System.Windows.Forms.TextBox
    Public WithEvents txtTxtDir As System.Windows.Forms.TextBox
    Public WithEvents btnBrowseOCR As System.Windows.Forms.Button
  Public WithEvents lblRelDirOCR As System.Windows.Forms.Label
  Public WithEvents FrameOCRFT As System.Windows.Forms.GroupBox
    Public WithEvents txtRelDir As System.Windows.Forms.TextBox
  Public WithEvents btnBrowseImg As System.Windows.Forms.Button
  Public WithEvents lblRelDirImg As System.Windows.Forms.Label
  Public WithEvents FrameImageFiles As System.Windows.Forms.GroupBox
  Public WithEvents lblDocClass As System.Windows.Forms.Label
  Public WithEvents lblCurrBatchClass As System.Windows.Forms.Label
  Public WithEvents lblConnStr As System.Windows.Forms.Label
  Public WithEvents lblBatchClass As System.Windows.Forms.Label
  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBIEEdit))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.btnHelp = New System.Windows.Forms.Button()
		Me.FramePFFFiles = New System.Windows.Forms.GroupBox()
		Me.btnBrowsePDF = New System.Windows.Forms.Button()
		Me.txtPDFDir = New System.Windows.Forms.TextBox()
		Me.lblRelDirPDF = New System.Windows.Forms.Label()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.DCCombo = New System.Windows.Forms.ComboBox()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.btnApply = New System.Windows.Forms.Button()
		Me.txtConnStr = New System.Windows.Forms.TextBox()
		Me.FrameOCRFT = New System.Windows.Forms.GroupBox()
		Me.txtTxtDir = New System.Windows.Forms.TextBox()
		Me.btnBrowseOCR = New System.Windows.Forms.Button()
		Me.lblRelDirOCR = New System.Windows.Forms.Label()
		Me.FrameImageFiles = New System.Windows.Forms.GroupBox()
		Me.txtRelDir = New System.Windows.Forms.TextBox()
		Me.btnBrowseImg = New System.Windows.Forms.Button()
		Me.lblRelDirImg = New System.Windows.Forms.Label()
		Me.lblDocClass = New System.Windows.Forms.Label()
		Me.lblCurrBatchClass = New System.Windows.Forms.Label()
		Me.lblConnStr = New System.Windows.Forms.Label()
		Me.lblBatchClass = New System.Windows.Forms.Label()
		Me.FramePFFFiles.SuspendLayout()
		Me.FrameOCRFT.SuspendLayout()
		Me.FrameImageFiles.SuspendLayout()
		Me.SuspendLayout()
		'
		'btnHelp
		'
		Me.btnHelp.BackColor = System.Drawing.SystemColors.Control
		Me.btnHelp.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnHelp, "btnHelp")
		Me.btnHelp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnHelp.Name = "btnHelp"
		Me.btnHelp.UseVisualStyleBackColor = True
		'
		'FramePFFFiles
		'
		Me.FramePFFFiles.BackColor = System.Drawing.SystemColors.Control
		Me.FramePFFFiles.Controls.Add(Me.btnBrowsePDF)
		Me.FramePFFFiles.Controls.Add(Me.txtPDFDir)
		Me.FramePFFFiles.Controls.Add(Me.lblRelDirPDF)
		Me.FramePFFFiles.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.FramePFFFiles.ForeColor = System.Drawing.SystemColors.ControlText
		resources.ApplyResources(Me.FramePFFFiles, "FramePFFFiles")
		Me.FramePFFFiles.Name = "FramePFFFiles"
		Me.FramePFFFiles.TabStop = False
		'
		'btnBrowsePDF
		'
		Me.btnBrowsePDF.BackColor = System.Drawing.SystemColors.Control
		Me.btnBrowsePDF.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnBrowsePDF, "btnBrowsePDF")
		Me.btnBrowsePDF.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBrowsePDF.Name = "btnBrowsePDF"
		Me.btnBrowsePDF.UseVisualStyleBackColor = True
		'
		'txtPDFDir
		'
		Me.txtPDFDir.AcceptsReturn = True
		Me.txtPDFDir.BackColor = System.Drawing.SystemColors.Window
		Me.txtPDFDir.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPDFDir.ForeColor = System.Drawing.SystemColors.WindowText
		resources.ApplyResources(Me.txtPDFDir, "txtPDFDir")
		Me.txtPDFDir.Name = "txtPDFDir"
		'
		'lblRelDirPDF
		'
		resources.ApplyResources(Me.lblRelDirPDF, "lblRelDirPDF")
		Me.lblRelDirPDF.BackColor = System.Drawing.SystemColors.Control
		Me.lblRelDirPDF.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblRelDirPDF.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblRelDirPDF.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblRelDirPDF.Name = "lblRelDirPDF"
		'
		'btnOK
		'
		Me.btnOK.BackColor = System.Drawing.SystemColors.Control
		Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnOK, "btnOK")
		Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnOK.Name = "btnOK"
		Me.btnOK.UseVisualStyleBackColor = True
		'
		'DCCombo
		'
		Me.DCCombo.BackColor = System.Drawing.SystemColors.Window
		Me.DCCombo.Cursor = System.Windows.Forms.Cursors.Default
		Me.DCCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		resources.ApplyResources(Me.DCCombo, "DCCombo")
		Me.DCCombo.ForeColor = System.Drawing.SystemColors.WindowText
		Me.DCCombo.Name = "DCCombo"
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
		'btnApply
		'
		Me.btnApply.BackColor = System.Drawing.SystemColors.Control
		Me.btnApply.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnApply, "btnApply")
		Me.btnApply.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnApply.Name = "btnApply"
		Me.btnApply.UseVisualStyleBackColor = True
		'
		'txtConnStr
		'
		Me.txtConnStr.AcceptsReturn = True
		Me.txtConnStr.BackColor = System.Drawing.SystemColors.Window
		Me.txtConnStr.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtConnStr.ForeColor = System.Drawing.SystemColors.WindowText
		resources.ApplyResources(Me.txtConnStr, "txtConnStr")
		Me.txtConnStr.Name = "txtConnStr"
		'
		'FrameOCRFT
		'
		Me.FrameOCRFT.BackColor = System.Drawing.SystemColors.Control
		Me.FrameOCRFT.Controls.Add(Me.txtTxtDir)
		Me.FrameOCRFT.Controls.Add(Me.btnBrowseOCR)
		Me.FrameOCRFT.Controls.Add(Me.lblRelDirOCR)
		Me.FrameOCRFT.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.FrameOCRFT.ForeColor = System.Drawing.SystemColors.ControlText
		resources.ApplyResources(Me.FrameOCRFT, "FrameOCRFT")
		Me.FrameOCRFT.Name = "FrameOCRFT"
		Me.FrameOCRFT.TabStop = False
		'
		'txtTxtDir
		'
		Me.txtTxtDir.AcceptsReturn = True
		Me.txtTxtDir.BackColor = System.Drawing.SystemColors.Window
		Me.txtTxtDir.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtTxtDir.ForeColor = System.Drawing.SystemColors.WindowText
		resources.ApplyResources(Me.txtTxtDir, "txtTxtDir")
		Me.txtTxtDir.Name = "txtTxtDir"
		'
		'btnBrowseOCR
		'
		Me.btnBrowseOCR.BackColor = System.Drawing.SystemColors.Control
		Me.btnBrowseOCR.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnBrowseOCR, "btnBrowseOCR")
		Me.btnBrowseOCR.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBrowseOCR.Name = "btnBrowseOCR"
		Me.btnBrowseOCR.UseVisualStyleBackColor = True
		'
		'lblRelDirOCR
		'
		resources.ApplyResources(Me.lblRelDirOCR, "lblRelDirOCR")
		Me.lblRelDirOCR.BackColor = System.Drawing.SystemColors.Control
		Me.lblRelDirOCR.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblRelDirOCR.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblRelDirOCR.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblRelDirOCR.Name = "lblRelDirOCR"
		'
		'FrameImageFiles
		'
		Me.FrameImageFiles.BackColor = System.Drawing.SystemColors.Control
		Me.FrameImageFiles.Controls.Add(Me.txtRelDir)
		Me.FrameImageFiles.Controls.Add(Me.btnBrowseImg)
		Me.FrameImageFiles.Controls.Add(Me.lblRelDirImg)
		Me.FrameImageFiles.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.FrameImageFiles.ForeColor = System.Drawing.SystemColors.ControlText
		resources.ApplyResources(Me.FrameImageFiles, "FrameImageFiles")
		Me.FrameImageFiles.Name = "FrameImageFiles"
		Me.FrameImageFiles.TabStop = False
		'
		'txtRelDir
		'
		Me.txtRelDir.AcceptsReturn = True
		Me.txtRelDir.BackColor = System.Drawing.SystemColors.Window
		Me.txtRelDir.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtRelDir.ForeColor = System.Drawing.SystemColors.WindowText
		resources.ApplyResources(Me.txtRelDir, "txtRelDir")
		Me.txtRelDir.Name = "txtRelDir"
		'
		'btnBrowseImg
		'
		Me.btnBrowseImg.BackColor = System.Drawing.SystemColors.Control
		Me.btnBrowseImg.Cursor = System.Windows.Forms.Cursors.Default
		resources.ApplyResources(Me.btnBrowseImg, "btnBrowseImg")
		Me.btnBrowseImg.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBrowseImg.Name = "btnBrowseImg"
		Me.btnBrowseImg.UseVisualStyleBackColor = True
		'
		'lblRelDirImg
		'
		resources.ApplyResources(Me.lblRelDirImg, "lblRelDirImg")
		Me.lblRelDirImg.BackColor = System.Drawing.SystemColors.Control
		Me.lblRelDirImg.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblRelDirImg.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblRelDirImg.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblRelDirImg.Name = "lblRelDirImg"
		'
		'lblDocClass
		'
		resources.ApplyResources(Me.lblDocClass, "lblDocClass")
		Me.lblDocClass.BackColor = System.Drawing.SystemColors.Control
		Me.lblDocClass.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblDocClass.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblDocClass.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblDocClass.Name = "lblDocClass"
		'
		'lblCurrBatchClass
		'
		resources.ApplyResources(Me.lblCurrBatchClass, "lblCurrBatchClass")
		Me.lblCurrBatchClass.BackColor = System.Drawing.SystemColors.Control
		Me.lblCurrBatchClass.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblCurrBatchClass.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblCurrBatchClass.Name = "lblCurrBatchClass"
		'
		'lblConnStr
		'
		resources.ApplyResources(Me.lblConnStr, "lblConnStr")
		Me.lblConnStr.BackColor = System.Drawing.SystemColors.Control
		Me.lblConnStr.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblConnStr.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblConnStr.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblConnStr.Name = "lblConnStr"
		'
		'lblBatchClass
		'
		resources.ApplyResources(Me.lblBatchClass, "lblBatchClass")
		Me.lblBatchClass.BackColor = System.Drawing.SystemColors.Control
		Me.lblBatchClass.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblBatchClass.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.lblBatchClass.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblBatchClass.Name = "lblBatchClass"
		'
		'frmBIEEdit
		'
		Me.AcceptButton = Me.btnOK
		resources.ApplyResources(Me, "$this")
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.btnCancel
		Me.Controls.Add(Me.btnHelp)
		Me.Controls.Add(Me.FramePFFFiles)
		Me.Controls.Add(Me.btnOK)
		Me.Controls.Add(Me.DCCombo)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnApply)
		Me.Controls.Add(Me.txtConnStr)
		Me.Controls.Add(Me.FrameOCRFT)
		Me.Controls.Add(Me.FrameImageFiles)
		Me.Controls.Add(Me.lblDocClass)
		Me.Controls.Add(Me.lblCurrBatchClass)
		Me.Controls.Add(Me.lblConnStr)
		Me.Controls.Add(Me.lblBatchClass)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.KeyPreview = True
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmBIEEdit"
		Me.ShowInTaskbar = False
		Me.FramePFFFiles.ResumeLayout(False)
		Me.FramePFFFiles.PerformLayout()
		Me.FrameOCRFT.ResumeLayout(False)
		Me.FrameOCRFT.PerformLayout()
		Me.FrameImageFiles.ResumeLayout(False)
		Me.FrameImageFiles.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 

End Class
