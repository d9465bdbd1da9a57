Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Linq
Imports System.Xml
Imports Galtarix.ACIS.ACISInterface
Imports Galtarix.RENLETEC.Configuration
Imports Galtarix.RENLETEC.ACLicClnt

Namespace Global.Galtarix.ACIClient

    ''' <summary>
    ''' Results of the credentials dialog. The agent's files use two spellings of "try again".
    ''' </summary>
    Public Enum AuthDialogResult
        daDone = 0
        daCancel = 1
        daRetry = 2
        AuthRetry = daRetry
    End Enum

    ''' <summary>
    ''' A remote site's polling settings, from its profile at the central site (times in seconds; -1 turns
    ''' interval polling or retrying off).
    ''' </summary>
    Public Class clsPollingSettings
        Public Property RSAPollingStart As Date
        Public Property RSAPollingInterval As Integer
        Public Property RSARetryInterval As Integer
        Public Property RSARetryMax As Integer
        Public Property RSAStatusPollingInterval As Integer
        Public Property InteractivePollingInterval As Integer
    End Class

    ''' <summary>
    ''' A remote site's client of the central ACI service (IACIServer at http://&lt;server&gt;:&lt;port&gt;/IACIServer).
    ''' Settings: HKLM Ascent Capture\3.0\ACI Client values ServerName, ServerPort, SiteName, SiteGUID, SiteID,
    ''' CacheFolder (the central site's upload folder as this site reaches it) and CacheIndex (its number among
    ''' the central site's cache folders). The site's files lie under its server folder (AscentInfo.ServerPath):
    ''' ACIS\Outgoing\&lt;batch id&gt; (batch folders to send), ACIS\Transfers.xml (sent batches), ACIS\AdminData.xml
    ''' (the admin data the central site last sent), ACIS\Incoming\&lt;batch GUID&gt; (downloaded batches),
    ''' PubTypes (batch classes); the status log is ACIC&lt;yyMM&gt;.TXT in its Logs folder.
    ''' </summary>
    <ComVisible(True), ProgId("Galtarix.ACIClient.Client")>
    Public Class Client
        Implements IDisposable

        ''' <summary>The error VB raises for "server not set" (4911).</summary>
        Public Const ServerNotSetError As Integer = -2146823377
        Private Const cm_strSettingsKey As String = "ACI Client"
        ''' <summary>The ACI protocol version this client speaks (upload folders per site and transfer GUID).</summary>
        Private Const cm_strACVersion As String = "10.0"

        Public Event Status(ByRef strMessage As String)
        Public Event LogUpdated()

        Private WithEvents m_oLogger As New Global.ACIClient.Logger()
        Private m_oServer As IACIServer
        Private Shared sm_oChannel As Http.HttpClientChannel
        Private m_bUnauthorized As Boolean
        Private m_strUser As String = ""
        Private m_strPassword As String = ""

        Public Sub New()
            Dim strLogs As String = Path.Combine(AscentInfo.ServerPath, "Logs")
            Directory.CreateDirectory(strLogs)
            m_oLogger.LogFilePath = strLogs
            m_oLogger.LogFileAltPath = Path.GetTempPath()
        End Sub

        ''' <summary>Set to stop a synchronization between two batches.</summary>
        Public Property InterruptSynchronization As Boolean

        ''' <summary>Whether the last call failed because the central site refused the credentials (HTTP 401).</summary>
        Public ReadOnly Property IsLastHTTPErrorUnauthorized As Boolean
            Get
                Return m_bUnauthorized
            End Get
        End Property

