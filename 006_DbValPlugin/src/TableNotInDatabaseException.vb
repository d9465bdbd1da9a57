Imports System
Imports Microsoft.VisualBasic

''' <summary>
''' Exception denoting that the stored table is not among the tables of the database.
''' </summary>
Class TableNotInDatabaseException
    Inherits Exception

    Public Sub New(message As String, table As String)
        MyBase.New(String.Format(If(String.IsNullOrEmpty(message), My.Resources.strTableNotInDatabase, message), table))

        HResult = CInt(DorvolinDbValResource.DorvolinDbValErrSchema)
    End Sub

End Class
