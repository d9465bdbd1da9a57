' Signals a missing column: each constructor chains to the three-argument one, which builds the
' message, sets a fixed HResult and stores the column name that Column returns.
Imports System
Imports Microsoft.VisualBasic

''' <summary>
''' Exception denoting that a column was not found.
''' </summary>
Class ColumnNotFoundException
    Inherits Exception


    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    Public Sub New(message As String, column As String)
        Me.New(message, column, Nothing)
    End Sub

    Public Sub New(message As String)
        Me.New(message, Nothing, Nothing)
    End Sub


    Public Sub New(message As String, innerException As Exception)
        Me.New(message, Nothing, innerException)
    End Sub

    Public Sub New(message As String, column As String, innerException As Exception)
        MyBase.New(FormatMessage(message, column), innerException)

        HResult = &H8004232B
        m_column = column
    End Sub

    Private Shared Function FormatMessage(message As String, column As String) As String
        ' A null or empty message falls back to the resource text, as happens with the
        ' parameterless constructor.
        If String.IsNullOrEmpty(message) Then
            message = My.Resources.strColumnNotFound
        End If
        If String.IsNullOrEmpty(column) Then
            Return message
        Else
            ' The message acts as a composite format string, so a placeholder such as {0} receives
            ' the column name.
            Return String.Format(message, column)
        End If
    End Function

    Public ReadOnly Property Column As String
        Get
            Return m_column
        End Get
    End Property

    Private m_column As String
End Class
