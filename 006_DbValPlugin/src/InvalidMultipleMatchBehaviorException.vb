Class InvalidMultipleMatchBehaviorException
    Inherits Exception

    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(ByVal message As String)
        Me.New(message, Nothing)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        ' This fixed HResult lies in the DorvolinDbValResource range but has no member there.
        HResult = -2147212497

    End Sub

End Class
