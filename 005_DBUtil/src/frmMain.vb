' Hosts the main window of a database utility, with tabs for choosing and applying the database
' back end, a Security Boost account, site and station identification, a batch information editor,
' repair and compaction of listed databases, and a support tab for resetting ID counters. OnLoad
' reads the site and station data, then InitializeTabs fills the database tab and removes tabs
' according to the command line and install mode. Leaving a tab or closing the form runs
' PerformValidation on the current tab. It treats an enabled Apply button on the security or
' database tab as pending changes, prompts to apply them, and turns their errors into
' ValidationException. Each tab reloads its data in tabMain_Selecting when it is entered.
Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.SqlServer
Imports Galtarix.RENLETEC.Error
Imports Galtarix.AbsDB
Imports Galtarix.RENLETEC.Configuration
Imports Galtarix.AscentCapture.UserInterface
Imports Galtarix.ACSBST


Friend Class frmMain
    ' common variables across tabs
    Private bValidateSBTab As Boolean
    Private bSupportTab As Boolean
    Private bValidatingTab As Boolean

    ' stuff for tab 0 database config
    ' High PowerPack
    Private m_bBatchStorageOptionEnabled As Boolean
    ''' <summary>
    ''' To take effect, this must be set through IsInstallingDatabase before OnLoad runs. When True,
    ''' OnLoad skips reading the site info, InitializeTabs removes the repair, batch editor,
    ''' identification and security tabs, and InitDbUI starts with Apply enabled. ApplyDbChanges
    ''' then installs the database and closes the form instead of applying changes.
    ''' </summary>
    Private m_bIsInstallingDatabase As Boolean
    ''' <summary>
    ''' When True, InitDbInfo treats the feature check as passed, so the Oracle and DB2 options
    ''' depend only on the config reporting their assemblies.
    ''' </summary>
    Private m_bIsRemoteSiteInstallation As Boolean

    Private Enum DBMoveStatusEnum As Integer
        NoChange = 0
        ChangeSuccess = 1
        ChangeFailed = 2
    End Enum
#Region "Public properties settors/accessors"

    Public Property IsInstallingDatabase() As Boolean
        Get
            Return m_bIsInstallingDatabase
        End Get
        Set(ByVal Value As Boolean)
            m_bIsInstallingDatabase = Value
        End Set
    End Property

    Public ReadOnly Property SupportTab() As Boolean
        Get
            ' Reads the process command line on every call and matches -SupportTab or /SupportTab
            ' in any letter case, anywhere in the arguments; for example "x.exe /supporttab"
            ' matches. InitializeTabs removes the support tab when this is False.
            Return System.Text.RegularExpressions.Regex.IsMatch(Command(), "[-/]SupportTab", RegexOptions.IgnoreCase)
        End Get
    End Property

    Public Property IsRemoteSiteInstallation() As Boolean
        Get
            Return m_bIsRemoteSiteInstallation
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRemoteSiteInstallation = Value
        End Set
    End Property
#End Region

