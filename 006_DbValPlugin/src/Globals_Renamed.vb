' Holds project constants, the DBLookupMgr reference shared by all code in the assembly, and a
' check for optionally signed digit-only strings.
Imports System.Text.RegularExpressions

Module Globals_Renamed

    ' Help File
    Public Const g_strHelpFile As String = "DbvPlug.chm"

    ' Project name
    Public Const g_strProject As String = "DbValPlugin"

    ' DBLookup
    Public g_oLookup As Galtarix.DBLookup.DBLookupMgr

    Public Function IsInteger(ByVal strValue As String) As Boolean
        Return Regex.IsMatch(strValue, "^[-]?\d+$")
    End Function

End Module
