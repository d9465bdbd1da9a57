' Holds one database lookup validation's settings and turns them to and from the XML profile
' string kept in the value plug-in manager's custom storage. The settings cover the cache, match
' behaviour, a database connection and a single lookup table with its columns. Load reads the
' attributes, then LoadDatabase reads the credentials, replaces the connection through
' OpenConnection and has LoadLookupTable rebuild the table from the stored Table element. Store
' reverses the path: StoreDatabase encrypts the credentials, StoreTable writes only the columns
' that matter, and a checksum over the finished XML is added last. Mode must be set before Load,
' because LoadTable and OpenConnection branch on it. Outside runtime mode, tables and columns come
' from the live database; in runtime mode they come only from the XML.
Imports ADODB
Imports Galtarix.DBLookup
Imports Galtarix.ACXmlUtl

Friend Class DbValidation
    Implements IDisposable
#Region "Private Constants"
    ''' <summary>
    ''' Passed on every ACUtil call in both LoadDatabase and StoreDatabase, so stored credentials
    ''' are encrypted and decrypted with the same value.
    ''' </summary>
    Private Const INIT_STR As String = "<encryption-init-string>"
    ''' <summary>
    ''' Direction selectors for ACUtil's first argument: ENCRYPT in StoreDatabase, DECRYPT in
    ''' LoadDatabase.
    ''' </summary>
    Private Const ENCRYPT As Short = 1
    Private Const DECRYPT As Short = 0
