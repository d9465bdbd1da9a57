' Edits the SQL Server database settings: server, database name, authentication mode, create-new
' choice and batch storage option. Init copies a configuration into the controls, and Install
' writes them back and then creates a new database or sets up an existing one. ApplyChanges copies
' the trimmed control values into the private fields, checks for batches in progress, then either
' moves the database or changes only authentication and batch storage. Each edit handler calls the
' inherited EnableApply. ValidateInputs throws DbInputsInvalidException at the first field that
' fails.
Option Explicit On

Friend Partial Class ctlSqlServer
    Inherits DatabaseConfigurationControl

    ''' <summary>
    ''' These fields are filled only by ApplyChanges and are read by CheckIfOkToMove, ApplyMove and
    ''' ApplyNonMoveChanges, so those methods must run after it.
    ''' </summary>
    Private m_strServerName As String
    Private m_bSqlAuthentication As Boolean
    Private m_strDatabaseName As String

    ''' <summary>
    ''' Only reads the configuration. Setting control values here raises the change handlers, so
    ''' loading values can enable the Apply button.
    ''' </summary>
    Public Sub Init(ByRef oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig)

        cboDBServerName.Text = oDorvolinConfig.SqlServerInstance
        txtDBDatabaseName.Text = oDorvolinConfig.SqlDatabase


        If oDorvolinConfig.IsCreatedDatabase Then
            chkCreateNewDatabase.CheckState = CheckState.Checked
        Else
            chkCreateNewDatabase.CheckState = CheckState.Unchecked
        End If


        ' Only a mode equal to "SqlServer" selects SQL authentication and fills the login fields;
        ' any other value selects Windows authentication and leaves them as they are.
        If oDorvolinConfig.SqlAuthenticationMode = "SqlServer" Then
            optDBSqlServerAuth.Checked = True
            txtDBAuthLoginID.Text = oDorvolinConfig.SqlUserID
            txtDBAuthPassword.Text = oDorvolinConfig.SqlPassword
        Else
            optDBWindowsAuth.Checked = True
        End If
        ' IIf returns Object, so the result is cast back to CheckState.
        chkBatchStorageOption.CheckState = CType(IIf(oDorvolinConfig.BatchStorageOption, CheckState.Checked, CheckState.Unchecked), CheckState)

    End Sub

    ''' <summary>
    ''' Names are appended to the existing items, so a second call adds the same servers again.
    ''' </summary>
    Public Sub LoadServers()
        Dim serverlist As System.Collections.Generic.List(Of String)

        Using frmArch As New frmDataArchitecture
            serverlist = frmArch.LoadServers()
        End Using

        For Each s As Object In serverlist
            cboDBServerName.Items.Add(s)
        Next
    End Sub

    ''' <summary>
    ''' The configuration is updated before the installer runs so that it uses the new settings; the
    ''' batch storage option is stored only after the database step succeeds.
    ''' </summary>
    Public Sub Install(ByRef oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig)

        Dim strServerName As String
        Dim strDatabaseName As String

        ' Server and database names are trimmed, but login and password are passed exactly as
        ' typed.
        strServerName = Trim(cboDBServerName.Text)
        strDatabaseName = Trim(txtDBDatabaseName.Text)

        oDorvolinConfig.SetDbmsSqlServer(strServerName, strDatabaseName, optDBSqlServerAuth.Checked, txtDBAuthLoginID.Text, txtDBAuthPassword.Text)

        Using dbInstaller As New clsDatabaseInstaller
            If chkCreateNewDatabase.CheckState = CheckState.Checked Then
                dbInstaller.CreateDatabase(oDorvolinConfig)
            Else
                dbInstaller.InstallExistingDatabase(oDorvolinConfig)
            End If
        End Using

        oDorvolinConfig.BatchStorageOption = (chkBatchStorageOption.CheckState = CheckState.Checked)

    End Sub

    ''' <summary>
    ''' Returns False only when the batch check fails; an exception from the move, such as an
    ''' illegal server name, passes to the caller.
    ''' </summary>
    Public Function ApplyChanges(ByVal oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig) As Boolean
        m_oDorvolinConfig = oDorvolinConfig

        m_strServerName = Trim(cboDBServerName.Text)
        m_strDatabaseName = Trim(txtDBDatabaseName.Text)
        m_bSqlAuthentication = optDBSqlServerAuth.Checked

        ' The checkbox value passed to the check is the newly chosen batch storage option, not the
        ' stored one.
        If CheckBatchesInProgress() = False Then
            Return False
        End If

        ' A move rebuilds the connection in a new place; otherwise only authentication and batch
        ' storage are changed in place.
        If CheckIfOkToMove() Then
            ApplyMove()

        Else
            ApplyNonMoveChanges()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fields are checked in display order. The login ID is required only for SQL authentication,
    ''' and an empty password is always accepted.
    ''' </summary>
    Public Sub ValidateInputs()
        If Not clsDatabaseValidator.ValidateComboBoxNotNull(cboDBServerName, My.Resources.DbEnterServer) Then
            Throw New DbInputsInvalidException
        End If

        If Not clsDatabaseValidator.ValidateDatabaseName(txtDBDatabaseName, My.Resources.DbEnterDatabaseName) Then
            Throw New DbInputsInvalidException
        End If

        If optDBSqlServerAuth.Checked Then
            If Not clsDatabaseValidator.ValidateTextBoxNotNull(txtDBAuthLoginID, My.Resources.DbEnterLoginID) Then
                Throw New DbInputsInvalidException
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only the button that becomes checked does any work, so the two radio handlers never both
    ''' change the login fields for one click.
    ''' </summary>
    Private Sub optDBSqlServerAuth_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBSqlServerAuth.CheckedChanged
        If optDBSqlServerAuth.Checked Then
            lblDBAuthLoginID.Enabled = True
            txtDBAuthLoginID.Enabled = True
            lblDBAuthPassword.Enabled = True
            txtDBAuthPassword.Enabled = True

            EnableApply()
        End If

    End Sub

    Private Sub optDBWindowsAuth_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBWindowsAuth.CheckedChanged
        If optDBWindowsAuth.Checked Then
            lblDBAuthLoginID.Enabled = False
            txtDBAuthLoginID.Enabled = False
            lblDBAuthPassword.Enabled = False
            txtDBAuthPassword.Enabled = False

            EnableApply()
        End If

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Private methods

    Private Function CheckIfOkToMove() As Boolean
        Dim bServerChanged As Boolean
        Dim bDatabaseNameChanged As Boolean
        ' CompareMethod.Text ignores case, so "SRV1" and "srv1" count as the same server and do
        ' not by themselves cause a move.
        bServerChanged = StrComp(m_strServerName, Utilities.g_oBatchCatDBAdmin.Server, CompareMethod.Text) <> 0
        bDatabaseNameChanged = StrComp(m_strDatabaseName, Utilities.g_oBatchCatDBAdmin.DatabaseName, CompareMethod.Text) <> 0

        ' Example: the configuration is already on SQL Server, the server is unchanged and the
        ' database name goes from "Cat" to "Cat2", so the result is True and a move follows. A
        ' configuration not yet on SQL Server always moves.
        CheckIfOkToMove = (Not m_oDorvolinConfig.IsDBMSSqlServer) Or bServerChanged Or bDatabaseNameChanged
    End Function

    Private Function CheckBatchesInProgress() As Boolean
        Return clsDatabaseValidator.CheckBatchesInProgress(m_oDorvolinConfig, chkBatchStorageOption.Checked)
    End Function

    Private Sub ApplyMove()
        ' The server name is checked before anything is changed, so an illegal name throws before
        ' batch storage or the move is touched.
        CheckIfIsLegalSqlServerName()
        ApplyBatchStorageOption()

        Dim DBMoveTransaction As Galtarix.IKdoLib.KdoMoveTransaction = New Galtarix.IKdoLib.KdoMoveTransaction
        ' The transaction is passed to a ComDisposer that is disposed when this block ends, after
        ' DoMove has returned.
        Using New ComDisposer(DBMoveTransaction)
            With DBMoveTransaction
                ' Both calls take the same arguments; the create-new checkbox alone chooses
                ' between a new database and an existing one.
                If chkCreateNewDatabase.Checked Then
                    .InitializeSqlServer(m_strServerName, m_strDatabaseName, m_bSqlAuthentication, txtDBAuthLoginID.Text, txtDBAuthPassword.Text)
                Else
                    .InitializeExistingSqlServer(m_strServerName, m_strDatabaseName, m_bSqlAuthentication, txtDBAuthLoginID.Text, txtDBAuthPassword.Text)
                End If

                Using dataArchitecture As New frmDataArchitecture
                    dataArchitecture.DoMove(DBMoveTransaction)
                End Using

            End With
        End Using

    End Sub

    Private Sub CheckIfIsLegalSqlServerName()
        Using dataArchitecture As New frmDataArchitecture
            If dataArchitecture.IsLegalSqlServerName(m_strServerName) = False Then
                Throw New DbConfigInvalidSqlServerInstanceException
            End If
        End Using

    End Sub

    Private Sub ApplyBatchStorageOption()
        ' Passes the stored option and the newly checked value, so the change can be made from the
        ' old state to the new one.
        frmDataArchitecture.ChangeBatchStorageOption(m_oDorvolinConfig.BatchStorageOption, chkBatchStorageOption.Checked)

    End Sub

    Private Sub ApplyNonMoveChanges()
        Using dataArchitecture As New frmDataArchitecture
            ' Authentication is re-applied even when it is unchanged, because this path runs
            ' whenever no move is needed.
            dataArchitecture.ChangeAuthentication(m_bSqlAuthentication, txtDBAuthLoginID.Text, txtDBAuthPassword.Text)
        End Using
        ApplyBatchStorageOption()

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Private event handling
    Private Sub cboDBServerName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboDBServerName.TextChanged
        ' This handler and the ones below only enable Apply; nothing is saved until ApplyChanges
        ' or Install runs.
        EnableApply()
    End Sub

    Private Sub chkBatchStorageOption_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkBatchStorageOption.CheckStateChanged
        EnableApply()
    End Sub

    Private Sub chkCreateNewDatabase_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkCreateNewDatabase.CheckStateChanged
        EnableApply()
    End Sub

    Private Sub txtDBAuthLoginID_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDBAuthLoginID.TextChanged
        EnableApply()
    End Sub

    Private Sub txtDBAuthPassword_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDBAuthPassword.TextChanged
        EnableApply()
    End Sub

    Private Sub txtDBDatabaseName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDBDatabaseName.TextChanged
        EnableApply()
    End Sub

End Class
