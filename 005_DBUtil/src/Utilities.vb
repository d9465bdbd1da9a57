Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Galtarix.AbsDB
Imports Galtarix.ACSBST
Imports Galtarix.IKdoLib
Imports Galtarix.RENLETEC.Configuration
Imports Galtarix.RENLETEC.Log
Imports Galtarix.RENLETEC.ACLicClnt
Imports Mono.Data.Sqlite

''' <summary>
''' The database utility's shared state and routines: the login, the configuration, licences, the
''' error log and message boxes, the capture folder, batch counts, compact and repair, Security Boost
''' and the command-line maintenance switches.
''' </summary>
Friend Module Utilities

    ' The Security Boost object, created at startup.
    Public g_oACBoost As CBstClass
    ' The login to the administration database, made by UserLogin.
    Public AbsLogin As AbsLoginClass
    ' The batch catalog's database as configured.
    Public ReadOnly g_oBatchCatDBAdmin As New BatchCatDBAdmin
    ' The capture folder (the server folder), ending in a separator; set by FindCaptureDirectory.
    Public CaptureDirectory As String = ""

    Private Const c_strLicenseClientName As String = "Database Utility"
    ' The service pack patch that -patch applies and -unpatchLatest takes back.
    Friend Const c_nLatestServicePack As Integer = 9039
    Private Const c_strCOD1292 As String = "COD1292"

    ''' <summary>
    ''' The batch catalog's SQL Server and database as configured.
    ''' </summary>
    Friend Class BatchCatDBAdmin
        Public ReadOnly Property Server() As String
            Get
                Return GetIDorvolinConfig().SqlServerInstance
            End Get
        End Property
        Public ReadOnly Property DatabaseName() As String
            Get
                Return GetIDorvolinConfig().SqlDatabase
            End Get
        End Property
    End Class