#End Region
#Region "Private Member Variables"
    Private m_strName As String
    Private m_strInputIndexField As String
    ''' <summary>
    ''' Starts as a parameterless connection, so OpenConnection and Dispose can call Dispose on it
    ''' before any real connection exists; OpenConnection swaps in a new object each time.
    ''' </summary>
    Private m_oConnection As New DbValConnection
    Private m_bAutoFill As Boolean
    Private m_eTrigger As DorvolinDbValTrigger
    Private m_eNoMatchBehavior As DorvolinDbValNoMatch
    ''' <summary>
    ''' Keyed by table name and filled by DbValConnection.LoadTables in non-runtime modes; outside
    ''' runtime mode, LoadTable finds the lookup table here, and failing to find it is an error.
    ''' </summary>
    Private m_oTables As New Collections.Generic.Dictionary(Of String, DbValTable)
    ''' <summary>
    ''' The one table that StoreTable writes. It is Nothing until LoadTable succeeds or a caller
    ''' assigns it, and LoadTable resets it to Nothing when it fails with an unexpected exception.
    ''' </summary>
    Private m_oLookupTable As DbValTable
    ''' <summary>
    ''' Read by LoadTable and OpenConnection, so it has to be set before Load or OpenConnection is
    ''' called.
    ''' </summary>
    Private m_eMode As DorvolinDbValMode
    ''' <summary>
    ''' Saved by Load and passed to every DbValConnection that OpenConnection creates, so Load must
    ''' run before OpenConnection for the connection to receive it.
    ''' </summary>
    Private m_oData As Galtarix.ValPMgr.IValPluginData
    Private m_nWorkstationCacheResults As Integer
    Private m_nWorkstationCacheTimeout As Integer
    Private m_nServiceCacheResults As Integer
    Private m_nServiceCacheTimeout As Integer
    Private m_bServiceCacheEnabled As Boolean
    Private m_bWorkstationCacheEnabled As Boolean
    Private m_bServiceCacheUserDefinedTimeout As Boolean
    Private m_bWorkstationCacheUserDefinedTimeout As Boolean
    ''' <summary>
    ''' Only LoadDefaults touches this; Store calculates the checksum attribute fresh each time
    ''' instead of reading it from here.
    ''' </summary>
    Private m_lDbChecksum As Integer
    Private m_eMultipleMatchBehavior As DorvolinDbValMultipleMatch
    Private m_bNeverOverwrite As Boolean
    Private m_bApplyToVerification As Boolean
    Private m_bFatalErrorToQC As Boolean

    'XML tags
    Private Const m_strXmlValidation As String = "Validation"
    Private Const m_strXmlVersion As String = "Version"
    ''' <summary>
    ''' Store writes this version, but Load never reads it back.
    ''' </summary>
    Private Const m_strXmlVersionValue As String = "1.1"
    Private Const m_strXmlDbChecksum As String = "DbChecksum"
    Private Const m_strXmlWorkstationCacheResults As String = "WorkstationCacheResults"
    Private Const m_strXmlWorkstationCacheTimeout As String = "WorkstationCacheTimeout"
    Private Const m_strXmlWorkstationCacheEnabled As String = "WorkstationCacheEnabled"
    Private Const m_strXmlWorkstationCacheUserDefinedTimeout As String = "WorkstationCacheUserDefinedTimeout"
    Private Const m_strXmlServiceCacheResults As String = "ServiceCacheResults"
    Private Const m_strXmlServiceCacheTimeout As String = "ServiceCacheTimeout"
    Private Const m_strXmlServiceCacheEnabled As String = "ServiceCacheEnabled"
    Private Const m_strXmlServiceCacheUserDefinedTimeout As String = "ServiceCacheUserDefinedTimeout"
    Private Const m_strXmlInputIndexField As String = "InputIndexField"
    Private Const m_strXmlAutoFill As String = "AutoFill"
    Private Const m_strXmlTrigger As String = "Trigger"
    Private Const m_strXmlNoMatch As String = "NoMatch"
    Private Const m_strXmlMultipleMatch As String = "MultipleMatch"
    Private Const m_strXmlNeverOverwrite As String = "NeverOverwrite"
    Private Const m_strXmlApplyToVerification As String = "ApplyToVerification"
    Private Const m_strXmlFatalErrorToQC As String = "FatalErrorToQC"
    Private Const m_strXmlDatabase As String = "Database"
    Private Const m_strXmlType As String = "Type"
    Private Const m_strXmlConnection As String = "Connection"
    Private Const m_strXmlWorkgroup As String = "Workgroup"
    Private Const m_strXmlUserName As String = "UserName"
    Private Const m_strXmlPassword As String = "Password"
    Private Const m_strXmlUserNameEnc As String = "UserNameEnc"
    Private Const m_strXmlPasswordEnc As String = "PasswordEnc"
    Private Const m_strXmlConnectRemotely As String = "ConnectRemotely"
    Private Const m_strXmlIdentifierQuoteChar As String = "IdentifierQuoteChar"
    Private Const m_strXmlTable As String = "Table"
    Private Const m_strXmlTableOwner As String = "Owner"
    Private Const m_strXmlName As String = "Name"
    Private Const m_strXmlColumns As String = "Columns"
    Private Const m_strXmlColumn As String = "Column"
    Private Const m_strXmlMatch As String = "Match"
    Private Const m_strXmlDisplayOnly As String = "DisplayOnly"
    Private Const m_strXmlIndexField As String = "IndexField"
    Private Const m_strXmlIsNumeric As String = "IsNumeric"
    Private Const m_strXmlIsDate As String = "IsDate"
    Private Const m_strXmlRuntimeParameter As String = "RuntimeParameter"
    ''' <summary>
    ''' The Table element saved by LoadDatabase, so the public LoadLookupTable can rebuild the
    ''' lookup table later without parsing the profile again.
    ''' </summary>
    Private m_oLookupTableElement As DataElement
#End Region
#Region "Constructors/Descructor"
    Public Sub New()
    End Sub
#End Region
#Region "Class Properties"
    ''' <summary>
    ''' Not part of the stored XML: Load leaves it unchanged, and only LoadDefaults clears it.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property

    Public Property InputIndexField() As String
        Get
            Return m_strInputIndexField
        End Get
        Set(ByVal Value As String)
            m_strInputIndexField = Value
        End Set
    End Property

    Public ReadOnly Property Connection() As DbValConnection
        Get
            Return m_oConnection
        End Get
    End Property

    Public Property LookupTable() As DbValTable
        Get
            Return m_oLookupTable
        End Get
        Set(ByVal value As DbValTable)
            m_oLookupTable = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the class's own dictionary, so anything a caller adds or removes changes what
    ''' LoadTable searches.
    ''' </summary>
    Public ReadOnly Property Tables() As Collections.Generic.Dictionary(Of String, DbValTable)
        Get
            Return m_oTables
        End Get
    End Property

    Public Property AutoFill() As Boolean
        Get
            Return m_bAutoFill
        End Get
        Set(ByVal value As Boolean)
            m_bAutoFill = value
        End Set
    End Property

    Public Property Trigger() As DorvolinDbValTrigger
        Get
            Return m_eTrigger
        End Get
        Set(ByVal value As DorvolinDbValTrigger)
            m_eTrigger = value
        End Set
    End Property

    Public Property NoMatchBehavior() As DorvolinDbValNoMatch
        Get
            Return m_eNoMatchBehavior
        End Get
        Set(ByVal value As DorvolinDbValNoMatch)
            m_eNoMatchBehavior = value
        End Set
    End Property

    Public Property MultipleMatchBehavior() As DorvolinDbValMultipleMatch
        Get
            Return m_eMultipleMatchBehavior
        End Get
        Set(ByVal value As DorvolinDbValMultipleMatch)
            m_eMultipleMatchBehavior = value
        End Set
    End Property

    Public Property NeverOverwrite() As Boolean
        Get
            Return m_bNeverOverwrite
        End Get
        Set(ByVal value As Boolean)
            m_bNeverOverwrite = value
        End Set
    End Property

    Public Property ApplyToVerification() As Boolean
        Get
            Return m_bApplyToVerification
        End Get
        Set(ByVal value As Boolean)
            m_bApplyToVerification = value
        End Set
    End Property

    Public Property FatalErrorToQC() As Boolean
        Get
            Return m_bFatalErrorToQC
        End Get
        Set(ByVal value As Boolean)
            m_bFatalErrorToQC = value
        End Set
    End Property

    Public Property Mode() As DorvolinDbValMode
        Get
            Return m_eMode
        End Get
        Set(ByVal value As DorvolinDbValMode)
            m_eMode = value
        End Set
    End Property

    ''' <summary>
    ''' Specific number of results for workstation cache
    ''' </summary>
    Public Property WorkstationCacheResults() As Integer
        Get
            Return m_nWorkstationCacheResults
        End Get
        Set(ByVal Value As Integer)
            m_nWorkstationCacheResults = Value
        End Set
    End Property

    ''' <summary>
    '''  Specific timeout for Workstation cache
    ''' </summary>
    Public Property WorkstationCacheTimeout() As Integer
        Get
            Return m_nWorkstationCacheTimeout
        End Get
        Set(ByVal Value As Integer)
            m_nWorkstationCacheTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Enable/Disable Workstation caching 
    ''' </summary>
    Public Property WorkstationCacheEnabled() As Boolean
        Get
            Return m_bWorkstationCacheEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bWorkstationCacheEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' LoadDefaults sets this to True; Load takes it straight from the stored attribute.
    ''' </summary>
    Public Property WorkstationCacheUserDefinedTimeout() As Boolean
        Get
            Return m_bWorkstationCacheUserDefinedTimeout
        End Get
        Set(ByVal Value As Boolean)
            m_bWorkstationCacheUserDefinedTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Specific number of results for Service cache
    ''' </summary>
    Public Property ServiceCacheResults() As Integer
        Get
            Return m_nServiceCacheResults
        End Get
        Set(ByVal Value As Integer)
            m_nServiceCacheResults = Value
        End Set
    End Property

    ''' <summary>
    '''  Specific timeout for Service cache
    ''' </summary>
    Public Property ServiceCacheTimeout() As Integer
        Get
            Return m_nServiceCacheTimeout
        End Get
        Set(ByVal Value As Integer)
            m_nServiceCacheTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Enable/Disable Service caching 
    ''' </summary>
    Public Property ServiceCacheEnabled() As Boolean
        Get
            Return m_bServiceCacheEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bServiceCacheEnabled = Value
        End Set
    End Property

    Public Property ServiceCacheUserDefinedTimeout() As Boolean
        Get
            Return m_bServiceCacheUserDefinedTimeout
        End Get
        Set(ByVal Value As Boolean)
            m_bServiceCacheUserDefinedTimeout = Value
        End Set
    End Property
