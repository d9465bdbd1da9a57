' Wraps a help engine that opens help for the running assembly at a given context id and reports a
' service pack string. Each call creates its own engine instance and releases it before returning.
Option Explicit On
Option Strict On
Imports Galtarix.KHelpFinder

Module Help
    
    Public Sub Show(ByVal contextId As Integer)
        Dim helpEngine As KChmHlp = New KChmHlp
        helpEngine.ShowHelp(Reflection.Assembly.GetExecutingAssembly.Location, contextId)
        ' If the engine is a COM wrapper, FinalReleaseComObject frees it now rather than at
        ' garbage collection; for a plain managed class the check skips the release.
        If System.Runtime.InteropServices.Marshal.IsComObject(helpEngine) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(helpEngine)
    End Sub

    Public ReadOnly Property ServicePack() As String
        Get
            Dim helpEngine As KChmHlp = New KChmHlp
            ' The value is read before the release because the object cannot be used afterwards.
            Dim theServicePack As String = helpEngine.ServicePack
            If System.Runtime.InteropServices.Marshal.IsComObject(helpEngine) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(helpEngine)
            Return theServicePack
        End Get
    End Property

End Module
