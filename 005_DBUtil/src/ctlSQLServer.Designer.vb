<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlSqlServer
    Inherits DatabaseConfigurationControl

    'UserControl overrides dispose to clean up the component list.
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

    Public ToolTip1 As ToolTip
    Friend WithEvents chkBatchStorageOption As System.Windows.Forms.CheckBox
    Friend WithEvents optDBWindowsAuth As System.Windows.Forms.RadioButton
    Friend WithEvents txtDBAuthPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtDBAuthLoginID As System.Windows.Forms.TextBox
    Friend WithEvents optDBSqlServerAuth As System.Windows.Forms.RadioButton
    Friend WithEvents lblDBAuthPassword As System.Windows.Forms.Label
    Friend WithEvents lblDBAuthLoginID As System.Windows.Forms.Label
    Friend WithEvents frmDBAuthentication As System.Windows.Forms.GroupBox
    Friend WithEvents txtDBDatabaseName As System.Windows.Forms.TextBox
    Friend WithEvents cboDBServerName As System.Windows.Forms.ComboBox
    Friend WithEvents chkCreateNewDatabase As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlSqlServer))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkBatchStorageOption = New System.Windows.Forms.CheckBox()
        Me.frmDBAuthentication = New System.Windows.Forms.GroupBox()
        Me.optDBWindowsAuth = New System.Windows.Forms.RadioButton()
        Me.txtDBAuthPassword = New System.Windows.Forms.TextBox()
        Me.txtDBAuthLoginID = New System.Windows.Forms.TextBox()
        Me.optDBSqlServerAuth = New System.Windows.Forms.RadioButton()
        Me.lblDBAuthPassword = New System.Windows.Forms.Label()
        Me.lblDBAuthLoginID = New System.Windows.Forms.Label()
        Me.txtDBDatabaseName = New System.Windows.Forms.TextBox()
        Me.cboDBServerName = New System.Windows.Forms.ComboBox()
        Me.chkCreateNewDatabase = New System.Windows.Forms.CheckBox()
        Me.lblDBDatabaseName = New System.Windows.Forms.Label()
        Me.lblDBServerName = New System.Windows.Forms.Label()
        Me.frmDBAuthentication.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkBatchStorageOption
        '
        resources.ApplyResources(Me.chkBatchStorageOption, "chkBatchStorageOption")
        Me.chkBatchStorageOption.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkBatchStorageOption.Name = "chkBatchStorageOption"
        Me.chkBatchStorageOption.UseVisualStyleBackColor = False
        '
        'frmDBAuthentication
        '
        Me.frmDBAuthentication.Controls.Add(Me.optDBWindowsAuth)
        Me.frmDBAuthentication.Controls.Add(Me.txtDBAuthPassword)
        Me.frmDBAuthentication.Controls.Add(Me.txtDBAuthLoginID)
        Me.frmDBAuthentication.Controls.Add(Me.optDBSqlServerAuth)
        Me.frmDBAuthentication.Controls.Add(Me.lblDBAuthPassword)
        Me.frmDBAuthentication.Controls.Add(Me.lblDBAuthLoginID)
        resources.ApplyResources(Me.frmDBAuthentication, "frmDBAuthentication")
        Me.frmDBAuthentication.Name = "frmDBAuthentication"
        Me.frmDBAuthentication.TabStop = False
        '
        'optDBWindowsAuth
        '
        resources.ApplyResources(Me.optDBWindowsAuth, "optDBWindowsAuth")
        Me.optDBWindowsAuth.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBWindowsAuth.Name = "optDBWindowsAuth"
        Me.optDBWindowsAuth.TabStop = True
        Me.optDBWindowsAuth.UseVisualStyleBackColor = False
        '
        'txtDBAuthPassword
        '
        Me.txtDBAuthPassword.AcceptsReturn = True
        Me.txtDBAuthPassword.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtDBAuthPassword, "txtDBAuthPassword")
        Me.txtDBAuthPassword.Name = "txtDBAuthPassword"
        '
        'txtDBAuthLoginID
        '
        Me.txtDBAuthLoginID.AcceptsReturn = True
        Me.txtDBAuthLoginID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtDBAuthLoginID, "txtDBAuthLoginID")
        Me.txtDBAuthLoginID.Name = "txtDBAuthLoginID"
        '
        'optDBSqlServerAuth
        '
        resources.ApplyResources(Me.optDBSqlServerAuth, "optDBSqlServerAuth")
        Me.optDBSqlServerAuth.Checked = True
        Me.optDBSqlServerAuth.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBSqlServerAuth.Name = "optDBSqlServerAuth"
        Me.optDBSqlServerAuth.TabStop = True
        Me.optDBSqlServerAuth.UseVisualStyleBackColor = False
        '
        'lblDBAuthPassword
        '
        resources.ApplyResources(Me.lblDBAuthPassword, "lblDBAuthPassword")
        Me.lblDBAuthPassword.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDBAuthPassword.Name = "lblDBAuthPassword"
        '
        'lblDBAuthLoginID
        '
        resources.ApplyResources(Me.lblDBAuthLoginID, "lblDBAuthLoginID")
        Me.lblDBAuthLoginID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDBAuthLoginID.Name = "lblDBAuthLoginID"
        '
        'txtDBDatabaseName
        '
        Me.txtDBDatabaseName.AcceptsReturn = True
        Me.txtDBDatabaseName.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtDBDatabaseName, "txtDBDatabaseName")
        Me.txtDBDatabaseName.Name = "txtDBDatabaseName"
        '
        'cboDBServerName
        '
        Me.cboDBServerName.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.cboDBServerName, "cboDBServerName")
        Me.cboDBServerName.Name = "cboDBServerName"
        '
        'chkCreateNewDatabase
        '
        resources.ApplyResources(Me.chkCreateNewDatabase, "chkCreateNewDatabase")
        Me.chkCreateNewDatabase.Checked = True
        Me.chkCreateNewDatabase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateNewDatabase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkCreateNewDatabase.Name = "chkCreateNewDatabase"
        Me.chkCreateNewDatabase.UseVisualStyleBackColor = False
        '
        'lblDBDatabaseName
        '
        resources.ApplyResources(Me.lblDBDatabaseName, "lblDBDatabaseName")
        Me.lblDBDatabaseName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDBDatabaseName.Name = "lblDBDatabaseName"
        '
        'lblDBServerName
        '
        resources.ApplyResources(Me.lblDBServerName, "lblDBServerName")
        Me.lblDBServerName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDBServerName.Name = "lblDBServerName"
        '
        'ctlSqlServer
        '
        Me.Controls.Add(Me.chkBatchStorageOption)
        Me.Controls.Add(Me.frmDBAuthentication)
        Me.Controls.Add(Me.txtDBDatabaseName)
        Me.Controls.Add(Me.cboDBServerName)
        Me.Controls.Add(Me.chkCreateNewDatabase)
        Me.Controls.Add(Me.lblDBDatabaseName)
        Me.Controls.Add(Me.lblDBServerName)
        resources.ApplyResources(Me, "$this")
        Me.Name = "ctlSqlServer"
        Me.frmDBAuthentication.ResumeLayout(False)
        Me.frmDBAuthentication.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblDBDatabaseName As System.Windows.Forms.Label
    Friend WithEvents lblDBServerName As System.Windows.Forms.Label
End Class
