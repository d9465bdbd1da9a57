''' <summary>
''' Exception with the usual three constructors; the parameterless one sets no message, so Exception
''' supplies its default text.
''' </summary>
<Serializable()> _
Friend Class DbInputsInvalidException
    Inherits Exception

#Region "Constructors"

    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
#End Region

End Class
