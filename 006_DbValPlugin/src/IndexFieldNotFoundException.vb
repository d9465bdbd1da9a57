''' <summary>
''' Exception for an index field that cannot be found, carrying the field name and the
''' DorvolinDbValErrIndexFieldNotFound HResult. Every constructor passes its arguments on to the
''' three-argument one, with Nothing for any that are missing.
''' </summary>
Class IndexFieldNotFoundException
    Inherits Exception

    Private m_indexField As String


    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal message As String, ByVal indexField As String)
        Me.New(message, indexField, Nothing)
    End Sub


    Public Sub New(ByVal message As String)
        Me.New(message, Nothing, Nothing)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        Me.New(message, Nothing, innerException)
    End Sub

    ''' <summary>
    ''' HResult is set to the index-field-not-found code from DorvolinDbValResource.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal indexField As String, ByVal innerException As Exception)
        MyBase.New(FormatMessage(message, indexField), innerException)
        HResult = CInt(DorvolinDbValResource.DorvolinDbValErrIndexFieldNotFound)
        m_indexField = indexField
    End Sub

    ''' <summary>
    ''' A null or empty message is replaced by the resource text, which is used as a format string.
    ''' The field name fills its placeholder only when the name is non-empty. For example,
    ''' FillIndexFields passes Nothing and the field name, which gives the resource text with that
    ''' name inserted.
    ''' </summary>
    Private Shared Function FormatMessage(ByVal message As String, ByVal indexField As String) As String

        If String.IsNullOrEmpty(message) Then
            message = My.Resources.strIndexFieldNotFound
        End If

        If String.IsNullOrEmpty(indexField) Then
            Return message
        Else
            Return String.Format(message, indexField)
        End If
    End Function


    Public ReadOnly Property IndexField() As String
        Get
            Return m_indexField
        End Get
    End Property

End Class
