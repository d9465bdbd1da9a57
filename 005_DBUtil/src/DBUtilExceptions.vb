Option Explicit On

''' <summary>
''' A Security Boost setting could not be stored.
''' </summary>
<Serializable()> _
Friend Class SecurityBoostException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' A required Security Boost field is empty; the message says which.
''' </summary>
<Serializable()> _
Friend Class SecurityBoostInputException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' The pending changes of a tab could not be applied, so the tab change or close is refused.
''' </summary>
<Serializable()> _
Friend Class ValidationException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

''' <summary>
''' The batch is no longer in the catalog.
''' </summary>
<Serializable()> _
Friend Class InvalidBatchIdException
    Inherits Exception

    Public Sub New()
        MyBase.New(My.Resources.BIFBatchHasBeenDeleted)
    End Sub
End Class

''' <summary>
''' The batch storage can't change while there are batches.
''' </summary>
<Serializable()> _
Friend Class UnableToChangeDatabaseConfigurationException
    Inherits Exception

    Public Sub New()
        MyBase.New(My.Resources.DbConfigBatchesInProgress)
    End Sub
End Class
