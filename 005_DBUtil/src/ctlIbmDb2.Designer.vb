<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlIbmDb2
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
  Friend WithEvents txtDatabaseName As System.Windows.Forms.TextBox
  Friend WithEvents txtPassword As System.Windows.Forms.TextBox
  Friend WithEvents txtServerName As System.Windows.Forms.TextBox
  Friend WithEvents txtUserID As System.Windows.Forms.TextBox
  Friend WithEvents lblDatabaseName As System.Windows.Forms.Label
  Friend WithEvents lblNote As System.Windows.Forms.Label
  Friend WithEvents lblPassword As System.Windows.Forms.Label
  Friend WithEvents lblServerName As System.Windows.Forms.Label
  Friend WithEvents lblUserID As System.Windows.Forms.Label
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlIbmDb2))
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.txtDatabaseName = New System.Windows.Forms.TextBox()
    Me.txtPassword = New System.Windows.Forms.TextBox()
    Me.txtServerName = New System.Windows.Forms.TextBox()
    Me.txtUserID = New System.Windows.Forms.TextBox()
    Me.lblDatabaseName = New System.Windows.Forms.Label()
    Me.lblNote = New System.Windows.Forms.Label()
    Me.lblPassword = New System.Windows.Forms.Label()
    Me.lblServerName = New System.Windows.Forms.Label()
    Me.lblUserID = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'txtDatabaseName
    '
    Me.txtDatabaseName.AcceptsReturn = True
    Me.txtDatabaseName.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtDatabaseName, "txtDatabaseName")
    Me.txtDatabaseName.Name = "txtDatabaseName"
    '
    'txtPassword
    '
    Me.txtPassword.AcceptsReturn = True
    Me.txtPassword.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtPassword, "txtPassword")
    Me.txtPassword.Name = "txtPassword"
    '
    'txtServerName
    '
    Me.txtServerName.AcceptsReturn = True
    Me.txtServerName.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtServerName, "txtServerName")
    Me.txtServerName.Name = "txtServerName"
    '
    'txtUserID
    '
    Me.txtUserID.AcceptsReturn = True
    Me.txtUserID.Cursor = System.Windows.Forms.Cursors.IBeam
    resources.ApplyResources(Me.txtUserID, "txtUserID")
    Me.txtUserID.Name = "txtUserID"
    '
    'lblDatabaseName
    '
    resources.ApplyResources(Me.lblDatabaseName, "lblDatabaseName")
    Me.lblDatabaseName.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblDatabaseName.Name = "lblDatabaseName"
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
    'lblServerName
    '
    resources.ApplyResources(Me.lblServerName, "lblServerName")
    Me.lblServerName.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblServerName.Name = "lblServerName"
    '
    'lblUserID
    '
    resources.ApplyResources(Me.lblUserID, "lblUserID")
    Me.lblUserID.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblUserID.Name = "lblUserID"
    '
    'ctlIbmDb2
    '
    Me.Controls.Add(Me.txtDatabaseName)
    Me.Controls.Add(Me.txtPassword)
    Me.Controls.Add(Me.txtServerName)
    Me.Controls.Add(Me.txtUserID)
    Me.Controls.Add(Me.lblDatabaseName)
    Me.Controls.Add(Me.lblNote)
    Me.Controls.Add(Me.lblPassword)
    Me.Controls.Add(Me.lblServerName)
    Me.Controls.Add(Me.lblUserID)
    resources.ApplyResources(Me, "$this")
    Me.Name = "ctlIbmDb2"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
