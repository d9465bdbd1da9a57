' Defines two exceptions for database setup errors. DatabaseNotConfiguredException uses a resource
' message by default and always carries a fixed HResult, exposed through ErrorCode;
' DatabaseMoveException only forwards its arguments to System.Exception.
Option Explicit On

Public Class DatabaseNotConfiguredException
    Inherits System.Exception

    Public Sub New()
        Me.New(My.Resources.DatabaseNotConfigured)
    End Sub
    Public Sub New(ByVal message As String)
        Me.New(message, Nothing)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
        ' Every constructor chains down to this one, so each instance gets the same HResult
        ' whichever overload was called.
        HResult = -2147209439
    End Sub

    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return HResult
        End Get
    End Property
End Class

Friend Class DatabaseMoveException
    Inherits System.Exception

    ''' <summary>
    ''' Message and inner exception keep the System.Exception defaults.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
