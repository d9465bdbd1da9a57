Imports System.DirectoryServices

Friend Class clsSysUtil

    Const ADSI_WINNT As String = "WinNT://"

    ''' <summary>
    ''' Only children of the WinNT computer entry whose schema class is exactly "User" are returned.
    ''' Groups and other entries are skipped.
    ''' </summary>
    Public Shared Function GetUsers(ByVal strComputer As String) As List(Of String)

        'Comments :Uses ADSI to get a list of user names in a WinNT domain.  Do not work for win9x clients
        Dim result As New List(Of String)

        ' ADSI (WinNT://) exists only on Windows; elsewhere the machine's local accounts are listed.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            For Each strLine As String In System.IO.File.ReadAllLines("/etc/passwd")
                result.Add(strLine.Split(":"c)(0))
            Next
            Return result
        End If

        ' Fully qualify the computer name

        strComputer = ADSI_WINNT & strComputer

        ' Create a directory entry for the computer
        Using Computer As New DirectoryEntry(strComputer)

            ' For each child entry
            For Each User As DirectoryEntry In Computer.Children
                Try
                    ' Check the schema class to ensure that
                    ' the entry is a user and add it to the results
                    If "User" = User.SchemaClassName Then
                        result.Add(User.Name)
                    End If
                Finally
                    ' Each child entry is disposed even if reading its class throws.
                    User.Dispose()
                End Try
            Next
        End Using

        Return result
    End Function

End Class
