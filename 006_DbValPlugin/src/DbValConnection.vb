' Wraps one configured database, either Access through OLE DB (Jet) or an ODBC DSN, and reads its
' catalog into name-keyed dictionaries of DbValTable and DbValColumn objects. The constructor
' builds the provider connection string once. LoadTables and LoadColumns open the shared
' DbConnection, query schema tables and close it in Finally blocks. For the ODBC branch,
' LoadTables also opens a second ADODB connection on the same string and merges in any names the
' first pass missed. Optional schema or restriction filters come from the application's
' configuration XML, read once per instance.
Imports System.Data.Common
Imports ADODB

''' <summary>
''' Each instance owns a single DbConnection, released by Dispose; CreateCommand hands out commands
''' bound to that same connection.
''' </summary>
Friend Class DbValConnection
    Implements IDisposable

#Region "Member Variables"
    ' Password Protection constants
    Private Const cm_lAccessPwdLen = 14 ' Length of the encoded Access DB password
    ''' <summary>
    ''' Holds the string built by this instance's constructor. AppendAliases reads it from here.
    ''' </summary>
    Private m_strConnectionString As String
#End Region

#Region "Properties"
    Public Property DatabaseType() As modEnums.DorvolinDbType
        Get
            Return m_eType
        End Get
        Set(ByVal Value As modEnums.DorvolinDbType)
            m_eType = Value
        End Set
    End Property
    ''' <summary>
    ''' Because of this initializer, an instance built with the parameterless constructor reports
    ''' the Access type.
    ''' </summary>
    Private m_eType As modEnums.DorvolinDbType = modEnums.DorvolinDbType.DorvolinDbTypeAccess

    Public Property Name() As String
        Get
            Return m_strName
        End Get
        Set(ByVal Value As String)
            m_strName = Value
        End Set
    End Property
    Private m_strName As String

    Public Property WorkgroupFilename() As String
        Get
            Return m_strWorkgroup
        End Get
        Set(ByVal Value As String)
            m_strWorkgroup = Value
        End Set
    End Property
    Private m_strWorkgroup As String

    Public Property UserName() As String
        Get
            Return m_strUserName
        End Get
        Set(ByVal Value As String)
            m_strUserName = Value
        End Set
    End Property
    ''' <summary>
    ''' The default user name comes from the resources; the full constructor always overwrites it.
    ''' </summary>
    Private m_strUserName As String = My.Resources.strUsername

    Public Property Password() As String
        Get
            Return m_strPassword
        End Get
        Set(ByVal Value As String)
            m_strPassword = Value
        End Set
    End Property
    Private m_strPassword As String

    Public Property ConnectRemotely() As Boolean
        Get
            Return m_bConnectRemotely
        End Get
        Set(ByVal Value As Boolean)
            m_bConnectRemotely = Value
        End Set
    End Property
    Private m_bConnectRemotely As Boolean

    ''' <summary>
    ''' Only the parameterized constructor creates the connection, so an instance made with New()
    ''' reports False here.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return (dbConnection IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            ' Packs the type as a number and the name, workgroup, user and password as attributes
            ' into one XML element, so two instances with the same settings produce the same
            ' string.
            Dim oKey As New Galtarix.ACXmlUtl.DataElement
            oKey.InitElement("Key")
            oKey.LongAttribute("Type") = CInt(m_eType)
            oKey.StringAttribute("Name") = m_strName
            oKey.StringAttribute("Workgroup") = m_strWorkgroup
            oKey.StringAttribute("UserName") = m_strUserName
            oKey.StringAttribute("Password") = m_strPassword
            Return oKey.XmlString
        End Get
    End Property
#End Region

#Region "Member Variables"
    Private dbConnection As DbConnection
    Private dbFactory As DbProviderFactory

    Private m_oData As Galtarix.ValPMgr.IValPluginData
    ''' <summary>
    ''' Nothing means the configuration has not been read yet; ReadConfigSettings uses that as its
    ''' run-once flag.
    ''' </summary>
    Private m_oRestrictionAr As ArrayList = Nothing
    Private m_bEnableRetrictions As Boolean = False
    Private m_strRestrictionSchema As String
#End Region

#Region "Constructor\Destructor"
    ''' <summary>
    ''' Leaves dbFactory and dbConnection unset, so LoadTables, LoadColumns and CreateCommand need
    ''' an instance from the other constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the settings and builds the connection string; the connection is created but not
    ''' opened here.
    ''' </summary>
    Public Sub New(ByVal oData As Galtarix.ValPMgr.IValPluginData,
                   ByVal eType As modEnums.DorvolinDbType,
                   ByVal strConnection As String,
                   ByVal strWorkgroup As String,
                   ByVal strUserName As String,
                   ByVal strPassword As String)

        m_oData = oData
        m_eType = eType
        m_strName = strConnection
        m_strWorkgroup = strWorkgroup
        m_strUserName = strUserName
        m_strPassword = strPassword

        ' For Access the name is the database file path, opened read-only; the workgroup file and
        ' password are appended only when non-empty.
        If m_eType = modEnums.DorvolinDbType.DorvolinDbTypeAccess Then
            dbFactory = System.Data.OleDb.OleDbFactory.Instance
            m_strConnectionString = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Mode=Read;User ID={1}",
                                                  m_strName, m_strUserName)
            If Not String.IsNullOrEmpty(m_strWorkgroup) Then
                m_strConnectionString &= ";Jet OLEDB:System Database=" & m_strWorkgroup
            End If
            If Not String.IsNullOrEmpty(m_strPassword) Then
                m_strConnectionString &= ";Password=" & m_strPassword
            End If
        Else
            ' For every other type the name is used as an ODBC data source name, with uid and pwd
            ' added only when non-empty.
            dbFactory = System.Data.Odbc.OdbcFactory.Instance
            m_strConnectionString = "DSN=" & m_strName
            'store SQL password as plain text 
            If Not String.IsNullOrEmpty(m_strUserName) Then
                m_strConnectionString &= ";uid=" & m_strUserName
            End If
            If Not String.IsNullOrEmpty(m_strPassword) Then
                m_strConnectionString &= ";pwd=" & m_strPassword
            End If
        End If

        ' The string is kept in m_strConnectionString as well, because AppendAliases opens its own
        ' ADODB connection with it.
        dbConnection = dbFactory.CreateConnection()
        dbConnection.ConnectionString = m_strConnectionString

    End Sub
