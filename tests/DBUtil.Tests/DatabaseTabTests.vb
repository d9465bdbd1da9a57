Imports Galtarix.IKdoLib
Imports Galtarix.DorvolinDb
Imports DBUtil
Imports R = DBUtil.My.Resources.Resources

''' <summary>
''' [DBUtil 1]: start-up and its switches (DBUtil.exe run as a program), the connection check, and
''' the database tab of the main form (back-end controls, Apply, the move dialog).
''' </summary>
<Collection("DBUtil")>
Public Class DatabaseTabTests

    Public Sub New()
        ' xUnit builds a new instance for each test, so Harness.Reset runs before every test.
        Harness.Reset()
    End Sub

    ''' <summary>
    ''' Waits at most nWaitSeconds and returns the Process whether or not it has exited. Callers
    ''' check HasExited themselves and must dispose it.
    ''' </summary>
    Private Shared Function RunProgram(ByVal strArgs As String, Optional ByVal nWaitSeconds As Integer = 60) As Process
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBUtil.exe") & """ " & strArgs) With {.UseShellExecute = False}
        Dim oProcess As Process = Process.Start(oInfo)
        oProcess.WaitForExit(nWaitSeconds * 1000)
        Return oProcess
    End Function

    <Fact>
    Public Sub PatchSwitchPatchesTheSystemDatabaseAndExitsWithoutWindow()
        Using oProcess As Process = RunProgram("-patch")
            Assert.True(oProcess.HasExited, "DBUtil -patch must end by itself (no main form)")
        End Using
        ' The patch run adds a DbPatch row SP9039 with ServicePack 9039, and -unpatchLatest below
        ' removes it again.
        Assert.Equal(9039L, CLng(Sql("SELECT ServicePack FROM DbPatch WHERE Name = 'SP9039'")))

        ' -unpatchLatest takes the latest patch back.
        Using oProcess As Process = RunProgram("-unpatchLatest")
            Assert.True(oProcess.HasExited)
        End Using
        Assert.Null(Sql("SELECT ServicePack FROM DbPatch WHERE Name = 'SP9039'"))
    End Sub

    <Fact>
    Public Sub NormalStartWithSupportTabDumpsTheSchemaAndOpensTheMainForm()
        ' The schema dump is deleted first, so the Contains check proves this start wrote a new
        ' one.
        Dim strSchema As String = Path.Combine(ServerPath, "Logs", "DBSchema.txt")
        File.Delete(strSchema)
        ' Only 15 s: the main form keeps the process alive, so the wait times out, and the test
        ' then kills the process itself.
        Using oProcess As Process = RunProgram("-nologo -SupportTab", 15)
            ' The main form stays open.
            Assert.False(oProcess.HasExited)
            oProcess.Kill()
        End Using
        Assert.Contains("CREATE TABLE BatchCatalog", File.ReadAllText(strSchema))
    End Sub

    <Fact>
    Public Sub MainFormHasFiveTabsAndStartsOnTheStandardDatabase()
        Using oMain As frmMain = OpenMain()
            Assert.Equal({"Database", "Security Boost", "Site and Station", "Batch Information", "Compact and Repair"},
                         oMain.tabMain.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
            Assert.True(oMain.optDBStandard.Checked)
            Assert.False(oMain.btnDBApply.Enabled)
            ' The licence server refuses the enterprise feature, and no Oracle or DB2 client is here.
            Assert.False(oMain.optDBOracle.Enabled)
            Assert.False(oMain.optDBIbmDb2.Enabled)
            Assert.False(Utilities.CheckFeatureLicense(15))
        End Using
    End Sub

    ''' <summary>Chooses SQL Server on the database tab and applies; the move dialog is closed with OK.</summary>
    Private Shared Function ApplySqlServer(ByVal oMain As frmMain, ByVal strServer As String, ByVal strDatabase As String,
                                           Optional ByVal strLogin As String = Nothing, Optional ByVal strPassword As String = "",
                                           Optional ByVal oMoveLog As List(Of String) = Nothing) As List(Of String)
        ' A strLogin of Nothing selects Windows authentication. Any other value, even "", selects
        ' SQL Server authentication, which is how SqlServerInputsAreRequired gets the login
        ' prompt.
        oMain.optDBSqlServer.Checked = True
        oMain.ctlSqlServer.cboDBServerName.Text = strServer
        oMain.ctlSqlServer.txtDBDatabaseName.Text = strDatabase
        If strLogin Is Nothing Then
            oMain.ctlSqlServer.optDBWindowsAuth.Checked = True
        Else
            oMain.ctlSqlServer.optDBSqlServerAuth.Checked = True
            oMain.ctlSqlServer.txtDBAuthLoginID.Text = strLogin
            oMain.ctlSqlServer.txtDBAuthPassword.Text = strPassword
        End If
        ' Every form that opens during the click is passed to CloseMoveWhenDone with the caller's
        ' move log. The caller gets back the list WithAnswers returns.
        Return WithAnswers(Sub() oMain.btnDBApply.PerformClick(), Sub(oForm) CloseMoveWhenDone(oForm, oMoveLog))
    End Function

    <Fact>
    Public Sub ApplySqlServerMovesTheDataAndChangesTheConfiguration()
        ' A row in the current database, so the move has data to copy and the target store can be
        ' checked for it.
        Sql("INSERT INTO BatchCatalog (ExternalBatchID, BatchName, ClassName) VALUES (7, 'B7', 'Invoices')")
        Dim oMoveLog As New List(Of String)
        Dim oMessages As List(Of String)
        Using oMain As frmMain = OpenMain()
            oMessages = ApplySqlServer(oMain, "SRV1", "Capture", oMoveLog:=oMoveLog)
            ' Exactly two messages: the confirmation, then a result naming SRV1.
            Assert.True(oMessages.Count = 2, String.Join(" | ", oMessages))
            Assert.False(oMain.btnDBApply.Enabled)
        End Using

        Assert.Equal(R.DbConfigConfirm, oMessages(0))
        Assert.Contains("SRV1", oMessages.Last())
        ' The dialog showed the mover's progress.
        Assert.Contains("Copying table BatchCatalog", oMoveLog.Single())
        Dim oCfg As New DorvolinConfig
        Assert.True(oCfg.IsDBMSSqlServer)
        Assert.False(oCfg.IsAscentCaptureInstance)
        Assert.Equal("SRV1", oCfg.DatabaseServer)
        Assert.Equal("Capture", oCfg.DatabaseName)
        ' The moved data is a SQLite file at KdoStore.GetPath for that server and database.
        ' Reading B7 back proves the row was copied.
        Using oStore As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & KdoStore.GetPath("SqlServer", "SRV1", "Capture"))
            oStore.Open()
            Using oCmd As New Mono.Data.Sqlite.SqliteCommand("SELECT BatchName FROM BatchCatalog", oStore)
                Assert.Equal("B7", oCmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CancelInTheMoveDialogStopsTheMove()
        Using oMain As frmMain = OpenMain()
            oMain.optDBSqlServer.Checked = True
            oMain.ctlSqlServer.cboDBServerName.Text = "SRV2"
            oMain.ctlSqlServer.txtDBDatabaseName.Text = "Capture"
            WithAnswers(Sub() oMain.btnDBApply.PerformClick(),
                        Sub(oForm)
                            ' The first click cancels the move in progress; once it has ended, the dialog closes.
                            Dim oMove As frmDataArchitecture = TryCast(oForm, frmDataArchitecture)
                            If oMove IsNot Nothing AndAlso oMove.btnCancel.DialogResult = DialogResult.None Then oMove.btnCancel.PerformClick()
                            CloseMoveWhenDone(oForm)
                        End Sub)
        End Using
        Assert.True(New DorvolinConfig().IsAscentCaptureInstance)
        ' A cancelled move leaves no store file for SRV2, and the configuration stays on the
        ' original instance.
        Assert.False(File.Exists(KdoStore.GetPath("SqlServer", "SRV2", "Capture")))
    End Sub

    <Fact>
    Public Sub SameServerAndDatabaseChangesOnlyTheLogon()
        Using oMain As frmMain = OpenMain()
            ApplySqlServer(oMain, "SRV1", "Capture")
        End Using
        Dim strStore As String = KdoStore.GetPath("SqlServer", "SRV1", "Capture")
        ' The store's write time after the first move. Unchanged after the second apply, it shows
        ' nothing was copied again.
        Dim dtMoved As DateTime = File.GetLastWriteTimeUtc(strStore)
        Dim oMoveLog As New List(Of String)
        Using oMain As frmMain = OpenMain()
            Assert.True(oMain.optDBSqlServer.Checked)
            ' Same server and database in another case: no move, only the authentication changes.
            ApplySqlServer(oMain, "srv1", "CAPTURE", "sa", "pw", oMoveLog)
        End Using
        ' The move dialog logged nothing, because server and database match the first apply when
        ' case is ignored.
        Assert.Empty(oMoveLog)
        Assert.Equal(dtMoved, File.GetLastWriteTimeUtc(strStore))
        Dim oCfg As New DorvolinConfig
        Assert.True(oCfg.SqlAuthentication)
        Assert.Equal("sa", oCfg.SqlUserID)
    End Sub

    <Fact>
    Public Sub SecurityBoostRefusesOnlyWindowsAuthentication()
        ' With this Security Boost account set, the Windows-authentication apply below leaves the
        ' original instance in place, while the SQL Server logon is applied.
        Utilities.g_oACBoost.SBWU(True, "DOM\svc", "pw")
        Using oMain As frmMain = OpenMain()
            ApplySqlServer(oMain, "SRV3", "Capture")
        End Using
        Assert.True(New DorvolinConfig().IsAscentCaptureInstance)

        Using oMain As frmMain = OpenMain()
            ApplySqlServer(oMain, "SRV3", "Capture", "sa", "pw")
        End Using
        Assert.Equal("SRV3", New DorvolinConfig().DatabaseServer)
    End Sub

    <Fact>
    Public Sub SqlServerInputsAreRequired()
        Using oMain As frmMain = OpenMain()
            ' A blank server, a database named "1st" and an empty login are each refused with
            ' their own single message, and the configuration never changes.
            Dim oMessages = ApplySqlServer(oMain, " ", "Capture")
            Assert.Equal({R.DbEnterServer}, oMessages)
            oMessages = ApplySqlServer(oMain, "SRV1", "1st")
            Assert.Equal({R.DbEnterDatabaseName}, oMessages)
            oMessages = ApplySqlServer(oMain, "SRV1", "Capture", "")
            Assert.Equal({R.DbEnterLoginID}, oMessages)
        End Using
        Assert.True(New DorvolinConfig().IsAscentCaptureInstance)
    End Sub

    <Fact>
    Public Sub OracleAndDb2NeedTheirFieldsAndTheRefusedLicenceStopsTheMove()
        Using oMain As frmMain = OpenMain()
            ' Validating the empty Oracle fields throws, with a single service-name message.
            Dim oMessages = WithAnswers(Sub() Assert.Throws(Of DbInputsInvalidException)(Sub() oMain.ctlOracle.ValidateInputs()))
            Assert.Equal({R.DbEnterServiceName}, oMessages)
            oMain.ctlIbmDb2.txtServerName.Text = "DB2SRV"
            oMessages = WithAnswers(Sub() Assert.Throws(Of DbInputsInvalidException)(Sub() oMain.ctlIbmDb2.ValidateInputs()))
            Assert.Single(oMessages)

            ' Behind the disabled option: the mover refuses Oracle without the enterprise licence.
            oMain.ctlOracle.txtServiceName.Text = "ORCL"
            oMain.ctlOracle.txtUserID.Text = "capture"
            ' With the Oracle fields filled in, ApplyChanges throws DatabaseMoveException. Its
            ' single message mentions the enterprise licence, and no Oracle store is created.
            oMessages = WithAnswers(Sub() Assert.Throws(Of DatabaseMoveException)(Function() oMain.ctlOracle.ApplyChanges(Utilities.GetIDorvolinConfig())),
                                    Sub(oForm) CloseMoveWhenDone(oForm))
            Assert.Contains("enterprise licence", oMessages.Single())
        End Using
        Assert.True(New DorvolinConfig().IsAscentCaptureInstance)
        Assert.False(File.Exists(KdoStore.GetPath("Oracle", "ORCL", "")))
    End Sub

    <Fact>
    Public Sub RefusedLogonAsksForCredentialsAndSavesThemWhenTheyWork()
        Using oMain As frmMain = OpenMain()
            ApplySqlServer(oMain, "SRV4", "Capture", "sa", "right")
        End Using
        Dim oCfg As New DorvolinConfig
        ' The apply above saved the right password; this overwrites it with a wrong one, so the
        ' next connection check is refused.
        oCfg.SqlPassword = "wrong"

        ' VerifyConnection returns True here, when the saved logon was refused and corrected
        ' through the password form, and False on the later call, when the saved logon works.
        Dim oMessages = WithAnswers(Sub() Assert.True(DBUtil.My.MyProject.Forms.frmMain.VerifyConnection()),
                                    Sub(oForm)
                                        Dim oPassword As frmPassword = TryCast(oForm, frmPassword)
                                        If oPassword IsNot Nothing Then
                                            ' "SA" differs only in case from the stored login and
                                            ' is accepted.
                                            oPassword.txtUserID.Text = "SA"
                                            oPassword.txtPassword.Text = "right"
                                            oPassword.btnOK.PerformClick()
                                        End If
                                    End Sub)
        Assert.StartsWith(R.SuccessUpdated, oMessages.Single())
        Assert.Equal("right", oCfg.SqlPassword)
        ' The temporary config file is gone once the new logon is saved.
        Assert.False(File.Exists(Path.Combine(ServerPath, "Config", "tmpConfig.xml")))
        ' Now the configured logon works.
        Assert.False(DBUtil.My.MyProject.Forms.frmMain.VerifyConnection())
    End Sub

    <Fact>
    Public Sub RefusedLogonWithAConfigFileLeavesTheDatabaseClosed()
        Dim strStore As String = KdoStore.GetPath("SqlServer", "SRV6", "Capture")
        Directory.CreateDirectory(Path.GetDirectoryName(strStore))
        ' The store accepts sa/right, while the configuration written next holds sa/wrong.
        KdoStore.SetLogon(strStore, "sa", "right")
        Call New DorvolinConfig().SetDbmsSqlServer("SRV6", "Capture", True, "sa", "wrong")
        Using oDatabase As New KdoDatabaseRtc
            ' Opening with the refused logon leaves the database closed.
            oDatabase.OpenWithConfig(DorvolinConfig.DefaultFile)
            Assert.False(oDatabase.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub InstallModeCreatesTheSqlServerDatabaseAndCloses()
        ' Install mode: only the Database tab, with Apply enabled from the start.
        Dim oMain As New frmMain With {.IsInstallingDatabase = True}
        oMain.Show()
        Application.DoEvents()
        Assert.Equal({"Database"}, oMain.tabMain.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        Assert.True(oMain.btnDBApply.Enabled)
        oMain.optDBSqlServer.Checked = True
        oMain.ctlSqlServer.cboDBServerName.Text = "SRV5"
        oMain.ctlSqlServer.txtDBDatabaseName.Text = "Capture"
        oMain.ctlSqlServer.optDBSqlServerAuth.Checked = True
        oMain.ctlSqlServer.txtDBAuthLoginID.Text = "sa"
        Dim oMessages = WithAnswers(Sub() oMain.btnDBApply.PerformClick())
        ' After creating the database, the form has disposed itself.
        Assert.True(oMain.IsDisposed)
        ' The last message is FreshCaptureInstall filled in with the SQL Server move text, the
        ' server and the database.
        Assert.Equal(String.Format(R.FreshCaptureInstall, R.SqlServerMove, "SRV5", "Capture"), oMessages.Last())
        Dim oCfg As New DorvolinConfig
        Assert.True(oCfg.IsDatabaseInstalled And oCfg.IsCreatedDatabase)
        Assert.Equal("SRV5", oCfg.DatabaseServer)
        Assert.True(File.Exists(KdoStore.GetPath("SqlServer", "SRV5", "Capture")))
        Assert.True(File.Exists(Path.Combine(ServerPath, "BatchDB", "Catalog", "batchcat.xml")))
    End Sub

    <Fact>
    Public Sub InstalledSiteTakesTheGivenGuid()
        ' Site.tmp holds three lines: the site number, the site name and the site GUID.
        File.WriteAllLines(Path.Combine(ServerPath, "Site.tmp"), {"42", "North Hub", "0f1e2d3c-4b5a-6978-8796-a5b4c3d2e1f0"})
        ' ApplyInstalledSite is private and shared, so it is called through reflection with no
        ' instance and no arguments.
        GetType(Utilities).GetMethod("ApplyInstalledSite", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        Assert.Equal("0f1e2d3c-4b5a-6978-8796-a5b4c3d2e1f0", Sql("SELECT SiteGUID FROM SiteInfo"))
    End Sub

End Class
