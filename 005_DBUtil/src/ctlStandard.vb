' Sets the configuration to the system database instance. Install switches the configuration,
' creates the database, opens it as admin and loads default values. ApplyChanges moves the data
' back to that instance, but only when the configuration is not already on it and the batch check
' passes, and it reports whether a move took place.
Option Explicit On

Imports Galtarix.IKdoLib


Friend Partial Class ctlStandard
    Inherits System.Windows.Forms.UserControl

    Public Function Install(ByVal oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig) As Boolean
        oDorvolinConfig.SetAcSystemInstance()

        Using DatabaseRTC As New KdoDatabaseRtc
            DatabaseRTC.Create()
            ' The installed flag is set right after Create, so it stays True even if OpenAdmin or
            ' InitDefaultValues throws later.
            oDorvolinConfig.IsDatabaseInstalled = True

            DatabaseRTC.OpenAdmin()
            DatabaseRTC.InitDefaultValues()
        End Using

        Return True
    End Function

    Public Function ApplyChanges(ByVal oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig) As Boolean

        ' AndAlso skips the batch check when the configuration is already on that instance; False
        ' means nothing was moved.
        If Not oDorvolinConfig.IsAscentCaptureInstance AndAlso CheckIfOkToMove(oDorvolinConfig) Then

            Dim dbTransation As KdoMoveTransaction = New KdoMoveTransaction
            Using New ComDisposer(dbTransation)
                dbTransation.InitializeACSystem()

                Dim dataArchitecture As New frmDataArchitecture
                dataArchitecture.DoMove(dbTransation)
            End Using

            Return True

        Else
            Return False

        End If

    End Function

    Private Function CheckIfOkToMove(ByVal oDorvolinConfig As Galtarix.IDorvolinDb.IDorvolinConfig) As Boolean
        Return clsDatabaseValidator.CheckBatchesInProgress(oDorvolinConfig, False)
    End Function
End Class
