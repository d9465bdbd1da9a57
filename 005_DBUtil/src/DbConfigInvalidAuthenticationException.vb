''' <summary>
''' Exception whose parameterless constructor takes its message from the
''' DbConfigInvalidAuthentication resource; the other constructors pass message and inner exception
''' unchanged to Exception.
''' </summary>
<Serializable()> _
Friend Class DbConfigInvalidAuthenticationException
    Inherits Exception

#Region "Constructors"

    Public Sub New()
        MyBase.New(My.Resources.Resources.DbConfigInvalidAuthentication)
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

#End Region

End Class
