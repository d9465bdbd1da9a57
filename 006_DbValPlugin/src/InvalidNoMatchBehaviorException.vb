''' <summary>
''' Exception thrown by HandleNoMatch when the no-match setting is none of its handled choices;
''' every constructor sets the same fixed HResult.
''' </summary>
Class InvalidNoMatchBehaviorException
    Inherits Exception

    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(ByVal message As String)
        Me.New(message, Nothing)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        HResult = -2147212498

    End Sub

End Class
