Option Explicit On
Option Strict On
Imports System.IO
Imports System.Reflection
Imports Galtarix.KHelpFinder

Module Help

    ' The help file beside the program.
    Private Const c_strHelpFile As String = "DBUtil.chm"

    Public Sub Show(ByVal contextId As Integer)
        Dim helpEngine As KChmHlp = New KChmHlpClass
        helpEngine.ShowHelp(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), c_strHelpFile), contextId)
        ' Release a COM viewer at once rather than waiting for garbage collection.
        If System.Runtime.InteropServices.Marshal.IsComObject(helpEngine) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(helpEngine)
    End Sub

End Module
