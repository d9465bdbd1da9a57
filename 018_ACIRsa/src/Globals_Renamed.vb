''' <summary>
''' Holds Win32 window-message constants and a foreground-window import for use by other code, plus
''' two helpers that write Verbose entries to the application log.
''' </summary>
Module Globals_Renamed
    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Public Const WM_MOUSEMOVE As Short = &H200s
    Public Const WM_LBUTTONDBLCLK As Short = &H203s
    Public Const WM_RBUTTONUP As Short = &H205s

    Friend Sub LogVariable(ByVal strName As String, ByVal oValue As Object)
        ' String values are wrapped in angle brackets so empty or space-padded text stays visible
        ' in the log; a Nothing value fails this test and prints as an empty string.
        If TypeOf oValue Is String Then
            My.Application.Log.WriteEntry(String.Format("{0} {1} = <{2}>", DateTime.Now, strName, oValue), TraceEventType.Verbose)
        Else
            My.Application.Log.WriteEntry(String.Format("{0} {1} = {2}", DateTime.Now, strName, oValue), TraceEventType.Verbose)
        End If
    End Sub

    ''' <summary>
    ''' Unlike LogVariable, no timestamp is added.
    ''' </summary>
    Friend Sub LogMessage(ByVal strMsg As String)
        My.Application.Log.WriteEntry(strMsg, TraceEventType.Verbose)
    End Sub

End Module
