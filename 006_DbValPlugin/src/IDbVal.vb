''' <summary>
''' A named item of the lookup setup: the table and its columns.
''' </summary>
Friend Interface IDbVal
    Property Name() As String
End Interface