#End Region
#Region "Class Methods"
    ''' <summary>
    ''' Parses the profile string into the fields and then connects and loads the lookup table.
    ''' Exceptions from LoadTable, such as a missing table or column, propagate out of Load. oData
    ''' must not be Nothing, because its storage string is read at once.
    ''' </summary>
    Public Sub Load(ByVal oData As Galtarix.ValPMgr.IValPluginData, ByVal bIgnoreConnectionError As Boolean, Optional ByVal bCheckErrorOnly As Boolean = False)
        Dim oValElement As DataElement
        Dim oDatabaseElement As DataElement

        'Save a reference to the Value Plug-In Manager (VPM) custom storage object
        m_oData = oData
        ' Nothing or an empty string means no profile is stored. Defaults are applied and no
        ' connection is opened, so the current connection, tables and lookup table stay as they
        ' were.
        If String.IsNullOrEmpty(oData.CustomStorageString) Then
            'VBP cannot find a profile or the profile string is invalid
            LoadDefaults()
            Return
        End If
        oValElement = New DataElement
        oValElement.InitElement(m_strXmlValidation)
        Dim oTempElement As DataElement = oValElement
        ' Assigning XmlString parses the stored profile into the element that was just initialised
        ' with the root name.
        oTempElement.XmlString = oData.CustomStorageString
        'Profile string is valid, so load the stored data
        m_strInputIndexField = oTempElement.StringAttribute(m_strXmlInputIndexField)
        m_bAutoFill = oTempElement.BoolAttribute(m_strXmlAutoFill)
        ' Enumerations are cast straight from the stored integers, with no range check, so an
        ' unknown number becomes an unnamed enum value.
        m_eTrigger = CType(oTempElement.LongAttribute(m_strXmlTrigger), DorvolinDbValTrigger)
        m_eNoMatchBehavior = CType(oTempElement.LongAttribute(m_strXmlNoMatch), DorvolinDbValNoMatch)
        m_eMultipleMatchBehavior = CType(oTempElement.LongAttribute(m_strXmlMultipleMatch), DorvolinDbValMultipleMatch)
        m_bNeverOverwrite = oTempElement.BoolAttribute(m_strXmlNeverOverwrite)
        m_bApplyToVerification = oTempElement.BoolAttribute(m_strXmlApplyToVerification)
        m_bFatalErrorToQC = oTempElement.BoolAttribute(m_strXmlFatalErrorToQC)
        ' Each cache count and timeout falls back to 100 results and 60 when its attribute is
        ' empty or missing, the same values LoadDefaults uses. For example, a profile with
        ' ServiceCacheTimeout="30" and no ServiceCacheResults loads as 30 and 100.
        If Len(oTempElement.StringAttribute(m_strXmlWorkstationCacheResults)) > 0 Then
            m_nWorkstationCacheResults = oTempElement.LongAttribute(m_strXmlWorkstationCacheResults)
        Else
            m_nWorkstationCacheResults = 100
        End If
        If Len(oTempElement.StringAttribute(m_strXmlWorkstationCacheTimeout)) > 0 Then
            m_nWorkstationCacheTimeout = oTempElement.LongAttribute(m_strXmlWorkstationCacheTimeout)
        Else
            m_nWorkstationCacheTimeout = 60
        End If
        m_bWorkstationCacheEnabled = oTempElement.BoolAttribute(m_strXmlWorkstationCacheEnabled)
        m_bWorkstationCacheUserDefinedTimeout = oTempElement.BoolAttribute(m_strXmlWorkstationCacheUserDefinedTimeout)
        If Len(oTempElement.StringAttribute(m_strXmlServiceCacheResults)) > 0 Then
            m_nServiceCacheResults = oTempElement.LongAttribute(m_strXmlServiceCacheResults)
        Else
            m_nServiceCacheResults = 100
        End If
        If Len(oTempElement.StringAttribute(m_strXmlServiceCacheTimeout)) > 0 Then
            m_nServiceCacheTimeout = oTempElement.LongAttribute(m_strXmlServiceCacheTimeout)
        Else
            m_nServiceCacheTimeout = 60
        End If
        m_bServiceCacheEnabled = oTempElement.BoolAttribute(m_strXmlServiceCacheEnabled)
        m_bServiceCacheUserDefinedTimeout = oTempElement.BoolAttribute(m_strXmlServiceCacheUserDefinedTimeout)
        ' LoadDatabase does the rest: it reads the connection, opens it and loads the lookup
        ' table.
        oDatabaseElement = oTempElement.FindChildElementByName(m_strXmlDatabase)
        LoadDatabase(oDatabaseElement, bCheckErrorOnly)
        oTempElement = Nothing
    End Sub

    ''' <summary>
    ''' Resets every stored setting but leaves the connection, the tables dictionary and the lookup
    ''' table untouched. The two user-defined-timeout flags start as True, while Load would take
    ''' them from the profile.
    ''' </summary>
    Private Sub LoadDefaults()
        'VBP cannot find a profile or the profile string is invalid
        m_strName = String.Empty
        m_strInputIndexField = String.Empty
        m_bAutoFill = False
        m_eTrigger = DorvolinDbValTrigger.DorvolinDbValFieldPostProcess
        m_eNoMatchBehavior = DorvolinDbValNoMatch.DorvolinDbValNoMatchContinue
        m_eMultipleMatchBehavior = DorvolinDbValMultipleMatch.DorvolinDbValMultipleMatchChoose
        m_bNeverOverwrite = False
        m_bApplyToVerification = False
        m_bFatalErrorToQC = False
        m_nWorkstationCacheTimeout = 60
        m_nWorkstationCacheResults = 100
        m_nServiceCacheTimeout = 60
        m_nServiceCacheResults = 100
        m_lDbChecksum = 0
        m_bWorkstationCacheEnabled = False
        m_bWorkstationCacheUserDefinedTimeout = True
        m_bServiceCacheEnabled = False
        m_bServiceCacheUserDefinedTimeout = True
    End Sub

    ''' <summary>
    ''' Reads the connection settings from the Database element and replaces the connection. The
    ''' order matters: OpenConnection runs first, then ConnectRemotely is set on the new object,
    ''' then the lookup table is rebuilt against that connection.
    ''' </summary>
    Private Sub LoadDatabase(ByRef oDatabaseElement As DataElement, Optional ByVal bCheckErrorOnly As Boolean = False)
        Dim bConnectRemotely As Boolean
        Dim eType As DorvolinDbType
        Dim strConnection As String
        Dim strWorkgroup As String
        Dim strUserName As String
        Dim strPassword As String
        Dim oCfgUtil As New Galtarix.ACConfiguration.ACConfigUtil
        Dim oTable As DbValTable
        With oDatabaseElement
            eType = CType(.LongAttribute(m_strXmlType), DorvolinDbType)
            strConnection = .StringAttribute(m_strXmlConnection)
            strWorkgroup = .StringAttribute(m_strXmlWorkgroup)
            ' The encrypted attributes are tried first. If decryption gives an empty or Nothing
            ' result, the plain UserName and Password attributes are used instead, so profiles
            ' with either form load.
            strUserName = oCfgUtil.ACUtil(DECRYPT, INIT_STR, .StringAttribute(m_strXmlUserNameEnc))
            strPassword = oCfgUtil.ACUtil(DECRYPT, INIT_STR, .StringAttribute(m_strXmlPasswordEnc))
            If (Len(strUserName) < 1) Then
                strUserName = .StringAttribute(m_strXmlUserName)
            End If

            If (Len(strPassword) < 1) Then
                strPassword = .StringAttribute(m_strXmlPassword)
            End If
            bConnectRemotely = .BoolAttribute(m_strXmlConnectRemotely)
        End With

        ' Saved for LoadLookupTable, which may be called again later on its own.
        m_oLookupTableElement = oDatabaseElement.FindChildElementByName(m_strXmlTable)
        ' In check-only loads, a bare table carrying only the stored name and the user name as
        ' owner goes to OpenConnection. In non-setup, non-runtime modes, OpenConnection passes it
        ' on to LoadTables as the selected table. Otherwise Nothing is passed.
        If bCheckErrorOnly Then
            oTable = New DbValTable
            oTable.Name = m_oLookupTableElement.StringAttribute(m_strXmlName)
            oTable.Owner = strUserName
        Else
            oTable = Nothing
        End If
        OpenConnection(eType, strConnection, strWorkgroup, strUserName, strPassword, oTable)
        ' Must follow OpenConnection, because that call replaces m_oConnection; a value set on the
        ' old object would be lost.
        m_oConnection.ConnectRemotely = bConnectRemotely
        LoadLookupTable()
    End Sub

    Public Sub LoadLookupTable()
        ' Builds the table only when the connection reports it is valid and a Table element was
        ' saved. The inner OrElse keeps IsNull from being called on Nothing.
        If m_oConnection.IsValid And Not (m_oLookupTableElement Is Nothing OrElse m_oLookupTableElement.IsNull) Then
            LoadTable(m_oLookupTableElement)
        End If
    End Sub

    ''' <summary>
    ''' Outside runtime mode, the table must already be in m_oTables, and its columns come from the
    ''' database. In runtime mode, the table and its columns are built only from the XML. Each
    ''' stored column then gets its DisplayOnly, IndexField and Match settings.
    ''' </summary>
    Private Sub LoadTable(ByRef oTableElement As DataElement)
        Dim strTableName As String
        Dim oColumnNotFoundException As ColumnNotFoundException = Nothing

        Try
            strTableName = oTableElement.StringAttribute(m_strXmlName)
            If m_eMode = DorvolinDbValMode.DorvolinDbValModeRuntime Then
                m_oLookupTable = New DbValTable
                m_oLookupTable.Name = strTableName
            Else
                ' When the name is not found, TryGetValue sets m_oLookupTable to Nothing before
                ' the exception is thrown. When it is found, m_oLookupTable is the same object
                ' held in m_oTables, so the column settings below change that dictionary entry
                ' too.
                If Not m_oTables.TryGetValue(strTableName, m_oLookupTable) Then
                    Throw New TableNotInDatabaseException(Nothing, strTableName)
                End If
            End If

            Dim oColumnsElement As DataElement = oTableElement.FindChildElementByName(m_strXmlColumns)
            Dim oColumnElements As List(Of DataElement) = oColumnsElement.FindChildElementsByName(m_strXmlColumn)
            Dim strColumnName As String
            Dim bDisplayOnly As Boolean
            Dim oColumn As DbValColumn
            For Each oColEl As DataElement In oColumnElements
                With oColEl
                    strColumnName = .StringAttribute(m_strXmlName)
                    Try
                        If m_eMode = DorvolinDbValMode.DorvolinDbValModeRuntime Then
                            Dim oRuntimeColumn As DbValColumn = New DbValColumn()
                            oRuntimeColumn.Name = strColumnName
                            ' Add throws on a duplicate column name. That is not a
                            ' KeyNotFoundException, so it reaches the outer Catch, which clears
                            ' the lookup table and rethrows.
                            m_oLookupTable.Columns.Add(strColumnName, oRuntimeColumn)
                            oColumn = oRuntimeColumn
                        Else
                            ' Columns are fetched from the database only while the table has none,
                            ' so a table already loaded keeps its existing column objects and
                            ' settings.
                            If m_oLookupTable.Columns.Count = 0 Then
                                'Only need to load these columns once
                                m_oConnection.LoadColumns(m_oLookupTable)
                            End If
                            oColumn = m_oLookupTable.Columns(strColumnName)
                        End If
                    Catch exKeyNotFound As System.Collections.Generic.KeyNotFoundException
                        If oColumnNotFoundException Is Nothing Then
                            oColumnNotFoundException = New ColumnNotFoundException(Nothing, strColumnName, exKeyNotFound)
                        End If
                        Continue For
                    End Try
                    ' DisplayOnly is set before IndexField on purpose: setting it True clears any
                    ' mapping, and IndexField is read only for columns that are not display-only.
                    bDisplayOnly = .GetBoolAttribute(m_strXmlDisplayOnly, False)
                    oColumn.DisplayOnly = bDisplayOnly
                    If Not bDisplayOnly Then
                        oColumn.IndexField = .GetStringAttribute(m_strXmlIndexField, "")
                    End If
                    ' If several stored columns carry Match, each one overwrites MatchColumn, so
                    ' the last one in document order wins.
                    If .GetBoolAttribute(m_strXmlMatch, False) Then
                        m_oLookupTable.MatchColumn = strColumnName
                    End If
                End With
            Next

        Catch ex As Exception
            ' Any other failure leaves no half-built lookup table behind before the exception is
            ' rethrown.
            m_oLookupTable = Nothing
            Throw
        End Try

        If oColumnNotFoundException IsNot Nothing Then
            Throw oColumnNotFoundException
        End If
    End Sub

    ''' <summary>
    ''' Builds the profile XML from the current fields and the lookup table and returns it as a
    ''' string; Name is not stored. The checksum is the last step, so it covers every attribute and
    ''' child element written before it.
    ''' </summary>
    Public Function [Store]() As String
        Dim oValElement As New DataElement
        Dim oDatabaseElement As DataElement
        Dim Dbc As New Galtarix.DBLookup.DBLookupMgr

        ' oTempElement and oValElement refer to the same element, so the XmlString read for the
        ' checksum includes everything written through oTempElement.
        Dim oTempElement As DataElement = oValElement
        oTempElement.InitElement(m_strXmlValidation)
        oTempElement.StringAttribute(m_strXmlInputIndexField) = m_strInputIndexField
        oTempElement.BoolAttribute(m_strXmlAutoFill) = m_bAutoFill
        oTempElement.LongAttribute(m_strXmlTrigger) = m_eTrigger
        oTempElement.LongAttribute(m_strXmlNoMatch) = m_eNoMatchBehavior
        oTempElement.LongAttribute(m_strXmlMultipleMatch) = m_eMultipleMatchBehavior
        oTempElement.BoolAttribute(m_strXmlApplyToVerification) = m_bApplyToVerification
        oTempElement.BoolAttribute(m_strXmlNeverOverwrite) = m_bNeverOverwrite
        oTempElement.BoolAttribute(m_strXmlFatalErrorToQC) = m_bFatalErrorToQC

        oTempElement.StringAttribute(m_strXmlVersion) = m_strXmlVersionValue
        oTempElement.LongAttribute(m_strXmlWorkstationCacheResults) = m_nWorkstationCacheResults
        oTempElement.LongAttribute(m_strXmlWorkstationCacheTimeout) = m_nWorkstationCacheTimeout
        oTempElement.BoolAttribute(m_strXmlWorkstationCacheEnabled) = m_bWorkstationCacheEnabled
        oTempElement.BoolAttribute(m_strXmlWorkstationCacheUserDefinedTimeout) = m_bWorkstationCacheUserDefinedTimeout
        oTempElement.LongAttribute(m_strXmlServiceCacheResults) = m_nServiceCacheResults
        oTempElement.LongAttribute(m_strXmlServiceCacheTimeout) = m_nServiceCacheTimeout
        oTempElement.BoolAttribute(m_strXmlServiceCacheEnabled) = m_bServiceCacheEnabled
        oTempElement.BoolAttribute(m_strXmlServiceCacheUserDefinedTimeout) = m_bServiceCacheUserDefinedTimeout

        ' The checksum attribute is written as 0 before the database subtree is added, so it
        ' already exists in the XML that GenerateChecksum receives. The calculated value then
        ' replaces the 0.
        oTempElement.LongAttribute(m_strXmlDbChecksum) = 0
        oDatabaseElement = oTempElement.CreateChildElement(m_strXmlDatabase)
        StoreDatabase(oDatabaseElement)
        'Calc and save Db checksum
        oTempElement.LongAttribute(m_strXmlDbChecksum) = Dbc.GenerateChecksum(oValElement.XmlString, m_strXmlDbChecksum)
        Return oTempElement.XmlString
    End Function

    ''' <summary>
    ''' Sets the text of the RuntimeParameter child in any given profile string, creating the child
    ''' only when it is missing, so repeated calls never add a second one. The checksum is then
    ''' recalculated so it covers the new text. The class's fields are neither read nor changed.
    ''' </summary>
    Public Function UpdateRuntimeParam(ByVal strXml As String, ByVal strParam As String) As String
        Dim oValElement As New DataElement
        Dim oParamElement As DataElement
        Dim Dbc As New Galtarix.DBLookup.DBLookupMgr

        oValElement.XmlString = strXml

        oParamElement = oValElement.FindChildElementByName(m_strXmlRuntimeParameter)
        If oParamElement.IsNull Then
            oParamElement = oValElement.CreateChildElement(m_strXmlRuntimeParameter)
        End If
        oParamElement.Text = strParam
        oValElement.LongAttribute(m_strXmlDbChecksum) = Dbc.GenerateChecksum(oValElement.XmlString, m_strXmlDbChecksum)
        Return oValElement.XmlString
    End Function

    ''' <summary>
    ''' Credentials are written only in encrypted form. LoadDatabase reads the plain UserName and
    ''' Password attributes only as a fallback, and this method never writes them.
    ''' </summary>
    Private Sub StoreDatabase(ByRef oDatabaseElement As DataElement)
        Dim oCfgUtil As New Galtarix.ACConfiguration.ACConfigUtil
        Dim oTableElement As DataElement

        With oDatabaseElement
            .LongAttribute(m_strXmlType) = m_oConnection.DatabaseType
            .StringAttribute(m_strXmlConnection) = m_oConnection.Name
            .StringAttribute(m_strXmlWorkgroup) = m_oConnection.WorkgroupFilename
            .StringAttribute(m_strXmlUserNameEnc) = oCfgUtil.ACUtil(ENCRYPT, INIT_STR, m_oConnection.UserName)
            .StringAttribute(m_strXmlPasswordEnc) = oCfgUtil.ACUtil(ENCRYPT, INIT_STR, m_oConnection.Password)
            .BoolAttribute(m_strXmlConnectRemotely) = m_oConnection.ConnectRemotely
            ' Always writes a single double-quote character; Load does not read this attribute
            ' back.
            .StringAttribute(m_strXmlIdentifierQuoteChar) = """"
            oTableElement = .CreateChildElement(m_strXmlTable)
            StoreTable(oTableElement)
        End With
    End Sub

    ''' <summary>
    ''' Writes only the columns that are the match column, mapped, or display-only; all others are
    ''' left out. For example, with A as MatchColumn, B mapped to an index field and C neither, A
    ''' gets Match (plus IsNumeric or IsDate when set), B gets IndexField, and C is not written.
    ''' With no lookup table, the Table element stays empty.
    ''' </summary>
    Private Sub StoreTable(ByRef oTableElement As DataElement)
        Dim blnSelectedColumn As Boolean
        Dim oColumn As DbValColumn
        Dim oColumnElement As DataElement
        Dim oColumnsElement As DataElement

        If Not m_oLookupTable Is Nothing Then
            With oTableElement
                .StringAttribute(m_strXmlName) = m_oLookupTable.Name
                .StringAttribute(m_strXmlTableOwner) = m_oLookupTable.Owner
                oColumnsElement = .CreateChildElement(m_strXmlColumns)
                For Each oColumn In m_oLookupTable.Columns.Values
                    blnSelectedColumn = (oColumn.Name = m_oLookupTable.MatchColumn)
                    ' IsMapped is already False for display-only columns, so a column never gets
                    ' both IndexField and DisplayOnly.
                    If blnSelectedColumn Or oColumn.IsMapped Or oColumn.DisplayOnly Then
                        oColumnElement = oColumnsElement.CreateChildElement(m_strXmlColumn)
                        oColumnElement.StringAttribute(m_strXmlName) = oColumn.Name
                        If oColumn.IsMapped Then
                            oColumnElement.StringAttribute(m_strXmlIndexField) = oColumn.IndexField
                        End If
                        If oColumn.DisplayOnly Then
                            oColumnElement.BoolAttribute(m_strXmlDisplayOnly) = True
                        End If
                        If blnSelectedColumn Then
                            oColumnElement.BoolAttribute(m_strXmlMatch) = True
                            If oColumn.IsNumeric Then
                                oColumnElement.BoolAttribute(m_strXmlIsNumeric) = True
                            End If
                            If oColumn.IsDate Then
                                oColumnElement.BoolAttribute(m_strXmlIsDate) = True
                            End If
                        End If
                    End If
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Disposes the current connection and replaces it with a new one built from the given settings
    ''' and the saved plug-in data. Setup mode loads every table while a wait form is shown. Other
    ''' non-runtime modes pass oSelectedTable to LoadTables. Runtime mode loads no tables, which is
    ''' why LoadTable builds runtime tables from the XML.
    ''' </summary>
    Public Sub OpenConnection(ByVal eType As DorvolinDbType, ByVal strConnection As String, ByVal strWorkgroup As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal oSelectedTable As DbValTable = Nothing)
        Dim strKey As String

        m_oConnection.Dispose()
        m_oConnection = New DbValConnection(m_oData, eType, strConnection, strWorkgroup, strUserName, strPassword)
        strKey = m_oConnection.Key
        If m_eMode <> DorvolinDbValMode.DorvolinDbValModeRuntime Then
            If m_eMode = DorvolinDbValMode.DorvolinDbValModeSetup Then
                ' Using disposes the wait form once the load finishes, even if LoadTables throws.
                Using oWaitForm As New frmWait
                    ' Set the parent of the wait form to be the active window
                    oWaitForm.Show(UnsafeNativeMethods.GetActiveWindow())
                    m_oConnection.LoadTables(m_oTables, Nothing)
                End Using
            ElseIf m_eMode <> DorvolinDbValMode.DorvolinDbValModeRuntime Then
                m_oConnection.LoadTables(m_oTables, oSelectedTable)
            End If
        End If
    End Sub
#End Region
#Region "Disposable Interface Implementation"
    ''' <summary>
    ''' Releases the current connection, which may be the initial parameterless one if
    ''' OpenConnection was never called.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'Dispose any unmanaged objects here
        m_oConnection.Dispose()
    End Sub

#End Region
End Class

#Region "Supporting Classes"

''' <summary>
''' One column of the lookup table. The name links it to the table's Columns key and to MatchColumn;
''' the index field and display-only flag decide whether StoreTable writes it.
''' </summary>
Friend Class DbValColumn
    Implements IDbVal

    Private m_strName As String
    Private m_strIndexField As String
    Private m_bDisplayOnly As Boolean
    Private m_bIsNumeric As Boolean
    Private m_bIsDate As Boolean

#Region "Class Properties"

    Public Property Name() As String Implements IDbVal.Name
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property

    Public Property DisplayOnly() As Boolean
        Get
            Return m_bDisplayOnly
        End Get
        Set(ByVal Value As Boolean)
            m_bDisplayOnly = Value
            ' Setting True clears IndexField; setting False later does not restore it. For
            ' example, IndexField "Amount" becomes Nothing once DisplayOnly is set True.
            If Value Then
                'If this column is display only, remove all mappings
                RemoveMapping()
            End If
        End Set
    End Property

    Public Property IndexField() As String
        Get
            Return m_strIndexField
        End Get
        Set(ByVal Value As String)
            m_strIndexField = Value
        End Set
    End Property

    Public ReadOnly Property IsMapped() As Boolean
        Get
            ' True only when an index field is set and the column is not display-only. For
            ' example, IndexField "Amount" with DisplayOnly False is mapped; an empty IndexField
            ' is not.
            Return Not String.IsNullOrEmpty(m_strIndexField) And Not m_bDisplayOnly
        End Get
    End Property

    Public Property IsNumeric() As Boolean
        Get
            Return m_bIsNumeric
        End Get
        Set(ByVal Value As Boolean)
            m_bIsNumeric = Value
        End Set
    End Property

    Public Property IsDate() As Boolean
        Get
            Return m_bIsDate
        End Get
        Set(ByVal Value As Boolean)
            m_bIsDate = Value
        End Set
    End Property
#End Region
#Region "Class Methods"

    Public Sub RemoveMapping()
        ' Nothing counts as empty for IsMapped, so the column reads as unmapped afterwards.
        m_strIndexField = Nothing
    End Sub

#End Region

End Class

''' <summary>
''' The lookup table: its name, owner, the name of the column used for matching, and its columns
''' keyed by name.
''' </summary>
Friend Class DbValTable
    Implements IDbVal
    Private m_strName As String
    Private m_strOwner As String
    ''' <summary>
    ''' Holds a column name, not a column object; StoreTable finds the match column by comparing
    ''' names.
    ''' </summary>
    Private m_strMatchColumn As String
    ''' <summary>
    ''' Outside runtime mode it is filled by DbValConnection.LoadColumns, and LoadTable calls that
    ''' only while this dictionary is empty.
    ''' </summary>
    Private m_oColumns As New Collections.Generic.Dictionary(Of String, DbValColumn)

#Region "Class Properties"

    Public Property Name() As String Implements IDbVal.Name
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property

    Public Property MatchColumn() As String
        Get
            Return m_strMatchColumn
        End Get
        Set(ByVal Value As String)
            m_strMatchColumn = Value
        End Set
    End Property

    Public ReadOnly Property Columns() As Collections.Generic.Dictionary(Of String, DbValColumn)
        Get
            Return m_oColumns
        End Get
    End Property

    ''' <summary>
    ''' LoadDatabase sets this from the user name only for check-only loads; StoreTable writes it,
    ''' but LoadTable does not read it back.
    ''' </summary>
    Public Property Owner() As String
        Get
            Return m_strOwner
        End Get
        Set(ByVal Value As String)
            m_strOwner = Value
        End Set
    End Property

#End Region

End Class

#End Region
