Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ACIRsa.My.Resources
Imports Galtarix.UnattendedModules
Imports System.Xml
Imports Galtarix.ACConfiguration
Imports Galtarix.RENLETEC.ACLicClnt

Namespace My
Partial Friend Class MyApplication

    ' AscentCaptureSDK attempts to load ScannerConfig at runtime which causes numerous messages
    ' in the log if ScannerConfig cannot load all its support libraries.
    ' Adding ScannerConfig to the IAT (Import Address Table) via the MSBuild post-build target FixIAT
    ' reserves the library's handle which allows the load attempt to succeed.
    Private Shared scannerConfig As Integer = If(Environment.OSVersion.Platform = PlatformID.Win32NT, LoadLibraryEx("ScannerConfig.dll", Nothing, Nothing), 0)
    ''' <summary>
    ''' Set only by the shared constructor from server configuration, and stays False on any read
    ''' error.
    ''' </summary>
    Private Shared sm_bRSANoUI As Boolean = False

    <DllImport("kernel32", EntryPoint:="LoadLibraryEx", CharSet:=CharSet.Unicode)> _
    Private Shared Function LoadLibraryEx(ByVal lpLibFileName As String, ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Reads the RSANoUI attribute of ACConfig/ACIServer. Only the value 1, after trimming, turns
    ''' it on, and every failure is swallowed.
    ''' </summary>
    Shared Sub New()
        ' Mono: remoting calls over HTTP made on a thread with the Windows Forms synchronization
        ' context stall until they time out, so the form's thread is given none.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        Try
            Dim config As New ACConfig()
            config.Initialize(Galtarix.RENLETEC.Configuration.AscentInfo.ServerPath, Galtarix.RENLETEC.Configuration.AscentInfo.LocalPath)

            Dim xAscCfgDocument As XmlDocument = New XmlDocument()
            xAscCfgDocument.LoadXml(config.Read())
            Dim xACIServerNode As XmlNode = xAscCfgDocument.SelectSingleNode("//ACConfig/ACIServer")
            If Not xACIServerNode Is Nothing Then
                xACIServerNode = xACIServerNode.Attributes.GetNamedItem("RSANoUI")
                If Not xACIServerNode Is Nothing Then
                    sm_bRSANoUI = (xACIServerNode.Value.Trim().Equals("1"))
                End If
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only for a LicClientException from InitWithName; other exceptions propagate.
    ''' The connection is released in every case.
    ''' </summary>
    Private Function CheckEnterpriseLicense(ByVal bLogToEventLog As Boolean, _
                                            ByVal bShowMessageBox As Boolean) As Boolean
        Dim licClientConnection As New LicClientConnection()

        Try
            licClientConnection.InitWithName(frmMain.Text)
        Catch licException As LicClientException
            If bLogToEventLog Then
                ' calculate the correct EventLog source name
                Dim serviceInstaller As ProjectInstaller = New ProjectInstaller()
                ' Uses the installer's service name as the event source so entries match the
                ' installed service.
                Dim sSource As String = serviceInstaller.ServiceInstaller.ServiceName

                ' log into eventLog
                Dim applicationEventLog As EventLog = New EventLog()
                Try
                    ' Creating an event source needs administrator rights.
                    If Not EventLog.SourceExists(sSource) Then
                        EventLog.CreateEventSource(sSource, "Application")
                    End If
                    applicationEventLog.Source = sSource
                    ' The licence error code becomes the event ID.
                    applicationEventLog.WriteEntry(licException.Message, EventLogEntryType.Error, licException.Error)
                Finally
                    If Not applicationEventLog Is Nothing Then
                        applicationEventLog.Dispose()
                    End If
                End Try
            End If

            If bShowMessageBox Then
                ' log into message box
                DisplayMsg(licException.Message, MsgBoxStyle.Critical, frmMain.Text)
            End If

            Return False
        Finally
            licClientConnection.ClientDispose()
        End Try

        Return True
    End Function

    Public Shared Sub DisplayMsg(ByVal sMsg As String, ByVal vbStyle As MsgBoxStyle, ByVal sTitle As String)
        If String.IsNullOrEmpty(sTitle) Then
            sTitle = frmMain.Text
        End If

        If Environment.UserInteractive Then
            ' Never shown in a non-interactive session, or with /s, /silent or /service on the
            ' command line.
            If Not Regex.IsMatch(Command(), "[/-](s|silent|service)\b", RegexOptions.IgnoreCase) Then
                MsgBox(sMsg, vbStyle, sTitle)
            End If
        End If
    End Sub

    Protected Overrides Function OnUnhandledException(ByVal e As ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        ' Logs through the form only when its handle exists; the base class decides whether the
        ' application ends.
        If frmMain.IsHandleCreated Then
            frmMain.LogUnexpectedError(e.Exception)
        End If
        Return MyBase.OnUnhandledException(e)
    End Function

End Class
End Namespace