#Region "Tab support functions"
    ''' <summary>
    ''' Opens a fresh ops session only to read the counter. The Finally closes the batch catalog
    ''' database and releases the COM object even when the read throws. The support tab displays
    ''' this value, and btnSupDocIDChange_Click compares against it so it can skip a write that
    ''' would change nothing.
    ''' </summary>
    Private Function GetUniqueDocID() As Integer

        Dim oSess As AbsOpsSession = AbsLogin.OpenOpsSession(0)
        Try
            GetUniqueDocID = oSess.UniqueDocID()
        Finally
            oSess.CloseBatchCatDb()
            If IsComObject(oSess) Then ReleaseComObject(oSess)
        End Try
    End Function

    Private Function GetNextExtBatchID() As Integer

        ' The Using block disposes the client after the return value has been read.
        Using bcClient As New BatchCatDbClientRtc
            Return bcClient.RetrieveNextExternalBatchID
        End Using

    End Function
    Private Sub btnChangeSiteID_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnChangeSiteID.Click

        Dim iSiteID As Short
        Dim oCom As System.Runtime.InteropServices.COMException
        Dim oSiteInfo As AbsSiteInfo
        Dim CfgFilePath As String
        Dim CfgFilePath2 As String
        ' Do some data validation

        ' site name cannot be blank
        txtSiteName.Text = Trim(txtSiteName.Text)
        ' The name is trimmed and written back to the box before this test, so a name made only of
        ' spaces counts as blank.
        If String.IsNullOrEmpty(txtSiteName.Text) Then
            ShowMsgBox(My.Resources.InvalidIDName, MsgBoxStyle.Exclamation)

            ' site number cannot be blank
        ElseIf txtSiteID.TextLength = 0 Then
            ShowMsgBox(My.Resources.InvalidSiteID, MsgBoxStyle.Exclamation)
        Else
            ' site number must be betweeen 1 and 9999
            Short.TryParse(txtSiteID.Text, iSiteID)
            ' TextChanged strips non-digits, so a minus sign cannot be typed. A value of 0 still
            ' reaches this check and is rejected, as is a pasted number too large for a Short,
            ' which reads as 0.
            If iSiteID < 1 Or iSiteID > 9999 Then
                ShowMsgBox(My.Resources.InvalidSiteID, MsgBoxStyle.Exclamation)
            Else
                ' ensure we are not changing a site id with active batches
                Try
                    ' A site change is refused while any batch exists. GetSiteInfo reloads the
                    ' stored name and number, so the boxes go back to the unchanged values.
                    If GetBatchesCount() > 0 Then
                        ShowMsgBox(My.Resources.BatchInProgress, MsgBoxStyle.Exclamation)
                        GetSiteInfo()
                        Exit Sub
                    End If

                Catch oCom
                    ' Only a database error from the store is reported here, and it ends the
                    ' click. Any other COM error is rethrown to the caller.
                    If oCom.ErrorCode = Galtarix.IKdoLib.KdoStore.KdoErrDatabase Then
                        ShowMsgBox(String.Format(My.Resources.BatchCatErr, Err.Number, Err.Description), MsgBoxStyle.Exclamation)
                        Exit Sub
                    Else
                        Throw
                    End If
                End Try
                ' update the site info record with the new values
                Try
                    ' The record is updated first. Name, number and GUID are then read back from
                    ' the record rather than from the boxes and mirrored into install.ini.
                    oSiteInfo = AbsLogin.SiteInfo
                    oSiteInfo.SiteName = txtSiteName.Text
                    oSiteInfo.SiteID = iSiteID
                    'We want to retrieve sitename and site id incase of Site guid is empty after upgrade and write it to install.ini file.

                    oSiteInfo.Update()
                    ' The WrkInst copy of install.ini is preferred, and the Bin copy is written
                    ' only when the first is absent. When neither file exists, no ini file is
                    ' created and only the record changes. Both paths are built by plain
                    ' concatenation onto CaptureDirectory.
                    CfgFilePath = CaptureDirectory & "WrkInst\Install\Bin\install.ini"
                    CfgFilePath2 = CaptureDirectory & "Bin\install.ini"
                    If Dir(CfgFilePath) <> "" Then
                        WritePrivateProfileString("InstallType", "SiteName", oSiteInfo.SiteName, CfgFilePath)
                        WritePrivateProfileString("InstallType", "SiteNumber", CStr(oSiteInfo.SiteID), CfgFilePath)
                        WritePrivateProfileString("InstallType", "SiteGUID", oSiteInfo.SiteGUID, CfgFilePath)
                    ElseIf Dir(CfgFilePath2) <> "" Then
                        WritePrivateProfileString("InstallType", "SiteName", oSiteInfo.SiteName, CfgFilePath2)
                        WritePrivateProfileString("InstallType", "SiteNumber", CStr(oSiteInfo.SiteID), CfgFilePath2)
                        WritePrivateProfileString("InstallType", "SiteGUID", oSiteInfo.SiteGUID, CfgFilePath2)
                    End If
                    ShowMsgBox(My.Resources.SiteIDChanged, MsgBoxStyle.Information)

                Catch ex As Exception
                    ' Errors from reading or updating the site record, or from the ini writes, are
                    ' shown to the user rather than propagated.
                    ShowMsgBox(String.Format(My.Resources.ErrorOccurred, Err.Number, Err.Description), MsgBoxStyle.Exclamation)
                End Try
            End If
        End If
    End Sub
    Private Sub btnChangeStationID_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnChangeStationID.Click
        Dim bCaseChanged As Boolean
        Dim strActiveStationID As String
        txtStationID.Text = Trim(txtStationID.Text)
        ' Each of these characters is rejected anywhere in the ID. The check runs on the trimmed
        ' text, so leading and trailing spaces are dropped rather than rejected. The ID becomes a
        ' file name under the StationId folder in ChangeStationID.
        Dim strInvalidStationIdCharacters As String = "$`=\{};',./~!@#^&*()_+|:" & """" & "<>?%"
        For idx As Integer = 0 To strInvalidStationIdCharacters.Length - 1
            If txtStationID.Text.Contains(strInvalidStationIdCharacters(idx)) Then
                ShowMsgBox(My.Resources.InvalidStationID, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        Next
        ' ensure station id length is > 0
        If Len(txtStationID.Text) < 1 Then
            ShowMsgBox(My.Resources.InvalidStationID, MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' We want to check if there user is trying to change a case of station id
        ' So lets initially set bCaseChanged to be false.
        bCaseChanged = False
        ' The IDs are compared twice, first ignoring case and then exactly. "abc" against "abc" is
        ' no change and only shows the message, without touching files or the registry. "abc"
        ' against "ABC" sets bCaseChanged, so ChangeStationID accepts the existing file. Any other
        ' new name goes through with bCaseChanged False.
        strActiveStationID = GetStationID()
        If StrComp(strActiveStationID, txtStationID.Text, CompareMethod.Text) = 0 Then
            If StrComp(strActiveStationID, txtStationID.Text, CompareMethod.Binary) <> 0 Then
                bCaseChanged = True
            Else
                ShowMsgBox(My.Resources.StationIdChanged, MsgBoxStyle.Information)
                Exit Sub
            End If
        End If
        ' delegate actual change of the station id
        ChangeStationID(strActiveStationID, txtStationID.Text, bCaseChanged)
    End Sub

    ''' <summary>
    ''' The station's marker is an empty file in CaptureDirectory\StationId named after the ID. All
    ''' parameters are ByRef, and strOldStationID is overwritten with the old file's full path, so
    ''' the caller's variable changes as well.
    ''' </summary>
    Private Sub ChangeStationID(ByRef strOldStationID As String, ByRef strNewStationID As String, ByRef bSameNameDifferentCase As Boolean)
        Dim strStationIdPath As String
        Dim intFile As Integer
        Dim strStationIdFileName As String
        Dim oACInfo As AscentInfo

        ' 'Station file can only exist if station id path exists
        strStationIdPath = System.IO.Path.Combine(CaptureDirectory, "StationId")
        If System.IO.Directory.Exists(strStationIdPath) Then
            ' Build the new file name based on the new station id
            strStationIdFileName = System.IO.Path.Combine(strStationIdPath, strNewStationID)
            ' An existing file with the new name means the ID is in use. For a case-only change
            ' the file found is this station's own, so the change is allowed.
            If System.IO.File.Exists(strStationIdFileName) And Not bSameNameDifferentCase Then
                ShowMsgBox(My.Resources.StationIDInUse, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            strOldStationID = System.IO.Path.Combine(strStationIdPath, strOldStationID)
            ' If the old file exists then delete it
            If (Dir(strOldStationID) <> "") Then
                Kill(strOldStationID)
            End If

            ' Create the new file based on the new station id
            intFile = FreeFile()
            FileOpen(intFile, strStationIdFileName, OpenMode.Binary, OpenAccess.Write)
            FileClose(intFile)
        End If

        'This is switching in registry StationID to new value
        oACInfo = New AscentInfo()
        AscentInfo.SetRegistrySetting("StationID", strNewStationID, False)
        AscentInfo.SetRegistrySetting("SIDCheck", strNewStationID, False)

        ShowMsgBox(My.Resources.StationIdChanged, MsgBoxStyle.Information)
    End Sub

    Public Function GetStationID() As String
        ' The same raw value fills the box on load and serves as the old ID when the station ID is
        ' changed.
        Return AscentInfo.StationIDRaw
    End Function
    Private Sub btnCompact_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCompact.Click

        DoTheWork(DatabaseRepairTypes.Compact)
        lstDBInfo.Focus()


    End Sub
    ''' <summary>
    ''' Runs compact or repair over every selected row of lstDBInfo while this form is disabled and
    ''' frmStatus shows progress. Subitem 1 holds "S" for the system rows added by AddSystemDBs, and
    ''' subitem 2 holds a path or database name. The site row goes to CompactBCDB or RepairBCDB.
    ''' Every other row, PubTypeTemplate included, goes to CompactDB with the job count taken from
    ''' its Tag, whatever eType is.
    ''' </summary>
    Private Sub DoTheWork(ByRef eType As DatabaseRepairTypes)
        Dim oItem As System.Windows.Forms.ListViewItem
        Dim nJobCount As Integer
        Dim nCount As Integer
        Dim nTotalItems As Integer
        Dim nErrorValue As Integer
        Dim oThisMethod As System.Reflection.MethodBase
        Dim sMethodName As String

        Try
            nTotalItems = lstDBInfo.SelectedItems.Count()
            If nTotalItems < 1 Then
                MsgBox(My.Resources.SelectDatabase, MsgBoxStyle.Exclamation, My.Resources.SelectDB)
            End If
            nCount = 0

            ' show status screen
            frmStatus.Show()
            ' The status window's title follows the operation type.
            If eType = DatabaseRepairTypes.Compact Then
                frmStatus.Text = My.Resources.Compact
            ElseIf eType = DatabaseRepairTypes.Repair Then
                frmStatus.Text = My.Resources.Repair
            End If
            Enabled = False
            For Each oItem In lstDBInfo.Items
                If oItem.Selected Then
                    ' update the progress bar
                    frmStatus.StatusMessage = My.Resources.Processing & oItem.Text & Chr(13) & Chr(10) & oItem.SubItems(2).Text
                    nCount = nCount + 1
                    ' Progress counts the current item as done. With four rows selected, the first
                    ' shows 1/4 = 0.25 and the last shows 1.
                    frmStatus.Percent = nCount / nTotalItems

                    ' The work runs on the UI thread, so DoEvents is what lets the status form
                    ' repaint between items.
                    Application.DoEvents()

                    If oItem.SubItems(1).Text = "S" And oItem.Text <> "PubTypeTemplate" Then

                        ' finally unhook jet properly here, too.
                        If eType = DatabaseRepairTypes.Compact Then
                            CompactBCDB()
                        ElseIf eType = DatabaseRepairTypes.Repair Then
                            RepairBCDB()
                        End If

                    Else
                        ' GUI - Getting eJObCount fromTag
                        If (Not (oItem.Tag Is Nothing)) Then
                            ' Rows without a Tag use a job count of 0.
                            nJobCount = CInt(oItem.Tag)
                            ' for darabase option dialog crashing
                        Else
                            nJobCount = 0
                        End If

                        ' call compact for this db
                        CompactDB(oItem.SubItems(2).Text, nJobCount)
                    End If

                    'write to error log, database successfully repared
                    AbsLogin.LogError(0, "frmMain.DoTheWork", 0, 0, 0, 0, 0, oItem.SubItems(2).Text, "", """")

                    ' clear status bar
                    frmStatus.StatusMessage = ""
                    ' let other windows process events (get back to us)
                    Application.DoEvents()
                End If
            Next oItem
        Catch oComEx As COMException
            ' Only COM errors are caught. The error code is masked with c_nComErrorMask before
            ' logging, and the method name comes from reflection. The loop stops at the first
            ' failing item, so later selected rows are not processed.
            nErrorValue = (oComEx.ErrorCode And c_nComErrorMask)
            oThisMethod = Reflection.MethodInfo.GetCurrentMethod
            sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
            LogError(nErrorValue, sMethodName, 0, oComEx.Message, True)
        Finally
            ' The Finally closes the status form and re-enables this form on every exit path,
            ' including exceptions that are not COMException.
            frmStatus.Close()
            Me.Enabled = True
        End Try

    End Sub
    Private Sub btnDBApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnDBApply.Click

        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig
        Dim strNewDbType As String = String.Empty
        Dim strConfirmationMsg As String
        Dim strNewDbServer As String
        Dim strNewDbName As String
        Dim strOldDbServer As String
        Dim strOldDbName As String
        Dim strFinalMoveMsg As String

        Try
            ' Invalid input throws DbInputsInvalidException, which is caught below and ends the
            ' click without a message from this method.
            ValidateDBInputs()
            If MsgBoxResult.Yes = ShowMsgBox(My.Resources.DbConfigConfirm, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) Then

                ' get the db type for the confirmation message
                If optDBStandard.Checked = True Then
                    strNewDbType = My.Resources.StandardMove
                ElseIf optDBSqlServer.Checked = True Then
                    strNewDbType = My.Resources.SqlServerMove
                ElseIf optDBIbmDb2.Checked = True Then
                    strNewDbType = My.Resources.IbmDb2Move
                Else
                    strNewDbType = My.Resources.OracleMove
                End If
                ' Get this here before we apply the changes - we need the previous db name and server name for the batch move message
                oCfg = GetIDorvolinConfig()
                strOldDbServer = oCfg.DatabaseServer
                strOldDbName = oCfg.DatabaseName
                If ApplyDbChanges() Then
                    ' In install mode the message names the database type and server, and adds the
                    ' database name except for Oracle. ApplyDbChanges has already closed the form
                    ' by this point.
                    If IsInstallingDatabase Then
                        If (optDBOracle.Checked) Then
                            ' Oracle has no explicit database name. Only message includes which database server is being installed remotely.
                            strFinalMoveMsg = String.Format(My.Resources.FreshOracleInstall, strNewDbType, oCfg.DatabaseServer)
                        Else
                            ' I am installing on the node itself, so no need for the database server, but database name is important
                            strFinalMoveMsg = String.Format(My.Resources.FreshCaptureInstall, strNewDbType, oCfg.DatabaseServer, oCfg.DatabaseName)
                        End If
                    Else
                        ' Update confirmation message with which Db server and db name is being used
                        strFinalMoveMsg = String.Format(My.Resources.DbConfigSuccess, strNewDbType)
                        ' A move is reported when the server or the name differs, compared
                        ' ignoring case; old SRV1/Capture against new srv1/capture counts as
                        ' unchanged. An empty new name selects the wording that names only the
                        ' servers.
                        strNewDbServer = oCfg.DatabaseServer
                        strNewDbName = oCfg.DatabaseName

                        ' Let user know if the database was moved, and if so where
                        If (StrComp(strNewDbServer, strOldDbServer, CompareMethod.Text) <> 0) Or (StrComp(strNewDbName, strOldDbName, CompareMethod.Text) <> 0) Then
                            If (strNewDbName = "") Then
                                strConfirmationMsg = String.Format(My.Resources.DbConfigDBHasMovedNoDatabaseName, strOldDbServer, strNewDbServer)
                            Else
                                strConfirmationMsg = String.Format(My.Resources.DbConfigDBHasMoved, strOldDbServer, strNewDbServer, strNewDbName)
                            End If
                            strFinalMoveMsg = strFinalMoveMsg & vbCrLf & strConfirmationMsg
                        End If
                    End If

                    ' The same text is shown and also written to the log with error number 0.
                    ShowMsgBox(strFinalMoveMsg, MsgBoxStyle.Information)
                    LogError(0, "", 0, strFinalMoveMsg, False)

                    ' This runs only while _tabMain_TabPage4 is still in the tab control. The page
                    ' at REPAIR_AND_COMPACT_TAB is then enabled only for the standard or SQL
                    ' Server options, the same split that InitDbInfo uses.
                    If tabMain.TabPages.Contains(_tabMain_TabPage4) Then
                        tabMain.TabPages.Item(REPAIR_AND_COMPACT_TAB).Enabled = (optDBStandard.Checked Or optDBSqlServer.Checked)
                    End If
                Else
                    ' Assume user canceled out of browse dlg.
                    Exit Sub
                End If
            End If
        Catch inputsEx As DbInputsInvalidException
            ' Input and move failures end the click without any message from this method.
            Exit Sub
        Catch moveEx As DatabaseMoveException
            Exit Sub
        Catch authEx As DbConfigInvalidAuthenticationException
            ' Authentication, SQL Server instance and COM errors are logged under the method name
            ' found by reflection, with the last LogError argument True.
            Dim oThisMethod As System.Reflection.MethodBase
            Dim sMethodName As String
            oThisMethod = Reflection.MethodInfo.GetCurrentMethod
            sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
            LogError(Err.Number, sMethodName, Erl, authEx.Message, True)
        Catch instEx As DbConfigInvalidSqlServerInstanceException
            Dim oThisMethod As System.Reflection.MethodBase
            Dim sMethodName As String
            oThisMethod = Reflection.MethodInfo.GetCurrentMethod
            sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
            LogError(Err.Number, sMethodName, Erl, instEx.Message, True)
        Catch comEx As COMException
            Dim oThisMethod As System.Reflection.MethodBase
            Dim sMethodName As String
            oThisMethod = Reflection.MethodInfo.GetCurrentMethod
            sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
            LogError(Err.Number, sMethodName, Erl, comEx.Message, True)
        End Try
    End Sub


    Private Sub btnRepair_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRepair.Click
        DoTheWork(DatabaseRepairTypes.Repair)
        lstDBInfo.Focus()
    End Sub


    ''' <summary>
    ''' Selecting rows from code raises no MouseUp or KeyUp, so the count labels and buttons are
    ''' refreshed here directly.
    ''' </summary>
    Private Sub btnSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSelectAll.Click
        Dim oItem As System.Windows.Forms.ListViewItem

        For Each oItem In lstDBInfo.Items
            oItem.Selected = True
        Next oItem
        SetListSelectedItemsCount(lstDBInfo)
        lstDBInfo.Focus()

        SetButtons()
    End Sub
    Private Sub btnSupBatchIDChange_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSupBatchIDChange.Click
        Dim bcClient As BatchCatDbClientRtc
        Dim bcError As System.Runtime.InteropServices.COMException
        Dim nNextId As Integer
        Dim oExc As OverflowException

        ' new validation prior to changing IDs
        Try
            ' The client is built with True for these support changes. Exit Sub inside the Using
            ' block still disposes it.
            bcClient = New BatchCatDbClientRtc(True)
            Using bcClient
                If bcClient.GetBatchCount > 0 Then
                    ShowMsgBox(My.Resources.DbConfigBatchesInProgress, MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                ' IsNumeric accepts text such as "2.5", which CInt rounds to 2. A number outside
                ' the Integer range makes CInt throw OverflowException, which is caught below.
                If IsNumeric(txtSupUniqueBatchID.Text) Then
                    nNextId = CInt(txtSupUniqueBatchID.Text)
                    bcClient.UpdateNextExternalBatchID(nNextId)
                    ShowMsgBox(My.Resources.NextExternalBatchIDChanged, MsgBoxStyle.Information)
                Else
                    ShowMsgBox(My.Resources.InvalidInteger, MsgBoxStyle.Exclamation)
                    txtSupUniqueBatchID.Focus()
                End If
            End Using

        Catch bcError
            ShowMsgBox(bcError.Message, MsgBoxStyle.Exclamation)
        Catch oExc
            ShowMsgBox(My.Resources.ErrorMessage & ": " & My.Resources.Overflow, MsgBoxStyle.Exclamation)
        End Try


    End Sub
    ''' <summary>
    ''' This support change checks for batches with GetBatchesCount rather than through a client,
    ''' and writes the ID through an ops session. The current value is read first and the write is
    ''' skipped when it is equal, but the success message is shown either way.
    ''' </summary>
    Private Sub btnSupDocIDChange_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSupDocIDChange.Click
        Dim nNextId As Integer
        Dim nOldId As Integer
        Dim oOpsSession As AbsOpsSession
        Dim bcError As System.Runtime.InteropServices.COMException
        Dim oExc As OverflowException

        Try
            If GetBatchesCount() > 0 Then
                ShowMsgBox(My.Resources.DbConfigBatchesInProgress, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            If IsNumeric(txtSupUniqueDocID.Text) Then
                nNextId = CInt(txtSupUniqueDocID.Text)

                ' Only set the id if it differs from the current id
                nOldId = GetUniqueDocID()
                If nNextId <> nOldId Then
                    ' Same open, set, close and release sequence as GetUniqueDocID, so the session
                    ' is closed even if the assignment throws.
                    oOpsSession = AbsLogin.OpenOpsSession(0)
                    Try
                        oOpsSession.UniqueDocID = nNextId
                    Finally
                        oOpsSession.CloseBatchCatDb()
                        If IsComObject(oOpsSession) Then ReleaseComObject(oOpsSession)
                    End Try
                End If
                ShowMsgBox(My.Resources.UniqueDocIDChanged, MsgBoxStyle.Information)
            Else
                ShowMsgBox(My.Resources.InvalidInteger, MsgBoxStyle.Exclamation)
                txtSupUniqueDocID.Focus()
            End If

        Catch bcError
            ShowMsgBox(bcError.Message, MsgBoxStyle.Exclamation)
        Catch oExc
            ShowMsgBox(My.Resources.ErrorMessage & ": " & My.Resources.Overflow, MsgBoxStyle.Exclamation)
        End Try

    End Sub
    Private Sub btnSupSequenceNumberChange_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSupSequenceNumberChange.Click
        Dim bcClient As BatchCatDbClientRtc
        Dim nNextSeq As Integer
        Dim bcError As System.Runtime.InteropServices.COMException
        Dim oExc As OverflowException
        Try
            bcClient = New BatchCatDbClientRtc(True)

            Using bcClient
                ' Test for any Batches in Work
                If bcClient.GetBatchCount > 0 Then
                    ShowMsgBox(My.Resources.DbConfigBatchesInProgress, MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                If IsNumeric(txtSupSequenceNumber.Text) Then
                    nNextSeq = CInt(txtSupSequenceNumber.Text)
                    ' The accepted range is 0 to 2,000,000,000 inclusive. 2000000001 fits in an
                    ' Integer but is refused here, while 3000000000 already overflows CInt and is
                    ' reported by the OverflowException handler.
                    If nNextSeq < 0 Or nNextSeq > 2000000000 Then
                        ShowMsgBox(My.Resources.ValueOutOfRange & " " & My.Resources.EnterValidValue, MsgBoxStyle.Exclamation)
                    Else
                        bcClient.UpdateNextSequenceNumber(nNextSeq)
                        ShowMsgBox(My.Resources.NextSequenceNumberChanged, MsgBoxStyle.Information)
                    End If
                Else
                    ShowMsgBox(My.Resources.InvalidInteger, MsgBoxStyle.Exclamation)
                    txtSupSequenceNumber.Focus()
                End If
            End Using

        Catch bcError
            ShowMsgBox(bcError.Message, MsgBoxStyle.Exclamation)
        Catch oExc
            ShowMsgBox(My.Resources.ErrorMessage & ": " & My.Resources.Overflow, MsgBoxStyle.Exclamation)

        End Try
    End Sub
    Private Sub btnUnSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnUnSelectAll.Click
        Dim oItem As System.Windows.Forms.ListViewItem
        For Each oItem In lstDBInfo.SelectedItems
            oItem.Selected = False
        Next oItem
        ' The counts and buttons are refreshed here for the same reason as in btnSelectAll_Click.
        SetListSelectedItemsCount(lstDBInfo)
        lstDBInfo.Focus()
        SetButtons()
    End Sub
    Private Sub chkEnableSecurityBoost_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkEnableSecurityBoost.CheckStateChanged
        ' InitSBUI sets Apply to the checkbox state, which would leave Apply off after unchecking.
        ' It is re-enabled afterwards so that turning the feature off can also be applied.
        InitSBUI()

        ' User is forced to explicitly apply the change by clicking the Apply button
        ' so that the OS password confirmation is seen only when they want to
        btnSBApply.Enabled = True

    End Sub
    Private Sub btnSBApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSBApply.Click

        Dim strUser As String

        Try
            ValidateSBInputs()

            ' Assemble user id
            strUser = Trim(txtSBDomain.Text) & "\" & Trim(txtSBUserName.Text)
            ' Apply is disabled only when ApplySBData completes. After any caught error it stays
            ' enabled, and the change remains pending.
            ApplySBData(chkEnableSecurityBoost.Checked, strUser, txtSBPassword.Text)
        Catch e As SecurityBoostException
            ShowMsgBox(e.Message, MsgBoxStyle.Exclamation)
        Catch e As SecurityBoostInputException
            ShowMsgBox(e.Message, MsgBoxStyle.Exclamation)
        Catch e As COMException
            ShowMsgBox(My.Resources.SBLowLevelErrPrefix & Environment.NewLine & e.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    Private Sub btnSBBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSBBrowse.Click
        frmAnonUser.UserName = txtSBUserName.Text

        If Not String.IsNullOrEmpty(txtSBDomain.Text) Then
            ' If user has selected a domain, seed dlg with it for future user browses
            frmAnonUser.DomainName = txtSBDomain.Text
        ElseIf System.Environment.UserDomainName <> System.Environment.MachineName Then
            ' User domain is blank, and the domain name is *not* the machine name, so they must be using a domain account on the desktop.
            ' Seed the dlg with the user domain.
            frmAnonUser.DomainName = System.Environment.UserDomainName
        End If

        ' The fields change only after OK with a non-empty user name. Their TextChanged handlers
        ' then enable Apply.
        If frmAnonUser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If Not String.IsNullOrEmpty(frmAnonUser.UserName) Then
                txtSBUserName.Text = frmAnonUser.UserName
                txtSBDomain.Text = frmAnonUser.DomainName
                ' Blank out pwd. Force user to renter a pwd. if they want to change user id
                txtSBPassword.Clear()
            End If
        End If
    End Sub

    ' stuff for tab 1 secuity info
    Private Sub InitSBInfo()
        ' read existing SB config
        Dim bEnabled As Boolean
        Dim strUser As String
        Dim nPos As Integer
        bEnabled = g_oACBoost.IsBoostEnabled
        chkEnableSecurityBoost.Checked = bEnabled
        If bEnabled Then
            ' display everything at the pwd string
            txtSBPassword.Text = g_oACBoost.GBWUP()
        Else
            ' clear any stored pwd. so the user will be forced to enter one if
            ' they enable security boost
            txtSBPassword.Clear()
        End If
        ' The stored account is split at its first backslash. For "CORP\svc", InStr returns 5,
        ' Left takes 4 characters ("CORP") and Right takes 8 - 5 = 3 ("svc"). Without a backslash
        ' the whole value becomes the user name and the domain is cleared.
        strUser = g_oACBoost.GBWUI()
        ' strip domain name
        nPos = InStr(1, strUser, "\")
        If nPos <> 0 Then
            txtSBDomain.Text = Strings.Left(strUser, nPos - 1)
            txtSBUserName.Text = Strings.Right(strUser, Len(strUser) - nPos)
        Else
            txtSBUserName.Text = strUser
            txtSBDomain.Clear()
        End If
    End Sub
    Private Sub InitSBUI()
        Dim bEnabled As Boolean
        ' Every Security Boost input, label and the Apply button follow the checkbox. This runs
        ' from the checkbox handler and after InitSBInfo on tab entry.
        bEnabled = chkEnableSecurityBoost.Checked
        ' these are strictly for visual cues
        txtSBUserName.Enabled = bEnabled
        txtSBPassword.Enabled = bEnabled
        txtSBDomain.Enabled = bEnabled
        btnSBBrowse.Enabled = bEnabled
        lblSBUserID.Enabled = bEnabled
        lblSBPassword.Enabled = bEnabled
        lblSBDomain.Enabled = bEnabled
        btnSBApply.Enabled = bEnabled
    End Sub

    ' some common data reader stuff for verification and modification
    Private Function FireVerifyChangeDlg() As MsgBoxResult

        ' The same Yes/No prompt is used by both VerifyDatabaseTabChanges and VerifySBChanges.
        FireVerifyChangeDlg = ShowMsgBox(My.Resources.SaveChangesPrompt, MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
    End Function

    ' validation when tab changes
    Private Sub VerifyDatabaseTabChanges()
        ' Acts only when Apply is enabled. Yes and then Yes applies the changes. Declining the
        ' second confirmation throws OperationCanceledException, which PerformValidation wraps so
        ' that the tab switch or close is cancelled. No at the first prompt disables Apply, so the
        ' next entry to the tab reloads from the config.
        Dim eResult As MsgBoxResult

        ' apply change being that dbcfg is not applied automatically
        If btnDBApply.Enabled Then
            eResult = FireVerifyChangeDlg()
            If eResult = MsgBoxResult.Yes Then
                eResult = ShowMsgBox(My.Resources.DbConfigConfirm, MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                If eResult = MsgBoxResult.Yes Then
                    ' If user canceled DBConfig then abort tab change.
                    ApplyDbChanges()
                Else
                    ' Cancel the change if user turns down confirmation message.
                    Throw New OperationCanceledException()
                End If
            Else
                ' Reset Apply option
                btnDBApply.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the database tab's flow but has no second confirmation. Validation and apply
    ''' exceptions propagate to PerformValidation, which turns them into ValidationException.
    ''' </summary>
    Private Sub VerifySBChanges()
        Dim eResult As MsgBoxResult
        Dim strUser As String
        Dim bEnabled As Boolean

        If btnSBApply.Enabled Then
            eResult = FireVerifyChangeDlg()
            If eResult = MsgBoxResult.Yes Then
                ' gather SB data
                strUser = Trim(txtSBDomain.Text) & "\" & Trim(txtSBUserName.Text)
                bEnabled = chkEnableSecurityBoost.Checked
                ' validate data
                ValidateSBInputs()
                ' attempt change
                ApplySBData(bEnabled, strUser, txtSBPassword.Text)
            Else
                btnSBApply.Enabled = False
            End If
        End If

    End Sub

    ' apply changes in the db info panel
    Private Sub ApplySBData(ByRef bEnable As Boolean, ByRef strUserName As String, ByRef strPwd As String)
        Dim strMsg As String

        ' If UpdateSecurityBoostConfig throws, no message is shown here and Apply stays enabled.
        UpdateSecurityBoostConfig(bEnable, strUserName, strPwd)
        If bEnable Then
            strMsg = My.Resources.SBEnabled
        Else
            strMsg = My.Resources.SBDisabled
        End If
        ShowMsgBox(strMsg, MsgBoxStyle.Information)
        btnSBApply.Enabled = False
    End Sub

    ' initializes all of the tabs
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The base call raises the Load event first. Site info is skipped in install mode, when
        ' the identification tab is removed anyway.
        MyBase.OnLoad(e)

        If Not IsInstallingDatabase Then
            GetSiteInfo()
        End If
        txtStationID.Text = GetStationID()
        InitializeTabs()
    End Sub

    Private Sub btnEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnEdit.Click
        Dim oItem As System.Windows.Forms.ListViewItem
        Dim sMsg As String
        Dim oBIE As BatchInfoEditor = Nothing
        Dim oInvBatchExc As InvalidBatchIdException
        Dim oComExc As System.Runtime.InteropServices.COMException

        Try
            oBIE = New BatchInfoEditor
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            ' Falls back to the first row when nothing is selected. The row's Tag is passed as the
            ' batch ID.
            If lstBIE.SelectedItems.Count = 0 Then
                oItem = lstBIE.Items(0)
            Else
                oItem = lstBIE.SelectedItems(0)
            End If
            If (Not (oItem Is Nothing)) Then
                Try
                    oBIE.SetSelectedBatch(CInt(oItem.Tag))
                    ' Closed and reindexed batches cannot be edited; the user sees the batch's
                    ' status string instead.
                    If oBIE.GetSelBatchState = AbsBatchState.absBatchClosed Or oBIE.GetSelBatchState = AbsBatchState.absBatchReindexed Then
                        sMsg = String.Format(My.Resources.CannotEditBatch, oItem.Text, oBIE.GetSelBatchStatusString())
                        ShowMsgBox(sMsg, MsgBoxStyle.Exclamation)
                    Else

                        frmBIEEdit.EditBatchInfo(oBIE)
                    End If
                Finally
                    oBIE.Dispose()
                End Try
            End If
        Catch oInvBatchExc
            ' A batch deleted since the list was loaded raises InvalidBatchIdException. The list
            ' is then reloaded and its first row selected, if there is one.
            ShowMsgBox(My.Resources.BIFBatchHasBeenDeleted, MsgBoxStyle.Exclamation)
            InitBIETab(oBIE)
            lstBIE.Focus()
            If lstBIE.Items.Count > 0 Then
                lstBIE.Items(0).Selected = True
            End If
        Catch oComExc
            ShowMsgBox(oComExc.Message, MsgBoxStyle.Exclamation)
        Finally
            ' The wait cursor is reset on every path, whether or not an exception occurred.
            Cursor = System.Windows.Forms.Cursors.Default
        End Try

    End Sub

    Private Sub InitBIETab(ByRef oBIE As BatchInfoEditor)

        Try
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            ' The rows are loaded by the editor. The list is then disabled when batches are stored
            ' in SQL.
            oBIE.LoadBatches(lstBIE)
            SetListItemCount(lstBIE)
            lstBIE.Enabled = Not BatchesAreInSQL()
        Finally
            Cursor = System.Windows.Forms.Cursors.Default
        End Try

    End Sub
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Dim oEx As ValidationException
        Dim nTabID As Integer

        MyBase.OnFormClosing(e)
        ' Only the tab showing at close time is validated. A ValidationException, including a
        ' declined database confirmation, cancels the close after its message is shown.
        nTabID = tabMain.SelectedIndex()
        Try
            PerformValidation(nTabID)
        Catch oEx
            ' Do not allow a form to be closed if there are any validation errors inside it
            ShowMsgBox(oEx.Message, MsgBoxStyle.Exclamation)
            e.Cancel = True
        End Try

    End Sub

    Private Sub lstBIE_SelectedIndexChanged(ByVal sender As Object, _
               ByVal e As System.EventArgs) Handles lstBIE.SelectedIndexChanged

        ' Only allow them to click on edit when there is an item selected
        btnEdit.Enabled = (lstBIE.SelectedItems.Count > 0)

    End Sub

    Private Sub lstBIE_ColumnClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ColumnClickEventArgs) Handles lstBIE.ColumnClick
        Sort(lstBIE, eventArgs.Column)
    End Sub

    Private Sub lstBIE_DblClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstBIE.DoubleClick
        If btnEdit.Enabled Then
            ' Double-click is routed through the Edit handler only when Edit is enabled, so both
            ' share one path.
            btnEdit_Click(btnEdit, New System.EventArgs())
        End If
    End Sub
    ''' <summary>
    ''' Clicking the column that is already sorted toggles the order. Setting Sorting re-sorts with
    ''' the existing comparer, which reads Sorting on every compare. Clicking any other column
    ''' installs a new comparer and keeps the current direction; for example, sorting column 0
    ''' descending and then clicking column 2 sorts column 2 descending.
    ''' </summary>
    Private Sub Sort(ByRef oList As System.Windows.Forms.ListView, ByVal nColumn As Integer)
        Dim oComparer As ListViewItemComparer

        ' The sorter is cast to ListViewItemComparer without a check, which compiles under Option
        ' Strict Off.
        oComparer = oList.ListViewItemSorter
        If Not oComparer Is Nothing Then
            If oComparer.Column = nColumn Then
                If oList.Sorting = System.Windows.Forms.SortOrder.Ascending Then
                    oList.Sorting = System.Windows.Forms.SortOrder.Descending
                Else
                    oList.Sorting = System.Windows.Forms.SortOrder.Ascending
                End If
                Exit Sub
            End If
        End If
        oList.ListViewItemSorter = New ListViewItemComparer(nColumn)
    End Sub
    Private Sub SetButtons()
        Dim bEn As Boolean
        ' Compact, Repair and Unselect All require at least one selected row. Select All is left
        ' unchanged.
        bEn = (lstDBInfo.SelectedItems.Count() > 0)
        btnCompact.Enabled = bEn
        btnRepair.Enabled = bEn
        btnUnSelectAll.Enabled = bEn
    End Sub
    Private Sub lstDBInfo_ColumnClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ColumnClickEventArgs) Handles lstDBInfo.ColumnClick
        Sort(lstDBInfo, eventArgs.Column)
    End Sub

    Private Sub lstDBInfo_KeyUpEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles lstDBInfo.KeyUp
        ' KeyUp and MouseUp are the points where a user's selection change is picked up for the
        ' count label and buttons.
        SetListSelectedItemsCount(lstDBInfo)
        SetButtons()
    End Sub

    Private Sub lstDBInfo_MouseUpEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lstDBInfo.MouseUp
        SetListSelectedItemsCount(lstDBInfo)
        SetButtons()
    End Sub

    Public Sub mnuAbout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuAbout.Click
        ' The Using block disposes the About dialog once it closes.
        Using About As New AboutBoxForm(156177)
            About.ShowDialog(Me)
        End Using
    End Sub

    '============================================= DB Config Stuff =========================== 
    Private Sub optDBSqlServer_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBSqlServer.CheckedChanged
        ' Each database type option shows only its own control and enables Apply. Setting Checked
        ' in InitDbInfo also raises these handlers, and InitDbUI runs afterwards to reset Apply.
        If optDBSqlServer.Checked Then
            btnDBApply.Enabled = True
            ctlStandard.Visible = False
            ctlOracle.Visible = False
            ctlIbmDb2.Visible = False
            ctlSqlServer.Visible = True
        End If
    End Sub
    Private Sub optDBStandard_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBStandard.CheckedChanged
        If optDBStandard.Checked Then
            btnDBApply.Enabled = True
            ctlSqlServer.Visible = False
            ctlOracle.Visible = False
            ctlIbmDb2.Visible = False
            ctlStandard.Visible = True
        End If
    End Sub
    Private Sub optDBIbmDb2_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBIbmDb2.CheckedChanged
        If optDBIbmDb2.Checked Then
            btnDBApply.Enabled = True
            ctlStandard.Visible = False
            ctlOracle.Visible = False
            ctlSqlServer.Visible = False
            ctlIbmDb2.Visible = True

        End If
    End Sub
    Private Sub optDBOracle_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDBOracle.CheckedChanged
        If optDBOracle.Checked Then
            btnDBApply.Enabled = True
            ctlStandard.Visible = False
            ctlSqlServer.Visible = False
            ctlIbmDb2.Visible = False
            ctlOracle.Visible = True
        End If
    End Sub

    '================================= tab 4, Repair Compact stuff ===============================
    Private Sub optType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTypeAll.CheckedChanged, optTypeBatch.CheckedChanged, optTypeSystem.CheckedChanged
        ' The three radio buttons share this handler. CheckedChanged fires for the one being
        ' unchecked as well, so only the newly checked one reloads. Events raised before the
        ' form's handle exists are ignored.
        If Me.Created Then
            Try
                Dim optElement As System.Windows.Forms.RadioButton
                optElement = eventSender
                If optElement.Checked Then
                    LoadDBListForRepairCompactTab()
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ShowMsgBox(ex.Message, MsgBoxStyle.Exclamation)

            End Try
        End If
    End Sub

    ' Load appropriate list into repair/compact based on the selected type
    Private Sub LoadDBListForRepairCompactTab()
        ' The list is rebuilt from scratch. System adds the system rows, Batch adds the batch
        ' rows, and All adds both, system rows first.
        lstDBInfo.Items.Clear()
        If (optTypeSystem.Checked Or optTypeAll.Checked) Then
            'Add system Dbs 
            AddSystemDBs(lstDBInfo)
        End If

        If (optTypeBatch.Checked Or optTypeAll.Checked) Then
            'Add Batch Dbs
            AddBatchDBs(lstDBInfo)
        End If

        SetListItemCount(lstDBInfo)
        SetListSelectedItemsCount(lstDBInfo)
        SetButtons()
    End Sub

    ' Adds the PubType template Db and the Site Db to the given listview
    Private Sub AddSystemDBs(ByRef oList As ListView)
        Dim oItem As ListViewItem

        ' Each row has three columns: display name, "S" marking a system row for DoTheWork, and
        ' the path or name. PubTypeTemplate is listed only when batches are not stored in SQL.
        If Not BatchesAreInSQL() Then
            'Add PubTypeTemplate db.
            oItem = oList.Items.Add("PubTypeTemplate")
            oItem.SubItems.Add("S")
            oItem.SubItems.Add(System.IO.Path.Combine(CaptureDirectory, "PubTypes\Template\Publish.mdb"))
        End If

        ' Add Site along with the system databases
        With GetIDorvolinConfig()
            ' The site database row uses SqlDatabase for both its name and its third column.
            ' DoTheWork sends "S" rows other than PubTypeTemplate to CompactBCDB or RepairBCDB, so
            ' this value is not used as a path.
            oItem = oList.Items.Add(.SqlDatabase)
            oItem.SubItems.Add("S")
            oItem.SubItems.Add(.SqlDatabase)
        End With
    End Sub

    ' Adds the list of batches to the given listview
    Private Sub AddBatchDBs(ByRef oList As ListView)
        GetBatchCatItems(oList) ' Batches and archives
    End Sub
#End Region

#Region "User Data validation and modification routines - public tab methods only"
    ''' <summary>
    ''' An enabled Apply button stands for pending changes. Only the security and database tabs
    ''' report them; every other index returns False.
    ''' </summary>
    Private Function RequiresValidation(ByRef TabID As Integer) As Boolean

        If TabID = SECURITY_BOOST_TAB Then
            Return (btnSBApply.Enabled)
        ElseIf TabID = DATA_ARCHITECTURE_TAB Then
            Return (btnDBApply.Enabled)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Each known error type is rethrown as ValidationException carrying its message and the
    ''' original as the inner exception, so OnFormClosing and tabMain_Deselecting catch a single
    ''' type. Other exceptions pass through unchanged.
    ''' </summary>
    Private Sub PerformValidation(ByRef TabID As Integer)
        Try
            If RequiresValidation(TabID) Then
                If TabID = SECURITY_BOOST_TAB Then
                    VerifySBChanges()
                ElseIf TabID = DATA_ARCHITECTURE_TAB Then
                    VerifyDatabaseTabChanges()
                End If
            End If
        Catch sbex As SecurityBoostException
            'trap an SB config error
            Throw New ValidationException(sbex.Message, sbex)
        Catch sbi_ex As SecurityBoostInputException
            Throw New ValidationException(sbi_ex.Message, sbi_ex)
        Catch move_ex As DatabaseMoveException
            Throw New ValidationException(move_ex.Message, move_ex)
        Catch oEx As OperationCanceledException
            Throw New ValidationException(oEx.Message, oEx)
        Catch auth_ex As DbConfigInvalidAuthenticationException
            Throw New ValidationException(auth_ex.Message, auth_ex)
        Catch inst_ex As DbConfigInvalidSqlServerInstanceException
            Throw New ValidationException(inst_ex.Message, inst_ex)
        Catch comEx As COMException
            Throw New ValidationException(comEx.Message, comEx)
        End Try

    End Sub
#End Region
    Private Sub txtSBDomain_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSBDomain.TextChanged
        ' Any edit marks Security Boost changes as pending, and RequiresValidation reads that
        ' flag. Filling these boxes from InitSBInfo raises these handlers too.
        btnSBApply.Enabled = True
    End Sub

    Private Sub txtSBPassword_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSBPassword.TextChanged
        btnSBApply.Enabled = True
    End Sub

    Private Sub txtSBUserName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSBUserName.TextChanged
        btnSBApply.Enabled = True
    End Sub


    ' displays the site info on the form
    Private Sub GetSiteInfo()
        Dim oSite As AbsSiteInfo

        ' The site info is wrapped in ComDisposer for the Using block, and all three fields are
        ' read inside it.
        oSite = AbsLogin.SiteInfo
        Using New ComDisposer(oSite)
            txtSiteGUID.Text = oSite.SiteGUID
            txtSiteName.Text = oSite.SiteName
            txtSiteID.Text = CStr(oSite.SiteID)
        End Using
    End Sub

    ' set the listbox count labels

    Private Sub SetListItemCount(ByRef oList As System.Windows.Forms.ListView)
        lblTotalItems.Text = CStr(oList.Items.Count)
    End Sub
    Private Sub SetListSelectedItemsCount(ByRef oList As System.Windows.Forms.ListView)
        lblSelectedItems.Text = CStr(oList.SelectedItems.Count)
    End Sub

    Private Sub InitializeTabs()
        ' all tabs preload this info, display it even if it doesnt get validated

        ' Tab 0 - DB Config 
        InitDbInfo()  ' load valid database types; sql, ora or std.
        ctlSqlServer.LoadServers() ' load valid servers for the installed database.  This must be called once before
        ' each invocation of the sqlserver browse dlg.  Put it here
        InitDbUI()  ' enable/disable the 'Apply' button.

        ' Tab 5 - Support Tab
        If Not SupportTab Then
            ' Tabs are removed by index constant, each applied to the collection as it stands
            ' after the previous removal. The support tab goes first, then the install-mode tabs
            ' in this order.
            tabMain.TabPages.Remove(tabMain.TabPages(SUPPORT_TAB))
        End If

        ' Remove tabs unessesary for SCH installation or upgrade from new form app.
        If IsInstallingDatabase Then
            tabMain.TabPages.Remove(tabMain.TabPages(REPAIR_AND_COMPACT_TAB))
            tabMain.TabPages.Remove(tabMain.TabPages(BATCH_INFORMATION_EDITOR_TAB))
            tabMain.TabPages.Remove(tabMain.TabPages(IDENTIFICATION_TAB))
            tabMain.TabPages.Remove(tabMain.TabPages(SECURITY_BOOST_TAB))
        End If
    End Sub
#Region "DB Configuration routines"
    ''' <summary>
    ''' Returns True when the connection could not be confirmed or credentials had to be requested.
    ''' Returns False when no check was needed or the connection opened.
    ''' </summary>
    Public Function VerifyConnection() As Boolean

        Dim bRet As Boolean
        Dim bUseSQLValidation As Boolean
        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig
        Dim oKEx As DorvolinException
        Dim sMethodName As String
        Dim oThisMethod As System.Reflection.MethodBase

        bRet = False
        oCfg = GetIDorvolinConfig()
        Try
            ' The check applies only when the config is not a standard instance and either SQL
            ' authentication is on or the DBMS is not SQL Server; SQL Server with Windows
            ' authentication skips it. A DorvolinException while reading these settings is logged
            ' and counts as a failure.
            bUseSQLValidation = Not oCfg.IsAscentCaptureInstance And (oCfg.SqlAuthentication Or Not oCfg.IsDBMSSqlServer)
        Catch oKEx
            oThisMethod = Reflection.MethodInfo.GetCurrentMethod
            sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
            LogError(Err.Number, sMethodName, Erl, oKEx.Message, True)
            bRet = True
            Return bRet
        End Try

        If bUseSQLValidation Then
            Using validateConn As KdoDatabaseRtc = New KdoDatabaseRtc
                ' Disable KDO logon prompting and set the message dialog timeout,
                ' then try to open a KDO connection and see what happens..
                validateConn.SetTimeout(0)
                Try
                    validateConn.Open()
                    If validateConn.IsOpen Then
                        ' Verification was successful, enable timeout.
                        validateConn.SetTimeout(5)
                        bRet = False
                    Else
                        ' We have an active but unverified KDO.
                        ' Normally, KDOs will raise an alert and interrupt the program before
                        ' returning us a closed connection. However, they don't do this when
                        ' called inside Office applications.
                        'Ask the user for a valid userID and Pwd and retry
                        RequestPassword()
                        bRet = True

                    End If
                Catch validateEx As System.Runtime.InteropServices.COMException
                    oThisMethod = System.Reflection.MethodInfo.GetCurrentMethod
                    sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
                    ' Only a masked code equal to InvalidUsernameOrPassword prompts for new
                    ' credentials, and it is logged with the last flag False. Other COM errors are
                    ' logged with True. The logged number keeps the low 12 bits, so &H80040A12 is
                    ' logged as &HA12.
                    If (validateEx.ErrorCode And c_nComErrorMask) = Galtarix.IDorvolinDb.DorvolinDbErrorEnum.InvalidUsernameOrPassword Then
                        LogError((validateEx.ErrorCode And &HFFF), sMethodName, 0, validateEx.Message, False)
                        'Ask the user for a valid userID and Pwd and retry
                        RequestPassword()
                        bRet = True
                    Else
                        LogError((validateEx.ErrorCode And &HFFF), sMethodName, 0, validateEx.Message, True)
                        bRet = True
                    End If
                Catch ex As Exception
                    oThisMethod = System.Reflection.MethodInfo.GetCurrentMethod
                    sMethodName = oThisMethod.DeclaringType.Name & "." & oThisMethod.Name
                    LogError(Err.Number, sMethodName, 0, ex.Message, True)
                    bRet = True
                End Try
            End Using
        End If
        Return bRet
    End Function

    Private Function FormatConfigPath() As String
        ' Joins ServerPath and \Config with no trailing separator, so callers add their own
        ' backslash before a file name.
        FormatConfigPath = AscentInfo.ServerPath & "\Config"
    End Function

    ''' <summary>
    ''' New credentials are tried on a temporary copy of the config. They are written to the main
    ''' config only if a connection through that copy opens, so a wrong entry never replaces the
    ''' stored credentials. The temp file is deleted in the Finally on every path, and the closing
    ''' message appends the shutdown text whether or not anything changed.
    ''' </summary>
    Private Sub RequestPassword()
        'Unable to open the database with the present credentials. Try again?
        Dim oCfgMain As Galtarix.IDorvolinDb.IDorvolinConfig
        Dim strTmpCfgFile As String
        Dim oCfgTemp As Galtarix.IDorvolinDb.IDorvolinConfig
        Dim frmPwdDlg As frmPassword
        Dim result As DialogResult
        Dim strUser As String
        Dim strPwd As String
        Dim bRet As Boolean

        oCfgMain = GetIDorvolinConfig()
        ' First need to Create a tmp cfg file.
        strTmpCfgFile = FormatConfigPath() & "\" & "tmpConfig.xml"

        oCfgTemp = oCfgMain.CreateTempFile(strTmpCfgFile)
        Try
            ' Bring up the pwd dlg and ask for userID and pwd
            frmPwdDlg = New frmPassword
            result = frmPwdDlg.ShowDialog()
            strUser = frmPwdDlg.txtUserID.Text
            strPwd = frmPwdDlg.txtPassword.Text
            ' The entered values are read before the dialog is closed.
            frmPwdDlg.Close()
            bRet = False
            If result = Windows.Forms.DialogResult.OK Then
                ' Set the userid and password in config file.
                SetConfigAuthentication(oCfgTemp, strUser, strPwd)
                Using dbaseConn As KdoDatabaseRtc = New KdoDatabaseRtc
                    ' Use the tmp cfg file to test the database connection.
                    dbaseConn.SetTimeout(0)
                    ' The test connection reads the temporary file by path, so the credentials
                    ' written into oCfgTemp have to be in that file by now.
                    dbaseConn.OpenWithConfig(strTmpCfgFile)
                    If dbaseConn.IsOpen Then
                        ' Verification was successful, enable timeout and close the connection.
                        dbaseConn.SetTimeout(5)
                        dbaseConn.Close()

                        SetConfigAuthentication(oCfgMain, strUser, strPwd)
                        bRet = True
                    Else
                        bRet = False
                    End If
                End Using
            End If
            Dim strDoneMsg As String
            If bRet Then
                strDoneMsg = My.Resources.SuccessUpdated
            Else
                strDoneMsg = My.Resources.NotModified
            End If
            strDoneMsg = strDoneMsg & vbCrLf & My.Resources.Shutdown
            ShowMsgBox(strDoneMsg)

        Finally
            System.IO.File.Delete(strTmpCfgFile)
        End Try
    End Sub


    Private Sub SetConfigAuthentication(ByRef oConfig As Galtarix.IDorvolinDb.IDorvolinConfig, ByVal strUserID As String, ByVal strPassword As String)
        ' Writes the credentials for whichever DBMS the config reports. A config reporting none of
        ' the three is left unchanged.
        If oConfig.IsDBMSSqlServer Then
            oConfig.SqlUserID = strUserID
            oConfig.SqlPassword = strPassword
        ElseIf oConfig.IsDBMSOracle Then
            oConfig.OracleUserID = strUserID
            oConfig.OraclePassword = strPassword
        ElseIf oConfig.IsDBMSIbmDb2 Then
            oConfig.Db2UserID = strUserID
            oConfig.Db2Password = strPassword
        End If
    End Sub
    ' identifies the type and acuracy of the dbinfo on this tab

    Private Sub InitDbInfo()
        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig
        Dim bFeatureEnabled As Boolean

        oCfg = GetIDorvolinConfig()

        ' An Enterprise data architecture throws before any option is set.
        If oCfg.DataArchitecture = "Enterprise" Then
            Throw New System.InvalidOperationException("EDA is not support in this version (6.0)")
        End If

        ' The first matching branch checks its option, and that option's CheckedChanged handler
        ' shows its control. Outside install mode a standard instance takes priority over the DBMS
        ' type. Repair and compact are enabled for standard and SQL Server and disabled for Oracle
        ' and DB2.
        If oCfg.IsAscentCaptureInstance And (Not IsInstallingDatabase) Then
            optDBStandard.Checked = True
            tabMain.TabPages.Item(REPAIR_AND_COMPACT_TAB).Enabled = True
        ElseIf oCfg.IsDBMSSqlServer Then
            optDBSqlServer.Checked = True
            ctlSqlServer.Init(oCfg)
            tabMain.TabPages.Item(REPAIR_AND_COMPACT_TAB).Enabled = True
        ElseIf oCfg.IsDBMSOracle Then
            optDBOracle.Checked = True
            ctlOracle.Init(oCfg)
            tabMain.TabPages.Item(REPAIR_AND_COMPACT_TAB).Enabled = False
        ElseIf oCfg.IsDBMSIbmDb2 Then
            optDBIbmDb2.Checked = True
            ctlIbmDb2.Init(oCfg)
            tabMain.TabPages.Item(REPAIR_AND_COMPACT_TAB).Enabled = False
        Else
            ' Nothing defined
        End If

        ' Disable the database types available for switching unless the 
        ' featureID permits it or it is already enabled
        bFeatureEnabled = (IsRemoteSiteInstallation) Or CheckFeatureLicense(15)

        ' Standard can be chosen only when SqlStandardInstance is non-empty. Oracle and DB2 each
        ' need their assembly, plus a remote-site install or a passing feature check. The SQL
        ' Server option is not disabled by this method.
        optDBStandard.Enabled = (oCfg.SqlStandardInstance <> "")

        ' for the SCH installation we want to allow selection of Db2 and Ora whether or not they appear to be
        ' configured on this machine.  However for the DB internal (webex) version we need to
        ' explicitly disable switching to ORA or DB2 in the presence of a feature flag to disallow this.
        optDBOracle.Enabled = (oCfg.HasOracleAssembly And bFeatureEnabled)
        optDBIbmDb2.Enabled = (oCfg.HasDb2Assembly And bFeatureEnabled)

    End Sub
    Private Sub InitDbUI()

        ' Apply starts enabled only in install mode, so an install can go ahead without changing
        ' any option. Outside install mode this overrides the enabling done by the option handlers
        ' when InitDbInfo set Checked.
        btnDBApply.Enabled = IsInstallingDatabase

    End Sub

    ' Attempts to apply changes from the three db configuration controls
    Private Function ApplyDbChanges() As Boolean
        ' In install mode the selected control installs, the config is marked installed, the form
        ' closes and True is returned. Otherwise the result is the selected control's ApplyChanges
        ' value. With no option checked the result stays False. On success Apply is disabled,
        ' which clears the pending-change state.
        Dim result As Boolean
        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig
        oCfg = GetIDorvolinConfig()
        ' Sorry, no EDA yet.
        If oCfg.DataArchitecture = "Enterprise" Then
            Throw New System.InvalidOperationException("EDA is not support in this version (6.0)")
        End If

        If IsInstallingDatabase Then
            If optDBStandard.Checked = True Then
                ctlStandard.Install(oCfg)
            ElseIf optDBSqlServer.Checked = True Then
                ctlSqlServer.Install(oCfg)
            ElseIf optDBOracle.Checked = True Then
                ctlOracle.Install(oCfg)
            ElseIf optDBIbmDb2.Checked = True Then
                ctlIbmDb2.Install(oCfg)
            Else
            End If
            ' Apply is disabled before Me.Close, so the database tab reports nothing pending when
            ' OnFormClosing runs validation.
            btnDBApply.Enabled = False
            oCfg.IsDatabaseInstalled = True ' Tell the IDorvolinConfig interface that the database is now loaded and can be found through converted KLO.
            Me.Close()
            result = True
        Else
            If optDBStandard.Checked = True Then
                result = ctlStandard.ApplyChanges(oCfg)
            ElseIf optDBSqlServer.Checked = True Then
                result = ctlSqlServer.ApplyChanges(oCfg)
            ElseIf optDBOracle.Checked = True Then
                result = ctlOracle.ApplyChanges(oCfg)
            ElseIf optDBIbmDb2.Checked = True Then
                result = ctlIbmDb2.ApplyChanges(oCfg)
            Else
            End If
        End If

        If result Then
            btnDBApply.Enabled = False
        End If
        Return result
    End Function
#End Region


    Private Sub ValidateSBInputs()
        ' The inputs are checked only when the feature is being enabled. Each field is trimmed
        ' only for the test, and the first empty field throws with its own message.
        If chkEnableSecurityBoost.Checked Then
            ' must enter a user name
            If Trim(txtSBUserName.Text) = "" Then
                Throw New SecurityBoostInputException(My.Resources.SBEnterUser)
            End If
            ' must enter a domain
            If Trim(txtSBDomain.Text) = "" Then
                Throw New SecurityBoostInputException(My.Resources.SBEnterDomain)
            End If
            ' must enter a pwd.
            If Trim(txtSBPassword.Text) = "" Then
                Throw New SecurityBoostInputException(My.Resources.SBMustHavePwd)
            End If
        End If
    End Sub

    Private Sub ValidateDBInputs()
        ' Standard has no validation step here; each of the other types validates through its own
        ' control.
        If optDBSqlServer.Checked Then
            ctlSqlServer.ValidateInputs()
        ElseIf optDBOracle.Checked Then
            ctlOracle.ValidateInputs()
        ElseIf optDBIbmDb2.Checked Then
            ctlIbmDb2.ValidateInputs()
        End If
    End Sub

    Private Sub EnableLblSelectedItems(ByVal bVisible As Boolean)
        ' The value label and its caption label are shown and hidden together.
        lblSelectedItems.Visible = bVisible
        lblLabelSelectedItems.Visible = bVisible
    End Sub

    Private Sub EnableLblTotalItems(ByVal bVisible As Boolean)
        lblTotalItems.Visible = bVisible
        lblLabelTotalItems.Visible = bVisible
    End Sub

    Private Function GetNextSequenceNumber() As Integer

        ' The Using block disposes the client after the number has been read.
        Using bcClient As New BatchCatDbClientRtc
            Return bcClient.RetrieveNextSequencenumber
        End Using

    End Function

    Private Sub tabMain_Deselecting(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles tabMain.Deselecting
        Dim oEx As ValidationException
        Try

            ' Cancel is set before validating so that any exception leaves the switch cancelled.
            ' It is cleared only when PerformValidation returns normally.
            e.Cancel = True
            PerformValidation(tabMain.SelectedIndex)
            e.Cancel = False
        Catch oEx
            ShowMsgBox(oEx.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub tabMain_Selecting(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlCancelEventArgs) Handles tabMain.Selecting
        Dim oBIE As BatchInfoEditor

        Try
            ' Set the label that shows the total on each tab
            Select Case tabMain.SelectedIndex
                Case DATA_ARCHITECTURE_TAB ' DB config 
                    EnableLblSelectedItems(False)
                    EnableLblTotalItems(False)
                    ' The tab reloads from the config only when nothing is pending on it.
                    If Not RequiresValidation(DATA_ARCHITECTURE_TAB) Then
                        InitDbInfo()  ' load valid database types; sql, ora or std.
                        InitDbUI() ' load db option
                    End If

                Case SECURITY_BOOST_TAB  ' Setup Information 
                    EnableLblSelectedItems(False)
                    EnableLblTotalItems(False)
                    ' InitSBInfo fills the boxes, which raises the TextChanged handlers that
                    ' enable Apply. InitSBUI runs afterwards and sets Apply back to the checkbox
                    ' state.
                    If Not RequiresValidation(SECURITY_BOOST_TAB) Then
                        InitSBInfo()
                        InitSBUI()
                    End If
                Case IDENTIFICATION_TAB  ' Site and station information
                    EnableLblSelectedItems(False)
                    EnableLblTotalItems(False)
                Case BATCH_INFORMATION_EDITOR_TAB  ' Batch information Editor  
                    EnableLblSelectedItems(False)
                    EnableLblTotalItems(True)
                    ' A new editor is created on every entry and disposed once the list is loaded.
                    oBIE = New BatchInfoEditor
                    Try
                        InitBIETab(oBIE)
                    Finally
                        oBIE.Dispose()
                    End Try
                Case REPAIR_AND_COMPACT_TAB  'Database compact/repair 
                    EnableLblSelectedItems(True)
                    EnableLblTotalItems(True)
                    ' When batches are stored in SQL, only the system list can be shown and all
                    ' three options are locked.
                    If (BatchesAreInSQL()) Then
                        optTypeAll.Enabled = False
                        optTypeSystem.Checked = True
                        optTypeSystem.Enabled = False
                        optTypeBatch.Enabled = False
                    Else
                        optTypeAll.Enabled = True
                        optTypeSystem.Enabled = True
                        optTypeBatch.Enabled = True
                    End If
                    ' Load the listview on entry to the compact/repair tabpage.
                    Refresh()
                    ' The list is rebuilt on every entry, so selections made on an earlier visit
                    ' are dropped.
                    LoadDBListForRepairCompactTab() 'Loads the listview immediately.
                    SetListItemCount(lstDBInfo)
                    SetListSelectedItemsCount(lstDBInfo)

                Case SUPPORT_TAB  'Support 
                    EnableLblSelectedItems(False)
                    EnableLblTotalItems(False)
                    ' The three counters are read fresh on every entry, so values typed but not
                    ' applied are discarded.
                    txtSupUniqueDocID.Text = CStr(GetUniqueDocID())
                    txtSupUniqueBatchID.Text = CStr(GetNextExtBatchID())
                    txtSupSequenceNumber.Text = CStr(GetNextSequenceNumber())

            End Select
        Catch comEx As Runtime.InteropServices.COMException

            ' A COM error while loading a page cancels the switch and shows the message with the
            ' form's title.
            e.Cancel = True
            System.Windows.Forms.MessageBox.Show(comEx.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' The help topic number is a base value plus the index of the selected tab.
        Help.Show(156161 + tabMain.SelectedIndex)
    End Sub

    Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
        MyBase.OnHelpRequested(hevent)
        ' F1 is routed to the Help button unless a control has already handled the request;
        ' marking it handled stops further processing.
        If Not hevent.Handled Then
            btnHelp.PerformClick()
            hevent.Handled = True
        End If
    End Sub

    Private Sub txtSiteID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSiteID.TextChanged

        Dim sStr As String
        Dim nCaretPos As Integer

        sStr = txtSiteID.Text
        nCaretPos = txtSiteID.SelectionStart
        ' Removes every non-digit, so "12a3" becomes "123". When characters are removed, setting
        ' Text raises this handler again, and the second pass finds nothing to strip.
        If Regex.IsMatch(sStr, "\D") Then sStr = Regex.Replace(sStr, "\D", "")
        txtSiteID.Text = sStr
        ' The caret position read before the text was stripped is put back.
        txtSiteID.SelectionStart = nCaretPos
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the sort direction from the owning ListView on every comparison, so changing Sorting
    ''' reverses the order without replacing the comparer.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements IComparer


        Private m_column As Integer

        Public Sub New(ByVal column As Integer)
            m_column = column
        End Sub
        Public ReadOnly Property Column() As Integer
            Get
                Return m_column
            End Get
        End Property
        ''' <summary>
        ''' Compares the column's text as plain culture-aware strings, so numbers sort as text: "10"
        ''' comes before "9". Descending order swaps the two arguments. Both rows need a subitem at
        ''' m_column.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim lv1 As ListView
            Dim itemx As ListViewItem = CType(x, ListViewItem)
            Dim itemy As ListViewItem = CType(y, ListViewItem)
            lv1 = itemx.ListView()
            If System.Windows.Forms.SortOrder.Ascending = lv1.Sorting Then
                Return String.Compare(itemx.SubItems(m_column).Text, itemy.SubItems(m_column).Text)

            Else
                Return String.Compare(itemy.SubItems(m_column).Text, itemx.SubItems(m_column).Text)
            End If

        End Function

    End Class

End Class
