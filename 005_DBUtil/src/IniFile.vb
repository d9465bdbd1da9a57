Option Explicit On

Imports System.IO

''' <summary>
''' INI files in managed code: the work of kernel32's WritePrivateProfileString, which exists only on
''' Windows.
''' </summary>
Friend Module IniFile

    ''' <summary>
    ''' Sets the key in the section (case-insensitive), adding the section and key when missing;
    ''' returns 1 when written, 0 when the file can't be written.
    ''' </summary>
    Public Function WriteValue(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFile As String) As Integer
        ' A missing file starts as an empty list, so the first write creates a file holding just
        ' the new section header and key.
        Dim oLines As New List(Of String)
        If File.Exists(strFile) Then
            oLines.AddRange(File.ReadAllLines(strFile))
        End If

        Dim nSection As Integer = -1
        Dim nInsert As Integer = -1
        ' nSection marks the first matching header; nInsert follows that section's last non-blank
        ' line, so a new key lands after its entries rather than after trailing blank lines.
        For i As Integer = 0 To oLines.Count - 1
            Dim strLine As String = oLines(i).Trim()
            If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
                ' Reaching the next header ends the section, so a later section with the same name
                ' is never searched.
                If nSection >= 0 Then
                    Exit For
                End If
                If String.Equals(strLine.Substring(1, strLine.Length - 2).Trim(), strSection, StringComparison.OrdinalIgnoreCase) Then
                    nSection = i
                    nInsert = i + 1
                End If
            ElseIf nSection >= 0 Then
                Dim nEquals As Integer = strLine.IndexOf("="c)
                ' nEquals > 0 skips lines with nothing before "="; a match is rewritten with
                ' strKey's casing and without its old spacing.
                If nEquals > 0 AndAlso String.Equals(strLine.Substring(0, nEquals).Trim(), strKey, StringComparison.OrdinalIgnoreCase) Then
                    oLines(i) = strKey & "=" & strValue
                    Return Save(oLines, strFile)
                End If
                If strLine <> "" Then
                    nInsert = i + 1
                End If
            End If
        Next

        ' Worked example: for lines "[A]", "x=1", "" with section A and key y, nInsert ends at 2,
        ' giving "[A]", "x=1", "y=…", "". An unknown section is added at the end with the key
        ' right after it.
        If nSection < 0 Then
            oLines.Add("[" & strSection & "]")
            nInsert = oLines.Count
        End If
        oLines.Insert(nInsert, strKey & "=" & strValue)
        Return Save(oLines, strFile)
    End Function

    ''' <summary>
    ''' Only I/O and access errors become 0; any other exception from WriteAllLines reaches the
    ''' caller.
    ''' </summary>
    Private Function Save(ByVal oLines As List(Of String), ByVal strFile As String) As Integer
        Try
            File.WriteAllLines(strFile, oLines.ToArray())
            Return 1
        Catch ex As IOException
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        End Try
    End Function

End Module
