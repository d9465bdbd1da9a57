' Writes timestamped, numbered entries to a monthly text log, looks up message text by number in a
' native resource module, and turns the newest lines into HTML with coloured bullets. Each write
' method builds one line and passes it to user_LogWrite, which strips line breaks, optionally
' forwards the line to the capture event log, and hands it to WriteLine for the default path,
' falling back to the alternate path if that throws. WriteLine renames a full file and retries
' failed appends. LogReadStatus keeps the last N lines, and LogReadStatusHtml reads the number
' after each timestamp and colours it using the ErrorCodes thresholds. ResourceFile should be set
' before the first lookup, because a module that loads is kept.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports Galtarix.Capture.WmiProvider


''' <summary>
''' Owns a module loaded with LoadLibrary so that FreeLibrary runs when the handle is released; zero
''' or -1 counts as invalid.
''' </summary>
Public Class SafeModuleHandle
	Inherits SafeHandleZeroOrMinusOneIsInvalid
	< DllImport("kernel32", SetLastError := true) > _
	Private Shared Function LoadLibrary(lpFileName As String) As IntPtr
	End Function

	< DllImport("kernel32", SetLastError := true) > _
	Private Shared Function FreeLibrary(hLibModule As IntPtr) As [Boolean]
	End Function

	< DllImport("user32", SetLastError := true) > _
	Private Shared Function LoadString(hInstance As IntPtr, wID As Integer, lpBuffer As StringBuilder, nBufferMax As Integer) As Integer
	End Function

	''' <summary>
	''' Produces an invalid handle, which Logger uses as a placeholder so the module loads only on
	''' the first lookup.
	''' </summary>
	Public Sub New()
		MyBase.New(True)
	End Sub

	Public Sub New(fileName As String)
		MyBase.New(True)
		' kernel32/user32 exist on Windows only; elsewhere the handle stays invalid and no text is found.
		If Environment.OSVersion.Platform = PlatformID.Win32NT Then Me.SetHandle(LoadLibrary(fileName))
	End Sub

	Protected Overrides Function ReleaseHandle() As [Boolean]
		Return FreeLibrary(handle)
	End Function

	''' <summary>
	''' The buffer holds 1024 characters, so longer texts are cut off; if the id is absent or the
	''' handle is invalid, the buffer stays empty and callers treat the result as unknown.
	''' </summary>
	Public Function LoadString(id As Integer) As String
		Dim buffer As New StringBuilder(1024)
		If Environment.OSVersion.Platform = PlatformID.Win32NT Then LoadString(handle, id, buffer, buffer.Capacity)
		Return buffer.ToString()
	End Function
End Class

''' <summary>
''' LogReadStatusHtml uses these bounds: numbers 0–1999 are success (green), 2000–2999 are warnings
''' (yellow), and anything else, including negatives, is red.
''' </summary>
Module ErrorCodes
	Friend Const absWarningMin As Integer = 2000
	Friend Const absEndOfSuccessMessages As Integer = 3000
End Module

<ProgId("Galtarix.ACIClient.ILogger") _
, ClassInterface(ClassInterfaceType.None) _
, ComVisible(True) _
, Guid("6976D730-508D-4D7A-88CA-F37315F3DD14") _
, ComSourceInterfaces(GetType(ILoggerEvents))>
Public Class Logger
	Implements ILogger
	Implements IDisposable

	Public Event UserLogUpdated()
	Public Event DebugLogUpdated()

	Private m_strLogFilePath As String
	Private m_strLogFileAltPath As String
	Private m_strResourceFile As String
	Private m_hInstance As New SafeModuleHandle()
	''' <summary>
	''' Compared with the file's current length and write time in LogReadStatus; when both match,
	''' the read is skipped.
	''' </summary>
	Private m_dtmUserLogFileUpdate As DateTime
	Private m_lUserLogFileLength As Long
	''' <summary>
	''' -1 means unlimited and 0 turns off writing; a positive value is the byte size at which
	''' WriteLine renames the file.
	''' </summary>
	Private m_lMaxLogFileSize As Integer = -1
	Private m_monitoringEnabled As Boolean

#Region "IDisposable"
	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' Free other state (managed objects).
				m_hInstance.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

