Imports System
Imports Microsoft.VisualBasic

''' <summary>
''' Exception denoting that the stored table is not among the tables of the database.
''' </summary>
Class TableNotInDatabaseException
    Inherits Exception

    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    Public Sub New(message As String, table As String)
        Me.New(message, table, Nothing)
    End Sub

    Public Sub New(message As String, table As String, innerException As Exception)
        MyBase.New(FormatMessage(message, table), innerException)

        HResult = CInt(DorvolinDbValResource.DorvolinDbValErrSchema)
        m_table = table
    End Sub

    Private Shared Function FormatMessage(message As String, table As String) As String
        If String.IsNullOrEmpty(message) Then
            message = My.Resources.strTableNotInDatabase
        End If
        If String.IsNullOrEmpty(table) Then
            Return message
        Else
            Return String.Format(message, table)
        End If
    End Function

    Public ReadOnly Property Table As String
        Get
            Return m_table
        End Get
    End Property

    Private m_table As String
End Class
