' Input checks for the database setup dialogs, where each failed check shows a message box and
' returns False. The control wrappers pass the control's text to ValidateNotNull or
' IsValidDatabaseName and move focus back to that control on failure. CheckBatchesInProgress uses
' the configuration and a caller flag to decide whether to count batches, and refuses if any
' exist.
Option Explicit On
Option Strict On


Friend Module clsDatabaseValidator

    Public Function ValidateComboBoxNotNull(ByRef cboControl As System.Windows.Forms.ComboBox, ByVal strMessage As String) As Boolean
        If Not ValidateNotNull(cboControl.Text, strMessage) Then
            cboControl.Focus()
            Return False
        Else
            'success
            Return True
        End If
    End Function

    Public Function ValidateTextBoxNotNull(ByRef txtControl As System.Windows.Forms.TextBox, ByVal strMessage As String) As Boolean
        If Not ValidateNotNull(txtControl.Text, strMessage) Then
            txtControl.Focus()
            Return False
        Else
            'success
            Return True
        End If
    End Function

    ''' <summary>
    ''' Whitespace-only input counts as blank because Trim runs before the comparison with
    ''' vbNullString, and a Nothing value also compares equal to it.
    ''' </summary>
    Public Function ValidateNotNull(ByVal strValue As String, ByVal strMessage As String) As Boolean
        If Trim(strValue) = vbNullString Then
            Utilities.ShowMsgBox(strMessage, MsgBoxStyle.Exclamation)
            Return False
        Else
            Return True
        End If

    End Function

    Public Function ValidateDatabaseName(ByRef txtControl As System.Windows.Forms.TextBox, ByVal strMessage As String) As Boolean

        Dim bIsValid As Boolean

        bIsValid = IsValidDatabaseName(txtControl.Text)

        If Not bIsValid Then
            Utilities.ShowMsgBox(strMessage, MsgBoxStyle.Exclamation)
            txtControl.Focus()
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' A name fails if it is empty, contains a space, or starts with an ASCII character that is
    ''' neither a letter nor an underscore; for example "1db" fails, "_db" passes, and a first
    ''' character with a code above 127 is accepted without testing.
    ''' </summary>
    Public Function IsValidDatabaseName(ByVal strDatabaseName As String) As Boolean
        IsValidDatabaseName = True

        If (strDatabaseName = vbNullString) Or Not (InStr(1, strDatabaseName, " ", CompareMethod.Text) = 0) Then
            Return False
        End If

        Dim strFirstChar As String
        Dim nFirstCharCode As Integer
        strFirstChar = Mid(strDatabaseName, 1, 1)
        nFirstCharCode = AscW(strFirstChar)

        ' Only ASCII first characters are checked, and UCase lets the A to Z range also cover
        ' lowercase letters.
        If nFirstCharCode < 128 Then
            strFirstChar = UCase(strFirstChar)
            Dim bIsLetter As Boolean = ((strFirstChar >= "A") And (strFirstChar <= "Z"))
            Dim bOK As Boolean = ((strFirstChar = "_")) Or bIsLetter
            If Not bOK Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Counting is skipped only when the caller's flag is False and the configuration is neither
    ''' Oracle nor IBM Db2 and has BatchStorageOption off; in that case the result is True without
    ''' calling GetBatchesCount.
    ''' </summary>
    Public Function CheckBatchesInProgress(ByRef oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig, ByVal bBatchStorageOption As Boolean) As Boolean

        Dim bSkipBatchCheck As Boolean
        Dim bBatchStorage As Boolean
        Dim lBatchesInProgress As Long

        bBatchStorage = oDorvolinConfig.IsDBMSOracle Or oDorvolinConfig.IsDBMSIbmDb2
        bBatchStorage = bBatchStorage Or oDorvolinConfig.BatchStorageOption
        bSkipBatchCheck = ((Not bBatchStorageOption) And (Not bBatchStorage))

        If Not bSkipBatchCheck Then
            lBatchesInProgress = Utilities.GetBatchesCount()
            If lBatchesInProgress > 0 Then
                Utilities.ShowMsgBox(My.Resources.Resources.InProgressBatchesInSql, MsgBoxStyle.Critical)
                Return False
            End If
        End If

        Return True

    End Function

End Module
