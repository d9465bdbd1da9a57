Option Strict On
Option Explicit On

''' <summary>
''' Holds a target window handle and message number, and posts that message with both parameters set
''' to zero.
''' </summary>
Friend Class clsAscentMsg
	
	Private m_lWindowHandle As Integer
	Private m_lMessageNum As Integer
	
    Public ReadOnly Property WindowHandle() As Integer
        Get
            WindowHandle = m_lWindowHandle
        End Get
    End Property
	
    Public ReadOnly Property MessageNum() As Integer
        Get
            MessageNum = m_lMessageNum
        End Get
    End Property
	
    Public Sub Post()
        ' A zero handle means there is no window to notify, so nothing is posted.
        ' Windows of other programs can be reached only on Windows.
        If WindowHandle = 0 Or Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub

        Call PostMessage(WindowHandle, MessageNum, 0, 0)

    End Sub
	
    Public Sub New(ByVal windowHandle As Integer, ByVal messageNum As Integer)
        m_lWindowHandle = windowHandle
        m_lMessageNum = messageNum
    End Sub

    Private Declare Unicode Sub PostMessage Lib "user32" Alias "PostMessageW" (ByVal hwnd As Integer, ByVal msg As Integer, ByVal wp As Integer, ByVal lp As Integer)
	
End Class
