<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		lstBIE.ListViewItemSorter = New ListViewItemComparer(0)
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public toolTip As System.Windows.Forms.ToolTip
	Public WithEvents btnHelp As System.Windows.Forms.Button
	Public WithEvents ctlIbmDb2 As ctlIbmDb2
	Public WithEvents ctlOracle As ctlOracle
	Public WithEvents ctlSqlServer As ctlSqlServer
	Public WithEvents ctlStandard As ctlStandard
    Public WithEvents optDBIbmDb2 As System.Windows.Forms.RadioButton
    Public WithEvents optDBOracle As System.Windows.Forms.RadioButton
    Public WithEvents btnDBApply As System.Windows.Forms.Button
    Public WithEvents optDBSqlServer As System.Windows.Forms.RadioButton
    Public WithEvents optDBStandard As System.Windows.Forms.RadioButton
    Public WithEvents frmDBConfig As System.Windows.Forms.GroupBox
    Public WithEvents _frmTab_0 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage0 As System.Windows.Forms.TabPage
    Public WithEvents btnSBBrowse As System.Windows.Forms.Button
    Public WithEvents txtSBUserName As System.Windows.Forms.TextBox
    Public WithEvents btnSBApply As System.Windows.Forms.Button
    Public WithEvents txtSBDomain As System.Windows.Forms.TextBox
    Public WithEvents txtSBPassword As System.Windows.Forms.TextBox
    Public WithEvents chkEnableSecurityBoost As System.Windows.Forms.CheckBox
    Public WithEvents lblSBDomain As System.Windows.Forms.Label
    Public WithEvents lblSBPassword As System.Windows.Forms.Label
    Public WithEvents lblSBUserID As System.Windows.Forms.Label
    Public WithEvents frmSetupInformation As System.Windows.Forms.GroupBox
    Public WithEvents _frmTab_1 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage1 As System.Windows.Forms.TabPage
    Public WithEvents txtSiteName As System.Windows.Forms.TextBox
    Public WithEvents txtSiteGUID As System.Windows.Forms.TextBox
    Public WithEvents txtSiteID As System.Windows.Forms.TextBox
    Public WithEvents btnChangeSiteID As System.Windows.Forms.Button
    Public WithEvents lblSiteName As System.Windows.Forms.Label
    Public WithEvents lblSiteGUID As System.Windows.Forms.Label
    Public WithEvents lblSiteID As System.Windows.Forms.Label
    Public WithEvents frmSiteInformation As System.Windows.Forms.GroupBox
    Public WithEvents btnChangeStationID As System.Windows.Forms.Button
    Public WithEvents txtStationID As System.Windows.Forms.TextBox
    Public WithEvents lblStationID As System.Windows.Forms.Label
    Public WithEvents frmStationInformation As System.Windows.Forms.GroupBox
    Public WithEvents _frmTab_2 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage2 As System.Windows.Forms.TabPage
    Public WithEvents btnEdit As System.Windows.Forms.Button
    Public WithEvents lstBIE As System.Windows.Forms.ListView
    Public WithEvents _frmTab_3 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage3 As System.Windows.Forms.TabPage
    Public WithEvents optTypeAll As System.Windows.Forms.RadioButton
    Public WithEvents optTypeSystem As System.Windows.Forms.RadioButton
    Public WithEvents optTypeBatch As System.Windows.Forms.RadioButton
    Public WithEvents frTypes As System.Windows.Forms.GroupBox
    Public WithEvents btnRepair As System.Windows.Forms.Button
    Public WithEvents btnSelectAll As System.Windows.Forms.Button
    Public WithEvents btnCompact As System.Windows.Forms.Button
    Public WithEvents btnUnSelectAll As System.Windows.Forms.Button
    Public WithEvents lstDBInfo As System.Windows.Forms.ListView
    Public WithEvents _frmTab_4 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage4 As System.Windows.Forms.TabPage
    Public WithEvents btnSupSequenceNumberChange As System.Windows.Forms.Button
    Public WithEvents txtSupSequenceNumber As System.Windows.Forms.TextBox
    Public WithEvents lblSupSequenceNumber As System.Windows.Forms.Label
    Public WithEvents frmSupSequenceNumber As System.Windows.Forms.GroupBox
    Public WithEvents btnSupBatchIDChange As System.Windows.Forms.Button
    Public WithEvents txtSupUniqueBatchID As System.Windows.Forms.TextBox
    Public WithEvents lblSupExternalBatchID As System.Windows.Forms.Label
    Public WithEvents frmSupBatchID As System.Windows.Forms.GroupBox
    Public WithEvents btnSupDocIDChange As System.Windows.Forms.Button
    Public WithEvents txtSupUniqueDocID As System.Windows.Forms.TextBox
    Public WithEvents lblSupUniqueID As System.Windows.Forms.Label
    Public WithEvents frmSupDocumentID As System.Windows.Forms.GroupBox
    Public WithEvents _frmTab_5 As System.Windows.Forms.Panel
    Public WithEvents _tabMain_TabPage5 As System.Windows.Forms.TabPage
    Public WithEvents tabMain As System.Windows.Forms.TabControl
    Public WithEvents lblSelectedItems As System.Windows.Forms.Label
    Public WithEvents lblLabelSelectedItems As System.Windows.Forms.Label
    Public WithEvents lblTotalItems As System.Windows.Forms.Label
    Public WithEvents lblLabelTotalItems As System.Windows.Forms.Label
    Public WithEvents frmTab As Microsoft.VisualBasic.Compatibility.VB6.PanelArray
    Public WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mainMenu As System.Windows.Forms.MenuStrip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnHelp = New System.Windows.Forms.Button
        Me.tabMain = New System.Windows.Forms.TabControl
        Me._tabMain_TabPage0 = New System.Windows.Forms.TabPage
        Me.frmDBConfig = New System.Windows.Forms.GroupBox
        Me.ctlIbmDb2 = New DBUtil.ctlIbmDb2
        Me.ctlOracle = New DBUtil.ctlOracle
        Me.ctlSqlServer = New DBUtil.ctlSqlServer
        Me.ctlStandard = New DBUtil.ctlStandard
        Me.optDBIbmDb2 = New System.Windows.Forms.RadioButton
        Me.optDBOracle = New System.Windows.Forms.RadioButton
        Me.btnDBApply = New System.Windows.Forms.Button
        Me.optDBSqlServer = New System.Windows.Forms.RadioButton
        Me.optDBStandard = New System.Windows.Forms.RadioButton
        Me._frmTab_0 = New System.Windows.Forms.Panel
        Me._tabMain_TabPage1 = New System.Windows.Forms.TabPage
        Me.frmSetupInformation = New System.Windows.Forms.GroupBox
        Me.btnSBBrowse = New System.Windows.Forms.Button
        Me.txtSBUserName = New System.Windows.Forms.TextBox
        Me.btnSBApply = New System.Windows.Forms.Button
        Me.txtSBDomain = New System.Windows.Forms.TextBox
        Me.txtSBPassword = New System.Windows.Forms.TextBox
        Me.chkEnableSecurityBoost = New System.Windows.Forms.CheckBox
        Me.lblSBDomain = New System.Windows.Forms.Label
        Me.lblSBPassword = New System.Windows.Forms.Label
        Me.lblSBUserID = New System.Windows.Forms.Label
        Me._frmTab_1 = New System.Windows.Forms.Panel
        Me._tabMain_TabPage2 = New System.Windows.Forms.TabPage
        Me._frmTab_2 = New System.Windows.Forms.Panel
        Me.frmSiteInformation = New System.Windows.Forms.GroupBox
        Me.lblSiteInfo = New System.Windows.Forms.Label
        Me.txtSiteName = New System.Windows.Forms.TextBox
        Me.txtSiteGUID = New System.Windows.Forms.TextBox
        Me.txtSiteID = New System.Windows.Forms.TextBox
        Me.btnChangeSiteID = New System.Windows.Forms.Button
        Me.lblSiteName = New System.Windows.Forms.Label
        Me.lblSiteGUID = New System.Windows.Forms.Label
        Me.lblSiteID = New System.Windows.Forms.Label
        Me.frmStationInformation = New System.Windows.Forms.GroupBox
        Me.lblStation = New System.Windows.Forms.Label
        Me.btnChangeStationID = New System.Windows.Forms.Button
        Me.txtStationID = New System.Windows.Forms.TextBox
        Me.lblStationID = New System.Windows.Forms.Label
        Me._tabMain_TabPage3 = New System.Windows.Forms.TabPage
        Me._frmTab_3 = New System.Windows.Forms.Panel
        Me.btnEdit = New System.Windows.Forms.Button
        Me.lstBIE = New System.Windows.Forms.ListView
        Me.BatchNameColumn = New System.Windows.Forms.ColumnHeader
        Me.BatchClassColumn = New System.Windows.Forms.ColumnHeader
        Me.QueueColumn = New System.Windows.Forms.ColumnHeader
        Me.StatusColumn = New System.Windows.Forms.ColumnHeader
        Me._tabMain_TabPage4 = New System.Windows.Forms.TabPage
        Me._frmTab_4 = New System.Windows.Forms.Panel
        Me.frTypes = New System.Windows.Forms.GroupBox
        Me.optTypeAll = New System.Windows.Forms.RadioButton
        Me.optTypeSystem = New System.Windows.Forms.RadioButton
        Me.optTypeBatch = New System.Windows.Forms.RadioButton
        Me.btnRepair = New System.Windows.Forms.Button
        Me.btnSelectAll = New System.Windows.Forms.Button
        Me.btnCompact = New System.Windows.Forms.Button
        Me.btnUnSelectAll = New System.Windows.Forms.Button
        Me.lstDBInfo = New System.Windows.Forms.ListView
        Me.NameColumn = New System.Windows.Forms.ColumnHeader
        Me.TypeColumn = New System.Windows.Forms.ColumnHeader
        Me.LocationColumn = New System.Windows.Forms.ColumnHeader
        Me._tabMain_TabPage5 = New System.Windows.Forms.TabPage
        Me._frmTab_5 = New System.Windows.Forms.Panel
        Me.frmSupSequenceNumber = New System.Windows.Forms.GroupBox
        Me.btnSupSequenceNumberChange = New System.Windows.Forms.Button
        Me.txtSupSequenceNumber = New System.Windows.Forms.TextBox
        Me.lblSupSequenceNumber = New System.Windows.Forms.Label
        Me.frmSupBatchID = New System.Windows.Forms.GroupBox
        Me.btnSupBatchIDChange = New System.Windows.Forms.Button
        Me.txtSupUniqueBatchID = New System.Windows.Forms.TextBox
        Me.lblSupExternalBatchID = New System.Windows.Forms.Label
        Me.frmSupDocumentID = New System.Windows.Forms.GroupBox
        Me.btnSupDocIDChange = New System.Windows.Forms.Button
        Me.txtSupUniqueDocID = New System.Windows.Forms.TextBox
        Me.lblSupUniqueID = New System.Windows.Forms.Label
        Me.lblSelectedItems = New System.Windows.Forms.Label
        Me.lblLabelSelectedItems = New System.Windows.Forms.Label
        Me.lblTotalItems = New System.Windows.Forms.Label
        Me.lblLabelTotalItems = New System.Windows.Forms.Label
        Me.frmTab = New Microsoft.VisualBasic.Compatibility.VB6.PanelArray(Me.components)
        Me.mainMenu = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.tabMain.SuspendLayout()
        Me._tabMain_TabPage0.SuspendLayout()
        Me.frmDBConfig.SuspendLayout()
        Me._tabMain_TabPage1.SuspendLayout()
        Me.frmSetupInformation.SuspendLayout()
        Me._tabMain_TabPage2.SuspendLayout()
        Me._frmTab_2.SuspendLayout()
        Me.frmSiteInformation.SuspendLayout()
        Me.frmStationInformation.SuspendLayout()
        Me._tabMain_TabPage3.SuspendLayout()
        Me._frmTab_3.SuspendLayout()
        Me._tabMain_TabPage4.SuspendLayout()
        Me._frmTab_4.SuspendLayout()
        Me.frTypes.SuspendLayout()
        Me._tabMain_TabPage5.SuspendLayout()
        Me._frmTab_5.SuspendLayout()
        Me.frmSupSequenceNumber.SuspendLayout()
        Me.frmSupBatchID.SuspendLayout()
        Me.frmSupDocumentID.SuspendLayout()
        CType(Me.frmTab, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mainMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnHelp
        '
        resources.ApplyResources(Me.btnHelp, "btnHelp")
        Me.btnHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me._tabMain_TabPage0)
        Me.tabMain.Controls.Add(Me._tabMain_TabPage1)
        Me.tabMain.Controls.Add(Me._tabMain_TabPage2)
        Me.tabMain.Controls.Add(Me._tabMain_TabPage3)
        Me.tabMain.Controls.Add(Me._tabMain_TabPage4)
        Me.tabMain.Controls.Add(Me._tabMain_TabPage5)
        resources.ApplyResources(Me.tabMain, "tabMain")
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        '
        '_tabMain_TabPage0
        '
        Me._tabMain_TabPage0.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage0.Controls.Add(Me.frmDBConfig)
        Me._tabMain_TabPage0.Controls.Add(Me._frmTab_0)
        resources.ApplyResources(Me._tabMain_TabPage0, "_tabMain_TabPage0")
        Me._tabMain_TabPage0.Name = "_tabMain_TabPage0"
        Me._tabMain_TabPage0.UseVisualStyleBackColor = True
        '
        'frmDBConfig
        '
        Me.frmDBConfig.Controls.Add(Me.ctlIbmDb2)
        Me.frmDBConfig.Controls.Add(Me.ctlOracle)
        Me.frmDBConfig.Controls.Add(Me.ctlSqlServer)
        Me.frmDBConfig.Controls.Add(Me.ctlStandard)
        Me.frmDBConfig.Controls.Add(Me.optDBIbmDb2)
        Me.frmDBConfig.Controls.Add(Me.optDBOracle)
        Me.frmDBConfig.Controls.Add(Me.btnDBApply)
        Me.frmDBConfig.Controls.Add(Me.optDBSqlServer)
        Me.frmDBConfig.Controls.Add(Me.optDBStandard)
        resources.ApplyResources(Me.frmDBConfig, "frmDBConfig")
        Me.frmDBConfig.Name = "frmDBConfig"
        Me.frmDBConfig.TabStop = False
        '
        'ctlIbmDb2
        '
        resources.ApplyResources(Me.ctlIbmDb2, "ctlIbmDb2")
        Me.ctlIbmDb2.Name = "ctlIbmDb2"
        '
        'ctlOracle
        '
        resources.ApplyResources(Me.ctlOracle, "ctlOracle")
        Me.ctlOracle.Name = "ctlOracle"
        '
        'ctlSqlServer
        '
        resources.ApplyResources(Me.ctlSqlServer, "ctlSqlServer")
        Me.ctlSqlServer.Name = "ctlSqlServer"
        '
        'ctlStandard
        '
        resources.ApplyResources(Me.ctlStandard, "ctlStandard")
        Me.ctlStandard.Name = "ctlStandard"
        '
        'optDBIbmDb2
        '
        resources.ApplyResources(Me.optDBIbmDb2, "optDBIbmDb2")
        Me.optDBIbmDb2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBIbmDb2.Name = "optDBIbmDb2"
        Me.optDBIbmDb2.TabStop = True
        Me.optDBIbmDb2.UseVisualStyleBackColor = True
        '
        'optDBOracle
        '
        resources.ApplyResources(Me.optDBOracle, "optDBOracle")
        Me.optDBOracle.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBOracle.Name = "optDBOracle"
        Me.optDBOracle.TabStop = True
        Me.optDBOracle.UseVisualStyleBackColor = True
        '
        'btnDBApply
        '
        resources.ApplyResources(Me.btnDBApply, "btnDBApply")
        Me.btnDBApply.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnDBApply.Name = "btnDBApply"
        Me.btnDBApply.UseVisualStyleBackColor = True
        '
        'optDBSqlServer
        '
        resources.ApplyResources(Me.optDBSqlServer, "optDBSqlServer")
        Me.optDBSqlServer.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBSqlServer.Name = "optDBSqlServer"
        Me.optDBSqlServer.TabStop = True
        Me.optDBSqlServer.UseVisualStyleBackColor = True
        '
        'optDBStandard
        '
        resources.ApplyResources(Me.optDBStandard, "optDBStandard")
        Me.optDBStandard.Checked = True
        Me.optDBStandard.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDBStandard.Name = "optDBStandard"
        Me.optDBStandard.TabStop = True
        Me.optDBStandard.UseVisualStyleBackColor = True
        '
        '_frmTab_0
        '
        Me._frmTab_0.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_0, "_frmTab_0")
        Me.frmTab.SetIndex(Me._frmTab_0, CType(0, Short))
        Me._frmTab_0.Name = "_frmTab_0"
        '
        '_tabMain_TabPage1
        '
        Me._tabMain_TabPage1.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage1.Controls.Add(Me.frmSetupInformation)
        Me._tabMain_TabPage1.Controls.Add(Me._frmTab_1)
        resources.ApplyResources(Me._tabMain_TabPage1, "_tabMain_TabPage1")
        Me._tabMain_TabPage1.Name = "_tabMain_TabPage1"
        Me._tabMain_TabPage1.UseVisualStyleBackColor = True
        '
        'frmSetupInformation
        '
        Me.frmSetupInformation.Controls.Add(Me.btnSBBrowse)
        Me.frmSetupInformation.Controls.Add(Me.txtSBUserName)
        Me.frmSetupInformation.Controls.Add(Me.btnSBApply)
        Me.frmSetupInformation.Controls.Add(Me.txtSBDomain)
        Me.frmSetupInformation.Controls.Add(Me.txtSBPassword)
        Me.frmSetupInformation.Controls.Add(Me.chkEnableSecurityBoost)
        Me.frmSetupInformation.Controls.Add(Me.lblSBDomain)
        Me.frmSetupInformation.Controls.Add(Me.lblSBPassword)
        Me.frmSetupInformation.Controls.Add(Me.lblSBUserID)
        resources.ApplyResources(Me.frmSetupInformation, "frmSetupInformation")
        Me.frmSetupInformation.Name = "frmSetupInformation"
        Me.frmSetupInformation.TabStop = False
        '
        'btnSBBrowse
        '
        Me.btnSBBrowse.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnSBBrowse, "btnSBBrowse")
        Me.btnSBBrowse.Name = "btnSBBrowse"
        Me.btnSBBrowse.UseVisualStyleBackColor = True
        '
        'txtSBUserName
        '
        Me.txtSBUserName.AcceptsReturn = True
        Me.txtSBUserName.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSBUserName, "txtSBUserName")
        Me.txtSBUserName.Name = "txtSBUserName"
        '
        'btnSBApply
        '
        Me.btnSBApply.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnSBApply, "btnSBApply")
        Me.btnSBApply.Name = "btnSBApply"
        Me.btnSBApply.UseVisualStyleBackColor = True
        '
        'txtSBDomain
        '
        Me.txtSBDomain.AcceptsReturn = True
        Me.txtSBDomain.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSBDomain, "txtSBDomain")
        Me.txtSBDomain.Name = "txtSBDomain"
        '
        'txtSBPassword
        '
        Me.txtSBPassword.AcceptsReturn = True
        Me.txtSBPassword.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSBPassword, "txtSBPassword")
        Me.txtSBPassword.Name = "txtSBPassword"
        '
        'chkEnableSecurityBoost
        '
        resources.ApplyResources(Me.chkEnableSecurityBoost, "chkEnableSecurityBoost")
        Me.chkEnableSecurityBoost.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkEnableSecurityBoost.Name = "chkEnableSecurityBoost"
        Me.chkEnableSecurityBoost.UseVisualStyleBackColor = True
        '
        'lblSBDomain
        '
        resources.ApplyResources(Me.lblSBDomain, "lblSBDomain")
        Me.lblSBDomain.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSBDomain.Name = "lblSBDomain"
        '
        'lblSBPassword
        '
        resources.ApplyResources(Me.lblSBPassword, "lblSBPassword")
        Me.lblSBPassword.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSBPassword.Name = "lblSBPassword"
        '
        'lblSBUserID
        '
        resources.ApplyResources(Me.lblSBUserID, "lblSBUserID")
        Me.lblSBUserID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSBUserID.Name = "lblSBUserID"
        '
        '_frmTab_1
        '
        Me._frmTab_1.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_1, "_frmTab_1")
        Me.frmTab.SetIndex(Me._frmTab_1, CType(1, Short))
        Me._frmTab_1.Name = "_frmTab_1"
        '
        '_tabMain_TabPage2
        '
        Me._tabMain_TabPage2.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage2.Controls.Add(Me._frmTab_2)
        resources.ApplyResources(Me._tabMain_TabPage2, "_tabMain_TabPage2")
        Me._tabMain_TabPage2.Name = "_tabMain_TabPage2"
        Me._tabMain_TabPage2.UseVisualStyleBackColor = True
        '
        '_frmTab_2
        '
        Me._frmTab_2.Controls.Add(Me.frmSiteInformation)
        Me._frmTab_2.Controls.Add(Me.frmStationInformation)
        Me._frmTab_2.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_2, "_frmTab_2")
        Me.frmTab.SetIndex(Me._frmTab_2, CType(2, Short))
        Me._frmTab_2.Name = "_frmTab_2"
        '
        'frmSiteInformation
        '
        Me.frmSiteInformation.Controls.Add(Me.lblSiteInfo)
        Me.frmSiteInformation.Controls.Add(Me.txtSiteName)
        Me.frmSiteInformation.Controls.Add(Me.txtSiteGUID)
        Me.frmSiteInformation.Controls.Add(Me.txtSiteID)
        Me.frmSiteInformation.Controls.Add(Me.btnChangeSiteID)
        Me.frmSiteInformation.Controls.Add(Me.lblSiteName)
        Me.frmSiteInformation.Controls.Add(Me.lblSiteGUID)
        Me.frmSiteInformation.Controls.Add(Me.lblSiteID)
        resources.ApplyResources(Me.frmSiteInformation, "frmSiteInformation")
        Me.frmSiteInformation.Name = "frmSiteInformation"
        Me.frmSiteInformation.TabStop = False
        '
        'lblSiteInfo
        '
        resources.ApplyResources(Me.lblSiteInfo, "lblSiteInfo")
        Me.lblSiteInfo.Name = "lblSiteInfo"
        '
        'txtSiteName
        '
        Me.txtSiteName.AcceptsReturn = True
        Me.txtSiteName.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSiteName, "txtSiteName")
        Me.txtSiteName.Name = "txtSiteName"
        '
        'txtSiteGUID
        '
        Me.txtSiteGUID.AcceptsReturn = True
        Me.txtSiteGUID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSiteGUID, "txtSiteGUID")
        Me.txtSiteGUID.Name = "txtSiteGUID"
        Me.txtSiteGUID.ReadOnly = True
        '
        'txtSiteID
        '
        Me.txtSiteID.AcceptsReturn = True
        Me.txtSiteID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSiteID, "txtSiteID")
        Me.txtSiteID.Name = "txtSiteID"
        '
        'btnChangeSiteID
        '
        Me.btnChangeSiteID.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnChangeSiteID, "btnChangeSiteID")
        Me.btnChangeSiteID.Name = "btnChangeSiteID"
        Me.btnChangeSiteID.UseVisualStyleBackColor = True
        '
        'lblSiteName
        '
        resources.ApplyResources(Me.lblSiteName, "lblSiteName")
        Me.lblSiteName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSiteName.Name = "lblSiteName"
        '
        'lblSiteGUID
        '
        resources.ApplyResources(Me.lblSiteGUID, "lblSiteGUID")
        Me.lblSiteGUID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSiteGUID.Name = "lblSiteGUID"
        '
        'lblSiteID
        '
        resources.ApplyResources(Me.lblSiteID, "lblSiteID")
        Me.lblSiteID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSiteID.Name = "lblSiteID"
        '
        'frmStationInformation
        '
        Me.frmStationInformation.Controls.Add(Me.lblStation)
        Me.frmStationInformation.Controls.Add(Me.btnChangeStationID)
        Me.frmStationInformation.Controls.Add(Me.txtStationID)
        Me.frmStationInformation.Controls.Add(Me.lblStationID)
        resources.ApplyResources(Me.frmStationInformation, "frmStationInformation")
        Me.frmStationInformation.Name = "frmStationInformation"
        Me.frmStationInformation.TabStop = False
        '
        'lblStation
        '
        resources.ApplyResources(Me.lblStation, "lblStation")
        Me.lblStation.Name = "lblStation"
        '
        'btnChangeStationID
        '
        Me.btnChangeStationID.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnChangeStationID, "btnChangeStationID")
        Me.btnChangeStationID.Name = "btnChangeStationID"
        Me.btnChangeStationID.UseVisualStyleBackColor = True
        '
        'txtStationID
        '
        Me.txtStationID.AcceptsReturn = True
        Me.txtStationID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtStationID, "txtStationID")
        Me.txtStationID.Name = "txtStationID"
        '
        'lblStationID
        '
        resources.ApplyResources(Me.lblStationID, "lblStationID")
        Me.lblStationID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStationID.Name = "lblStationID"
        '
        '_tabMain_TabPage3
        '
        Me._tabMain_TabPage3.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage3.Controls.Add(Me._frmTab_3)
        resources.ApplyResources(Me._tabMain_TabPage3, "_tabMain_TabPage3")
        Me._tabMain_TabPage3.Name = "_tabMain_TabPage3"
        Me._tabMain_TabPage3.UseVisualStyleBackColor = True
        '
        '_frmTab_3
        '
        Me._frmTab_3.Controls.Add(Me.btnEdit)
        Me._frmTab_3.Controls.Add(Me.lstBIE)
        Me._frmTab_3.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_3, "_frmTab_3")
        Me.frmTab.SetIndex(Me._frmTab_3, CType(3, Short))
        Me._frmTab_3.Name = "_frmTab_3"
        '
        'btnEdit
        '
        Me.btnEdit.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnEdit, "btnEdit")
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.UseVisualStyleBackColor = True
        '
        'lstBIE
        '
        resources.ApplyResources(Me.lstBIE, "lstBIE")
        Me.lstBIE.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.BatchNameColumn, Me.BatchClassColumn, Me.QueueColumn, Me.StatusColumn})
        Me.lstBIE.MultiSelect = False
        Me.lstBIE.Name = "lstBIE"
        Me.lstBIE.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstBIE.UseCompatibleStateImageBehavior = False
        Me.lstBIE.View = System.Windows.Forms.View.Details
        '
        'BatchNameColumn
        '
        resources.ApplyResources(Me.BatchNameColumn, "BatchNameColumn")
        '
        'BatchClassColumn
        '
        resources.ApplyResources(Me.BatchClassColumn, "BatchClassColumn")
        '
        'QueueColumn
        '
        resources.ApplyResources(Me.QueueColumn, "QueueColumn")
        '
        'StatusColumn
        '
        resources.ApplyResources(Me.StatusColumn, "StatusColumn")
        '
        '_tabMain_TabPage4
        '
        Me._tabMain_TabPage4.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage4.Controls.Add(Me._frmTab_4)
        resources.ApplyResources(Me._tabMain_TabPage4, "_tabMain_TabPage4")
        Me._tabMain_TabPage4.Name = "_tabMain_TabPage4"
        Me._tabMain_TabPage4.UseVisualStyleBackColor = True
        '
        '_frmTab_4
        '
        Me._frmTab_4.Controls.Add(Me.frTypes)
        Me._frmTab_4.Controls.Add(Me.btnRepair)
        Me._frmTab_4.Controls.Add(Me.btnSelectAll)
        Me._frmTab_4.Controls.Add(Me.btnCompact)
        Me._frmTab_4.Controls.Add(Me.btnUnSelectAll)
        Me._frmTab_4.Controls.Add(Me.lstDBInfo)
        Me._frmTab_4.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_4, "_frmTab_4")
        Me.frmTab.SetIndex(Me._frmTab_4, CType(4, Short))
        Me._frmTab_4.Name = "_frmTab_4"
        '
        'frTypes
        '
        Me.frTypes.Controls.Add(Me.optTypeAll)
        Me.frTypes.Controls.Add(Me.optTypeSystem)
        Me.frTypes.Controls.Add(Me.optTypeBatch)
        resources.ApplyResources(Me.frTypes, "frTypes")
        Me.frTypes.Name = "frTypes"
        Me.frTypes.TabStop = False
        '
        'optTypeAll
        '
        resources.ApplyResources(Me.optTypeAll, "optTypeAll")
        Me.optTypeAll.Checked = True
        Me.optTypeAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.optTypeAll.Name = "optTypeAll"
        Me.optTypeAll.TabStop = True
        Me.optTypeAll.UseVisualStyleBackColor = True
        '
        'optTypeSystem
        '
        resources.ApplyResources(Me.optTypeSystem, "optTypeSystem")
        Me.optTypeSystem.Cursor = System.Windows.Forms.Cursors.Default
        Me.optTypeSystem.Name = "optTypeSystem"
        Me.optTypeSystem.TabStop = True
        Me.optTypeSystem.UseVisualStyleBackColor = True
        '
        'optTypeBatch
        '
        resources.ApplyResources(Me.optTypeBatch, "optTypeBatch")
        Me.optTypeBatch.Cursor = System.Windows.Forms.Cursors.Default
        Me.optTypeBatch.Name = "optTypeBatch"
        Me.optTypeBatch.TabStop = True
        Me.optTypeBatch.UseVisualStyleBackColor = True
        '
        'btnRepair
        '
        Me.btnRepair.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnRepair, "btnRepair")
        Me.btnRepair.Name = "btnRepair"
        Me.btnRepair.UseVisualStyleBackColor = True
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnSelectAll, "btnSelectAll")
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.UseVisualStyleBackColor = True
        '
        'btnCompact
        '
        Me.btnCompact.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnCompact, "btnCompact")
        Me.btnCompact.Name = "btnCompact"
        Me.btnCompact.UseVisualStyleBackColor = True
        '
        'btnUnSelectAll
        '
        Me.btnUnSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.btnUnSelectAll, "btnUnSelectAll")
        Me.btnUnSelectAll.Name = "btnUnSelectAll"
        Me.btnUnSelectAll.UseVisualStyleBackColor = True
        '
        'lstDBInfo
        '
        Me.lstDBInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumn, Me.TypeColumn, Me.LocationColumn})
        resources.ApplyResources(Me.lstDBInfo, "lstDBInfo")
        Me.lstDBInfo.Name = "lstDBInfo"
        Me.lstDBInfo.UseCompatibleStateImageBehavior = False
        Me.lstDBInfo.View = System.Windows.Forms.View.Details
        '
        'NameColumn
        '
        resources.ApplyResources(Me.NameColumn, "NameColumn")
        '
        'TypeColumn
        '
        resources.ApplyResources(Me.TypeColumn, "TypeColumn")
        '
        'LocationColumn
        '
        resources.ApplyResources(Me.LocationColumn, "LocationColumn")
        '
        '_tabMain_TabPage5
        '
        Me._tabMain_TabPage5.BackColor = System.Drawing.Color.Transparent
        Me._tabMain_TabPage5.Controls.Add(Me._frmTab_5)
        resources.ApplyResources(Me._tabMain_TabPage5, "_tabMain_TabPage5")
        Me._tabMain_TabPage5.Name = "_tabMain_TabPage5"
        Me._tabMain_TabPage5.UseVisualStyleBackColor = True
        '
        '_frmTab_5
        '
        Me._frmTab_5.Controls.Add(Me.frmSupSequenceNumber)
        Me._frmTab_5.Controls.Add(Me.frmSupBatchID)
        Me._frmTab_5.Controls.Add(Me.frmSupDocumentID)
        Me._frmTab_5.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me._frmTab_5, "_frmTab_5")
        Me.frmTab.SetIndex(Me._frmTab_5, CType(5, Short))
        Me._frmTab_5.Name = "_frmTab_5"
        '
        'frmSupSequenceNumber
        '
        Me.frmSupSequenceNumber.Controls.Add(Me.btnSupSequenceNumberChange)
        Me.frmSupSequenceNumber.Controls.Add(Me.txtSupSequenceNumber)
        Me.frmSupSequenceNumber.Controls.Add(Me.lblSupSequenceNumber)
        resources.ApplyResources(Me.frmSupSequenceNumber, "frmSupSequenceNumber")
        Me.frmSupSequenceNumber.Name = "frmSupSequenceNumber"
        Me.frmSupSequenceNumber.TabStop = False
        '
        'btnSupSequenceNumberChange
        '
        resources.ApplyResources(Me.btnSupSequenceNumberChange, "btnSupSequenceNumberChange")
        Me.btnSupSequenceNumberChange.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSupSequenceNumberChange.Name = "btnSupSequenceNumberChange"
        Me.btnSupSequenceNumberChange.UseVisualStyleBackColor = True
        '
        'txtSupSequenceNumber
        '
        Me.txtSupSequenceNumber.AcceptsReturn = True
        Me.txtSupSequenceNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSupSequenceNumber, "txtSupSequenceNumber")
        Me.txtSupSequenceNumber.Name = "txtSupSequenceNumber"
        '
        'lblSupSequenceNumber
        '
        resources.ApplyResources(Me.lblSupSequenceNumber, "lblSupSequenceNumber")
        Me.lblSupSequenceNumber.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSupSequenceNumber.Name = "lblSupSequenceNumber"
        '
        'frmSupBatchID
        '
        Me.frmSupBatchID.Controls.Add(Me.btnSupBatchIDChange)
        Me.frmSupBatchID.Controls.Add(Me.txtSupUniqueBatchID)
        Me.frmSupBatchID.Controls.Add(Me.lblSupExternalBatchID)
        resources.ApplyResources(Me.frmSupBatchID, "frmSupBatchID")
        Me.frmSupBatchID.Name = "frmSupBatchID"
        Me.frmSupBatchID.TabStop = False
        '
        'btnSupBatchIDChange
        '
        resources.ApplyResources(Me.btnSupBatchIDChange, "btnSupBatchIDChange")
        Me.btnSupBatchIDChange.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSupBatchIDChange.Name = "btnSupBatchIDChange"
        Me.btnSupBatchIDChange.UseVisualStyleBackColor = True
        '
        'txtSupUniqueBatchID
        '
        Me.txtSupUniqueBatchID.AcceptsReturn = True
        Me.txtSupUniqueBatchID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSupUniqueBatchID, "txtSupUniqueBatchID")
        Me.txtSupUniqueBatchID.Name = "txtSupUniqueBatchID"
        '
        'lblSupExternalBatchID
        '
        resources.ApplyResources(Me.lblSupExternalBatchID, "lblSupExternalBatchID")
        Me.lblSupExternalBatchID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSupExternalBatchID.Name = "lblSupExternalBatchID"
        '
        'frmSupDocumentID
        '
        Me.frmSupDocumentID.Controls.Add(Me.btnSupDocIDChange)
        Me.frmSupDocumentID.Controls.Add(Me.txtSupUniqueDocID)
        Me.frmSupDocumentID.Controls.Add(Me.lblSupUniqueID)
        resources.ApplyResources(Me.frmSupDocumentID, "frmSupDocumentID")
        Me.frmSupDocumentID.Name = "frmSupDocumentID"
        Me.frmSupDocumentID.TabStop = False
        '
        'btnSupDocIDChange
        '
        resources.ApplyResources(Me.btnSupDocIDChange, "btnSupDocIDChange")
        Me.btnSupDocIDChange.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSupDocIDChange.Name = "btnSupDocIDChange"
        Me.btnSupDocIDChange.UseVisualStyleBackColor = True
        '
        'txtSupUniqueDocID
        '
        Me.txtSupUniqueDocID.AcceptsReturn = True
        Me.txtSupUniqueDocID.Cursor = System.Windows.Forms.Cursors.IBeam
        resources.ApplyResources(Me.txtSupUniqueDocID, "txtSupUniqueDocID")
        Me.txtSupUniqueDocID.Name = "txtSupUniqueDocID"
        '
        'lblSupUniqueID
        '
        resources.ApplyResources(Me.lblSupUniqueID, "lblSupUniqueID")
        Me.lblSupUniqueID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSupUniqueID.Name = "lblSupUniqueID"
        '
        'lblSelectedItems
        '
        resources.ApplyResources(Me.lblSelectedItems, "lblSelectedItems")
        Me.lblSelectedItems.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSelectedItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblSelectedItems.Name = "lblSelectedItems"
        '
        'lblLabelSelectedItems
        '
        resources.ApplyResources(Me.lblLabelSelectedItems, "lblLabelSelectedItems")
        Me.lblLabelSelectedItems.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLabelSelectedItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblLabelSelectedItems.Name = "lblLabelSelectedItems"
        '
        'lblTotalItems
        '
        resources.ApplyResources(Me.lblTotalItems, "lblTotalItems")
        Me.lblTotalItems.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTotalItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblTotalItems.Name = "lblTotalItems"
        '
        'lblLabelTotalItems
        '
        resources.ApplyResources(Me.lblLabelTotalItems, "lblLabelTotalItems")
        Me.lblLabelTotalItems.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLabelTotalItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblLabelTotalItems.Name = "lblLabelTotalItems"
        '
        'mainMenu
        '
        Me.mainMenu.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me.mainMenu, "mainMenu")
        Me.mainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuHelp})
        Me.mainMenu.Name = "mainMenu"
        Me.mainMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        resources.ApplyResources(Me.mnuFile, "mnuFile")
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        resources.ApplyResources(Me.mnuExit, "mnuExit")
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        resources.ApplyResources(Me.mnuAbout, "mnuAbout")
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.lblSelectedItems)
        Me.Controls.Add(Me.lblLabelSelectedItems)
        Me.Controls.Add(Me.lblTotalItems)
        Me.Controls.Add(Me.lblLabelTotalItems)
        Me.Controls.Add(Me.mainMenu)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.tabMain.ResumeLayout(False)
        Me._tabMain_TabPage0.ResumeLayout(False)
        Me.frmDBConfig.ResumeLayout(False)
        Me.frmDBConfig.PerformLayout()
        Me._tabMain_TabPage1.ResumeLayout(False)
        Me.frmSetupInformation.ResumeLayout(False)
        Me.frmSetupInformation.PerformLayout()
        Me._tabMain_TabPage2.ResumeLayout(False)
        Me._frmTab_2.ResumeLayout(False)
        Me.frmSiteInformation.ResumeLayout(False)
        Me.frmSiteInformation.PerformLayout()
        Me.frmStationInformation.ResumeLayout(False)
        Me.frmStationInformation.PerformLayout()
        Me._tabMain_TabPage3.ResumeLayout(False)
        Me._frmTab_3.ResumeLayout(False)
        Me._tabMain_TabPage4.ResumeLayout(False)
        Me._frmTab_4.ResumeLayout(False)
        Me.frTypes.ResumeLayout(False)
        Me.frTypes.PerformLayout()
        Me._tabMain_TabPage5.ResumeLayout(False)
        Me._frmTab_5.ResumeLayout(False)
        Me.frmSupSequenceNumber.ResumeLayout(False)
        Me.frmSupSequenceNumber.PerformLayout()
        Me.frmSupBatchID.ResumeLayout(False)
        Me.frmSupBatchID.PerformLayout()
        Me.frmSupDocumentID.ResumeLayout(False)
        Me.frmSupDocumentID.PerformLayout()
        CType(Me.frmTab, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mainMenu.ResumeLayout(False)
        Me.mainMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents TypeColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents LocationColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents BatchNameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents BatchClassColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents QueueColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblSiteInfo As System.Windows.Forms.Label
    Friend WithEvents lblStation As System.Windows.Forms.Label
#End Region 
End Class