#Region "Messages and log"

    Public Function ShowMsgBox(ByVal strMessage As String, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        Return MsgBox(strMessage, eStyle, My.Application.Info.Title)
    End Function

    ''' <summary>
    ''' Writes the error to the capture error log, and shows it when bShow is set.
    ''' </summary>
    Public Sub LogError(ByVal nError As Integer, ByVal strSource As String, ByVal nLine As Integer, ByVal strMessage As String, ByVal bShow As Boolean)
        Dim oLog As New CaptureLog
        oLog.SetAppInfo(My.Application.Info.AssemblyName, My.Application.Info.Version.ToString())
        oLog.LogError(strSource, nLine, 0, nError, 0, 0, strMessage, "", "")
        If bShow Then
            ShowMsgBox(strMessage, MsgBoxStyle.Exclamation)
        End If
    End Sub

#End Region

#Region "Configuration, licence, login"

    Public Function GetIDorvolinConfig() As Galtarix.IDorvolinDb.IDorvolinConfig
        Return New Galtarix.DorvolinDb.DorvolinConfig()
    End Function

    ''' <summary>
    ''' Asks the licence server for the feature licence (and gives it back). A refusal, or a server
    ''' that can't be reached, is False.
    ''' </summary>
    Public Function CheckFeatureLicense(ByVal nFeatureID As Integer) As Boolean
        Dim oConnection As New LicClientConnection
        Try
            oConnection.InitWithName(c_strLicenseClientName)
            Dim aoRefArgs As Object() = New Object() {0}
            oConnection.Execute(ACLicInf.LicOperationEnum.RequestFeatureLicense, New Object() {nFeatureID}, aoRefArgs)
            oConnection.Execute(ACLicInf.LicOperationEnum.ReleaseFeatureLicense, New Object() {nFeatureID}, aoRefArgs)
            Return True
        Catch ex As Exception
            Return False
        Finally
            oConnection.ClientDispose()
        End Try
    End Function

    ''' <summary>
    ''' The capture folder is the server folder of the registry; False when it is not set or missing.
    ''' </summary>
    Public Function FindCaptureDirectory() As Boolean
        Dim strServer As String
        Try
            strServer = AscentInfo.ServerPath
        Catch ex As Exception
            Return False
        End Try
        If String.IsNullOrEmpty(strServer) OrElse Not Directory.Exists(strServer) Then
            Return False
        End If
        CaptureDirectory = strServer.TrimEnd(Path.DirectorySeparatorChar, "\"c) & Path.DirectorySeparatorChar
        Return True
    End Function

    ''' <summary>
    ''' Logs the Windows user on to the administration database. A refused logon is shown and gives
    ''' False. The splash screen closes here, before the main form shows.
    ''' </summary>
    Public Function UserLogin() As Boolean
        Try
            AbsLogin = New AbsLoginClass
            AbsLogin.Login(Environment.UserName)
            Return True
        Catch ex As COMException
            My.Application.CloseSplashScreen()
            ShowMsgBox(ex.Message, MsgBoxStyle.Exclamation)
            AbsLogin = Nothing
            Return False
        Finally
            My.Application.CloseSplashScreen()
        End Try
    End Function

#End Region

#Region "Batches"

    Public Function GetBatchesCount() As Long
        Using oClient As New BatchCatDbClientRtc
            Return oClient.GetBatchCount()
        End Using
    End Function

    ''' <summary>
    ''' Batches are kept in the SQL database with the batch storage option, and always on Oracle and
    ''' DB2.
    ''' </summary>
    Public Function BatchesAreInSQL() As Boolean
        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig = GetIDorvolinConfig()
        Return oCfg.BatchStorageOption Or oCfg.IsDBMSOracle Or oCfg.IsDBMSIbmDb2
    End Function

    ''' <summary>
    ''' Adds the batch databases (the database files under BatchDB, type "B") and archives (under
    ''' BatchDB\Catalog, type "A"): name, type, path, and the job count in Tag.
    ''' </summary>
    Public Sub GetBatchCatItems(ByRef oList As ListView)
        Dim strBatchDir As String = Path.Combine(CaptureDirectory, absBatchDB.TrimEnd("\"c))
        If Not Directory.Exists(strBatchDir) Then
            Exit Sub
        End If
        Dim strCatalogDir As String = Path.Combine(CaptureDirectory, Path.Combine(absCatalog.TrimEnd("\"c).Split("\"c)))
        For Each strFile As String In Directory.GetFiles(strBatchDir, "*.db", SearchOption.AllDirectories)
            Dim oItem As ListViewItem = oList.Items.Add(Path.GetFileNameWithoutExtension(strFile))
            oItem.SubItems.Add(If(strFile.StartsWith(strCatalogDir), "A", "B"))
            oItem.SubItems.Add(strFile)
            oItem.Tag = 0
        Next
    End Sub

    Public Sub UnlockBatch(ByVal oBatch As AbsBatch)
        oBatch.UnlockBatch()
        If Marshal.IsComObject(oBatch) Then Marshal.ReleaseComObject(oBatch)
    End Sub

    ''' <summary>
    ''' The text of the combo box item, or an empty string for an index outside the list.
    ''' </summary>
    Public Function GetItemString(ByVal oCombo As ComboBox, ByVal nIndex As Integer) As String
        If nIndex < 0 Or nIndex >= oCombo.Items.Count Then
            Return ""
        End If
        Return oCombo.GetItemText(oCombo.Items(nIndex))
    End Function

#End Region

#Region "Compact and repair"

    Public Sub CompactBCDB()
        RunOnDatabase(KdoDatabase.SystemDatabasePath, "VACUUM")
    End Sub

    Public Sub RepairBCDB()
        RunOnDatabase(KdoDatabase.SystemDatabasePath, "REINDEX")
        CheckIntegrity(KdoDatabase.SystemDatabasePath)
        RunOnDatabase(KdoDatabase.SystemDatabasePath, "VACUUM")
    End Sub

    ''' <summary>
    ''' Compacts a batch or archive database file.
    ''' </summary>
    Public Sub CompactDB(ByVal strPath As String, ByVal nJobCount As Integer)
        If Not File.Exists(strPath) Then
            Throw New COMException(String.Format(My.Resources.DbError, Hex(KdoStore.KdoErrDatabase), strPath), KdoStore.KdoErrDatabase)
        End If
        RunOnDatabase(strPath, "VACUUM")
    End Sub

    Private Sub CheckIntegrity(ByVal strPath As String)
        Using oConnection As New SqliteConnection("Data Source=" & strPath)
            oConnection.Open()
            Using oCommand As New SqliteCommand("PRAGMA integrity_check", oConnection)
                Dim strResult As String = CStr(oCommand.ExecuteScalar())
                If strResult <> "ok" Then
                    Throw New COMException(strResult, KdoStore.KdoErrDatabase)
                End If
            End Using
        End Using
    End Sub

    Private Sub RunOnDatabase(ByVal strPath As String, ByVal strSql As String)
        Try
            Using oConnection As New SqliteConnection("Data Source=" & strPath & ";Default Timeout=30")
                oConnection.Open()
                Using oCommand As New SqliteCommand(strSql, oConnection)
                    oCommand.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqliteException
            Throw New COMException(ex.Message, KdoStore.KdoErrDatabase)
        End Try
    End Sub

#End Region

#Region "Security Boost"

    ''' <summary>
    ''' Turns Security Boost on with the account (DOMAIN\user) and password, or off. A setting that
    ''' can't be stored is a SecurityBoostException.
    ''' </summary>
    Public Sub UpdateSecurityBoostConfig(ByVal bEnable As Boolean, ByVal strUser As String, ByVal strPassword As String)
        Try
            g_oACBoost.SBWU(bEnable, strUser, strPassword)
        Catch ex As UnauthorizedAccessException
            Throw New SecurityBoostException(ex.Message, ex)
        Catch ex As IOException
            Throw New SecurityBoostException(ex.Message, ex)
        Catch ex As Security.SecurityException
            Throw New SecurityBoostException(ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Command line"

    ''' <summary>
    ''' -install: the main form in install mode, with the site given by -siteid, -sitename and
    ''' -siteguid; -sb: Security Boost on for -sbuser:DOMAIN\user with -sbpassword:. Each reports its
    ''' result under the DBUtil key (Status 1 for success, else ErrorMessage). True when either ran.
    ''' </summary>
    Public Function CommandLineInstall() As Boolean
        Dim bRan As Boolean = False

        If Regex.IsMatch(Command(), "[-/]install\b", RegexOptions.IgnoreCase) Then
            bRan = True
            Try
                Dim oSite As New clsSiteInformation
                oSite.Save()
                My.Forms.frmMain.IsInstallingDatabase = True
                My.Forms.frmMain.ShowDialog()
                Dim bInstalled As Boolean = GetIDorvolinConfig().IsDatabaseInstalled
                If bInstalled Then
                    ApplyInstalledSite()
                End If
                SetResult(c_strStatus, c_strErrorMessage, bInstalled, "")
            Catch ex As Exception
                SetResult(c_strStatus, c_strErrorMessage, False, ex.Message)
            End Try
        End If

        If Regex.IsMatch(Command(), "[-/]sb\b", RegexOptions.IgnoreCase) Then
            bRan = True
            Try
                Dim strUser As String = Regex.Match(Command(), "[-/]sbuser[:=]""?(?<v>[^""\s]*)", RegexOptions.IgnoreCase).Groups("v").Value
                Dim strPassword As String = Regex.Match(Command(), "[-/]sbpassword[:=]""?(?<v>[^""\s]*)", RegexOptions.IgnoreCase).Groups("v").Value
                g_oACBoost = New CBstClass
                g_oACBoost.Init("<ACSBST_INIT_KEY>")
                UpdateSecurityBoostConfig(strUser <> "", strUser, strPassword)
                g_oACBoost.Cleanup()
                SetResult(c_strSbStatus, c_strSbErrorMessage, True, "")
            Catch ex As Exception
                SetResult(c_strSbStatus, c_strSbErrorMessage, False, ex.Message)
            End Try
        End If

        Return bRan
    End Function

    ' The site given on the install command line goes into the new database's site record.
    Private Sub ApplyInstalledSite()
        Dim oSite As New clsSiteInformation
        If oSite.SiteID <> 0 Then
            Dim oLogin As New AbsLoginClass
            Dim oSiteInfo As AbsSiteInfo = oLogin.SiteInfo
            oSiteInfo.SiteID = CShort(oSite.SiteID)
            oSiteInfo.SiteName = oSite.SiteName
            If oSite.SiteGuid <> "" Then oSiteInfo.SiteGUID = oSite.SiteGuid
            oSiteInfo.Update()
        End If
        oSite.CleanUp()
    End Sub

    Private Sub SetResult(ByVal strStatusName As String, ByVal strErrorName As String, ByVal bSuccess As Boolean, ByVal strError As String)
        AscentInfo.SetSubKeyValue(c_strSubKey, strStatusName, If(bSuccess, 1, 0))
        AscentInfo.SetSubKeyValue(c_strSubKey, strErrorName, strError)
    End Sub

    ''' <summary>
    ''' Applies the service pack patch to the system database (recorded in DbPatch).
    ''' </summary>
    Public Sub PatchDatabases()
        ExecuteOnSystem("INSERT OR IGNORE INTO DbPatch (Name, ServicePack, AppliedAt) VALUES (@strName, @nSP, @strAt)",
                        "strName", "SP" & c_nLatestServicePack, "nSP", c_nLatestServicePack, "strAt", DateTime.Now.ToString("s"))
    End Sub

    ''' <summary>
    ''' Takes back the patches from the service pack given upwards (sp0: all of them).
    ''' </summary>
    Public Sub UnPatchDatabases(ByVal eServicePack As DorvolinServicePackNum)
        ExecuteOnSystem("DELETE FROM DbPatch WHERE ServicePack >= @nSP", "nSP", CInt(eServicePack))
    End Sub

    Public Sub PatchCOD1292()
        ExecuteOnSystem("INSERT OR IGNORE INTO DbPatch (Name, ServicePack, AppliedAt) VALUES (@strName, @nSP, @strAt)",
                        "strName", c_strCOD1292, "nSP", c_nLatestServicePack, "strAt", DateTime.Now.ToString("s"))
    End Sub

    Public Sub UnPatchCOD1292()
        ExecuteOnSystem("DELETE FROM DbPatch WHERE Name = @strName", "strName", c_strCOD1292)
    End Sub

    ''' <summary>
    ''' Deletes this station's copies of the publication type templates.
    ''' </summary>
    Public Sub DeleteLocalPubTypeTemplates()
        Dim strDir As String = Path.Combine(AscentInfo.LocalPath, gcm_strPubTypeTemplateDir.TrimEnd("\"c))
        If Directory.Exists(strDir) Then
            Directory.Delete(strDir, True)
        End If
    End Sub

    ''' <summary>
    ''' Tries to open the batch catalog exclusively; the result goes under the DBUtil key.
    ''' </summary>
    Public Sub TryExclusiveDatabaseConnection()
        Try
            Using oClient As New BatchCatDbClientRtc(True)
                oClient.GetBatchCount()
            End Using
            SetResult(c_strStatus, c_strErrorMessage, True, "")
        Catch ex As COMException
            SetResult(c_strStatus, c_strErrorMessage, False, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Records this station's language (LCID) as the system database's localization ID.
    ''' </summary>
    Public Sub LocalizationID()
        ExecuteOnSystem("INSERT OR REPLACE INTO DbSetting (Name, Value) VALUES ('LocalizationID', @strValue)",
                        "strValue", CStr(Globalization.CultureInfo.CurrentUICulture.LCID))
    End Sub

    ''' <summary>
    ''' Writes the system database's schema to Logs\DBSchema.txt in the capture folder.
    ''' </summary>
    Public Sub DumpSchema()
        Dim oLines As New List(Of String)
        Using oDatabase As New KdoDatabaseRtc
            oDatabase.Open()
            Dim oRs As KdoRecordset = oDatabase.OpenRecordset("SELECT type, name, sql FROM sqlite_master WHERE sql IS NOT NULL ORDER BY type, name")
            Do While Not oRs.EOF
                oLines.Add(oRs.get_FieldValueString("sql") & ";")
                oRs.MoveNext()
            Loop
            oRs.Close()
        End Using
        Directory.CreateDirectory(Path.Combine(CaptureDirectory, "Logs"))
        File.WriteAllLines(Path.Combine(Path.Combine(CaptureDirectory, "Logs"), "DBSchema.txt"), oLines.ToArray())
    End Sub

    Private Sub ExecuteOnSystem(ByVal strSql As String, ByVal ParamArray aoParameters As Object())
        Using oDatabase As New KdoDatabaseRtc
            oDatabase.Open()
            Dim oCommand As KdoCommand = oDatabase.GetNewCommand(strSql, CommandType.KdoCmdText)
            For i As Integer = 0 To aoParameters.Length - 2 Step 2
                oCommand.AddParameter(CStr(aoParameters(i)), aoParameters(i + 1), 0, ParameterType.KdoParameterInput)
            Next
            oCommand.Execute()
        End Using
    End Sub

#End Region

End Module
