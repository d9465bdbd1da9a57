Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Reflection

Partial Friend Class DbValConnection

    ''' <summary>
    ''' The connection's schema collection. Mono's OdbcConnection.GetSchema throws for want of its
    ''' metadata resource (ArgumentNullException); there the ODBC catalog function that GetSchema runs
    ''' (SQLTables for "Tables" and "Views", SQLColumns for "COLUMNS") is called through the
    ''' framework's own command, and gives the same columns.
    ''' </summary>
    Private Function GetSchema(ByVal strCollection As String, Optional ByVal strRestrictions() As String = Nothing) As DataTable
        Try
            If strRestrictions Is Nothing Then
                Return dbConnection.GetSchema(strCollection)
            End If
            Return dbConnection.GetSchema(strCollection, strRestrictions)
        Catch ex As ArgumentNullException When TypeOf dbConnection Is OdbcConnection
            Dim oArguments(3) As Object
            If strRestrictions IsNot Nothing Then
                Array.Copy(strRestrictions, oArguments, Math.Min(4, strRestrictions.Length))
            End If
            Dim strFunction As String = "SQLCOLUMNS"
            If Not String.Equals(strCollection, "COLUMNS", StringComparison.OrdinalIgnoreCase) Then
                strFunction = "SQLTABLES"
                oArguments(3) = If(String.Equals(strCollection, "Views", StringComparison.OrdinalIgnoreCase), "VIEW", "TABLE,SYSTEM TABLE")
            End If
            Dim oFunction As Object = [Enum].Parse(GetType(OdbcCommand).Assembly.GetType("System.Data.Odbc.ODBC32+SQL_API"), strFunction)
            Dim oExecute As MethodInfo = GetType(OdbcCommand).GetMethod("ExecuteReaderFromSQLMethod", BindingFlags.Instance Or BindingFlags.NonPublic)
            Using oCommand As New OdbcCommand()
                oCommand.Connection = CType(dbConnection, OdbcConnection)
                Using oReader As IDataReader = CType(oExecute.Invoke(oCommand, New Object() {oArguments, oFunction}), IDataReader)
                    ' The driver's result may break the key constraints a DataTable would enforce.
                    Dim oSchema As New DataSet()
                    oSchema.EnforceConstraints = False
                    oSchema.Load(oReader, LoadOption.OverwriteChanges, strCollection)
                    Return oSchema.Tables(0)
                End Using
            End Using
        End Try
    End Function

    ''' <summary>
    ''' The CLR type that a schema DATA_TYPE code reads as: an OLE DB type code for Access, an ODBC
    ''' SQL type code otherwise. Other codes give Object.
    ''' </summary>
    Private Function ClrType(ByVal dataType As Object) As Type
        If dataType Is Nothing OrElse Convert.IsDBNull(dataType) Then
            Return GetType(Object)
        End If
        If m_eType = modEnums.DorvolinDbType.DorvolinDbTypeAccess Then
            Select Case CInt(dataType)
                Case 2 : Return GetType(Int16)
                Case 3 : Return GetType(Int32)
                Case 4 : Return GetType(Single)
                Case 5 : Return GetType(Double)
                Case 6, 14, 131 : Return GetType(Decimal)
                Case 7, 133, 135 : Return GetType(DateTime)
                Case 16 : Return GetType(SByte)
                Case 17 : Return GetType(Byte)
                Case 18 : Return GetType(UInt16)
                Case 19 : Return GetType(UInt32)
                Case 20 : Return GetType(Int64)
                Case 21 : Return GetType(UInt64)
            End Select
        Else
            Select Case CInt(dataType)
                Case 2, 3 : Return GetType(Decimal)
                Case 4 : Return GetType(Int32)
                Case 5 : Return GetType(Int16)
                Case 6, 8 : Return GetType(Double)
                Case 7 : Return GetType(Single)
                Case -5 : Return GetType(Int64)
                Case -6 : Return GetType(Byte)
                Case 9, 11, 91, 93 : Return GetType(DateTime)
            End Select
        End If
        Return GetType(Object)
    End Function

End Class
