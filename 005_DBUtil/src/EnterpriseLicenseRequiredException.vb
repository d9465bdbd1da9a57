''' <summary>
''' Exception whose constructors all chain down to the two-argument form, which sets HResult to a
''' fixed code that ErrorCode returns; the parameterless constructor uses the
''' EnterpriseLicenseRequired resource as its message.
''' </summary>
<Serializable()> _
Public Class EnterpriseLicenseRequiredException
    Inherits Exception

#Region "Constructors"

    Public Sub New()
        Me.New(My.Resources.Resources.EnterpriseLicenseRequired)
    End Sub
    Public Sub New(ByVal message As String)
        Me.New(message, Nothing)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        HResult = -2147209440
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return HResult
        End Get
    End Property

#End Region
End Class
