Imports System.Runtime.InteropServices


''' <summary>
''' Members of an IUnknown interface are bound by position, so adding, removing or reordering
''' them breaks compiled COM clients.
''' </summary>
<ComVisible(True) _
, Guid("4266E55B-A8B5-4630-B0DC-D341EC229E89") _
, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ILogger
	' Append a user log entry; for COM
	Sub UserLogWrite(nMsg As Integer, nErrNo As Integer, strExtra As String)
	' Append a user log entry with a true string description
	Sub UserLogWriteString(nMsg As Integer, strMsg As String)

	' Append a user/system warning log entry with a string description
	Sub UserLogWriteWarning(lWarning As Integer, strWarning As String)
	
	' Gets the contents of the end of the current UI language log file
	Function LogReadStatus(ByRef nLinesFromBottom As Integer) As String
	
	' Gets Status Error Html from the bottom lines of the log file.
	Function LogReadStatusHtml() As String
	Property MonitoringEnabled As Boolean

	'. LogFilePath -- the directory to store the log file
	Property LogFilePath As String

	'< Property LogFileAltPath The directory to store the log file in if the other one fails.
	Property LogFileAltPath As String

	'. ResourceFile -- the target resource file
	Property ResourceFile As String

	Property MaxLogFileSize As Integer
End Interface

''' <summary>
''' This is a dispatch event interface. Its member names must match the Logger events for
''' ComSourceInterfaces to connect them.
''' </summary>
<ComVisible(True), Guid("48AB41FF-3137-4850-9722-F73D5E8ACA1D") _
, InterfaceType(ComInterfaceType.InterfaceIsIDispatch) >
Public Interface ILoggerEvents
	Sub UserLogUpdated()
	Sub DebugLogUpdated()
End Interface
