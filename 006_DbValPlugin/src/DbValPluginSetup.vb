Imports Galtarix.ValPMgr
Imports Galtarix.RENLETEC.Error

''' <summary>
''' COM-visible setup entry point. Each publish event builds its own DbValidation and disposes it
''' when done.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.Guid("AB235C41-9F8A-4324-B5BD-8464FBC6F5B1"), System.Runtime.InteropServices.ProgId("DbValPlugin.DbValPluginSetup"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class DbValPluginSetup
    Implements Galtarix.ValPMgr.IValPluginSetup


    ''' <summary>
    ''' Events other than load, warning and error are ignored.
    ''' </summary>
    Public Sub SetupEvent(ByVal nEventType As Galtarix.ValPMgr.DorvolinValPluginSetupEvent, ByVal oSetupData As Galtarix.ValPMgr.ValPluginSetupData) Implements IValPluginSetup.SetupEvent


        Select Case nEventType

            Case DorvolinValPluginSetupEvent.DorvolinValCalledByLoad
                ' display properties dialog, write data to config
                ShowPropertiesDialog(oSetupData)
            Case DorvolinValPluginSetupEvent.DorvolinValCalledByWarning
                ' publish warnings
                PublishWarnings(oSetupData)
            Case DorvolinValPluginSetupEvent.DorvolinValCalledByError
                ' publish Errors
                PublishErrors(oSetupData)

        End Select
    End Sub

    Private Sub ShowPropertiesDialog(ByRef oSetupData As Galtarix.ValPMgr.ValPluginSetupData)
        Try
            ' Form is stored in a USING block so it is disposed of properly
            Using frmSetup As New DbValPropertiesDialog()
                Call frmSetup.FormShow(oSetupData)
            End Using

        Catch oExc As Galtarix.RENLETEC.Error.DorvolinException
            ' Only DorvolinException is shown here; other exceptions from the dialog propagate.
            MessageBox.Show(oExc.Message, My.Resources.strDatabaseValidation, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' A connection failure gives two messages, a fixed text followed by the driver's message. A
    ''' missing column gives none here, because PublishErrors reports it.
    ''' </summary>
    Private Sub PublishWarnings(ByRef oSetupData As Galtarix.ValPMgr.ValPluginSetupData)
        ' Validation class is stored in a USING block so it is disposed of properly
        ' this function isn't called automatically by ACBU's configuration dialog
        ' so we need to do some of it's work here.
        Using oValidation As DbValidation = New DbValidation()
            oValidation.Mode = DorvolinDbValMode.DorvolinDbValModePublish
            Try
                ' Uses publish mode with both publish flags True, so Load can report setup
                ' problems itself.
                oValidation.Load(oSetupData, True, True)
            Catch ex As Data.Common.DbException
                oSetupData.ReturnMessage(My.Resources.strUnableToConnect)
                oSetupData.ReturnMessage(ex.Message)
                Return
            Catch ex As ColumnNotFoundException
                ' Don't do anything with the message.
                Return
            End Try
        End Using
    End Sub

    ' Validate the configuration settings so that the error will appear in 
    ' the AC Admin upload dialog. If this is not done then the error will
    ' show up as a "RUNTIME ERROR" in the statistics under Fix Doc & Releaes.
    Private Sub PublishErrors(ByRef oSetupData As Galtarix.ValPMgr.ValPluginSetupData)

        Using oValidation As New DbValidation()
            oValidation.Mode = DorvolinDbValMode.DorvolinDbValModePublish

            Try
                ' Database failures return without a message here; PublishWarnings reports them.
                oValidation.Load(oSetupData, True, True)
            Catch ex As Data.Common.DbException
                Return
            Catch ex As ColumnNotFoundException
                oSetupData.ReturnMessage(My.Resources.strMissingColumn)
                Return
            End Try

            ' Checks the input field first, then every column that is not display-only. It stops
            ' at the first missing field, so at most one missing-field message is added.
            If CheckIndexField(oSetupData, oValidation.InputIndexField) Then
                For Each col As DbValColumn In oValidation.LookupTable.Columns.Values
                    If Not (col.DisplayOnly) Then
                        If CheckIndexField(oSetupData, col.IndexField) = False Then
                            Exit For
                        End If
                    End If
                Next

            End If

        End Using
    End Sub

    ''' <summary>
    ''' Adds a message and returns False when the definition lookup fails. An empty name counts as
    ''' present.
    ''' </summary>
    Private Function CheckIndexField(ByVal oSetupData As IValPluginSetupData, ByVal strIndexField As String) As Boolean

        On Error GoTo errMissingIndexField

        If strIndexField <> "" Then
            Dim oIF As IIndexFieldDefinition = oSetupData.IndexFieldDefinitions(strIndexField)
        End If

        Return True
errMissingIndexField:
        oSetupData.ReturnMessage(My.Resources.strMissingIndexField)

        Return False

    End Function

End Class
