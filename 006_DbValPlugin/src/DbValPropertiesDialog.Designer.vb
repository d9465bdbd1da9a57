<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend Class DbValPropertiesDialog
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Friend WithEvents tabSettings As TabControl
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdHelp As Button
    Friend WithEvents lblStatus As Label
    ' Database
    Friend WithEvents optODBC As RadioButton
    Friend WithEvents optAccess As RadioButton
    Friend WithEvents txtConnection As TextBox
    Friend WithEvents txtWorkgroup As TextBox
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents cmdConnect As Button
    ' Table Settings
    Friend WithEvents cboTable As ComboBox
    Friend WithEvents cboMatchColumn As ComboBox
    Friend WithEvents cboInputIndexField As ComboBox
    Friend WithEvents dgvColumns As DatabaseColumnDataGridView
    ' Options
    Friend WithEvents cboTrigger As ComboBox
    Friend WithEvents cboNoMatch As ComboBox
    Friend WithEvents cboMultipleMatch As ComboBox
    Friend WithEvents chkNeverOverwrite As CheckBox
    Friend WithEvents chkApplyToVerification As CheckBox
    Friend WithEvents chkFatalErrorToQC As CheckBox
    Friend WithEvents chkAutoFill As CheckBox
    ' Workstation
    Friend WithEvents chkWorkstationCacheEnabled As CheckBox
    Friend WithEvents numWorkstationCacheResults As NumericUpDown
    Friend WithEvents chkWorkstationCacheUserDefinedTimeout As CheckBox
    Friend WithEvents numWorkstationCacheTimeout As NumericUpDown
    ' ACI Server
    Friend WithEvents chkConnectRemotely As CheckBox
    Friend WithEvents chkServiceCacheEnabled As CheckBox
    Friend WithEvents numServiceCacheResults As NumericUpDown
    Friend WithEvents chkServiceCacheUserDefinedTimeout As CheckBox
    Friend WithEvents numServiceCacheTimeout As NumericUpDown

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.tabSettings = New TabControl
        Me.SuspendLayout()

        ' The pages follow DorvolinDbValTabs.
        Dim pgDatabase As TabPage = AddPage("Database")
        Dim pgTable As TabPage = AddPage("Table Settings")
        Dim pgOptions As TabPage = AddPage("Options")
        Dim pgWorkstation As TabPage = AddPage("Workstation")
        Dim pgACIServer As TabPage = AddPage("ACI Server")
        Me.tabSettings.Location = New Point(8, 8)
        Me.tabSettings.Size = New Size(504, 340)
        Me.tabSettings.Name = "tabSettings"

        '
        'Database
        '
        Dim grpType As New GroupBox
        grpType.Text = "Database type"
        grpType.Location = New Point(8, 8)
        grpType.Size = New Size(480, 50)
        Me.optODBC = New RadioButton With {.Name = "optODBC", .Text = "ODBC data source", .Location = New Point(12, 20), .Size = New Size(180, 22)}
        Me.optAccess = New RadioButton With {.Name = "optAccess", .Text = "Microsoft Access file", .Location = New Point(200, 20), .Size = New Size(200, 22)}
        grpType.Controls.Add(Me.optODBC)
        grpType.Controls.Add(Me.optAccess)
        pgDatabase.Controls.Add(grpType)
        Me.txtConnection = AddTextBox(pgDatabase, "txtConnection", "Data source or file:", 70, 340)
        Me.txtWorkgroup = AddTextBox(pgDatabase, "txtWorkgroup", "Workgroup file:", 100, 340)
        Me.txtUserName = AddTextBox(pgDatabase, "txtUserName", "User name:", 130, 200)
        Me.txtPassword = AddTextBox(pgDatabase, "txtPassword", "Password:", 160, 200)
        Me.txtPassword.PasswordChar = "*"c
        Me.cmdConnect = New Button With {.Name = "cmdConnect", .Text = "&Connect", .Location = New Point(148, 192), .Size = New Size(100, 25)}
        pgDatabase.Controls.Add(Me.cmdConnect)

        '
        'Table Settings
        '
        Me.cboTable = AddComboBox(pgTable, "cboTable", "Table:", 12, 340, ComboBoxStyle.DropDownList)
        Me.cboMatchColumn = AddComboBox(pgTable, "cboMatchColumn", "Match column:", 42, 200, ComboBoxStyle.DropDownList)
        Me.cboInputIndexField = AddComboBox(pgTable, "cboInputIndexField", "Input index field:", 72, 200, ComboBoxStyle.DropDown)
        Me.dgvColumns = New DatabaseColumnDataGridView
        CType(Me.dgvColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.dgvColumns.Name = "dgvColumns"
        Me.dgvColumns.Location = New Point(8, 104)
        Me.dgvColumns.Size = New Size(480, 200)
        Me.dgvColumns.AutoGenerateColumns = False
        Me.dgvColumns.AllowUserToAddRows = False
        Me.dgvColumns.AllowUserToDeleteRows = False
        Me.dgvColumns.RowHeadersVisible = False
        Me.dgvColumns.EditMode = DataGridViewEditMode.EditOnEnter
        Me.dgvColumns.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ColumnName", .DataPropertyName = "Name", .HeaderText = "Database Column", .ReadOnly = True, .Width = 220})
        Me.dgvColumns.Columns.Add(New DataGridViewDatabaseColumnColumn With {.Width = 240})
        CType(Me.dgvColumns, System.ComponentModel.ISupportInitialize).EndInit()
        pgTable.Controls.Add(Me.dgvColumns)

        '
        'Options
        '
        Me.cboTrigger = AddComboBox(pgOptions, "cboTrigger", "Look up on:", 12, 250, ComboBoxStyle.DropDownList)
        Me.cboTrigger.Items.AddRange(New Object() {"(never)", "Document pre-process", "Field pre-process", "Field post-process", "Document post-process"})
        Me.cboNoMatch = AddComboBox(pgOptions, "cboNoMatch", "No match:", 42, 250, ComboBoxStyle.DropDownList)
        Me.cboNoMatch.Items.AddRange(New Object() {"(none)", "Remain on field", "Continue"})
        Me.cboMultipleMatch = AddComboBox(pgOptions, "cboMultipleMatch", "Multiple matches:", 72, 250, ComboBoxStyle.DropDownList)
        Me.cboMultipleMatch.Items.AddRange(New Object() {"(none)", "Remain on field", "Continue", "Choose a record"})
        Me.chkNeverOverwrite = AddCheckBox(pgOptions, "chkNeverOverwrite", "Never overwrite index fields that have a value", 108)
        Me.chkApplyToVerification = AddCheckBox(pgOptions, "chkApplyToVerification", "Apply to verification", 134)
        Me.chkFatalErrorToQC = AddCheckBox(pgOptions, "chkFatalErrorToQC", "Send documents with lookup errors to Quality Control", 160)
        Me.chkAutoFill = AddCheckBox(pgOptions, "chkAutoFill", "Fill index fields automatically", 186)

        '
        'Workstation
        '
        Me.chkWorkstationCacheEnabled = AddCheckBox(pgWorkstation, "chkWorkstationCacheEnabled", "Cache lookup results on this workstation", 12)
        Me.numWorkstationCacheResults = AddNumber(pgWorkstation, "numWorkstationCacheResults", "Results to keep:", 42)
        Me.chkWorkstationCacheUserDefinedTimeout = AddCheckBox(pgWorkstation, "chkWorkstationCacheUserDefinedTimeout", "Keep results for a set time", 72)
        Me.numWorkstationCacheTimeout = AddNumber(pgWorkstation, "numWorkstationCacheTimeout", "Timeout:", 102)

        '
        'ACI Server
        '
        Me.chkConnectRemotely = AddCheckBox(pgACIServer, "chkConnectRemotely", "Look up through the ACI server", 12)
        Me.chkServiceCacheEnabled = AddCheckBox(pgACIServer, "chkServiceCacheEnabled", "Cache lookup results on the server", 42)
        Me.numServiceCacheResults = AddNumber(pgACIServer, "numServiceCacheResults", "Results to keep:", 72)
        Me.chkServiceCacheUserDefinedTimeout = AddCheckBox(pgACIServer, "chkServiceCacheUserDefinedTimeout", "Keep results for a set time", 102)
        Me.numServiceCacheTimeout = AddNumber(pgACIServer, "numServiceCacheTimeout", "Timeout:", 132)

        '
        'Status and buttons
        '
        Me.lblStatus = New Label With {.Name = "lblStatus", .Location = New Point(8, 352), .Size = New Size(504, 28), .ForeColor = Color.DarkRed}
        Me.cmdOK = New Button With {.Name = "cmdOK", .Text = "OK", .Location = New Point(275, 385), .Size = New Size(75, 25)}
        Me.cmdCancel = New Button With {.Name = "cmdCancel", .Text = "Cancel", .Location = New Point(356, 385), .Size = New Size(75, 25), .DialogResult = DialogResult.Cancel}
        Me.cmdHelp = New Button With {.Name = "cmdHelp", .Text = "&Help", .Location = New Point(437, 385), .Size = New Size(75, 25)}

        '
        'DbValPropertiesDialog
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New Size(520, 420)
        Me.Controls.Add(Me.tabSettings)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DbValPropertiesDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = My.Resources.strDatabaseValidation
        Me.ResumeLayout(False)
    End Sub

    Private Function AddPage(ByVal strText As String) As TabPage
        Dim oPage As New TabPage(strText)
        Me.tabSettings.TabPages.Add(oPage)
        Return oPage
    End Function

    Private Shared Sub AddLabel(ByVal oPage As TabPage, ByVal strText As String, ByVal y As Integer)
        oPage.Controls.Add(New Label With {.Text = strText, .Location = New Point(8, y + 3), .Size = New Size(136, 20)})
    End Sub

    Private Shared Function AddTextBox(ByVal oPage As TabPage, ByVal strName As String, ByVal strLabel As String, ByVal y As Integer, ByVal nWidth As Integer) As TextBox
        AddLabel(oPage, strLabel, y)
        Dim oTextBox As New TextBox With {.Name = strName, .Location = New Point(148, y), .Size = New Size(nWidth, 20)}
        oPage.Controls.Add(oTextBox)
        Return oTextBox
    End Function

    Private Shared Function AddComboBox(ByVal oPage As TabPage, ByVal strName As String, ByVal strLabel As String, ByVal y As Integer, ByVal nWidth As Integer, ByVal eStyle As ComboBoxStyle) As ComboBox
        AddLabel(oPage, strLabel, y)
        Dim oComboBox As New ComboBox With {.Name = strName, .Location = New Point(148, y), .Size = New Size(nWidth, 21), .DropDownStyle = eStyle}
        oPage.Controls.Add(oComboBox)
        Return oComboBox
    End Function

    Private Shared Function AddCheckBox(ByVal oPage As TabPage, ByVal strName As String, ByVal strText As String, ByVal y As Integer) As CheckBox
        Dim oCheckBox As New CheckBox With {.Name = strName, .Text = strText, .Location = New Point(8, y), .Size = New Size(470, 22)}
        oPage.Controls.Add(oCheckBox)
        Return oCheckBox
    End Function

    Private Shared Function AddNumber(ByVal oPage As TabPage, ByVal strName As String, ByVal strLabel As String, ByVal y As Integer) As NumericUpDown
        AddLabel(oPage, strLabel, y)
        Dim oNumber As New NumericUpDown With {.Name = strName, .Location = New Point(148, y), .Size = New Size(100, 20), .Minimum = 0, .Maximum = 1000000}
        oPage.Controls.Add(oNumber)
        Return oNumber
    End Function

End Class
