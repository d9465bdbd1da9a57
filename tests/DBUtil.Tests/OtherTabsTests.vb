Imports Microsoft.Win32
Imports DBUtil
Imports R = DBUtil.My.Resources.Resources

''' <summary>
''' [DBUtil 2]: the main form's other tabs (Security Boost, site and station, batch information
''' editor, compact and repair, support), each opened by selecting it as the user does.
''' </summary>
<Collection("DBUtil")>
Public Class OtherTabsTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so the reset runs before every Fact.
    ''' Each test starts from an empty catalog, the built-in database, no Security Boost and a fresh
    ''' login.
    ''' </summary>
    Public Sub New()
        Harness.Reset()
    End Sub

    ''' <summary>
    ''' Opens the main form and selects a tab by index, as a user's click would. The support page at
    ''' index 5 is added to the tab control first, because that index can only be selected once the
    ''' page is among its pages.
    ''' </summary>
    Private Shared Function OpenTab(ByVal nTab As Integer) As frmMain
        Dim oMain As frmMain = OpenMain()
        If nTab = 5 Then oMain.tabMain.TabPages.Add(oMain._tabMain_TabPage5)
        oMain.tabMain.SelectedIndex = nTab
        ' Lets the selection handlers run and fill the tab before the test reads its controls.
        Application.DoEvents()
        Return oMain
    End Function

    ''' <summary>
    ''' Clicks under WithAnswers. Every message box the click opens is answered Yes or OK, and its
    ''' text comes back in the list. Any other dialog goes to the handler.
    ''' </summary>
    Private Shared Function Click(ByVal oButton As Button, Optional ByVal oHandler As Action(Of Form) = Nothing) As List(Of String)
        Return WithAnswers(Sub() oButton.PerformClick(), oHandler)
    End Function

    ' A batch of class Invoices (document classes Invoice and Letter, each with a release setup) waiting in module Scan.
    Private Shared Sub SeedBatch(ByVal strReleaseDir As String)
        ' Sql splits this text at each semicolon and adds @strDir to every statement, so no
        ' literal here may contain a semicolon. The Process row uses INSERT OR REPLACE because
        ' Reset leaves that table alone. ProcessID 3 links the batch to the Scan module, and State
        ' 2 is the state the editor lists as ready.
        Sql("INSERT INTO BatchDef (BatchDefID, Name) VALUES (1, 'Invoices');" &
            "INSERT OR REPLACE INTO Process (UniqueID, ProcessID, Name) VALUES ('scan', 3, 'Scan');" &
            "INSERT INTO DocumentClass (BatchDefID, Name) VALUES (1, 'Invoice'); INSERT INTO DocumentClass (BatchDefID, Name) VALUES (1, 'Letter');" &
            "INSERT INTO ReleaseSetup (BatchDefID, DocClassName, ReleaseDir, ConnectString) VALUES (1, 'Invoice', @strDir, 'DSN=Inv');" &
            "INSERT INTO ReleaseSetup (BatchDefID, DocClassName, ReleaseDir) VALUES (1, 'Letter', @strDir);" &
            "INSERT INTO BatchCatalog (ExternalBatchID, BatchName, ClassName, BatchDefID, ProcessID, State) VALUES (5, 'B5', 'Invoices', 1, 3, 2)",
            "strDir", strReleaseDir)
    End Sub

    <Fact>
    Public Sub SecurityBoostIsEnabledWithAnAccountFromBrowse()
        ' Reset removed the Security Boost key, so the tab opens with the box unchecked.
        Using oMain As frmMain = OpenTab(1)
            Assert.False(oMain.chkEnableSecurityBoost.Checked)
            ' As a click does (Mono raises CheckStateChanged only for a change of CheckState).
            oMain.chkEnableSecurityBoost.CheckState = CheckState.Checked
            ' The handler is called on each tick while the user list is open. The TryCast skips
            ' every other form, and picking root and pressing OK closes the list on the first
            ' pass.
            Click(oMain.btnSBBrowse, Sub(oForm)
                                         Dim oUsers As frmAnonUser = TryCast(oForm, frmAnonUser)
                                         If oUsers IsNot Nothing Then
                                             oUsers.lstUsers.SelectedItem = "root"
                                             oUsers.cmdOK.PerformClick()
                                         End If
                                     End Sub)
            ' The chosen account fills both the user name and the domain, and the domain is this
            ' machine's name.
            Assert.Equal("root", oMain.txtSBUserName.Text)
            Assert.Equal(Environment.MachineName, oMain.txtSBDomain.Text)
            ' The password is required.
            Assert.Equal({R.SBMustHavePwd}, Click(oMain.btnSBApply))
            ' Once a password is given, the same Apply succeeds.
            oMain.txtSBPassword.Text = "secret"
            Assert.Equal({R.SBEnabled}, Click(oMain.btnSBApply))
            ' Apply greys itself out once nothing is left to apply.
            Assert.False(oMain.btnSBApply.Enabled)
        End Using
        ' The checks run on the global boost object after the form is disposed, so they see the
        ' stored setting and not the form's controls.
        Assert.True(Utilities.g_oACBoost.IsBoostEnabled, "stored")
        ' GBWUI returns the account as the domain, a backslash and the user name.
        Assert.Equal(Environment.MachineName & "\root", Utilities.g_oACBoost.GBWUI())

        ' The tab shows the stored state; turning it off needs no account.
        Using oMain As frmMain = OpenTab(1)
            ' A newly opened form reads the stored state back into the check box and the user
            ' name.
            Assert.True(oMain.chkEnableSecurityBoost.Checked, "shown")
            Assert.Equal("root", oMain.txtSBUserName.Text)
            oMain.chkEnableSecurityBoost.CheckState = CheckState.Unchecked
            Assert.Equal({R.SBDisabled}, Click(oMain.btnSBApply))
        End Using
        Assert.False(Utilities.g_oACBoost.IsBoostEnabled)
    End Sub

    ''' <summary>
    ''' Changing the site rewrites the site's install.ini under the server's Bin folder. Changing
    ''' the station writes a marker file and two registry values.
    ''' </summary>
    <Fact>
    Public Sub SiteAndStationIDsChange()
        Dim strIni As String = Path.Combine(ServerPath, "Bin", "install.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(strIni))
        ' SiteNumber is left out of the file and an unrelated key is added, so the checks below
        ' show that the file is merged, not replaced.
        File.WriteAllText(strIni, "[InstallType]" & vbLf & "SiteName=Old" & vbLf & "Other=1" & vbLf)
        ' The station change writes its file into this folder, so the folder must exist
        ' beforehand.
        Directory.CreateDirectory(Path.Combine(ServerPath, "StationId"))
        Using oMain As frmMain = OpenTab(2)
            ' Only digits stay in the site ID.
            oMain.txtSiteID.Text = "1a2"
            Assert.Equal("12", oMain.txtSiteID.Text)
            oMain.txtSiteName.Text = "North"
            Assert.Equal({R.SiteIDChanged}, Click(oMain.btnChangeSiteID))

            oMain.txtStationID.Text = "SCAN_2"
            ' The underscore makes the ID invalid; the hyphen in the next try is accepted.
            Assert.Equal({R.InvalidStationID}, Click(oMain.btnChangeStationID))
            oMain.txtStationID.Text = "SCAN-2"
            Assert.Equal({R.StationIdChanged}, Click(oMain.btnChangeStationID))
        End Using
        Assert.Equal("North", Sql("SELECT SiteName FROM SiteInfo"))
        ' Sql returns the first column of the last row as the database gives it, so the ID is
        ' compared as a Long.
        Assert.Equal(12L, CLng(Sql("SELECT SiteID FROM SiteInfo")))
        Dim strIniText As String = File.ReadAllText(strIni)
        ' The site name is replaced, SiteNumber is added and the other key survives.
        Assert.Contains("SiteName=North", strIniText)
        Assert.Contains("SiteNumber=12", strIniText)
        Assert.Contains("Other=1", strIniText)
        Assert.True(File.Exists(Path.Combine(ServerPath, "StationId", "SCAN-2")))
        ' Both StationID and SIDCheck take the new station ID.
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Galtarix Image Products\Ascent Capture\3.0")
            Assert.Equal("SCAN-2", oKey.GetValue("StationID"))
            Assert.Equal("SCAN-2", oKey.GetValue("SIDCheck"))
        End Using
    End Sub

    <Fact>
    Public Sub SiteIDIsRefusedOutOfRangeOrWhileBatchesExist()
        Using oMain As frmMain = OpenTab(2)
            oMain.txtSiteID.Text = "0"
            ' 0 is below the accepted range. 40000 is above it, while 12 and 9999 both pass the
            ' range check.
            Assert.Equal({R.InvalidSiteID}, Click(oMain.btnChangeSiteID))
            oMain.txtSiteID.Text = "40000"   ' pasted: Mono's text box lets a paste past MaxLength
            Assert.Equal({R.InvalidSiteID}, Click(oMain.btnChangeSiteID))
            ' The batch is added after the tab has loaded, so the check reads the catalog when the
            ' button is clicked.
            SeedBatch("")
            oMain.txtSiteID.Text = "9999"
            Assert.Equal({R.BatchInProgress}, Click(oMain.btnChangeSiteID))
            ' After the refusal, the box shows the stored site ID again, which Reset set to 1.
            Assert.Equal("1", oMain.txtSiteID.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BatchEditorSavesTheReleaseFolderAndCreatesIt()
        ' The old folder exists. The new one sits under a folder that does not exist yet, so
        ' saving it must lead to the create prompt.
        Dim strOld As String = Path.Combine(ServerPath, "Release")
        Dim strNew As String = Path.Combine(ServerPath, "Release2", "Images")
        Directory.CreateDirectory(strOld)
        SeedBatch(strOld)
        Using oMain As frmMain = OpenTab(3)
            ' Single also proves that exactly one batch is listed.
            Dim oRow As ListViewItem = oMain.lstBIE.Items.Cast(Of ListViewItem).Single()
            ' The columns are the batch name, the class, the module name taken from Process
            ' through ProcessID 3, and the state text for State 2.
            Assert.Equal({"B5", "Invoices", "Scan", R.Ready}, oRow.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(i) i.Text))
            oRow.Selected = True
            Dim oPrompts = Click(oMain.btnEdit, Sub(oForm)
                                                    Dim oEdit As frmBIEEdit = TryCast(oForm, frmBIEEdit)
                                                    ' The handler runs on every tick while the editor is
                                                    ' open. It acts only while the box still shows the
                                                    ' old folder: after that the box holds the new
                                                    ' folder, so it runs once.
                                                    If oEdit IsNot Nothing AndAlso oEdit.txtRelDir.Text = strOld Then
                                                        Assert.Equal("Invoices", oEdit.lblCurrBatchClass.Text)
                                                        Assert.Equal("DSN=Inv", oEdit.txtConnStr.Text)
                                                        oEdit.txtRelDir.Text = strNew
                                                        oEdit.btnOK.PerformClick()
                                                    End If
                                                End Sub)
            ' The create prompt is the only message box. WithAnswers answers it Yes, which creates
            ' the folder checked further down.
            Assert.Equal({String.Format(R.CreateDirPrompt, strNew)}, oPrompts)
            ' Reopened, the editor shows the new folder; the browse dialog picks another.
            Dim strShown As String = Nothing
            Click(oMain.btnEdit, Sub(oForm)
                                     Dim oEdit As frmBIEEdit = TryCast(oForm, frmBIEEdit)
                                     Dim oBrowse As frmBrowse = TryCast(oForm, frmBrowse)
                                     ' strShown is filled on the first pass, so the editor is
                                     ' handled once. The browse dialog that its click opens is
                                     ' still caught by the timer, because the handler runs from
                                     ' the message loop.
                                     If oEdit IsNot Nothing AndAlso strShown Is Nothing Then
                                         strShown = oEdit.txtRelDir.Text
                                         oEdit.btnBrowseImg.PerformClick()
                                         ' Browse returns only after its own dialog has closed, so
                                         ' the editor's box already holds the folder picked there.
                                         Assert.Equal(strOld, oEdit.txtRelDir.Text)
                                         ' Apply saves without closing the editor, and the later
                                         ' Cancel does not undo that save.
                                         oEdit.btnApply.PerformClick()
                                         oEdit.btnCancel.PerformClick()
                                     ElseIf oBrowse IsNot Nothing Then
                                         Assert.Equal(strNew, oBrowse.txtPath.Text)
                                         oBrowse.dirPath.Path = strOld
                                         oBrowse.btnOK.PerformClick()
                                     End If
                                 End Sub)
            Assert.Equal(strNew, strShown)
        End Using
        Assert.True(Directory.Exists(strNew))
        ' The database holds the folder saved by Apply on the second visit, not the one chosen by
        ' OK on the first.
        Assert.Equal(strOld, Sql("SELECT ReleaseDir FROM ReleaseSetup WHERE DocClassName = 'Invoice'"))
        ' The batch is given back in its state.
        Assert.Equal(2L, CLng(Sql("SELECT State FROM BatchCatalog WHERE ExternalBatchID = 5")))
    End Sub

    <Fact>
    Public Sub SaveOnChangingTheDocumentClassMovesToTheNewClass()
        ' An empty release folder keeps the batch editor from prompting to create one.
        SeedBatch("")
        Using oMain As frmMain = OpenTab(3)
            oMain.lstBIE.Items(0).Selected = True
            Dim strShownClass As String = Nothing
            Click(oMain.btnEdit, Sub(oForm)
                                     Dim oEdit As frmBIEEdit = TryCast(oForm, frmBIEEdit)
                                     ' The guard makes the handler act on the first tick only,
                                     ' even though the editor stays open until Cancel.
                                     If oEdit IsNot Nothing AndAlso strShownClass Is Nothing Then
                                         oEdit.txtConnStr.Text = "DSN=Changed"
                                         ' Answered Yes: saved under Invoice, and Letter is shown.
                                         oEdit.DCCombo.SelectedIndex = 1
                                         ' The class change has already been saved and shown by
                                         ' the time the combo's text is read, because the prompt
                                         ' was answered inside the change.
                                         strShownClass = oEdit.DCCombo.Text
                                         oEdit.btnCancel.PerformClick()
                                     End If
                                 End Sub)
            Assert.Equal("Letter", strShownClass)
        End Using
        ' The new connect string was saved when the class changed; the later Cancel did not
        ' discard it.
        Assert.Equal("DSN=Changed", Sql("SELECT ConnectString FROM ReleaseSetup WHERE DocClassName = 'Invoice'"))
    End Sub

    <Fact>
    Public Sub CompactListsTheDatabasesAndCompactsTheSelected()
        ' A batch database and a publish template are created as real SQLite files, each given a
        ' table. The name 00000005 is what the list shows for the batch database.
        Dim strBatchDb As String = Path.Combine(ServerPath, "BatchDB", "00000005.db")
        Dim strTemplate As String = Path.Combine(ServerPath, "PubTypes", "Template", "Publish.mdb")
        For Each strFile As String In {strBatchDb, strTemplate}
            Directory.CreateDirectory(Path.GetDirectoryName(strFile))
            Using oDb As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & strFile)
                oDb.Open()
                Using oCmd As New Mono.Data.Sqlite.SqliteCommand("CREATE TABLE IF NOT EXISTS Pages (ID INTEGER)", oDb)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        Next
        ' The error log is one file per month, named ERR_ followed by the two-digit year and
        ' month. Its lines are counted first, so only the lines this test adds are looked at.
        Dim strLog As String = Path.Combine(Galtarix.RENLETEC.Log.CaptureLog.GetLogFolder(), "ERR_" & DateTime.Now.ToString("yyMM") & ".txt")
        Dim nLogLines As Integer = If(File.Exists(strLog), File.ReadAllLines(strLog).Length, 0)
        Using oMain As frmMain = OpenTab(4)
            ' The list shows each database's name and kind: S for the template and the system
            ' database, B for the batch database.
            Assert.Equal({"PubTypeTemplate/S", "ACSystem/S", "00000005/B"},
                         oMain.lstDBInfo.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "/" & i.SubItems(1).Text))
            Click(oMain.btnSelectAll)
            ' Select all counts the three listed databases.
            Assert.Equal("3", oMain.lblSelectedItems.Text)
            ' Neither operation shows a message box. Their progress goes to the error log instead.
            Assert.Empty(Click(oMain.btnCompact))
            Assert.Empty(Click(oMain.btnRepair))
            Assert.True(oMain.Enabled)
        End Using
        Dim oNewLines = File.ReadAllLines(strLog).Skip(nLogLines).ToList()
        ' Six new lines match three selected databases times the two operations.
        Assert.Equal(6, oNewLines.Where(Function(l) l.Contains("frmMain.DoTheWork")).Count())
        Assert.Contains(oNewLines, Function(l) l.Contains(strBatchDb))
    End Sub

    <Fact>
    Public Sub ArchivesUnderTheCatalogAreListedAsArchives()
        ' An empty file in BatchDB\Catalog is enough for the file to be listed.
        Dim strArchive As String = Path.Combine(ServerPath, "BatchDB", "Catalog", "00000006.db")
        Directory.CreateDirectory(Path.GetDirectoryName(strArchive))
        File.WriteAllText(strArchive, "")
        Dim oList As New ListView
        ' The batch catalog items are filled into a plain ListView, with no form needed.
        Utilities.GetBatchCatItems(oList)
        ' The file is removed before the assertion, so a failed check leaves nothing behind for
        ' other tests.
        File.Delete(strArchive)
        ' The second column is A for an archive, where the batch database on the compact tab
        ' showed B.
        Assert.Equal("A", oList.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "00000006").SubItems(1).Text)
    End Sub

    <Fact>
    Public Sub SupportTabChangesTheCountersUnlessBatchesExist()
        Using oMain As frmMain = OpenTab(5)
            Assert.Equal("1", oMain.txtSupSequenceNumber.Text)
            oMain.txtSupSequenceNumber.Text = "2000000001"
            ' 2000000001 is refused, with two resource texts joined by a space, while 2000000000
            ' in the next try is accepted. The upper bound is inclusive.
            Assert.Equal({R.ValueOutOfRange & " " & R.EnterValidValue}, Click(oMain.btnSupSequenceNumberChange))
            oMain.txtSupSequenceNumber.Text = "2000000000"
            Assert.Equal({R.NextSequenceNumberChanged}, Click(oMain.btnSupSequenceNumberChange))
            oMain.txtSupUniqueBatchID.Text = "77"
            Assert.Equal({R.NextExternalBatchIDChanged}, Click(oMain.btnSupBatchIDChange))
            oMain.txtSupUniqueDocID.Text = "500"
            Assert.Equal({R.UniqueDocIDChanged}, Click(oMain.btnSupDocIDChange))
            ' Once a batch exists, a counter change is refused even though 5 would pass the range
            ' check.
            SeedBatch("")
            oMain.txtSupSequenceNumber.Text = "5"
            Assert.Equal({R.DbConfigBatchesInProgress}, Click(oMain.btnSupSequenceNumberChange))
        End Using
        ' The sequence number keeps the value set before the batch existed, and the other two
        ' counters keep theirs.
        Assert.Equal(2000000000L, CLng(Sql("SELECT NextSequenceNumber FROM BatchCatalogVars")))
        Assert.Equal(77L, CLng(Sql("SELECT NextExternalBatchID FROM BatchCatalogVars")))
        Assert.Equal(500L, CLng(Sql("SELECT UniqueDocID FROM AbsCounters")))
    End Sub

End Class