#Region "Interface Members"
	Public Property LogFilePath As String Implements ILogger.LogFilePath
		Get
			If String.IsNullOrEmpty(m_strLogFilePath) Then
				Return "C:\"
			Else
				Return m_strLogFilePath
			End If
		End Get
		Set(value As String)
			' Normalises to exactly one trailing backslash, so "D:\logs" and "D:\logs\" both
			' become "D:\logs\".
			m_strLogFilePath = Regex.Replace(value, "\\$", "") + "\"
		End Set
	End Property

	Public Property LogFileAltPath As String Implements ILogger.LogFileAltPath
		Get
			If String.IsNullOrEmpty(m_strLogFileAltPath) Then
				Trace.WriteLine("No LogFileAltPath specified. Defaulting to C:\")
				Return "C:\"
			Else
				Return m_strLogFileAltPath
			End If
		End Get
		Set(value As String)
			m_strLogFileAltPath = Regex.Replace(value, "\\$", "") + "\"
		End Set
	End Property

	Public Property ResourceFile As String Implements ILogger.ResourceFile
		Get
			Return m_strResourceFile
		End Get
		Set(value As String)
			m_strResourceFile = value
		End Set
	End Property

	''' <summary>
	''' Loads ResourceFile only while the held handle is invalid; after a failed load, the next
	''' lookup tries again.
	''' </summary>
	Private ReadOnly Property Instance As SafeModuleHandle
		Get
			If m_hInstance.IsInvalid Then
				m_hInstance = New SafeModuleHandle(ResourceFile)
			End If
			Return m_hInstance
		End Get
	End Property

	Public Property MaxLogFileSize As Integer Implements ILogger.MaxLogFileSize
		Get
			Return m_lMaxLogFileSize
		End Get
		Set(value As Integer)
			' Any negative value collapses to -1, so -5 means unlimited rather than an invalid
			' size.
			m_lMaxLogFileSize = Math.Max(-1, value)
		End Set
	End Property

	Public Property MonitoringEnabled As Boolean Implements ILogger.MonitoringEnabled
		Get
			Return m_monitoringEnabled
		End Get
		Set(value As Boolean)
			m_monitoringEnabled = value
		End Set
	End Property

	Public Sub UserLogWriteString(nMsg As Integer, strMsg As String) Implements ILogger.UserLogWriteString
		' FormatError output begins with a space, so number 2001 with "disk full" gives "<time>,
		' (2001) disk full", the ", (" shape that LogReadStatusHtml parses.
		user_LogWrite(System.DateTime.Now + "," + FormatError(nMsg, strMsg))
	End Sub

	' Append a user log entry
	' Errors are assumed to have come from a ResourceFile, so use nErrNo as index
	Public Sub UserLogWrite(nMsg As Integer, nErrNo As Integer, strExtra As String) Implements ILogger.UserLogWrite
		' "(nMsg)" is written even when nMsg is 0, because lookup_String only returns "" for such
		' numbers; a non-zero nErrNo or non-blank extra text is appended after ": ".
		Dim strEntry As String = String.Format("{0}, ({1}) {2}", DateTime.Now, nMsg, lookup_String(nMsg))

		strEntry = append_Message(strEntry, FormatError(nErrNo, strExtra))
		user_LogWrite(strEntry)
	End Sub

	Public Sub UserLogWriteWarning(lWarning As Integer, strWarning As String) Implements ILogger.UserLogWriteWarning
		' Every "%s" in the resource text is replaced by strWarning, and the result goes in as the
		' extra text, so the warning number appears twice in the entry.
		UserLogWrite(lWarning, lWarning, Regex.Replace(GetResString(lWarning), "%s", strWarning))
	End Sub

	Public Function LogReadStatus(ByRef nLinesFromBottom As Integer) As String Implements ILogger.LogReadStatus
		' The argument is only read despite being ByRef; zero or negative counts give an empty
		' result.
		If nLinesFromBottom <= 0 Then Return ""

		Dim LogFile As String = DefaultLogFile

		' File names carry the year and month, so early in a new month neither file may exist yet
		' and the result is empty.
		If Not File.Exists(LogFile) Then
			LogFile = AltLogFile
			If Not File.Exists(LogFile) Then
				' no log file yet
				Return ""
			End If
		End If

		Try
			Dim lines As New List(Of String)(nLinesFromBottom)
			Dim fi As New FileInfo(LogFile)
			Dim len As Long = fi.Length
			Dim lastModification As DateTime = fi.LastWriteTime
			If len <> m_lUserLogFileLength Or lastModification <> m_dtmUserLogFileUpdate Then

				Using reader As New StreamReader(LogFile)
					While reader.Peek() >= 0
						If lines.Count = nLinesFromBottom Then lines.RemoveAt(0)
						lines.Add(reader.ReadLine())
					End While
				End Using

				Return String.Join(Environment.NewLine, lines.ToArray())
			End If
		Catch ex As OutOfMemoryException
			WriteToCaptureErrorLog(ex)
		Catch fnfEx As FileNotFoundException
			WriteToCaptureErrorLog(fnfEx)
		Catch dnfEx As DirectoryNotFoundException
			WriteToCaptureErrorLog(dnfEx)
		Catch ioEx As IOException
			WriteToCaptureErrorLog(ioEx)
		Catch sEx As Security.SecurityException
			WriteToCaptureErrorLog(sEx)
		Catch uaeEx As UnauthorizedAccessException
			WriteToCaptureErrorLog(uaeEx)
		End Try
		Return ""
	End Function

	Public Function LogReadStatusHtml() As String Implements ILogger.LogReadStatusHtml
		Dim nParenStart As Integer
		Dim nParenEnd As Integer
		Dim strRetVal As String = String.Empty
		Dim strLine As String
		Dim strImage As String
		Dim nErrVal As Integer
		'Get the last lines from up the chain.
		Dim astrLines() As String = Split(LogReadStatus(16), Environment.NewLine)
		For i As Integer = 0 To 15
			strLine = If(i < astrLines.Length, astrLines(i), "")
			If 0 < Len(strLine) Then
				' Get the error value contained within the brackets after the time stamp.
				nParenStart = InStr(1, strLine, ", (") + 3
				nParenEnd = InStr(nParenStart, strLine, ")")
				If 3 < nParenStart And nParenStart < nParenEnd AndAlso IsNumeric(Mid(strLine, nParenStart, nParenEnd - nParenStart)) Then
					' The number in parentheses after the time stamp decides the colour.
					' UserLogWriteString with number 0 writes no parentheses there, so such
					' entries get -1 and show red, whatever parentheses their text holds.
					nErrVal = CType(Mid(strLine, nParenStart, nParenEnd - nParenStart), Integer)
				Else
					nErrVal = -1
				End If
				'Now calculate the image displayed for the error results.
				If 0 <= nErrVal _
				And nErrVal < absEndOfSuccessMessages Then
					If absWarningMin > nErrVal Then
						strImage = "green"
					Else
						strImage = "yellow"
					End If
				Else
					strImage = "red"
				End If
				' The line is HTML-encoded, so text from the log cannot add markup; the image path
				' is relative to the page.
				strRetVal += "<img src=""images/bullet_" + strImage + ".gif""> " + System.Net.WebUtility.HtmlEncode(strLine) + "<BR>"
			End If
		Next
		Return strRetVal
	End Function

#End Region

	'********************************************************************************************
	'WriteLine is called internally to write the line to the log file.
	'This also implements the 50 times back-off if it fails.
	'********************************************************************************************
	Private Sub WriteLine(ByRef strFile As String, ByRef strLine As String, bRaise As Boolean)
		' Up to 50 attempts one second apart, so about 49 seconds pass before the last failure is
		' rethrown.
		Dim nRetries As Integer = 50
		'***************************************************************************************************************
		'* Check for MaxLogFileSize = 0, which should mean no logging, but otherwise keep everything on the main log
		'***************************************************************************************************************
		If m_lMaxLogFileSize = 0 Then
			Return
		End If
		'**************************************************************************************************************************
		'* Check for a MaxLogFileSize other than -1 (unlimited).
		'* If so check for the size of the log file and if necessary rename it and create new one.
		'**************************************************************************************************************************
		Dim log As New FileInfo(strFile)
		' A file at or past the limit is moved to a timestamped name in the same directory, and
		' the append below then starts a new file.
		If m_lMaxLogFileSize <> -1 AndAlso log.Exists AndAlso log.Length >= m_lMaxLogFileSize Then
			Try
				File.Move(strFile, Path.Combine(Path.GetDirectoryName(strFile), GetNewLogFileName()))
			Catch
				' On the default path a failed rename propagates, so user_LogWrite switches to the
				' alternate file; there it is ignored and the append still runs.
				If bRaise Then
					Throw
				End If
			End Try
		End If

		Do
			Try
				Using writer As New StreamWriter(strFile, True, System.Text.Encoding.UTF8)
					writer.WriteLine(strLine)
					' Leaving the loop from inside Using still disposes the writer, so the file is
					' closed before the next call.
					Exit Do
				End Using
			Catch
				nRetries -= 1
				If nRetries > 0 Then
					System.Threading.Thread.Sleep(1000)
				Else
					Throw
				End If
			End Try
			'Give it some time to try again
		Loop
	End Sub

	''' <summary>
	''' Str puts a leading space before positive numbers, so an unknown id 1234 gives the
	''' UnknownError text, " - " and " 1234".
	''' </summary>
	Private Function lookup_String(ByRef nMsg As Integer) As String
		Dim strMsg As String = String.Empty
		If nMsg > 0 Then
			strMsg = Instance.LoadString(nMsg)
			If String.IsNullOrEmpty(strMsg) Then
				strMsg = My.Resources.UnknownError + " - " + Str(nMsg)
			End If
		End If
		Return strMsg
	End Function

	Private Function append_Message(ByRef strMsg1 As String, ByRef strMsg2 As String) As String
		If Len(strMsg2) > 0 Then
			Return strMsg1 + ": " + strMsg2
		Else
			Return strMsg1
		End If
	End Function

	''' <summary>
	''' Each entry must stay on one line, because LogReadStatus and LogReadStatusHtml treat every
	''' line as a separate entry; tabs become two spaces.
	''' </summary>
	Private Function line_RemoveLineBreaks(strLine As String) As String
		strLine = Regex.Replace(strLine, "[\r\n]", "")
		strLine = Regex.Replace(strLine, "\t", "  ")
		Return strLine
	End Function

	Private Sub user_LogWrite(strLine As String)
		If MonitoringEnabled Then
			GaltarixCapture_LogEvent.Instance.WriteMessage(line_RemoveLineBreaks(strLine))
		End If
		Try
			' If the alternate write also fails after its retries, the exception reaches the
			' caller and UserLogUpdated is not raised.
			WriteLine(DefaultLogFile, line_RemoveLineBreaks(strLine), True)
		Catch
			WriteLine(AltLogFile, line_RemoveLineBreaks(strLine), False)
		End Try
		RaiseEvent UserLogUpdated()
	End Sub

#Region "Properties"

	' Return current alternate log file
	' This will not throw an error if it does not exist
	Private ReadOnly Property AltLogFile As String
		Get
			' yyMM gives two digits for the year and two for the month, so a new file begins each
			' month.
			Return String.Format("{0}ACIC{1:yyMM}.TXT", LogFileAltPath, DateTime.Now)
		End Get
	End Property

	' Return current UI language log file name
	Private ReadOnly Property DefaultLogFile As String
		Get
			Return String.Format("{0}ACIC{1:yyMM}.TXT", LogFilePath, DateTime.Now)
		End Get
	End Property

	' Return a file name for a renamed log file
	Private Function GetNewLogFileName() As String
		' hh is a 12-hour clock with AM/PM, and the name resolves to the second, so two renames
		' within one second produce the same name.
		Return _
		String.Format("ACIC {0:yyyy-MM-dd hh.mm.ss tt}.TXT", DateTime.Now)
	End Function


#End Region

#Region "Helper Functions"

	' Return descriptive error string given error #
	Private Function GetResString(ByVal nMsg As Integer) As String
		' Unlike lookup_String, negative numbers are still looked up, and the fallback is fixed
		' English text with no leading space.
		If nMsg = 0 Then Return ""
		Dim strMsg As String = Instance.LoadString(nMsg)
		If String.IsNullOrEmpty(strMsg) Then
			strMsg = "Unknown error - " + nMsg.ToString()
		End If
		Return strMsg
	End Function

	' Return a line w/ the error # and description from the resource file
	' Format is "(<error #>) <error string>"
	Private Function FormatError(ByRef lError As Integer, ByRef strError As String) As String
		Dim strFmt As String = ""

		' For example, 5 and " locked " give " (5) locked"; 0 and blank text give "".
		If lError <> 0 Then strFmt = strFmt + " " + "(" + CType(lError, String) + ")"

		If 0 < Len(Trim(strError)) Then strFmt = strFmt + " " + Trim(strError)

		Return strFmt
	End Function

	Private Sub WriteToCaptureErrorLog(ex As Exception)
		Dim captureLog As New Galtarix.RENLETEC.Log.CaptureLog()
		' Records the full exception text under the application's description, with the numeric
		' fields left at 0.
		captureLog.LogError(My.Application.Info.Description, 0, 0, 0, 0, 0, ex.ToString(), String.Empty, String.Empty)
	End Sub

#End Region

End Class

Namespace My.Resources

	<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
	 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
	Friend Module Resources

		Private resourceMan As Global.System.Resources.ResourceManager

		Private resourceCulture As Global.System.Globalization.CultureInfo

		'<summary>
		'  Returns the cached ResourceManager instance used by this class.
		'</summary>
		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
		Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				' The ResourceManager is created on first use and cached for later lookups.
				If Object.ReferenceEquals(resourceMan, Nothing) Then
					Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ACIClient.Resources", GetType(Resources).Assembly)
					resourceMan = temp
				End If
				Return resourceMan
			End Get
		End Property

		'<summary>
		'  Overrides the current thread's CurrentUICulture property for all
		'  resource lookups using this strongly typed resource class.
		'</summary>
		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
		Friend Property Culture() As Global.System.Globalization.CultureInfo
			Get
				Return resourceCulture
			End Get
			Set(ByVal value As Global.System.Globalization.CultureInfo)
				resourceCulture = value
			End Set
		End Property

		Friend ReadOnly Property UnknownError() As String
			Get
				Return ResourceManager.GetString("UnknownError", resourceCulture)
			End Get
		End Property

		Friend ReadOnly Property UnknownInternalError() As String
			Get
				Return ResourceManager.GetString("UnknownInternalError", resourceCulture)
			End Get
		End Property
	End Module
End Namespace
