Imports System
Imports Microsoft.VisualBasic

''' <summary>
''' Exception denoting that there was a problem connecting to the database.
''' </summary>
Class ConnectionException
    Inherits Exception

    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(message As String)
        Me.New(message, Nothing)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
        ' The HResult on the right is the shared property below, so every instance carries
        ' &H80042329.
        MyBase.HResult = HResult
    End Sub

    ''' <summary>
    ''' Indicates the HResult used for this exception.
    ''' </summary>
    Public Shared Shadows ReadOnly Property HResult As Integer
        Get
            Return &H80042329
        End Get
    End Property
End Class
