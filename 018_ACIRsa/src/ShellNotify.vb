Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Provides the systray notification funtions for the system tray icon.
''' </summary>
Public Class ShellNotify
    Private Declare Unicode Function Shell_NotifyIcon Lib "shell32" (ByVal dwMessage As TrayConstants, _
        ByVal pnid As IntPtr) As Boolean

    Private Const c_maxToolTipLen As Integer = 64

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
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_DELETE, iconDataPtr.ToIntPtr())
        End Using
    End Sub

    ''' <summary>
    ''' Modifies the tool tip for the system tray icon.
    ''' </summary>
    Public Sub ModifyToolTip(ByVal toolTip As String)
        m_toolTip = toolTip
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
        Using iconDataPtr As Memory = GetIconDataPtr()
            Shell_NotifyIcon(TrayConstants.NIM_MODIFY, iconDataPtr.ToIntPtr())
        End Using
    End Sub

End Class
