Imports Galtarix.IDorvolinDb
Imports Galtarix.IKdoLib

''' <summary>
''' Settings panel for an IBM DB2 connection. Init must fill the boxes before Install or
''' ApplyChanges reads them.
''' </summary>
Friend Class ctlIbmDb2
  Inherits DatabaseConfigurationControl

  'Private instance variables
  Private m_strServerName As String
  ''' <summary>
  ''' These are trimmed copies taken by ApplyChanges, which CheckIfOkToMove compares with the stored
  ''' configuration.
  ''' </summary>
  Private m_strDatabaseName As String
  Private m_strUserID As String

  ''' <summary>
  ''' Setting Text raises TextChanged whenever the value differs, so this can enable Apply.
  ''' </summary>
  Public Sub Init(ByRef oDorvolinConfig As IDorvolinConfig)
    'Initialize the screen fields.  It should be called by frmConfig
    'before calling ApplyChanges or Install

    txtServerName.Text = oDorvolinConfig.Db2Server
    txtDatabaseName.Text = oDorvolinConfig.Db2Database
    txtUserID.Text = oDorvolinConfig.Db2UserID
    txtPassword.Text = oDorvolinConfig.Db2Password

  End Sub

  ''' <summary>
  ''' Saves the typed settings and sets up an existing database without moving data. Server and
  ''' database names are trimmed; user ID and password are not.
  ''' </summary>
  Public Sub Install(ByVal oDorvolinConfig As IDorvolinConfig)
    oDorvolinConfig.SetDbmsIbmDb2(Trim(txtServerName.Text), Trim(txtDatabaseName.Text), txtUserID.Text, txtPassword.Text)

    Using dbInstaller As New clsDatabaseInstaller
      dbInstaller.InstallExistingDatabase(oDorvolinConfig)
    End Using

  End Sub

  Public Function ApplyChanges(ByVal oDorvolinConfig As IDorvolinConfig) As Boolean

    ' Must be set before CheckIfOkToMove, which reads it.
    m_oDorvolinConfig = oDorvolinConfig

    m_strServerName = Trim(txtServerName.Text)
    m_strDatabaseName = Trim(txtDatabaseName.Text)
    m_strUserID = Trim(txtUserID.Text)

    If CheckIfOkToMove() Then
      Dim oMoveTransaction As Galtarix.IKdoLib.KdoMoveTransaction
      oMoveTransaction = New Galtarix.IKdoLib.KdoMoveTransaction
      Using cleaner As New ComDisposer(oMoveTransaction)
        ' The untrimmed user ID goes to the move, though the trimmed copy decided whether to move.
        oMoveTransaction.InitializeIbmDb2(m_strServerName, m_strDatabaseName, txtUserID.Text, txtPassword.Text)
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

    If Not (clsDatabaseValidator.ValidateTextBoxNotNull(txtServerName, My.Resources.DbEnterServerName)) Then
      Throw New DbInputsInvalidException
    End If

    If Not (clsDatabaseValidator.ValidateTextBoxNotNull(txtDatabaseName, My.Resources.DbEnterDb2DatabaseName)) Then
      Throw New DbInputsInvalidException
    End If

    If Not (clsDatabaseValidator.ValidateTextBoxNotNull(txtUserID, My.Resources.DbEnterLoginID)) Then
      Throw New DbInputsInvalidException
    End If

  End Sub

  ''' <summary>
  ''' The password is never compared, so changing only the password starts no move.
  ''' </summary>
  Private Function CheckIfOkToMove() As Boolean
    'Returns True if ok to Move.
    'Returns False if Move should be cancelled.
    'VB 6 - srkContinueWithMove(False, "dbcfgIbmDb2")

    Dim fOkToContinue As Boolean
    Dim fDatabaseNameMatch As Boolean
    Dim fServerNameMatch As Boolean
    Dim fUserIDMatch As Boolean

    'First, make sure there are no Batches currently in progress.
    fOkToContinue = clsDatabaseValidator.CheckBatchesInProgress(m_oDorvolinConfig, True)

    'If Batches were found and user doesn't want to continue, return False.
    If Not (fOkToContinue) Then
      ' A False batch check cancels before any setting is compared.
      Return False
    End If

    'Check if any part of the database configuration has changed.
    fServerNameMatch = (StrComp(m_strServerName, m_oDorvolinConfig.Db2Server, vbTextCompare) = 0)
    ' vbTextCompare ignores case, and Nothing compares equal to an empty string.
    fDatabaseNameMatch = (StrComp(m_strDatabaseName, m_oDorvolinConfig.Db2Database, vbTextCompare) = 0)
    fUserIDMatch = (StrComp(m_strUserID, m_oDorvolinConfig.Db2UserID, vbTextCompare) = 0)

    'If any part of the Db2 name/database/ID was modified, then return True (move will continue).
    'If there are no changes stop here; let the user change something or press Discard.
    Return Not (m_oDorvolinConfig.IsDBMSIbmDb2) Or Not (fServerNameMatch) Or Not (fDatabaseNameMatch) Or Not (fUserIDMatch)

  End Function


  Private Sub txtDatabaseName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDatabaseName.TextChanged
    Me.EnableApply()
  End Sub

  Private Sub txtPassword_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPassword.TextChanged
    Me.EnableApply()
  End Sub

  Private Sub txtServerName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtServerName.TextChanged
    Me.EnableApply()
  End Sub

  Private Sub txtUserID_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtUserID.TextChanged
    Me.EnableApply()
  End Sub

End Class