#End Region

#Region "Connection Methods"
    ''' <summary>
    ''' Runs its body only on the first call because the restriction list is then no longer Nothing.
    ''' Any exception while reading the configuration is swallowed, leaving whatever values were set
    ''' up to that point.
    ''' </summary>
    Private Sub ReadConfigSettings()


        If m_oRestrictionAr Is Nothing Then
            m_oRestrictionAr = New ArrayList
            m_strRestrictionSchema = String.Empty
            m_bEnableRetrictions = False
            Try
                Dim oACConfig As Galtarix.ACConfiguration.IACConfig = New Galtarix.ACConfiguration.ACConfig
                oACConfig.Initialize("", "")
                Dim doc As New System.Xml.XmlDocument
                doc.LoadXml(oACConfig.Read())
                Dim oElement As New Galtarix.ACXmlUtl.DataElement

                ' Restrictions apply only when this node exists and its Enable attribute is "1";
                ' otherwise every table and view is listed.
                Dim xRestrictionsNode As System.Xml.XmlNode = doc.SelectSingleNode("//ACConfig/DBValRestrictions")
                If xRestrictionsNode IsNot Nothing Then
                    If Not xRestrictionsNode.Attributes("Enable") Is Nothing And xRestrictionsNode.Attributes("Enable").Value.Equals("1") Then
                        m_bEnableRetrictions = True
                        If Not xRestrictionsNode.Attributes("Schema") Is Nothing Then
                            m_strRestrictionSchema = xRestrictionsNode.Attributes("Schema").Value.Trim
                        End If
                        ' A non-empty Schema attribute wins and the child nodes are ignored. For
                        ' example, Enable="1" with no Schema and children Restriction "" and "dbo"
                        ' gives the list {"", "dbo"}, while Enable="1" with no Schema and no
                        ' children filters by the trimmed user name.
                        If String.IsNullOrEmpty(m_strRestrictionSchema) Then
                            If xRestrictionsNode.ChildNodes.Count > 0 Then
                                For Each xNode As System.Xml.XmlNode In xRestrictionsNode.ChildNodes
                                    If xNode.Name.Equals("Restriction") Then
                                        m_oRestrictionAr.Add(xNode.InnerText.Trim)
                                    End If
                                Next
                            Else
                                m_strRestrictionSchema = m_strUserName.Trim
                            End If
                        End If
                    End If
                End If
            Catch ex As System.Exception
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Returns the restriction array handed to the schema queries, ordered catalog, schema, table
    ''' name as noted below. By default only the schema slot is filled.
    ''' </summary>
    Private Function BuildUpRestrictions() As String()
        'TABLE_CATALOG0 Nvarchar TABLE_SCHEMA1 Nvarchar TABLE_NAME2 Nvarchar TABLE_TYPE3
        Dim arRes() As String = {Nothing, m_strRestrictionSchema, Nothing}
        If m_oRestrictionAr IsNot Nothing Then
            ' When Restriction entries were read, they replace the whole array by position and
            ' empty entries become Nothing. The list {"", "dbo"} becomes {Nothing, "dbo"}, a
            ' schema-only filter.
            If m_oRestrictionAr.Count > 0 And String.IsNullOrEmpty(m_strRestrictionSchema) Then
                ReDim arRes(m_oRestrictionAr.Count - 1)
                For i As Integer = 0 To m_oRestrictionAr.Count - 1
                    If String.IsNullOrEmpty(CStr(m_oRestrictionAr(i))) Then
                        arRes(i) = Nothing
                    Else
                        arRes(i) = CStr(m_oRestrictionAr(i))
                    End If
                Next
            End If
        End If
        Return arRes
    End Function

    ''' <summary>
    ''' Fills the dictionary with every user table and view, or, when a table is passed, with just
    ''' that table after reloading its columns. The dictionary is always cleared first, and the
    ''' connection is closed on exit even if a step throws.
    ''' </summary>
    Public Sub LoadTables(ByRef oTableCollection As Dictionary(Of String, DbValTable), _
                          Optional ByVal oSelectedTable As DbValTable = Nothing)
        oTableCollection.Clear()
        Try
            dbConnection.Open()
            If oSelectedTable Is Nothing Then
                'Add Tables and their schemas.

                ReadConfigSettings() 'Look for restrictions if any in the Config file
                ' Tables are read before views, and ExtractTableInfo keeps the first entry for a
                ' name, so a table wins over a view with the same name.
                If m_bEnableRetrictions Then
                    Using oTablesDt As System.Data.DataTable = GetSchema("Tables", BuildUpRestrictions())

                        ExtractTableInfo(oTableCollection, oTablesDt)
                    End Using
                Else
                    Using oTablesDt As System.Data.DataTable = GetSchema("Tables")
                        ExtractTableInfo(oTableCollection, oTablesDt)
                    End Using
                End If

                If m_bEnableRetrictions Then
                    Using oViewdt As System.Data.DataTable = GetSchema("Views", BuildUpRestrictions())
                        ExtractTableInfo(oTableCollection, oViewdt)
                    End Using

                Else
                    Using oViewdt As System.Data.DataTable = GetSchema("Views")
                        ExtractTableInfo(oTableCollection, oViewdt)
                    End Using
                End If


                ' The ADODB pass runs only for ODBC sources. It adds only names the two schema
                ' queries did not already return.
                If m_eType <> modEnums.DorvolinDbType.DorvolinDbTypeAccess Then
                    AppendAliases(oTableCollection)
                End If
            Else
                ' LoadColumns closes the shared connection in its own Finally, so by the time the
                ' Finally below runs, the connection is already closed.
                LoadColumns(oSelectedTable)
                oTableCollection.Add(oSelectedTable.Name, oSelectedTable)
            End If
        Finally
            dbConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Schema tables from different providers name their columns differently, so both a named
    ''' column and a numbered one are tried. An empty result never matches the system types, so such
    ''' rows are kept.
    ''' </summary>
    Private Function GetTableType(ByVal oDataTable As DataTable, ByVal tableRow As DataRow) As String

        ' OleDb                     VS.Net 2005
        ' ———–                   ———–
        ' TABLE_QUALIFIER (0)       TABLE_CATALOG (0)
        ' TABLE_OWNER (1)           TABLE_SCHEMA (1)
        ' TABLE_NAME (2)            TABLE_NAME (2)
        ' TABLE_TYPE (3)            TABLE_TYPE (3)
        If oDataTable.Columns.Contains("TABLE_TYPE") Then
            Return CStr(tableRow("TABLE_TYPE"))
        ElseIf oDataTable.Columns.Contains("4") Then
            Return CStr(tableRow("4"))
        Else
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' With no recognizable name column there is no dictionary key, so this throws and aborts the
    ''' whole load.
    ''' </summary>
    Private Function GetTableName(ByVal oDataTable As DataTable, ByVal tableRow As DataRow) As String

        If oDataTable.Columns.Contains("TABLE_NAME") Then
            Return CStr(tableRow("TABLE_NAME"))
        ElseIf oDataTable.Columns.Contains("3") Then
            Return CStr(tableRow("3"))
        Else
            Throw New System.Exception(My.Resources.strCannotExtractTableName)
        End If

    End Function
    ''' <summary>
    ''' Skips system tables and views, Access internal tables and any name containing "=". The
    ''' dictionary is keyed by name alone, so the same name under two owners keeps only the first
    ''' owner seen.
    ''' </summary>
    Private Sub ExtractTableInfo(ByRef oTableCollection As Dictionary(Of String, DbValTable), ByRef oDataTable As DataTable)
        For Each tableRow As DataRow In oDataTable.Rows

            Dim tableType As String = GetTableType(oDataTable, tableRow)
            Dim tableName As String = GetTableName(oDataTable, tableRow)

            If tableType <> "SYSTEM TABLE" AndAlso tableType <> "SYSTEM VIEW" AndAlso tableType <> "ACCESS TABLE" AndAlso Not tableName.Contains("=") Then

                ' We want to avoid internal system tables or aliases
                Dim oTable As New DbValTable
                oTable.Name = tableName

                ' Extract the table owner
                Dim objOwner As Object

                ' The owner column is TABLE_SCHEMA, TABLE_SCHEM or a numbered column depending on
                ' the provider. A missing column or a DBNull value both give an empty owner.
                If oDataTable.Columns.Contains("TABLE_SCHEMA") Then

                    objOwner = tableRow("TABLE_SCHEMA")

                ElseIf oDataTable.Columns.Contains("TABLE_SCHEM") Then

                    objOwner = tableRow("TABLE_SCHEM")

                ElseIf oDataTable.Columns.Contains("2") Then

                    objOwner = tableRow("2")

                Else

                    objOwner = DBNull.Value
                End If

                If Convert.IsDBNull(objOwner) Then
                    oTable.Owner = String.Empty

                Else
                    oTable.Owner = objOwner.ToString
                End If

                If Not oTableCollection.ContainsKey(oTable.Name) Then oTableCollection.Add(oTable.Name, oTable)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Opens a separate ADODB connection with the stored connection string and reads table and view
    ''' schema recordsets, using the same restrictions as LoadTables. A COM error stops this pass
    ''' but keeps any names added before it.
    ''' </summary>
    Private Sub AppendAliases(ByRef oTableCollection As Dictionary(Of String, DbValTable))
        Dim oConnection As Connection = New ConnectionClass
        Dim oTables As Recordset = Nothing
        Dim oViews As Recordset = Nothing
        Dim oConnectionOpen As Boolean = False

        Try

            ' The open flag is set only after Open returns, so the Finally block closes only a
            ' connection that actually opened.
            oConnection.ConnectionString = m_strConnectionString
            oConnection.Open()
            oConnectionOpen = True

            ' The tables information comes first
            If m_bEnableRetrictions Then
                oTables = oConnection.OpenSchema(ADODB.SchemaEnum.adSchemaTables, BuildUpRestrictions(), Reflection.Missing.Value)
            Else
                oTables = oConnection.OpenSchema(ADODB.SchemaEnum.adSchemaTables, Reflection.Missing.Value, Reflection.Missing.Value)
            End If
            ExtractAliasesInfo(oTableCollection, oTables)
            If m_bEnableRetrictions Then
                oViews = oConnection.OpenSchema(ADODB.SchemaEnum.adSchemaViews, BuildUpRestrictions(), Reflection.Missing.Value)

            Else
                oViews = oConnection.OpenSchema(ADODB.SchemaEnum.adSchemaViews, Reflection.Missing.Value, Reflection.Missing.Value)
            End If
            ExtractAliasesInfo(oTableCollection, oViews)
        Catch ex As System.Runtime.InteropServices.COMException
            'intentionally did nothing.

        Finally
            If oTables IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oTables) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oTables)
            If oViews IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(oViews) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oViews)
            ' The flag avoids calling Close on a connection whose Open failed. COM objects are
            ' released in every case.
            If oConnectionOpen Then oConnection.Close()
            If System.Runtime.InteropServices.Marshal.IsComObject(oConnection) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oConnection)

        End Try

    End Sub
    ''' <summary>
    ''' Walks the recordset from its first row with the same filter and first-name-wins rule as
    ''' ExtractTableInfo.
    ''' </summary>
    Private Sub ExtractAliasesInfo(ByRef oTableCollection As Dictionary(Of String, DbValTable), ByRef oTables As Recordset)
        oTables.MoveFirst()

        Do While Not oTables.EOF

            Dim tableType As String = oTables.Fields("TABLE_TYPE").Value.ToString
            Dim tableName As String = oTables.Fields("TABLE_NAME").Value.ToString

            If tableType <> "SYSTEM TABLE" AndAlso tableType <> "SYSTEM VIEW" AndAlso tableType <> "ACCESS TABLE" AndAlso Not tableName.Contains("=") Then

                ' We want to avoid internal system tables or aliases
                Dim oTable As New DbValTable
                oTable.Name = tableName

                ' Extract the table owner
                Dim objOwner As Object = DBNull.Value

                ' The owner field is found by name because its name varies by provider; if neither
                ' name is present the owner stays empty.
                For Each oField As ADODB.Field In oTables.Fields
                    If oField.Name = "TABLE_SCHEM" Or oField.Name = "TABLE_SCHEMA" Then
                        objOwner = oField.Value
                        Exit For
                    End If
                Next

                If Convert.IsDBNull(objOwner) Then
                    oTable.Owner = String.Empty
                Else
                    oTable.Owner = objOwner.ToString
                End If

                If Not oTableCollection.ContainsKey(oTable.Name) Then oTableCollection.Add(oTable.Name, oTable)
            End If

            oTables.MoveNext()
        Loop

    End Sub

    ''' <summary>
    ''' Clears the table's columns and reloads them from the column schema, keeping the first column
    ''' of each non-empty name. The connection is opened only if closed and always closed on exit.
    ''' </summary>
    Public Sub LoadColumns(ByRef oTable As DbValTable)
        Try
            If dbConnection.State = ConnectionState.Closed Then
                dbConnection.Open()
            End If

            ' Four slots, in the order catalog, schema, table, column; only the table name is set,
            ' so columns of every owner's table with that name are returned.
            Dim strRestrictions(3) As String
            strRestrictions(2) = oTable.Name
            oTable.Columns.Clear()
            Using oColumnsDt As DataTable = GetSchema("COLUMNS", strRestrictions)

                For Each columnRow As DataRow In oColumnsDt.Rows

                    Dim strColumnName As String = CStr(columnRow("COLUMN_NAME"))

                    If Len(strColumnName) > 0 AndAlso Not oTable.Columns.ContainsKey(strColumnName) Then

                        Dim oColumn As New DbValColumn
                        oColumn.Name = strColumnName
                        ' These unqualified calls bind to the class's own IsNumeric and IsDate
                        ' below, not the Visual Basic runtime functions with the same names.
                        oColumn.IsNumeric = IsNumeric(columnRow("DATA_TYPE"))
                        oColumn.IsDate = IsDate(columnRow("DATA_TYPE"))
                        oTable.Columns.Add(oColumn.Name, oColumn)
                    End If

                Next
            End Using
        Finally
            dbConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Compares the full type name from ClrType with a fixed list of numeric names; byte arrays
    ''' also count as numeric here.
    ''' </summary>
    Public Function IsNumeric(ByVal dataType As Object) As Boolean
        ' DATA_TYPE is the provider's type code; its CLR type name is compared with full CLR type
        ' names such as "System.Int32".
        Select Case ClrType(dataType).ToString()

            Case GetType(System.Byte).ToString(), _
                 GetType(System.Byte()).ToString(), _
                 GetType(System.Decimal).ToString(), _
                 GetType(System.Double).ToString(), _
                 GetType(System.Runtime.InteropServices.ExternalException).ToString(), _
                 GetType(System.Int16).ToString(), _
                 GetType(System.Int32).ToString(), _
                 GetType(System.Int64).ToString(), _
                 GetType(System.Single).ToString(), _
                 GetType(System.SByte).ToString(), _
                 GetType(System.UInt16).ToString(), _
                 GetType(System.UInt32).ToString(), _
                 GetType(System.UInt64).ToString()
                Return True
            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' True only when ClrType yields exactly DateTime.
    ''' </summary>
    Public Function IsDate(ByVal dataType As Object) As Boolean

        Return ClrType(dataType) Is GetType(DateTime)

    End Function
    ''' <summary>
    ''' Disposes only the DbConnection; commands made by CreateCommand share it and cannot run
    ''' afterwards.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        If dbConnection IsNot Nothing Then dbConnection.Dispose()

    End Sub

    ''' <summary>
    ''' The command is bound to the shared connection but does not open it, so the caller must open
    ''' the connection before executing and close it afterwards.
    ''' </summary>
    Public Function CreateCommand(ByVal commandText As String) As DbCommand

        Dim dbCommand As DbCommand = dbFactory.CreateCommand()
        dbCommand.Connection = dbConnection
        dbCommand.CommandText = commandText
        Return dbCommand

    End Function

#End Region
End Class