#Region "Synchronization"

        Public Sub SynchronizeStart()
            InterruptSynchronization = False
            m_oServer = Nothing
            SetStatus("Connecting to " + ServerUrl())
        End Sub

        ''' <summary>Sends one batch folder (ACIS\Outgoing\&lt;id&gt;); True when the central site has already finished it.</summary>
        Public Function SendBatch(ByVal lBatchID As Object, ByVal bDialogsVisible As Boolean) As Boolean
            Dim oTID As Guid = Upload(CInt(lBatchID), bDialogsVisible)
            Return GetStatus(oTID) = ACITransferStatusEnum.Complete
        End Function

        ''' <summary>Sends every batch folder waiting to go; True when all are sent.</summary>
        Public Function SendBatches(ByVal bDialogsVisible As Boolean) As Boolean
            For Each strFolder As String In Directory.GetDirectories(OutgoingFolder)
                If InterruptSynchronization Then Return False
                Dim nBatchID As Integer
                If Integer.TryParse(Path.GetFileName(strFolder), nBatchID) Then Upload(nBatchID, bDialogsVisible)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Checks the central site's status of a sent batch (0: all sent batches): the number still in progress, so 0
        ''' when done. Finished ones are logged and forgotten.
        ''' </summary>
        Public Function CheckStatus(ByVal lBatchID As Object) As Integer
            Dim nPending As Integer = 0
            Dim oDoc As XmlDocument = LoadXml(TransfersFile, "Transfers")
            For Each oTransfer As XmlElement In oDoc.DocumentElement.SelectNodes("Transfer").OfType(Of XmlElement)().ToList()
                Dim nBatchID As Integer = CInt(oTransfer.GetAttribute("BatchID"))
                If CInt(lBatchID) <> 0 AndAlso CInt(lBatchID) <> nBatchID Then Continue For
                Dim eStatus As ACITransferStatusEnum = GetStatus(New Guid(oTransfer.GetAttribute("TID")))
                Select Case eStatus
                    Case ACITransferStatusEnum.Complete
                        LogMessage(1001, "Batch " & nBatchID & " was received by the central site")
                        oDoc.DocumentElement.RemoveChild(oTransfer)
                    Case ACITransferStatusEnum.Error, ACITransferStatusEnum.Unknown
                        LogMessage(3001, "Batch " & nBatchID & " failed at the central site: " & eStatus.ToString())
                        oDoc.DocumentElement.RemoveChild(oTransfer)
                    Case Else
                        nPending += 1
                End Select
            Next
            oDoc.Save(TransfersFile)
            SetStatus(nPending & " batch(es) in progress at the central site")
            Return nPending
        End Function

        ''' <summary>Gets the batch classes the site's profile allows: the filtered class list and each class's files.</summary>
        Public Sub GetClasses()
            Dim oInfo As IACIRemoteInfo = RemoteInfo()
            Dim strList As String = Path.Combine(AscentInfo.ServerPath, "PubTypes", "classes.xml")
            Dim oList As IACIFile = CType(Execute(ACIClientOperationsEnum.GetFile, oInfo, "PubTypes\classes.xml", Date.MinValue), IACIFile)
            If oList Is Nothing Then Return
            Dim oDoc As New XmlDocument()
            oDoc.LoadXml(System.Text.Encoding.UTF8.GetString(oList.Contents))
            For Each oFile As XmlElement In oDoc.SelectNodes("//BatchClass/File")
                If InterruptSynchronization Then Return
                Dim strPath As String = oFile.GetAttribute("Path")
                Dim nAt As Integer = strPath.IndexOf("PubTypes", StringComparison.OrdinalIgnoreCase)
                If nAt < 0 Then Continue For
                Dim strRelative As String = strPath.Substring(nAt).Replace("/"c, "\"c)
                Dim strLocal As String = LocalFile(strRelative)
                Dim dtmLocal As Date = If(File.Exists(strLocal), File.GetLastWriteTime(strLocal), Date.MinValue)
                WriteFile(strLocal, CType(Execute(ACIClientOperationsEnum.GetFile, oInfo, strRelative, dtmLocal), IACIFile))
            Next
            WriteFile(strList, oList)
            LogMessage(1002, "Batch classes received: " & oDoc.SelectNodes("//BatchClass").Count)
        End Sub

        ''' <summary>Downloads the batches the central site routes to this site into ACIS\Incoming; True when finished.</summary>
        Public Function GetBatches() As Boolean
            Dim oInfo As IACIRemoteInfo = RemoteInfo()
            Dim oBatches As IACIProperties = CType(Execute(ACIClientOperationsEnum.GetBatchesToDownload, oInfo), IACIProperties)
            For Each strBatchGUID As String In oBatches.Keys
                If InterruptSynchronization Then Return False
                Execute(ACIClientOperationsEnum.UpdateBatchDownloadStatus, oInfo, strBatchGUID, InProgressStateEnum.Downloading)
                Dim oProperties As IACIProperties = CType(Execute(ACIClientOperationsEnum.GetBatchProperties, oInfo, strBatchGUID, True), IACIProperties)
                Dim strTarget As String = Path.Combine(AscentInfo.ServerPath, "ACIS", "Incoming", strBatchGUID)
                Directory.CreateDirectory(strTarget)
                If oProperties.ContainsKey("BatchProperties") Then
                    Dim strXml As String = CStr(oProperties("BatchProperties"))
                    File.WriteAllText(Path.Combine(strTarget, "BatchProperties.xml"), strXml)
                    Dim oDoc As New XmlDocument()
                    oDoc.LoadXml(strXml)
                    For Each oFile As XmlElement In oDoc.SelectNodes("//IMAGES/Files/File|//OCRS/Files/File|//PDFS/Files/File")
                        Dim strRelative As String = BatchSubFolder(oFile.ParentNode.ParentNode.Name) & "\" & oFile.GetAttribute("Name")
                        WriteFile(Path.Combine(strTarget, strRelative.Replace("\"c, Path.DirectorySeparatorChar)),
                            CType(Execute(ACIClientOperationsEnum.GetFileFromPath, oInfo, CStr(oProperties("Folder")), strRelative, Date.MinValue), IACIFile))
                    Next
                End If
                Execute(ACIClientOperationsEnum.UpdateBatchDownloadStatus, oInfo, strBatchGUID, InProgressStateEnum.DownloadCompleted)
                LogMessage(1003, "Batch " & CStr(oBatches(strBatchGUID)) & " downloaded")
            Next
            Execute(ACIClientOperationsEnum.UpdateLastDownloadComplete, oInfo, "Downloaded " & oBatches.Count & " batch(es)")
            Return True
        End Function

        ''' <summary>Gets the admin data (profile, polling settings) when the central site has a newer revision.</summary>
        Public Sub SynchronizeAdminIfNeeded(ByVal bLogResult As Boolean)
            Dim oDoc As XmlDocument = LoadXml(AdminDataFile, "AdminData")
            Dim strRevision As String = oDoc.DocumentElement.GetAttribute("Revision")
            Dim oData As IACIProperties = CType(Execute(ACIClientOperationsEnum.GetAdminData, RemoteInfo(),
                If(strRevision = "", -1, CInt(strRevision)), Date.UtcNow), IACIProperties)
            If oData Is Nothing Then Return
            oDoc.DocumentElement.RemoveAll()
            oDoc.DocumentElement.SetAttribute("Revision", CStr(oData("Revision")))
            oDoc.DocumentElement.SetAttribute("Profile", CStr(oData("Profile")))
            Dim oPolling As IACIProperties = CType(oData("Polling Settings"), IACIProperties)
            Dim oElement As XmlElement = oDoc.CreateElement("PollingSettings")
            For i As Integer = 0 To oPolling.Count - 1
                oElement.SetAttribute(oPolling.GetKey(i).Replace(" ", ""), CStr(oPolling.GetValue(i)))
            Next
            oDoc.DocumentElement.AppendChild(oElement)
            oDoc.Save(AdminDataFile)
            If bLogResult Then LogMessage(1004, "Settings of profile " & CStr(oData("Profile")) & " received")
        End Sub

        ''' <summary>The site's polling settings, from the admin data (got from the central site first when there is none).</summary>
        Public Function GetPollingSettings() As clsPollingSettings
            If Not File.Exists(AdminDataFile) Then SynchronizeAdminIfNeeded(False)
            Dim oPolling As XmlElement = CType(LoadXml(AdminDataFile, "AdminData").DocumentElement.SelectSingleNode("PollingSettings"), XmlElement)
            If oPolling Is Nothing Then
                SynchronizeAdminIfNeeded(False)
                oPolling = CType(LoadXml(AdminDataFile, "AdminData").DocumentElement.SelectSingleNode("PollingSettings"), XmlElement)
            End If
            Dim oSettings As New clsPollingSettings()
            oSettings.RSAPollingStart = Date.Parse(oPolling.GetAttribute("RSAPOLLINGSTART"), Globalization.CultureInfo.InvariantCulture,
                Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal).ToLocalTime()
            oSettings.RSAPollingInterval = CInt(oPolling.GetAttribute("RSAPOLLINGINTERVAL"))
            oSettings.RSARetryInterval = CInt(oPolling.GetAttribute("RSARETRYINTERVAL"))
            oSettings.RSARetryMax = CInt(oPolling.GetAttribute("RSARETRYMAX"))
            oSettings.RSAStatusPollingInterval = CInt(oPolling.GetAttribute("RSASTATUSPOLLINGINTERVAL"))
            oSettings.InteractivePollingInterval = CInt(oPolling.GetAttribute("INTERACTIVEPOLLINGINTERVAL"))
            Return oSettings
        End Function

        ''' <summary>Asks the central site for the site's volume activation; the licence engine refuses, which is logged.</summary>
        Public Sub SynchronizeVolume()
            Try
                Execute(ACIClientOperationsEnum.GetFeatureActivation, RemoteInfo(), 0)
            Catch ex As Galtarix.RENLETEC.Error.DorvolinException
                LogMessage(ex.Error, ex.Message)
            End Try
        End Sub

        ''' <summary>Records the central (primary) site the server names; a change of primary site is logged.</summary>
        Public Sub ChangeToNewPrimarySite()
            Dim oCentral As IACIRemoteInfo = CType(Execute(ACIClientOperationsEnum.GetCentralSiteInfo), IACIRemoteInfo)
            Dim oDoc As XmlDocument = LoadXml(AdminDataFile, "AdminData")
            Dim strOld As String = oDoc.DocumentElement.GetAttribute("PrimarySite")
            If strOld <> oCentral.SiteGuidString Then
                oDoc.DocumentElement.SetAttribute("PrimarySite", oCentral.SiteGuidString)
                oDoc.DocumentElement.SetAttribute("PrimarySiteName", oCentral.SiteName)
                oDoc.Save(AdminDataFile)
                If strOld <> "" Then LogMessage(2001, "The primary site is now " & oCentral.SiteName)
            End If
        End Sub

#End Region

#Region "Licence, credentials, log"

        ''' <summary>Asks the licence server for the feature licence.</summary>
        Public Function CheckFeatureLicense(ByVal lLicType As Integer) As Boolean
            Dim oConnection As New LicClientConnection()
            Try
                oConnection.InitWithName("ACI Client")
                Dim aoRefArgs() As Object = {0}
                oConnection.Execute(Global.ACLicInf.LicOperationEnum.RequestFeatureLicense, New Object() {lLicType}, aoRefArgs)
                Return True
            Catch ex As LicClientException
                LogMessage(ex.Error, ex.Message)
                Return False
            Finally
                oConnection.ClientDispose()
            End Try
        End Function

        ''' <summary>Asks for the user name and password the central site's web server wants, and tries them.</summary>
        Public Function ShowCredentialsDialog(ByVal hWndParent As Integer, ByVal strUser As String) As AuthDialogResult
            Using oDialog As New CredentialsDialog(If(String.IsNullOrEmpty(strUser), m_strUser, strUser))
                If oDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return AuthDialogResult.daCancel
                m_strUser = oDialog.UserName
                m_strPassword = oDialog.Password
            End Using
            m_oServer = Nothing
            Try
                Execute(ACIClientOperationsEnum.GetCentralSiteInfo)
            Catch ex As InvalidOperationException
                Return AuthDialogResult.daRetry
            End Try
            Return AuthDialogResult.daDone
        End Function

        ''' <summary>The last lines of the status log.</summary>
        Public Function ReadStatus(ByVal nLines As Integer) As String
            Return m_oLogger.LogReadStatus(nLines)
        End Function

        Public Sub LogMessage(ByVal nMsg As Integer, ByVal strMsg As String)
            m_oLogger.UserLogWriteString(nMsg, strMsg)
        End Sub

        Private Sub m_oLogger_UserLogUpdated() Handles m_oLogger.UserLogUpdated
            RaiseEvent LogUpdated()
        End Sub

#End Region

#Region "Helpers"

        Private Sub SetStatus(ByVal strMessage As String)
            RaiseEvent Status(strMessage)
        End Sub

        Private Shared Function Setting(ByVal strName As String) As String
            Return CStr(AscentInfo.GetSubKeyValue(cm_strSettingsKey, strName, "", False))
        End Function

        Private Shared Function ServerUrl() As String
            Return "http://" & Setting("ServerName") & ":" & Setting("ServerPort") & "/IACIServer"
        End Function

        Private Shared Function RemoteInfo() As IACIRemoteInfo
            Return New ACIRemoteInfo(Setting("SiteName"), New Guid(Setting("SiteGUID")), CInt(Val(Setting("SiteID"))),
                AscentInfo.StationID, cm_strACVersion, 0, 0, Globalization.CultureInfo.CurrentCulture.Name)
        End Function

        Private Shared ReadOnly Property OutgoingFolder As String
            Get
                Dim strFolder As String = Path.Combine(AscentInfo.ServerPath, "ACIS", "Outgoing")
                Directory.CreateDirectory(strFolder)
                Return strFolder
            End Get
        End Property

        Private Shared ReadOnly Property TransfersFile As String
            Get
                Return Path.Combine(AscentInfo.ServerPath, "ACIS", "Transfers.xml")
            End Get
        End Property

        Private Shared ReadOnly Property AdminDataFile As String
            Get
                Return Path.Combine(AscentInfo.ServerPath, "ACIS", "AdminData.xml")
            End Get
        End Property

        Private Shared Function LoadXml(ByVal strFile As String, ByVal strRoot As String) As XmlDocument
            Dim oDoc As New XmlDocument()
            If File.Exists(strFile) Then
                oDoc.Load(strFile)
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(strFile))
                oDoc.AppendChild(oDoc.CreateElement(strRoot))
            End If
            Return oDoc
        End Function

        Private Shared Function LocalFile(ByVal strRelative As String) As String
            Return Path.Combine(AscentInfo.ServerPath, strRelative.Replace("\"c, Path.DirectorySeparatorChar))
        End Function

        Private Shared Function BatchSubFolder(ByVal strList As String) As String
            Select Case strList
                Case "OCRS" : Return "OCR"
                Case "PDFS" : Return "PDF"
                Case Else : Return "Images"
            End Select
        End Function

        ''' <summary>Writes a file the server sent (nothing when it sent none: the local copy is current).</summary>
        Private Shared Sub WriteFile(ByVal strFile As String, ByVal oFile As IACIFile)
            If oFile Is Nothing Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(strFile))
            File.WriteAllBytes(strFile, oFile.Contents)
            File.SetLastWriteTime(strFile, New Date(oFile.Modified.Ticks, DateTimeKind.Local))
        End Sub

        ''' <summary>
        ''' Places the batch folder where the central site's worker reads uploads (CacheFolder\{site}\{TID}), queues the
        ''' insert and records the transfer; the sent folder leaves the outgoing folder.
        ''' </summary>
        Private Function Upload(ByVal nBatchID As Integer, ByVal bInteractive As Boolean) As Guid
            Dim oInfo As IACIRemoteInfo = RemoteInfo()
            Dim strSource As String = Path.Combine(OutgoingFolder, nBatchID.ToString())
            If Not Directory.Exists(strSource) Then Throw New DirectoryNotFoundException(strSource)
            Dim oTID As Guid = Guid.NewGuid()
            Dim strTarget As String = Path.Combine(Setting("CacheFolder"), oInfo.SiteGuid.ToString("B"), oTID.ToString("B"))
            Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(strSource, strTarget)
            SetStatus("Sending batch " & nBatchID)
            Execute(ACIClientOperationsEnum.Action, oInfo, Date.UtcNow, ACIActionEnum.BatchInsert, oTID, 5, bInteractive,
                CInt(Val(Setting("CacheIndex"))), Nothing)
            Dim oDoc As XmlDocument = LoadXml(TransfersFile, "Transfers")
            Dim oTransfer As XmlElement = oDoc.CreateElement("Transfer")
            oTransfer.SetAttribute("BatchID", nBatchID.ToString())
            oTransfer.SetAttribute("TID", oTID.ToString("B"))
            oDoc.DocumentElement.AppendChild(oTransfer)
            oDoc.Save(TransfersFile)
            Directory.Delete(strSource, True)
            LogMessage(1000, "Batch " & nBatchID & " sent")
            Return oTID
        End Function

        Private Function GetStatus(ByVal oTID As Guid) As ACITransferStatusEnum
            Return CType(Execute(ACIClientOperationsEnum.GetTIDStatus, RemoteInfo(), oTID), ACITransferStatusEnum)
        End Function

        ''' <summary>
        ''' Runs an operation at the central site and returns its result; the server's exception is thrown here. No
        ''' server set: COM error 4911; refused credentials: InvalidOperationException; the central site not reached: a
        ''' COMException with the failure's message.
        ''' </summary>
        Private Function Execute(ByVal eOperation As ACIClientOperationsEnum, ByVal ParamArray aoArgs() As Object) As Object
            If Setting("ServerName") = "" Then
                Throw New COMException("No central site server is set for this remote site.", ServerNotSetError)
            End If
            If m_oServer Is Nothing Then
                ' The product's binary channel (before any other channel): Mono's SOAP formatter can't read a DateTime among the arguments.
                SyncLock GetType(Client)
                    If sm_oChannel Is Nothing Then
                        Dim oProperties As New Hashtable From {{"name", "ACIClient"}, {"priority", 10}}
                        sm_oChannel = New Http.HttpClientChannel(oProperties, New Galtarix.RENLETEC.Remoting.CaptureClientFormatterSinkProvider())
                        ChannelServices.RegisterChannel(sm_oChannel, False)
                    End If
                    sm_oChannel("username") = m_strUser
                    sm_oChannel("password") = m_strPassword
                End SyncLock
                m_oServer = CType(RemotingServices.Connect(GetType(IACIServer), ServerUrl()), IACIServer)
            End If
            Dim oReturn As Object = Nothing
            Dim aoRefArgs() As Object = Nothing
            Dim oException As Exception
            m_bUnauthorized = False
            Try
                oException = m_oServer.Execute(eOperation, aoArgs, oReturn, aoRefArgs)
            Catch ex As Exception When ex.Message.Contains("401") OrElse
                (TypeOf ex Is Net.WebException AndAlso TypeOf CType(ex, Net.WebException).Response Is Net.HttpWebResponse AndAlso
                 CType(CType(ex, Net.WebException).Response, Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.Unauthorized)
                m_bUnauthorized = True
                Throw New InvalidOperationException(ex.Message, ex)
            Catch ex As Exception
                Throw New COMException(ex.Message, ex)
            End Try
            If oException IsNot Nothing Then Throw oException
            Return oReturn
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_oLogger.Dispose()
        End Sub

#End Region

    End Class

    ''' <summary>The credentials dialog: user name and password, OK and Cancel.</summary>
    Friend Class CredentialsDialog
        Inherits Windows.Forms.Form

        Private ReadOnly m_txtUser As New Windows.Forms.TextBox() With {.Left = 100, .Top = 12, .Width = 180}
        Private ReadOnly m_txtPassword As New Windows.Forms.TextBox() With {.Left = 100, .Top = 42, .Width = 180, .UseSystemPasswordChar = True}

        Public Sub New(ByVal strUser As String)
            Text = "Central site credentials"
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            ClientSize = New Drawing.Size(300, 110)
            m_txtUser.Text = strUser
            Dim btnOK As New Windows.Forms.Button() With {.Text = "OK", .Left = 124, .Top = 76, .DialogResult = Windows.Forms.DialogResult.OK}
            Dim btnCancel As New Windows.Forms.Button() With {.Text = "Cancel", .Left = 206, .Top = 76, .DialogResult = Windows.Forms.DialogResult.Cancel}
            Controls.AddRange(New Windows.Forms.Control() {
                New Windows.Forms.Label() With {.Text = "User name:", .Left = 12, .Top = 15, .Width = 85}, m_txtUser,
                New Windows.Forms.Label() With {.Text = "Password:", .Left = 12, .Top = 45, .Width = 85}, m_txtPassword, btnOK, btnCancel})
            AcceptButton = btnOK
            CancelButton = btnCancel
        End Sub

        Public ReadOnly Property UserName As String
            Get
                Return m_txtUser.Text
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return m_txtPassword.Text
            End Get
        End Property
    End Class

End Namespace
