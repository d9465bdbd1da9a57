Imports System.ComponentModel
Imports System.Data.Common
Imports Galtarix.ValPMgr

''' <summary>
''' The setup screen of a database validation: the database, the table and its column-to-index-field
''' mapping, the lookup options and the caches. FormShow opens it on the stored profile, and OK stores
''' the profile through DbValidation.Store.
''' </summary>
Friend Class DbValPropertiesDialog

    Private m_oSetupData As ValPluginSetupData
    ''' <summary>
    ''' The validation this dialog edits. Load fills it from the profile. Connect and the table
    ''' choice change it at once, and OK writes the remaining settings into it. FormShow stores it,
    ''' and Dispose releases it.
    ''' </summary>
    Private m_oValidation As New DbValidation()
    ''' <summary>
    ''' Marks each required choice that is missing. cmdOK_Click clears it on every try and then
    ''' reads it back in a fixed order.
    ''' </summary>
    Private m_oErrorProvider As New ErrorProvider(Nothing)

    ' Help topics by tab, in DorvolinDbValTabs order.
    Private Shared ReadOnly cm_nTabHelp() As Integer = {HIDD_DATABASE_VALIDATION_DATABASE_TAB, HIDD_DATABASE_VALIDATION_TABLE_SETTINGS_TAB,
        HIDD_DATABASE_VALIDATION_OPTIONS_TAB, HIDD_DATABASE_VALIDATION_WORKSTATION_TAB, HIDD_DATABASE_VALIDATION_ACISERVER_TAB}

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loads the stored profile in setup mode (this lists the tables of its database), shows the
    ''' dialog, and on OK writes the profile back to oSetupData.CustomStorageString. A profile that no
    ''' longer fits its database opens on what could be read, with the reason shown.
    ''' </summary>
    Public Function FormShow(ByVal oSetupData As ValPluginSetupData) As DialogResult
        m_oSetupData = oSetupData
        dgvColumns.SetupData = oSetupData
        ' The list comes from the profile's definitions. ShowSettings later puts the stored
        ' InputIndexField into the box as text, whether or not it is among them.
        For Each definition As IndexFieldDefinition In oSetupData.IndexFieldDefinitions
            cboInputIndexField.Items.Add(definition.Name)
        Next

        ' Setup mode is set before Load, because in this mode Load lists the database's tables.
        m_oValidation.Mode = DorvolinDbValMode.DorvolinDbValModeSetup
        ' Only database errors, missing columns and missing tables are caught. The dialog then
        ' opens on whatever Load read, with the message in the status line. Any other exception
        ' leaves FormShow.
        Try
            m_oValidation.Load(oSetupData, False)
        Catch ex As Exception When TypeOf ex Is DbException OrElse TypeOf ex Is ColumnNotFoundException OrElse TypeOf ex Is TableNotInDatabaseException
            lblStatus.Text = ex.Message
        End Try
        ' This also runs after a caught error, so the controls show the partly loaded settings.
        ShowSettings()

        ' The owner is the calling thread's active window, or the active form when not on Windows.
        FormShow = Me.ShowDialog(UnsafeNativeMethods.GetActiveWindow())
        ' Store runs only on OK. On Cancel the profile string stays as it was, even if Connect or
        ' the table choice already changed m_oValidation.
        If FormShow = DialogResult.OK Then
            oSetupData.CustomStorageString = m_oValidation.Store()
        End If
    End Function

    Private Sub ShowSettings()
        With m_oValidation
            optODBC.Checked = (.Connection.DatabaseType = DorvolinDbType.DorvolinDbTypeODBC)
            ' Any database type other than ODBC is shown as Access.
            optAccess.Checked = Not optODBC.Checked
            txtConnection.Text = .Connection.Name
            txtWorkgroup.Text = .Connection.WorkgroupFilename
            txtUserName.Text = .Connection.UserName
            txtPassword.Text = .Connection.Password
            chkConnectRemotely.Checked = .Connection.ConnectRemotely
            ' The stored table's name is passed so it can be reselected from the fresh list, or
            ' kept with its mapping when the list lacks it.
            ShowTables(If(.LookupTable Is Nothing, Nothing, .LookupTable.Name))
            cboInputIndexField.Text = .InputIndexField
            ' An out-of-range stored value leaves the combo as it was. OK later writes back
            ' whatever index the combo holds, which is -1 when nothing is chosen.
            SelectIndex(cboTrigger, .Trigger)
            SelectIndex(cboNoMatch, .NoMatchBehavior)
            SelectIndex(cboMultipleMatch, .MultipleMatchBehavior)
            chkNeverOverwrite.Checked = .NeverOverwrite
            chkApplyToVerification.Checked = .ApplyToVerification
            chkFatalErrorToQC.Checked = .FatalErrorToQC
            chkAutoFill.Checked = .AutoFill
            chkWorkstationCacheEnabled.Checked = .WorkstationCacheEnabled
            numWorkstationCacheResults.Value = .WorkstationCacheResults
            chkWorkstationCacheUserDefinedTimeout.Checked = .WorkstationCacheUserDefinedTimeout
            numWorkstationCacheTimeout.Value = .WorkstationCacheTimeout
            chkServiceCacheEnabled.Checked = .ServiceCacheEnabled
            numServiceCacheResults.Value = .ServiceCacheResults
            chkServiceCacheUserDefinedTimeout.Checked = .ServiceCacheUserDefinedTimeout
            numServiceCacheTimeout.Value = .ServiceCacheTimeout
        End With
    End Sub

    Private Shared Sub SelectIndex(ByVal oComboBox As ComboBox, ByVal nIndex As Integer)
        ' Combo items follow enum order, so an item's index is the enum value. cmdOK_Click casts
        ' SelectedIndex straight back to the enum.
        If nIndex >= 0 AndAlso nIndex < oComboBox.Items.Count Then
            oComboBox.SelectedIndex = nIndex
        End If
    End Sub

    ''' <summary>
    ''' Lists the tables of the open connection and selects the named one, which fills the grid.
    ''' </summary>
    Private Sub ShowTables(ByVal strSelected As String)
        ' This is saved first because clearing or setting the selection raises
        ' cboTable_SelectedIndexChanged, which replaces LookupTable with the listed table or with
        ' Nothing.
        Dim oLookupTable As DbValTable = m_oValidation.LookupTable
        cboTable.Items.Clear()
        For Each strName As String In m_oValidation.Tables.Keys
            cboTable.Items.Add(strName)
        Next
        If strSelected IsNot Nothing AndAlso cboTable.Items.Contains(strSelected) Then
            ' This raises cboTable_SelectedIndexChanged, which loads that table's columns and
            ' fills the grid.
            cboTable.SelectedItem = strSelected
        End If
        ' The stored table stays chosen, with its mapping, also when its database can't be listed.
        If cboTable.SelectedItem Is Nothing Then
            ' For example, the database can't be reached, so Tables is empty and nothing gets
            ' selected. The profile's table then comes back with its columns and match column, so
            ' OK can still store it.
            m_oValidation.LookupTable = oLookupTable
            ShowColumns()
        End If
    End Sub

    Private Sub ShowColumns()
        ' When there is no table the list stays empty, so the grid is cleared rather than keeping
        ' the previous table's rows.
        Dim oColumns As New List(Of DbValColumn)
        cboMatchColumn.Items.Clear()
        If m_oValidation.LookupTable IsNot Nothing Then
            oColumns.AddRange(m_oValidation.LookupTable.Columns.Values)
            For Each oColumn As DbValColumn In oColumns
                cboMatchColumn.Items.Add(oColumn.Name)
            Next
            ' The match column is reselected only if it is among the columns. Otherwise the box
            ' stays empty and OK asks for it.
            If m_oValidation.LookupTable.MatchColumn IsNot Nothing AndAlso cboMatchColumn.Items.Contains(m_oValidation.LookupTable.MatchColumn) Then
                cboMatchColumn.SelectedItem = m_oValidation.LookupTable.MatchColumn
            End If
        End If
        ' The BindingList wraps the table's own DbValColumn objects, so edits in the grid go
        ' straight into the table that Store writes.
        dgvColumns.DataSource = New BindingList(Of DbValColumn)(oColumns)
    End Sub

    Private Function DatabaseType() As DorvolinDbType
        Return If(optODBC.Checked, DorvolinDbType.DorvolinDbTypeODBC, DorvolinDbType.DorvolinDbTypeAccess)
    End Function

    ''' <summary>
    ''' Opens the database that the Database tab names and lists its tables.
    ''' </summary>
    Private Sub cmdConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdConnect.Click
        ' The name is taken before LookupTable is cleared, so ShowTables can reselect the same
        ' table in the new database's list.
        Dim strTable As String = If(m_oValidation.LookupTable Is Nothing, Nothing, m_oValidation.LookupTable.Name)
        lblStatus.Text = String.Empty
        m_oValidation.LookupTable = Nothing
        Try
            ' A database error shows in the status line, but ShowTables still runs. Since
            ' LookupTable was cleared above, an unlisted table is dropped rather than restored.
            m_oValidation.OpenConnection(DatabaseType(), txtConnection.Text, txtWorkgroup.Text, txtUserName.Text, txtPassword.Text)
        Catch ex As DbException
            lblStatus.Text = My.Resources.strUnableToConnect & " " & ex.Message
        End Try
        ShowTables(strTable)
    End Sub

    Private Sub cboTable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTable.SelectedIndexChanged
        Dim oTable As DbValTable = Nothing
        If cboTable.SelectedItem IsNot Nothing AndAlso m_oValidation.Tables.TryGetValue(CStr(cboTable.SelectedItem), oTable) Then
            ' Columns are read from the database only once per table. A table that already has
            ' columns keeps them, with their mapping, when it is chosen again. After a load error
            ' the table stays chosen with no columns.
            If oTable.Columns.Count = 0 Then
                Try
                    m_oValidation.Connection.LoadColumns(oTable)
                Catch ex As DbException
                    lblStatus.Text = ex.Message
                End Try
            End If
        End If
        ' This runs with Nothing when the selection is cleared or the name is not in Tables, which
        ' drops the lookup table.
        m_oValidation.LookupTable = oTable
        ShowColumns()
    End Sub

    ''' <summary>
    ''' A table, a match column and an input index field must be chosen; the first thing missing is
    ''' shown and its tab brought forward. Otherwise the settings go into the validation.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' Commits a grid cell still being edited into its DbValColumn before checking and storing.
        dgvColumns.EndEdit()
        m_oErrorProvider.Clear()
        If m_oValidation.LookupTable Is Nothing Then
            m_oErrorProvider.SetError(cboTable, "Choose the table that holds the values.")
        ElseIf cboMatchColumn.SelectedItem Is Nothing Then
            m_oErrorProvider.SetError(cboMatchColumn, "Choose the column whose value must match the input index field.")
        End If
        If String.IsNullOrEmpty(cboInputIndexField.Text) Then
            m_oErrorProvider.SetError(cboInputIndexField, "Choose the index field whose value is looked up.")
        End If
        ' This order decides precedence: table, then match column, then index field. Only the
        ' first error found is shown and focused. All three controls sit on the Table Settings
        ' tab.
        For Each oControl As Control In New Control() {cboTable, cboMatchColumn, cboInputIndexField}
            If m_oErrorProvider.GetError(oControl).Length > 0 Then
                lblStatus.Text = m_oErrorProvider.GetError(oControl)
                tabSettings.SelectedIndex = DorvolinDbValTabs.DorvolinDbValTabTableSettings
                oControl.Focus()
                ' Leaving DialogResult unset keeps the dialog open for correction.
                Return
            End If
        Next

        With m_oValidation
            .Connection.DatabaseType = DatabaseType()
            .Connection.Name = txtConnection.Text
            .Connection.WorkgroupFilename = txtWorkgroup.Text
            .Connection.UserName = txtUserName.Text
            .Connection.Password = txtPassword.Text
            .Connection.ConnectRemotely = chkConnectRemotely.Checked
            ' LookupTable cannot be Nothing here, because the checks above returned if it was.
            .LookupTable.MatchColumn = CStr(cboMatchColumn.SelectedItem)
            .InputIndexField = cboInputIndexField.Text
            .Trigger = CType(cboTrigger.SelectedIndex, DorvolinDbValTrigger)
            .NoMatchBehavior = CType(cboNoMatch.SelectedIndex, DorvolinDbValNoMatch)
            .MultipleMatchBehavior = CType(cboMultipleMatch.SelectedIndex, DorvolinDbValMultipleMatch)
            .NeverOverwrite = chkNeverOverwrite.Checked
            .ApplyToVerification = chkApplyToVerification.Checked
            .FatalErrorToQC = chkFatalErrorToQC.Checked
            .AutoFill = chkAutoFill.Checked
            .WorkstationCacheEnabled = chkWorkstationCacheEnabled.Checked
            .WorkstationCacheResults = CInt(numWorkstationCacheResults.Value)
            .WorkstationCacheUserDefinedTimeout = chkWorkstationCacheUserDefinedTimeout.Checked
            .WorkstationCacheTimeout = CInt(numWorkstationCacheTimeout.Value)
            .ServiceCacheEnabled = chkServiceCacheEnabled.Checked
            .ServiceCacheResults = CInt(numServiceCacheResults.Value)
            .ServiceCacheUserDefinedTimeout = chkServiceCacheUserDefinedTimeout.Checked
            .ServiceCacheTimeout = CInt(numServiceCacheTimeout.Value)
        End With
        ' Setting DialogResult closes the modal dialog, and ShowDialog in FormShow returns OK.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdHelp.Click
        ' cm_nTabHelp is indexed by tab position, so it needs one entry per tab, in tab order.
        Help.Show(cm_nTabHelp(tabSettings.SelectedIndex))
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The form owns the validation and disposes it together with the designer components.
            m_oValidation.Dispose()
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
