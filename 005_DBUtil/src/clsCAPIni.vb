Imports System.Runtime.InteropServices
Imports System.Text

Public Class clsCAPIni

    <DllImport("kernel32", CharSet:=CharSet.Unicode)> _
    Private Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Unicode)> _
    Private Shared Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' The buffer holds 512 characters, so longer values come back cut short. A missing key or
    ''' section returns strDefault.
    ''' </summary>
    Public Overloads Function CAPIniStringGet(ByVal strSection As String, ByVal strKey As String, ByVal strFile As String, Optional ByVal strDefault As String = "") As String

        ' Purpose: This is wrapper for the windows API GetPrivateProfileString.

        '  Parameters:   strSection is the section to search
        '              strKey is the key to look for
        '              strFile is the ini file to find it in
        '              strDefault = default value to return if key is not found

        '  Returns: the value found for the key, or strDefault if it was not found

        'Declarations
        Dim strReturnBuffer As New StringBuilder(512)
        Dim nRetLen As Integer

        ' The cache is flushed on every call so changes written to the file by another process are
        ' seen.
        CAPIniCacheClear(strFile)

        'make the API call
        nRetLen = GetPrivateProfileString(strSection, strKey, strDefault, strReturnBuffer, strReturnBuffer.Capacity, strFile)

        'Return string
        Return strReturnBuffer.ToString()

    End Function

    Private Sub CAPIniCacheClear(ByVal strFile As String)

        ' Passing Nothing for section, key and value makes Windows flush its cached copy of this
        ' INI file without changing any entry.
        WritePrivateProfileString(Nothing, Nothing, Nothing, strFile)

    End Sub

End Class
