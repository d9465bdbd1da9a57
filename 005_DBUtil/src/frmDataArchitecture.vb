''' <summary>
''' Runs a database move as a modal progress dialog. DoMove stores the transaction, picks the
''' authentication mode and calls ShowDialog, and OnShown then calls PerformMove, which hands the
''' transaction to the clsDatabaseMove object; that object's Status and Warning events append text
''' to the message box. The one button is shared. During the move, its first click sets a cancel
''' flag that the Status handler passes back to the mover. Once the move ends, the button closes the
''' dialog, and DoMove turns an Abort result into the stored DatabaseMoveException and a Cancel
''' result (such as closing the window) into OperationCanceledException. Helpers also change
''' authentication and batch storage settings and list SQL servers.
''' </summary>
Friend Class frmDataArchitecture
    Inherits System.Windows.Forms.Form

    ' Description:  Perform the Database Move / Copy / Delete / Shared Database change
    '               Includes the KDO files / BATCHCAT tables / BLOB tables in the KTM 
    '               files
    '

    Private Const MAX_MSG_LENGTH As Integer = 32767 ' Current EditBox limit

    ''' <summary>
    ''' PerformMove compares this with the masked COM error code and passes False as the log flag,
    ''' but it still throws a DatabaseMoveException.
    ''' </summary>
    Const mc_nErrUserCanceled As Integer = 122      ' User cancelled the KDO MOVE operation

    ''' <summary>
    ''' WithEvents lets the Status and Warning handlers run while Move is in progress.
    ''' </summary>
    Private WithEvents m_oDbMove As New Galtarix.DBCopy.clsDatabaseMove

    Dim m_bSqlAuthentication As Boolean

    Dim m_oMoveTransaction As Galtarix.IKdoLib.KdoMoveTransaction

    ''' <summary>
    ''' Set by the first Cancel click or by a failure, and returned to the mover through the ByRef
    ''' bCancel of the Status event.
    ''' </summary>
    Dim m_bCancel As Boolean

    ''' <summary>
    ''' Filled in OnShown so that DoMove can rethrow the failure after ShowDialog returns Abort.
    ''' </summary>
    Dim m_oDatabaseMoveException As DatabaseMoveException

    Public Sub DoMove(ByRef oMoveTransaction As Galtarix.IKdoLib.KdoMoveTransaction)
        m_oMoveTransaction = oMoveTransaction
        ' Only a move to SQL Server with Windows authentication logs on as the Windows user.
        m_bSqlAuthentication = Not (oMoveTransaction.Kind = "SqlServer" And oMoveTransaction.WindowsAuthentication)

        ' This runs before ShowDialog, so an invalid authentication combination throws here and
        ' the dialog is never shown.
        CheckWinAuthentication()

        ' ShowDialog blocks until the form closes. An OK result, the success path, falls through
        ' and DoMove returns normally.
        Select Case ShowDialog()
            Case System.Windows.Forms.DialogResult.Cancel
                Throw New System.OperationCanceledException

            Case System.Windows.Forms.DialogResult.Abort
                Throw m_oDatabaseMoveException
        End Select
    End Sub

    Public Sub ChangeAuthentication(ByVal bSqlAuthentication As Boolean, ByVal strLoginID As String, ByVal strPassword As String)
        m_bSqlAuthentication = bSqlAuthentication
        ' The field is already updated when this check throws, but the configuration below is left
        ' unchanged.
        CheckWinAuthentication()

        Dim oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig = Utilities.GetIDorvolinConfig
        oDorvolinConfig.SqlAuthentication = bSqlAuthentication
        oDorvolinConfig.SqlUserID = strLoginID
        oDorvolinConfig.SqlPassword = strPassword
    End Sub

    Private Function CheckEnterpriseLicense() As Boolean
        Return Utilities.CheckFeatureLicense(15)
    End Function

    Private Sub CheckWinAuthentication()
        ' For example, a SqlServer move with WindowsAuthentication gives m_bSqlAuthentication =
        ' False, so this throws if IsBoostEnabled returns True.
        If (Not m_bSqlAuthentication) And g_oACBoost.IsBoostEnabled() Then
            Throw New DbConfigInvalidAuthenticationException
        End If
    End Sub

    ''' <summary>
    ''' A COMException returns the names collected so far, possibly none. An InvalidCastException
    ''' also shows a message before returning.
    ''' </summary>
    Public Function LoadServers() As System.Collections.Generic.List(Of String)
        Dim lstServers As New System.Collections.Generic.List(Of String)
        Try
            Dim oApp As New SQLDMO.Application
            Dim oSqlServers As SQLDMO.NameList = oApp.ListAvailableSQLServers

            For Each strServerName As String In oSqlServers
                If IsLegalSqlServerName(strServerName) Then
                    ' only add BC server names
                    lstServers.Add(strServerName)
                End If
            Next
        Catch exInvalidCast As InvalidCastException
            MessageBox.Show(My.Resources.DatabaseNotSupported, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch exCOM As System.Runtime.InteropServices.COMException
            ' swallow if the SQLDMO fails
        End Try

        Return lstServers
    End Function

    ''' <summary>
    ''' A name is rejected if it is empty, if it equals the LocalServer resource, or if it ends with
    ''' the fixed instance suffix, all compared upper-cased; for example "srv01" becomes "SRV01" and
    ''' passes unless it matches LocalServer.
    ''' </summary>
    Public Function IsLegalSqlServerName(ByVal strServerName As String) As Boolean
        strServerName = UCase(strServerName)
        Return (strServerName <> "") And _
            (UCase(strServerName) <> UCase(My.Resources.LocalServer)) And _
            (UCase(Strings.Right(strServerName, Len("\ASCENTCAPTURE"))) <> "\ASCENTCAPTURE")
    End Function

    Public Sub ChangeBatchStorageOption(ByVal bBatchStorageOptionOldState As Boolean, _
                                        ByVal bBatchStorageOptionNewState As Boolean)
        ' Equal states do nothing. Otherwise any existing batch blocks the change before the
        ' config is written, and Using disposes the client even when this throws.
        If (bBatchStorageOptionOldState <> bBatchStorageOptionNewState) Then
            Using oBatchCatDbClient As BatchCatDbClientRtc = New BatchCatDbClientRtc(True)
                If (oBatchCatDbClient.GetBatchCount > 0) Then
                    Throw New UnableToChangeDatabaseConfigurationException
                End If
                Dim oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig = Utilities.GetIDorvolinConfig
                oDorvolinConfig.BatchStorageOption = bBatchStorageOptionNewState
            End Using
        End If
    End Sub

    Private Function GetServerName() As String
        Return g_oBatchCatDbAdmin.Server
    End Function

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        If (btnCancel.DialogResult = Windows.Forms.DialogResult.None) Then
            m_bCancel = True
            m_oDbMove.Cancel = True
            btnCancel.Text = My.Resources.OK
            btnCancel.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' DoEvents pumps pending messages, so a Cancel click can be handled during the synchronous
    ''' Move call.
    ''' </summary>
    Private Sub m_oDbMove_Status(ByVal strMsg As String, ByRef bCancel As Boolean) Handles m_oDbMove.Status
        ' First click cancels the current operation.  Note dialog result is none 
        ' so function returns false and operation is canceled
        System.Windows.Forms.Application.DoEvents()
        AddMessage(strMsg)
        bCancel = m_bCancel
    End Sub

    ''' <summary>
    ''' Warnings are shown in the same way but cannot cancel the move.
    ''' </summary>
    Private Sub m_oDbMove_Warning(ByVal strWarning As String) Handles m_oDbMove.Warning
        System.Windows.Forms.Application.DoEvents()
        AddMessage(strWarning)
    End Sub


    Private Sub PerformMove()
        Dim strErrorMessage As String
        Dim bLogError As Boolean
        Dim nReportableErrorCode As Integer
        Dim oMethod As System.Reflection.MethodBase

        Try
            Me.Cursor = Cursors.WaitCursor
            ' Either feature license enables the enterprise path: the second one is checked only
            ' if the first is missing.
            Dim bIsEnterpriseLicensed As Boolean = Utilities.CheckFeatureLicense(15)
            If Not bIsEnterpriseLicensed Then
                bIsEnterpriseLicensed = Utilities.CheckFeatureLicense(518)
            End If
            m_oDbMove.HasEnterpriseLicense = bIsEnterpriseLicensed

            ' Runs synchronously on the UI thread and returns only when the move finishes or
            ' throws.
            m_oDbMove.Move(m_oMoveTransaction)
            ' On success the button becomes a plain OK that closes the dialog.
            btnCancel.Text = My.Resources.OK
            btnCancel.DialogResult = Windows.Forms.DialogResult.OK
        Catch exCOM As System.Runtime.InteropServices.COMException
            nReportableErrorCode = 1004
            bLogError = True
            ' The reportable code defaults to 1004; only the BATCHCAT-exists case changes it, to
            ' 1002.
            Select Case exCOM.ErrorCode And c_nComErrorMask
                Case &HFAF
                    ' BATCHCAT already exists
                    nReportableErrorCode = 1002
                    strErrorMessage = String.Format(My.Resources.BatchCatAlreadyExists, m_oMoveTransaction.Database, m_oMoveTransaction.Server, exCOM.Message, exCOM.ErrorCode)
                Case &HFC3
                    ' invalid database version
                    strErrorMessage = String.Format(My.Resources.DbVersionError, exCOM.Message, exCOM.ErrorCode)

                Case &HFDA
                    ' DB ERROR
                    strErrorMessage = String.Format(My.Resources.DbError, Hex(exCOM.ErrorCode), exCOM.Message)

                Case mc_nErrUserCanceled
                    strErrorMessage = exCOM.Message
                    bLogError = False
                Case Else
                    strErrorMessage = String.Format(My.Resources.DbError, Hex(exCOM.ErrorCode), exCOM.Message)
            End Select

            ' Log the error using ACLOG
            oMethod = System.Reflection.MethodBase.GetCurrentMethod()
            ' This yields a name such as "frmDataArchitecture.PerformMove" for the log entry.
            Dim strModuleNameAndMethodName As String = oMethod.DeclaringType.Name & "." & oMethod.Name
            LogError(nReportableErrorCode, strModuleNameAndMethodName, Err.Erl, strErrorMessage, bLogError)
            ' Only COMException is wrapped here. OnShown catches the wrapper, and other exception
            ' types propagate unchanged.
            Throw New DatabaseMoveException(strErrorMessage, exCOM)

        Finally
            ' Finally restores the cursor on both the success and the failure paths.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AddMessage(ByVal strMsg As String)
        ' Keeps only the last MAX_MSG_LENGTH characters; for example, 32760 existing characters
        ' plus an 8-character message and CRLF make 32770, so the oldest 3 are dropped.
        txtMsg.Text = Strings.Right(txtMsg.Text + strMsg + vbCrLf, MAX_MSG_LENGTH)

        ' Force the cursor to be the end of the text edit box to scroll automatically
        txtMsg.Select(txtMsg.TextLength - 1, 0)
        ' The caret is placed at the end, so scrolling to it keeps the newest message visible.
        txtMsg.ScrollToCaret()
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        Try
            PerformMove()
        Catch exDatabaseMove As DatabaseMoveException
            ' The button now closes with Abort, which makes DoMove rethrow this exception.
            m_oDatabaseMoveException = exDatabaseMove
            m_bCancel = True
            m_oDbMove.Cancel = True
            btnCancel.Text = My.Resources.OK
            btnCancel.DialogResult = Windows.Forms.DialogResult.Abort
        End Try
    End Sub

    ' txt box can actually receive focus so cancel button can be used during a move
    Private Sub txtMsg_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMsg.Enter
        ' Focus is handed straight back to the button, so the text box never keeps it.
        btnCancel.Focus()
    End Sub

    ' txt can be made readonly to avoid scrolling anomoly
    Private Sub txtMsg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMsg.Click
        btnCancel.Focus()
        ' Once clicked, the box stays read-only for the rest of the dialog's life.
        txtMsg.ReadOnly = True
    End Sub
End Class
