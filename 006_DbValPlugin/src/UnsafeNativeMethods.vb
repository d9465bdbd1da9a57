Imports System.Runtime.InteropServices

''' <summary>
''' Calls into user32. Off Windows there is no user32: the active form of this program stands in.
''' </summary>
Friend NotInheritable Class UnsafeNativeMethods

    <DllImport("user32.dll", EntryPoint:="GetActiveWindow")>
    Private Shared Function NativeGetActiveWindow() As IntPtr
    End Function

    ''' <summary>
    ''' The active window of the calling thread, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetActiveWindow() As IWin32Window
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            Return Form.ActiveForm
        End If
        Dim hWnd As IntPtr = NativeGetActiveWindow()
        If hWnd = IntPtr.Zero Then
            Return Nothing
        End If
        Return New WindowHandle(hWnd)
    End Function

    Private Class WindowHandle
        Implements IWin32Window
        Private ReadOnly m_hWnd As IntPtr
        Public Sub New(ByVal hWnd As IntPtr)
            m_hWnd = hWnd
        End Sub
        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return m_hWnd
            End Get
        End Property
    End Class

End Class
