Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Provides the systray notification funtions for the system tray icon.
''' </summary>
Public Class ShellNotify
    Private Declare Unicode Function Shell_NotifyIcon Lib "shell32" (ByVal dwMessage As TrayConstants, _
        ByVal pnid As IntPtr) As Boolean

    Private Const c_maxToolTipLen As Integer = 64
    ' The tray (shell32) exists only on Windows; elsewhere the framework's NotifyIcon stands in for it.
    Private Shared ReadOnly c_bHasShell As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT
    Private m_trayIcon As NotifyIcon

    ''' <summary>
    ''' NotifyIconData provides the data required to display the Systray icon
    ''' We don't do it as readonly since we need to set the hIcon field in order to change icons
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure NotifyIconData
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public uId As Integer
        Public uFlags As Integer
        Public uCallBackMessage As Integer
        Public hIcon As System.IntPtr


        Public Sub New(ByVal hwnd As IntPtr, ByVal uId As Integer, ByVal uFlags As Integer, ByVal uCallBackMessage As Integer, ByVal hIcon As IntPtr)
            ' cbSize counts the marshaled fields plus a 64-character tooltip area placed right
            ' after them. With 2-byte characters that adds 128 bytes.
            Me.cbSize = Marshal.SizeOf(GetType(NotifyIconData)) + (c_maxToolTipLen * Marshal.SystemDefaultCharSize)
            Me.hwnd = hwnd
            Me.uId = uId
            Me.uFlags = uFlags
            Me.uCallBackMessage = uCallBackMessage
            Me.hIcon = hIcon
        End Sub
    End Structure

    ''' <summary>
    ''' Message and flags used for the system tray interface
    ''' </summary>
    Public Enum TrayConstants
        ''' <summary>
        ''' The NIM_ and NIF_ values overlap because messages and flags go in different fields.
        ''' </summary>
        NIM_ADD = &H0
        NIM_MODIFY = &H1
        NIM_DELETE = &H2
        NIF_MESSAGE = &H1
        NIF_ICON = &H2
        NIF_TIP = &H4
        ''' <summary>
        ''' NIF_ALL is 7, which is NIF_MESSAGE, NIF_ICON and NIF_TIP combined (1 + 2 + 4).
        ''' </summary>
        NIF_ALL = &H7
    End Enum

    Dim m_notifyIconData As NotifyIconData
    Private m_toolTip As String
    Private m_callbackMessage As Integer

    ''' <summary>
    ''' Adds the icon to the system tray; the tray reports mouse messages to hWnd as WM_MOUSEMOVE.
    ''' </summary>
    Public Sub New(ByVal hIcon As IntPtr, ByVal hWnd As IntPtr, ByVal toolTip As String)
        m_callbackMessage = WM_MOUSEMOVE
        m_notifyIconData = New NotifyIconData(hWnd, 1, TrayConstants.NIF_ALL, m_callbackMessage, hIcon)
        m_toolTip = toolTip
        If Not c_bHasShell Then
            m_trayIcon = New NotifyIcon() With {.Icon = Icon.FromHandle(hIcon), .Text = toolTip, .Visible = True}
            AddHandler m_trayIcon.MouseDoubleClick, Sub(sender As Object, e As MouseEventArgs) Callback(WM_LBUTTONDBLCLK)
            AddHandler m_trayIcon.MouseUp, Sub(sender As Object, e As MouseEventArgs) If e.Button = MouseButtons.Right Then Callback(WM_RBUTTONUP)
            ' Mono's Application.Exit disposes the form without raising FormClosed (and so Delete): the icon goes when the
            ' message loop ends, on the form's thread while the X connection is still open.
            AddHandler Application.ApplicationExit, Sub(sender As Object, e As EventArgs) Delete()
            Return
        End If
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_ADD, iconDataPtr.ToIntPtr())
        End Using
    End Sub

    ''' <summary>
    ''' Off Windows: hands a tray mouse message to the window as the shell does, as the X of a mouse move.
    ''' </summary>
    Private Sub Callback(ByVal mouseMessage As Integer)
        GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke( _
            Control.FromHandle(m_notifyIconData.hwnd), New Object() {New MouseEventArgs(MouseButtons.None, 0, mouseMessage, 0, 0)})
    End Sub

    ReadOnly Property CallbackMessage() As Integer
        Get
            Return m_callbackMessage
        End Get
    End Property

    ''' <summary>
    ''' Create a new ToolTip and data buffer for the Systray icon.
    ''' Caller is responsible for the disposal of the Memory object
    ''' that is returned.
    ''' </summary>
    Private Function GetIconDataPtr() As Memory
        Dim iconDataPtr As New Memory(m_notifyIconData.cbSize)

        Try
            ' False is passed because the buffer is new and holds no earlier structure to
            ' free.
            System.Runtime.InteropServices.Marshal.StructureToPtr(m_notifyIconData, iconDataPtr.ToIntPtr(), False)
            ' m_toolTip must be set first, because GetBytes throws on Nothing.
            Dim tip() As Byte = System.Text.Encoding.Unicode.GetBytes(m_toolTip)

            ' The tooltip text goes directly after the last marshaled field, hIcon, which is
            ' where the tooltip area begins.
            Dim tipPtr As IntPtr = New IntPtr(iconDataPtr.ToInt32() + Marshal.SizeOf(m_notifyIconData))

            ' The copy is capped at 127 bytes with 2-byte characters, so a long tooltip is cut
            ' and never runs past cbSize.
            Marshal.Copy(tip, 0, tipPtr, Math.Min(tip.Length, (c_maxToolTipLen * Marshal.SystemDefaultCharSize) - 1))

            Return iconDataPtr
        Catch
            iconDataPtr.Dispose()
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Remove the application tray icon.
    ''' </summary>
    Public Sub Delete()
        If Not c_bHasShell Then
            m_trayIcon.Dispose()
            Return
        End If
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_DELETE, iconDataPtr.ToIntPtr())
        End Using
    End Sub

    ''' <summary>
    ''' Modifies the tool tip for the system tray icon.
    ''' </summary>
    Public Sub ModifyToolTip(ByVal toolTip As String)
        m_toolTip = toolTip
        If Not c_bHasShell Then
            m_trayIcon.Text = Left(toolTip, c_maxToolTipLen - 1)
            Return
        End If
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_MODIFY, iconDataPtr.ToIntPtr())
        End Using
    End Sub

    ''' <summary>
    ''' Modifies the System Tray icon to reflect the current application state
    ''' </summary>
    ''' <remarks>Calling this method will dispose hIcon</remarks>
    Public Sub ModifyIcon(ByVal hIcon As IntPtr)
        ' The handle is stored so that later ModifyToolTip and Delete calls send it again.
        m_notifyIconData.hIcon = hIcon
        If Not c_bHasShell Then
            m_trayIcon.Icon = Icon.FromHandle(hIcon)
            Return
        End If
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_MODIFY, iconDataPtr.ToIntPtr())
        End Using
    End Sub

End Class
