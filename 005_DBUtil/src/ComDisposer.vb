''' <summary>
''' Wraps one object so a Using block can release it: Dispose calls Marshal.ReleaseComObject only
''' for a COM object, then clears the reference, so later Dispose calls do nothing.
''' </summary>
Friend Class ComDisposer : Implements IDisposable

    Dim comObject As Object

    Public Sub New(ByVal comObject As Object)
        Me.comObject = comObject
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not Me.comObject Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(Me.comObject) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.comObject)
            Me.comObject = Nothing
        End If
    End Sub
End Class
