<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlOracle
    Inherits DBUtil.DatabaseConfigurationControl

  'Designer override disposes the component list
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
    If Disposing Then
      If Not components Is Nothing Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(Disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  Public ToolTip1 As System.Windows.Forms.ToolTip
  Friend WithEvents txtPassword As System.Windows.Forms.TextBox
  Friend WithEvents txtServiceName As System.Windows.Forms.TextBox
  Friend WithEvents txtUserID As System.Windows.Forms.TextBox
  Friend WithEvents lblNote As System.Windows.Forms.Label
  Friend WithEvents lblPassword As System.Windows.Forms.Label
  Friend WithEvents lblServiceName As System.Windows.Forms.Label
  Friend WithEvents lblUserID As System.Windows.Forms.Label
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlOracle))
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.txtPassword = New System.Windows.Forms.TextBox()
    Me.txtServiceName = New System.Windows.Forms.TextBox()
    Me.txtUserID = New System.Windows.Forms.TextBox()
    Me.lblNote = New System.Windows.Forms.Label()
    Me.lblPassword = New System.Windows.Forms.Label()
    Me.lblServiceName = New System.Windows.Forms.Label()
    Me.lblUserID = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'txtPassword
    '
    Me.txtPassword.AcceptsReturn = True
    Me.txtPassword.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtPassword, "txtPassword")
    Me.txtPassword.Name = "txtPassword"
    '
    'txtServiceName
    '
    Me.txtServiceName.AcceptsReturn = True
    Me.txtServiceName.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtServiceName, "txtServiceName")
    Me.txtServiceName.Name = "txtServiceName"
    '
    'txtUserID
    '
    Me.txtUserID.AcceptsReturn = True
    Me.txtUserID.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtUserID, "txtUserID")
    Me.txtUserID.Name = "txtUserID"
    '
    'lblNote
    '
    Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
    resources.ApplyResources(Me.lblNote, "lblNote")
    Me.lblNote.Name = "lblNote"
    '
    'lblPassword
    '
    resources.ApplyResources(Me.lblPassword, "lblPassword")
    Me.lblPassword.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblPassword.Name = "lblPassword"
    '
    'lblServiceName
    '
    resources.ApplyResources(Me.lblServiceName, "lblServiceName")
    Me.lblServiceName.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblServiceName.Name = "lblServiceName"
    '
    'lblUserID
    '
    resources.ApplyResources(Me.lblUserID, "lblUserID")
    Me.lblUserID.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblUserID.Name = "lblUserID"
    '
    'ctlOracle
    '
    Me.Controls.Add(Me.txtPassword)
    Me.Controls.Add(Me.txtServiceName)
    Me.Controls.Add(Me.txtUserID)
    Me.Controls.Add(Me.lblNote)
    Me.Controls.Add(Me.lblPassword)
    Me.Controls.Add(Me.lblServiceName)
    Me.Controls.Add(Me.lblUserID)
    resources.ApplyResources(Me, "$this")
    Me.Name = "ctlOracle"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
End Class
