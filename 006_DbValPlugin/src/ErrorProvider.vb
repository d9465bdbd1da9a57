' Keeps one error string per control in a dictionary: SetError replaces any earlier text for that
' control, GetError returns an empty string for unset controls, and Clear removes all entries.
Imports System.ComponentModel

Class ErrorProvider
    Private items As Dictionary(Of Control, String)

    Public Sub New(ByVal container As IContainer)
        items = New Dictionary(Of Control, String)
    End Sub

    Public Sub Clear()
        items.Clear()
    End Sub

    Public Sub SetError(ByVal control As Control, ByVal value As String)
        items(control) = value
    End Sub

    Public Function GetError(ByVal control As Control) As String
        If items.ContainsKey(control) Then
            Return items(control)
        End If
        Return String.Empty
    End Function

End Class
