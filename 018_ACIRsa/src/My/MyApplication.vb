' Decides at startup which role the process plays, reading switches from the command line. It can
' install, uninstall or stop services and then exit, run as the service, or hand batch, window and
' message numbers to the main form. Install, uninstall and stop require administrator rights.
' InitializeApplicationState runs first because the install branch reports errors through the
' Utilities.DisplayMessage delegate it sets. Any role that keeps running ends up watching the
' local path for a shutdown trigger file, whose creation stops the service or exits the
' application.
Option Strict On
Option Explicit On

Imports ACIRsa.My.Resources
Imports Galtarix.UnattendedModules
Imports System.Text.RegularExpressions

Namespace My
Partial Friend Class MyApplication

    ''' <summary>
    ''' Assigned only in service mode; the watcher handler relies on it whenever ApplicationState
    ''' reports a service.
    ''' </summary>
    Private m_oService As ACIRsaService
    ''' <summary>
    ''' Configured at the end of OnStartup, so Created events arrive only for runs that return True.
    ''' </summary>
    Private WithEvents m_shutdownTriggerWatcher As New IO.FileSystemWatcher
    Private Const SHUT_DOWN_TRIGGER_FILE As String = "RSAShutD.txt"

    Protected Overloads Property IsSingleInstance() As Boolean

        Get
            Return MyBase.IsSingleInstance
        End Get

        Set(ByVal value As Boolean)
            ' The setter ignores the value passed in. Single-instance mode stays on only for plain
            ' interactive runs: "/b:12" sets hasBatchIdArgument, which turns it off.
            Dim hasBatchIdArgument As Boolean = Regex.IsMatch(Command(), "[/-]b:?(?<batch>\d+)", RegexOptions.IgnoreCase)
            Dim IsInstallUninstallCommand As Boolean = Regex.IsMatch(Command(), "[-/](install|uninstall|stop)\b", RegexOptions.IgnoreCase)
            MyBase.IsSingleInstance = Not (ApplicationState.Instance.Service _
                Or hasBatchIdArgument _
                Or IsInstallUninstallCommand)
        End Set

    End Property


    ''' <summary>
    ''' Returning False ends the application before the main form runs; every install, uninstall,
    ''' stop, failed-license or no-UI branch does this.
    ''' </summary>
    Protected Overrides Function OnStartup(ByVal eventArgs As ApplicationServices.StartupEventArgs) As Boolean
        ' Setup main form/application {client | service)
        Dim bWasInstallRequested As Boolean, bWasUninstallRequested As Boolean, bWasStopRequested As Boolean

        Dim batch As Integer
        Dim message As Integer
        Dim window As Integer


        If Not MyBase.OnStartup(eventArgs) Then
            Return False
        End If

        ' Setup Galtarix Image Capture Custom Build Framework for running as a service
        ' Including choosing values of ApplicationState properties and setting
        ' function pointers to custom methods, if necessary.
        InitializeApplicationState()

        Dim arg As String = Regex.Match(Command(), "[/-]instance:(?<id>\d+)", RegexOptions.IgnoreCase).Groups("id").Value
        ' TryParse writes 0 back to InstanceID when the switch is absent; "/instance:3" yields 3.
        Integer.TryParse(arg, Galtarix.RENLETEC.Configuration.AscentInfo.InstanceID)

        Dim match As Match
        ' The colon is optional, so "-b42" and "/b:42" both give batch 42.
        match = Regex.Match(Command(), "[/-]b:?(?<batch>\d+)", RegexOptions.IgnoreCase)
        If match.Success Then
            batch = Integer.Parse(match.Groups("batch").Value)
        End If
        match = Regex.Match(Command(), "[/-]w:?(?<window>\d+)", RegexOptions.IgnoreCase)
        If match.Success Then
            window = Integer.Parse(match.Groups("window").Value)
        End If
        ' Message stays 0 when no -m switch is given.
        Integer.TryParse(Regex.Match(Command(), "[/-]m:?(?<message>\d+)", RegexOptions.IgnoreCase).Groups("message").Value, message)

        ' This Regex statement is used to search for -/uninstall
        ' and is used to determine if a service uninstall is requested
        If Regex.Match(Command(), "[/-]uninstall\b", RegexOptions.IgnoreCase).Success Then
            bWasUninstallRequested = True
        End If

        ' This Regex statement is used to search for -/stop
        ' and is used to determine if a stop of all services is requested
        If Regex.Match(Command(), "[/-]stop\b", RegexOptions.IgnoreCase).Success Then
            bWasStopRequested = True
        End If

        ' This Regex statement is used to search for -/install[serviceparams]
        ' Note serviceparams is optional
        If Regex.Match(Command(), "[/-]install(?: (?<serviceparams>.*))?", RegexOptions.IgnoreCase).Success Then
            bWasInstallRequested = True
        End If

#Region "Handle the Service/Unattended Client options"
        ' This runs before any service action, so a non-administrator gets a warning and the
        ' process exits with nothing installed, removed or stopped.
        If Regex.IsMatch(Command(), "[-/](install|uninstall|stop)\b", RegexOptions.IgnoreCase) Then
            ' Make sure that the user has administrator privileges when interacting with services
            If Not My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
                MessageBox.Show(MustBeAdministrator, AppDomain.CurrentDomain.FriendlyName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
        End If

        ' Install takes precedence over uninstall and stop when several switches appear, because
        ' the branches are tested in that order.
        If bWasInstallRequested Then
            Try
                Utilities.InstallService()
            Catch ex As Exception
                Utilities.DisplayMessage.Invoke(ex.Message, MessageBoxIcon.Error)
            End Try
            frmMain.Dispose()
            Return False
        ElseIf bWasUninstallRequested Then
            ' Only "/uninstall /all" (or the dash form) removes every service; otherwise just this
            ' one.
            If Regex.IsMatch(Command(), "[-/]uninstall\s+[-/]all", RegexOptions.IgnoreCase) Then
                Utilities.UninstallAllServices()
            Else
                Utilities.UninstallService()
            End If
            Return False
        ElseIf bWasStopRequested Then
            If Regex.IsMatch(Command(), "[-/]stop\s+[-/]all", RegexOptions.IgnoreCase) Then
                Utilities.StopAllServices()
            Else
                Utilities.StopService()
            End If
            Return False
        ElseIf ApplicationState.Instance.Service Then
            ' The form is disposed, but the service still receives it. Its constructor starts
            ' ServiceBase.Run on a second thread, so the license check happens after the service
            ' begins. A failed check is logged to the event log only, because no user is present.
            frmMain.Dispose()
            m_oService = New ACIRsaService(frmMain)
            If Not CheckEnterpriseLicense(True, False) Then
                m_oService.Stop()
                Return False
            End If
        ElseIf sm_bRSANoUI Then
            DisplayMsg(RsaNoUI, MsgBoxStyle.Information, frmMain.Text)
            Return False
        Else
            ' Unset switches leave zeros here; a zero window handle means no message is posted.
            frmMain.BatchId = batch
            frmMain.WindowHandle = window
            frmMain.MessageNum = message
        End If
#End Region

        ' A leftover trigger file is removed so that a later creation raises Created. Writing to
        ' an existing file would not raise that event.
        IO.File.Delete(IO.Path.Combine(Galtarix.RENLETEC.Configuration.AscentInfo.LocalPath, SHUT_DOWN_TRIGGER_FILE))

        m_shutdownTriggerWatcher.Path = Galtarix.RENLETEC.Configuration.AscentInfo.LocalPath
        m_shutdownTriggerWatcher.Filter = SHUT_DOWN_TRIGGER_FILE
        m_shutdownTriggerWatcher.EnableRaisingEvents = True

        Return True
    End Function

    Private Sub m_shutdownTriggerWatcher_Created(ByVal eventSender As Object, ByVal eventArgs As System.IO.FileSystemEventArgs) Handles m_shutdownTriggerWatcher.Created
        ' Events are switched off first so that repeated creations do not stop or exit twice.
        m_shutdownTriggerWatcher.EnableRaisingEvents = False
        If ApplicationState.Instance.Service Then
            m_oService.Stop()
        Else ' If not running as a service
            Dim appMainForm As Form = Me.MainForm
            ' Watcher events arrive on a worker thread, so Application.Exit is marshalled onto the
            ' form's thread when a live handle requires it.
            If appMainForm IsNot Nothing AndAlso appMainForm.IsHandleCreated AndAlso appMainForm.InvokeRequired Then
                appMainForm.Invoke(New Action(AddressOf System.Windows.Forms.Application.Exit))
            Else
                System.Windows.Forms.Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' In silent or service runs, DisplayMessage just returns OK, so no dialog can block unattended
    ''' operation.
    ''' </summary>
    Private Sub InitializeApplicationState()
        ApplicationState.Instance.ApplicationName = My.Resources.ApplicationName
        ApplicationState.Instance.ProjectInstaller = New ProjectInstaller

        If Environment.UserInteractive AndAlso Not ApplicationState.Instance.Silent AndAlso Not ApplicationState.Instance.Service Then
            ' Application is not running as a service but is a user/test run
            Utilities.DisplayMessage = Function(message As String, icon As MessageBoxIcon) MessageBox.Show(message, My.Resources.ApplicationName, MessageBoxButtons.OK, icon)
        Else
            ' Application is running silently or as a service
            Utilities.DisplayMessage = Function(message As String, icon As MessageBoxIcon) DialogResult.OK
        End If
    End Sub

End Class
End Namespace
