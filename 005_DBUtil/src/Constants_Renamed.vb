''' <summary>
''' Holds shared constants for the utility: repair modes, publication-type template paths, AbsDB
''' directory names, toolbar tab indices, and section and key labels for the batch catalog settings
''' file with database defaults. It also has a wrapper that sends WritePrivateProfileString calls to
''' IniFile.WriteValue.
''' </summary>
Module Constants_Renamed

    ''' <summary>
    ''' With default enum numbering, Compact is 0 and Repair is 1.
    ''' </summary>
    Public Enum DatabaseRepairTypes
        Compact
        Repair
    End Enum

    Public Const gcm_strPubTypeTemplate = "PubTypeTemplate"
    Public Const gcm_strS = "S"

    ''' <summary>
    ''' Each directory constant ends in a backslash, so it can be appended straight to a base path.
    ''' The template database path is the template directory followed by Publish.mdb.
    ''' </summary>
    Public Const gcm_strPubTypesDir = "PubTypes\"
    Public Const gcm_strPubTypeTemplateDir = "PubTypes\Template\"
    Public Const gcm_strPubTypeTemplateDbPath = "PubTypes\Template\Publish.mdb"

    Public Const SELECT_ALL_DOCS As Short = 2

    ''' <summary>
    ''' Keeps only the low 16 bits of a value, for example &amp;H800A0005 And c_nComErrorMask gives
    ''' 5.
    ''' </summary>
    Public Const c_nComErrorMask As Integer = &HFFFF

    'Directory names for AbsDB directories
    Public Const absBatchDB As String = "BatchDB\"
    ''' <summary>
    ''' The catalog directory sits inside the batch database directory.
    ''' </summary>
    Public Const absCatalog As String = "BatchDB\Catalog\"
    Public Const absAdminDB As String = "AdminDB\"
    Public Const strStationIDDir As String = "StationId"

    Public Const c_strSecurityBoostPwd As String = "YOUR_SECURITY_BOOST_PASSWORD"

    'Which toolbar button is clicked
    Public Const DATA_ARCHITECTURE_TAB As Short = 0
    ''' <summary>
    ''' The tab indices run from 0 to 5 with no gaps, one per toolbar button.
    ''' </summary>
    Public Const SECURITY_BOOST_TAB As Short = 1
    Public Const IDENTIFICATION_TAB As Short = 2
    Public Const BATCH_INFORMATION_EDITOR_TAB As Short = 3
    Public Const REPAIR_AND_COMPACT_TAB As Short = 4
    Public Const SUPPORT_TAB As Short = 5

    Public Const c_strBatchCatMthFileName As String = "BatchCat.mth"
    Public Const c_strStdInstanceName As String = "AscentCapture"
    Public Const c_strDorvolinConfigPassword As String = "YOUR_ACTIVATE_PASSWORD"
    Public Const c_strMthBatchCatSection As String = "BatchCat"
    Public Const c_strMthServerLabel As String = "Server"
    Public Const c_strMthSysAdminAcctLabel As String = "SystemAdminAccount"
    Public Const c_strMthSysAdminPwdLabel As String = "SystemAdminPassword"
    Public Const c_strMthLocalDataDirLabel As String = "LocalDataDirectory"
    Public Const c_strMthAuthTypeLabel As String = "AuthenticationType"
    Public Const c_strDorvolinDbDefaultDatabase As String = "ACSystem"
    Public Const c_strDorvolinDbDefaultSysAdminAcct As String = "sa"
    Public Const c_strDorvolinDbDefaultSysAdminPwd As String = "YOUR_SYSADMIN_PASSWORD"
    ''' <summary>
    ''' The default auth mode has the same text as c_strDorvolinDbAuthSqlServer, so comparing the two
    ''' matches.
    ''' </summary>
    Public Const c_strDorvolinDbDefaultAuthMode As String = "SqlServer"

    ''' <summary>
    ''' This value has no space, unlike c_strDorvolinDbSqlServer, so the two never match in a string
    ''' comparison.
    ''' </summary>
    Public Const c_strDorvolinDbAuthSqlServer As String = "SqlServer"
    Public Const c_strDorvolinDbStandard As String = "Standard"
    Public Const c_strDorvolinDbSqlServer As String = "SQL Server"
    Public Const c_strDorvolinDbEnterprise As String = "Enterprise"

    ''' <summary>
    ''' The Sb-prefixed keys are separate names, kept apart from the plain Status and ErrorMessage
    ''' keys.
    ''' </summary>
    Public Const c_strStatus As String = "Status"
    Public Const c_strErrorMessage As String = "ErrorMessage"
    Public Const c_strSbStatus As String = "SbStatus"
    Public Const c_strSbErrorMessage As String = "SbErrorMessage"

    ''' <summary>
    ''' Writes one key of an INI file, as kernel32's WritePrivateProfileString does, in managed code
    ''' (IniFile.vb).
    ''' </summary>
    Public Function WritePrivateProfileString _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpString As String, _
         ByVal lpFileName As String) As Integer
        ' Passes on whatever IniFile.WriteValue returns and keeps the Integer-returning signature
        ' of the kernel32 function of the same name.
        Return IniFile.WriteValue(lpApplicationName, lpKeyName, lpString, lpFileName)
    End Function

    Public Const c_strSubKey As String = "DBUtil"
End Module
