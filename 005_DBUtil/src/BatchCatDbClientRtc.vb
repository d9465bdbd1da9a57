' Wraps the batch database client so that construction opens the database, shared or exclusive,
' and Dispose closes it and releases the underlying COM object, so a Using block bounds the
' connection.
Imports Galtarix.BCDBCom

Friend Class BatchCatDbClientRtc
    Inherits BatchCatDBClientClass
    Implements IDisposable

    Public Sub New()
        MyClass.New(False)
    End Sub

    Public Sub New(ByVal exclusive As Boolean)

        If exclusive Then
            OpenDatabaseExclusively()
        Else
            OpenDatabase()
        End If

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        If IsDatabaseOpen() Then
            CloseDatabase()
        End If

        If Runtime.InteropServices.Marshal.IsComObject(Me) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(Me)

    End Sub

End Class
