Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices


Module Help

    ' Show the help file.
    Public Sub Show(ByVal contextId As Integer)
        Dim resHelp As Galtarix.KHelpFinder.KChmHlp
        resHelp = New Galtarix.KHelpFinder.KChmHlpClass()
        resHelp.ShowHelp(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), g_strHelpFile), contextId)
        ' The help file is looked for next to this assembly, and a COM viewer is released right
        ' after the call.
        If Marshal.IsComObject(resHelp) Then Marshal.FinalReleaseComObject(resHelp)

    End Sub

End Module
