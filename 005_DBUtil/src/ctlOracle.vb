Imports Galtarix.IDorvolinDb
Imports Galtarix.IKdoLib

''' <summary>
''' Settings panel for an Oracle connection. Init must fill the boxes before Install or ApplyChanges
''' reads them.
''' </summary>
Friend Class ctlOracle
  Inherits DatabaseConfigurationControl

  'Private instance variables
  Private m_strServiceName As String
  Private m_strUserID As String

  Public Sub Init(ByRef oDorvolinConfig As IDorvolinConfig)
    'Initialize the screen fields.  It should be called by frmConfig
    'before calling ApplyChanges or Install

    txtServiceName.Text = oDorvolinConfig.OracleServiceName
    txtUserID.Text = oDorvolinConfig.OracleUserID
    txtPassword.Text = oDorvolinConfig.OraclePassword

  End Sub

  ''' <summary>
  ''' Only the service name is trimmed; user ID and password are saved as typed.
  ''' </summary>
  Public Sub Install(ByVal oDorvolinConfig As IDorvolinConfig)
    oDorvolinConfig.SetDbmsOracle(Trim(txtServiceName.Text), txtUserID.Text, txtPassword.Text)

    Using dbInstaller As New clsDatabaseInstaller
      dbInstaller.InstallExistingDatabase(oDorvolinConfig)
    End Using

  End Sub

  Public Function ApplyChanges(ByVal oDorvolinConfig As IDorvolinConfig) As Boolean

    ' Must be set before CheckIfOkToMove, which reads it.
    m_oDorvolinConfig = oDorvolinConfig

    m_strServiceName = Trim(txtServiceName.Text)
    m_strUserID = Trim(txtUserID.Text)

    If CheckIfOkToMove() Then
      ' Runs after the change check and before the transaction exists, so an illegal name throws
      ' and no move starts.
      CheckIfIsLegalServiceName()
      Dim oMoveTransaction As KdoMoveTransaction = New KdoMoveTransaction
      Using cleaner As New ComDisposer(oMoveTransaction)
        oMoveTransaction.InitializeOracle(m_strServiceName, txtUserID.Text, txtPassword.Text)
        Using frmDA As New frmDataArchitecture
          frmDA.DoMove(oMoveTransaction)
        End Using
      End Using
      Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Stops at the first empty box. The password may be empty.
  ''' </summary>
  Public Sub ValidateInputs()

    If Not (clsDatabaseValidator.ValidateTextBoxNotNull(txtServiceName, My.Resources.DbEnterServiceName)) Then
      Throw New DbInputsInvalidException
    End If


    If Not (clsDatabaseValidator.ValidateTextBoxNotNull(txtUserID, My.Resources.DbEnterLoginID)) Then
      Throw New DbInputsInvalidException
    End If

  End Sub

  ''' <summary>
  ''' The &lt;&gt; comparisons follow the Option Compare setting, unlike the case-insensitive DB2
  ''' check. The password is never compared, so changing only the password starts no move.
  ''' </summary>
  Private Function CheckIfOkToMove() As Boolean
    'Returns True if ok to Move.
    'Returns False if Move should be cancelled.
    'VB 6 - srkContinueWithMove(False, "dbcfgOracle")

    Dim fOkToContinue As Boolean

    'First, make sure there are no Batches currently in progress.
    fOkToContinue = clsDatabaseValidator.CheckBatchesInProgress(m_oDorvolinConfig, True)

    'If Batches were found and user didn't want to continue, return False.
    If Not (fOkToContinue) Then
      Return False
    End If

    'Check if any part of the database configuration has changed.
    'If any part of the service name/ID was modified, then return True (move will continue).
    'If there are no changes stop here; let the user change something or press Discard.
    Return Not (m_oDorvolinConfig.IsDBMSOracle) Or
                    (m_strServiceName <> m_oDorvolinConfig.OracleServiceName) Or (m_strUserID <> m_oDorvolinConfig.OracleUserID)

  End Function

  ''' <summary>
  ''' Applies the SQL Server name rule to the Oracle service name.
  ''' </summary>
  Private Sub CheckIfIsLegalServiceName()
    'VB 6 - srkValidateServiceName

    'This is a little goofy, but avoids another copy of srkIsLegalServerName.
    Using frmTempDA As frmDataArchitecture = New frmDataArchitecture
      If Not (frmDataArchitecture.IsLegalSqlServerName(m_strServiceName)) Then
        Throw New DbConfigInvalidSqlServerInstanceException
      End If
    End Using

  End Sub

  Private Sub txtPassword_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPassword.TextChanged
    Me.EnableApply()
  End Sub

  Private Sub txtServiceName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtServiceName.TextChanged
    Me.EnableApply()
  End Sub

  Private Sub txtUserID_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtUserID.TextChanged
    Me.EnableApply()
  End Sub

End Class
