#Const Debug = True
Option Strict On
Option Explicit On 

Imports Microsoft.VisualBasic.Compatibility
Imports Galtarix.ACSBST
Imports Galtarix.ACIClient
Imports Galtarix.AscentCapture.ACConfig.Utility
Imports kc = Galtarix.AscentCapture
Imports System.ServiceProcess
Imports Microsoft.Win32

Friend Class frmMain
    Inherits System.Windows.Forms.Form
    Const c_lRSAHelpContext As Integer = 156801
    Const c_lBatchManagerContext As Integer = 156802
    Private m_shellNotify As ShellNotify
    'Needed to detect server settings changes
    Private m_serverConnect As ServerConnect
    'All BST calls will be within the BST-5 security boundary
    'Initialization for first time setup
    Private m_SecurityBoost As IBst
    Private Const SB_INIT_PWD As String = "<SECURITY_BOOST_PASSWORD>"
    ' Keep track of when the last event happened
    Private m_dtLastFired As DateTime
    Private m_dtLast_NextConnect As DateTime
    Private m_lBatchID As Integer
    Private m_lStatusCheckInterval As Integer
    Private m_lAdminSyncInterval As Integer
    Private m_lVolumeSyncInterval As Integer

    'Scripting for these button events
    Public g_bCheckLater As Boolean
    Public g_bCheckNow As Boolean
    Private m_bSynchTimerNeeded As Boolean

    Private m_batchId As Integer
    Private m_windowHandle As Integer
    Private m_messageNum As Integer

    ''' <summary>
    ''' BatchId, WindowHandle and MessageNum are read by Init, so they must be set before the form
    ''' loads.
    ''' </summary>
    Public Property BatchId() As Integer
        Get
            Return m_batchId
        End Get
        Set(ByVal Value As Integer)
            m_batchId = Value
        End Set
    End Property

    Public Property WindowHandle() As Integer
        Get
            Return m_windowHandle
        End Get
        Set(ByVal Value As Integer)
            m_windowHandle = Value
        End Set
    End Property

    Public Property MessageNum() As Integer
        Get
            Return m_messageNum
        End Get
        Set(ByVal Value As Integer)
            m_messageNum = Value
        End Set
    End Property

    Public Sub LogErrorMessage(ByVal ex As System.Exception)
        m_serverConnect.LogErrorMessage(0, ex.Message)
    End Sub

    Public Sub LogUnexpectedError(ByVal ex As System.Exception)
        Dim ErrMsg As String
        ' COM errors log their HRESULT as the error code; all other exceptions log code 0.
        If TypeOf ex Is Runtime.InteropServices.COMException Then
            ErrMsg = My.Resources.UnexpectedErrorIn & _
                ex.Source & ":" & vbNewLine & _
                CStr(CType(ex, Runtime.InteropServices.COMException).ErrorCode) _
                & " : " & ex.Message

            m_serverConnect.LogErrorMessage(CType(ex, Runtime.InteropServices.COMException).ErrorCode, ErrMsg)
        Else
            ErrMsg = My.Resources.UnexpectedErrorIn & ex.Source & " : " & Err.Description

            m_serverConnect.LogErrorMessage(0, ErrMsg)
        End If
    End Sub

    Private Sub btnCheckLater_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCheckLater.Click
        'This will process the check-later button click

        g_bCheckLater = True
    End Sub

    Private Sub btnCheckNow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCheckNow.Click
        'This will process the check-now button click
        g_bCheckNow = True
    End Sub

    Private Sub btnCredentials_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCredentials.Click
        Dim AuthResult As AuthDialogResult

        EnableButtons(False)
        Try
            AuthResult = AuthDialogResult.AuthRetry
            ' Reopens the dialog for as long as it returns AuthRetry. The Finally restores the
            ' buttons even if the dialog throws.
            Do While AuthResult = AuthDialogResult.AuthRetry
                AuthResult = m_serverConnect.ShowCredentialsDialog(Me.Handle.ToInt32)
            Loop
        Finally
            EnableButtons(True)
        End Try
    End Sub

    Private Sub btnGetBatchClasses_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGetBatchClasses.Click
        'Manually get batch class definitions for all projects using Admin user credentials
        'BEGIN USER EDIT
        'END USER EDIT
        EnableButtons(False)
        Try
            m_serverConnect.GetClasses()
        Catch SNE As ServerNotSetException
            LogErrorMessage(SNE)
        Catch ex As Exception
            LogUnexpectedError(ex)
        Finally
            EnableButtons(True)
        End Try
    End Sub

    ''' <summary>
    ''' A nonzero BatchId switches to single-batch mode: send that batch, post MessageNum to
    ''' WindowHandle, and return False. Otherwise the tray icon is created and True is returned.
    ''' </summary>
    Public Function Init() As Boolean
        ' The hidden form redeploy logic won't work here since an instance was started which hasn't been shutdown yet.
        'BEGIN USER EDIT
        If BatchId <> 0 Then
            g_bFromCommandLine = True
            Try
                ServerConnect.SendBatch(BatchId, True)
            Catch SNE As ServerNotSetException
                LogErrorMessage(SNE)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, My.Application.Info.Description)
                LogErrorMessage(ex)
            End Try
            ' Posted after the Try, so the caller is signalled even when the send failed.
            Dim postMsg As New clsAscentMsg(WindowHandle, MessageNum) ' the user defined class for Ascent Capture SDK(8.0) and Ascent Capture(5.0) interaction
            postMsg.Post() 'post a message to signal Ascent(5.0) that DCOM has ended.
            Return False
        Else
            g_bFromCommandLine = False ' Set the global g_bFromCommandLine to show that the application is not launched from the command line.
            ' Create the shell notify object and show it.
            If m_shellNotify Is Nothing Then
                ' The Nothing guard keeps a second call from adding a second tray icon.
                m_shellNotify = New ShellNotify(Me.Icon.Handle, Me.Handle, String.Empty)
            End If
            Return True
        End If
        'END USER EDIT
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim bServiceInstalled As Boolean
        'BEGIN USER EDIT
        m_serverConnect = New ServerConnect
        SetStatus(m_serverConnect.GetLastAttemptStatus)

        m_SecurityBoost = New CBst

        m_SecurityBoost.Init(SB_INIT_PWD)
        m_SecurityBoost.Boost()

        m_lStatusCheckInterval = 60 'minute intervals

        lblLastSend.Text = m_serverConnect.GetLastAttempt
        If BatchId <> 0 Then
            Me.Text = My.Resources.BatchProcessing
        Else ' Not from Command Line
            Me.Text = My.Resources.Rsa
        End If

        ' Init returns False only after a command-line single-batch send, so that path ends in
        ' Application.Exit before any timer starts.
        If Init() Then
            bServiceInstalled = CheckRSAInstallation()
            ' And binds tighter than Or, so this is (not from command line And the check returned
            ' False) Or the current value. An earlier True is never cleared here.
            SyncTimerNeeded = g_bFromCommandLine = False And bServiceInstalled = False Or SyncTimerNeeded

            tmrStatusCheck.Enabled = True
            tmrStatusCheck.Start()
            If SyncTimerNeeded Then
                ' Runs the first tick immediately instead of waiting a full interval.
                tmrStatusCheck_Tick(tmrStatusCheck, EventArgs.Empty)
            End If
        Else
            ' Terminate since credentials are needed.
            Application.Exit()
        End If
        'END USER EDIT
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Only X values 515 and 517 act; every other move is ignored.
        Select Case e.X
            Case WM_LBUTTONDBLCLK
                'BEGIN USER EDIT
                Me.Show()
                SetStatus(m_serverConnect.GetLastAttemptStatus)
                'END USER EDIT

            Case WM_RBUTTONUP
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then SetForegroundWindow(Me.Handle)
                'Display
                mainContextMenuStrip.Show(Cursor.Position)
        End Select
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' Only a user close is cancelled. Closes from Application.Exit or Windows shutdown run
        ' normally.
        Select Case e.CloseReason
            Case CloseReason.UserClosing
                'BEGIN USER EDIT
                If g_bFromCommandLine = False Then
                    'We do not want the form to close from a command line
                    Me.Hide()
                Else
                    g_bCheckLater = True
                End If
                e.Cancel = True
                'END USER EDIT
                Return
        End Select
    End Sub
    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Removes the tray icon when the form closes.
        If Not m_shellNotify Is Nothing Then m_shellNotify.Delete()
    End Sub

    Private Sub btnSend_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSend.Click
        'Server Send button was clicked--fire an event
        'BEGIN USER EDIT
        EnableButtons(False)
        Try
            m_serverConnect.ConnectToServerAt(False)
        Finally
            EnableButtons(True)
        End Try
        'END USER EDIT
    End Sub

    Private Sub btnDownloadBatches_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnDownloadBatches.Click
        'Download batches button was clicked--fire an event
        'BEGIN USER EDIT
        EnableButtons(False)
        Try
            ' Differs from btnSend_Click only in passing True.
            m_serverConnect.ConnectToServerAt(True)
        Finally
            EnableButtons(True)
        End Try
        'END USER EDIT
    End Sub

    Private Sub btnHide_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnHide.Click
        'Hide button was clicked
        'BEGIN USER EDIT
        Me.Hide()
        'END USER EDIT
    End Sub

  
    Private Sub aboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aboutToolStripMenuItem.Click
        'Show the standard Ascent Capture about box.
        Using aboutDialog As New kc.UserInterface.AboutBoxForm(156803) 'Grab product name from acupr.acx.
            aboutDialog.ShowDialog(Me)
        End Using
    End Sub

    Sub SetTip(ByRef strMsg As String)
        Dim strToolTip As String = My.Resources.Rsa

        ' Both Nothing and "" compare equal to vbNullString, so either one leaves only the Rsa
        ' resource text in the tooltip.
        If strMsg <> vbNullString Then
            strToolTip += " - " & strMsg
        End If
        If Not m_shellNotify Is Nothing Then
            m_shellNotify.ModifyToolTip(strToolTip)
        End If

    End Sub

    Private Sub SetIconBusy()
        If Not m_shellNotify Is Nothing Then
            m_shellNotify.ModifyIcon(My.Resources.DCTray2.Handle)
        End If
    End Sub
    Private Sub SetIconIdle()
        If Not m_shellNotify Is Nothing Then
            m_shellNotify.ModifyIcon(Me.Icon.Handle)
        End If
    End Sub


    ''' <summary>
    ''' Connects at most once per minute. It connects when the scheduled time equals the current
    ''' minute, or when the previous scheduled minute fell between the last tick and now. Both
    ''' tracked values are updated on every call, whether or not a connection was made.
    ''' </summary>
    Public Sub ConnectIfTime()
        Dim dtCurrentMinute As Date
        Dim dtNextConnect As Date
        Dim bConnect As Boolean

        dtCurrentMinute = m_serverConnect.GetTimeMinute(DateTime.Now)
        LogVariable("dtCurrentMinute", dtCurrentMinute)
        LogVariable("m_dtLastFired", m_dtLastFired)

        dtNextConnect = m_serverConnect.GetNextConnectTime(DateTime.Now)
        LogVariable("dtNextConnect", dtNextConnect)

        bConnect = False

        If dtNextConnect = dtCurrentMinute Then
            ' A tick can call this twice, before and after the status check. When both calls land
            ' in the same minute, this keeps the second call from connecting again.
            If dtCurrentMinute = m_dtLastFired Then
                LogMessage("Skip connect since timer already fired this minute")
            Else
                bConnect = True
                LogMessage("Connect since the time matches (to the minute)")
            End If
        ElseIf m_dtLastFired < m_dtLast_NextConnect And m_dtLast_NextConnect < dtCurrentMinute Then
            bConnect = True
            LogMessage("Connect since we missed the last interval")
        End If

        If bConnect Then
            m_serverConnect.ConnectToServerAt(False)
        Else
            LogMessage("Not time to connect")
        End If

        m_dtLastFired = dtCurrentMinute
        m_dtLast_NextConnect = dtNextConnect
    End Sub

    Private Sub SetPollTip()
        Dim tsUntilNextConnect As TimeSpan
        Dim dtNextConnect As Date
        Dim strTip As String

        dtNextConnect = m_serverConnect.GetTooltipConnectTime
        tsUntilNextConnect = dtNextConnect - DateTime.Now ' Next Polling

        ' Date.MaxValue marks that no poll is scheduled. Example: 45.6 minutes away shows 46
        ' minutes because CInt rounds, 3 hours away shows the time, and 2 days away shows only the
        ' date.
        If dtNextConnect = Date.MaxValue Then
            strTip = My.Resources.NoPoll
        Else

            If tsUntilNextConnect.TotalMinutes < 60 Then ' If within an hour, report it that way.
                strTip = My.Resources.NextPoll & My.Resources.InString & CInt(tsUntilNextConnect.TotalMinutes) & _
                My.Resources.Mins
            ElseIf tsUntilNextConnect.TotalDays < 1 Then ' if within a day, just give the time.
                strTip = My.Resources.NextPoll & My.Resources.At & dtNextConnect.ToShortTimeString
            Else ' Otherwise, the day.
                strTip = My.Resources.NextPoll & My.Resources.At & dtNextConnect.ToShortDateString
            End If
        End If

        SetTip(strTip)
    End Sub


    ''' <summary>
    ''' The timer interval is 60000 ms, so each counter below advances once per tick and treats a
    ''' tick as one minute. Ticks lost while the timer is disabled are not counted.
    ''' </summary>
    Private Sub tmrStatusCheck_Tick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles tmrStatusCheck.Tick
        'Status check timer expired--fire an event
        EnableButtons(False)
        Try
            If SyncTimerNeeded Then
                'BEGIN USER EDIT
                ConnectIfTime()

                ' Time to check the status of listed batches stored on the remote server
                SyncAdmin()
                VolumeSync()


                ' m_lStatusCheckInterval grows by 60 per tick and resets to 60 after a check.
                ' Example: with a wait period of 180, the value goes 60, 120, 180, and the check
                ' runs on the third tick.
                If m_lStatusCheckInterval >= m_serverConnect.StatusCheckWaitPeriod Then
                    Try
                        btnCheckLater.Visible = False
                        btnCheckLater.Enabled = False

                        btnCheckNow.Visible = False
                        btnCheckNow.Enabled = False

                        cmdHelpInteractive.Visible = False
                        cmdHelpInteractive.Enabled = False

                        btnSend.Visible = True
                        btnSend.Enabled = False

                        btnGetBatchClasses.Visible = True
                        btnGetBatchClasses.Enabled = False

                        btnDownloadBatches.Visible = True
                        btnDownloadBatches.Enabled = False

                        btnCredentials.Visible = True
                        btnCredentials.Enabled = False

                        btnHide.Enabled = True
                        cmdHelpRSA.Visible = True
                        cmdHelpRSA.Enabled = True

                        'Refresh the form to display the above settings so they take effect before the check-status process is migrated.
                        Me.Refresh()

                        'Request the status information from the server for all batches

                        m_serverConnect.CheckBatchStatus()

                        ' These re-enables are skipped if CheckBatchStatus throws, but the outer
                        ' Finally still calls EnableButtons(True).
                        btnSend.Enabled = True
                        btnGetBatchClasses.Enabled = True
                        btnDownloadBatches.Enabled = True
                        btnCredentials.Enabled = True

                    Catch SNE As ServerNotSetException
                        LogErrorMessage(SNE)
                    Catch ex As Exception
                        LogUnexpectedError(ex)
                    Finally
                        'Reset the status check interval to wait the period of the login setting (1 hour)
                        m_lStatusCheckInterval = 60
                    End Try

                    'Add check for manual download request, and other chron starting events.
                    ConnectIfTime()
                Else 'ADD ONE HOUR
                    m_lStatusCheckInterval = m_lStatusCheckInterval + 60
                End If
                'END USER EDIT
            End If

            'Always update this logged event (if a change in the log occured)
        Finally
            SetStatus(m_serverConnect.GetLastAttemptStatus)
            EnableButtons(True)
        End Try
    End Sub

    Friend ReadOnly Property ServerConnect() As ServerConnect
        Get
            Return m_serverConnect
        End Get
    End Property

    ''' <summary>
    ''' Runs the admin sync on the tick after the counter reaches 60, which from 0 is every 61st
    ''' tick. The counter resets even when the sync throws, so a failing server is retried on the
    ''' same cadence rather than every tick.
    ''' </summary>
    Private Sub SyncAdmin()
        If m_lAdminSyncInterval >= 60 Then         ' Check admin
            Try
                m_serverConnect.SynchronizeAdminIfNeed()
            Catch SNE As ServerNotSetException
                LogErrorMessage(SNE)
            Catch ex As Exception
                LogUnexpectedError(ex)
            Finally
                m_lAdminSyncInterval = 0
            End Try
        Else
            m_lAdminSyncInterval = m_lAdminSyncInterval + 1
        End If
    End Sub

    Private Sub VolumeSync()
        ' Same scheme with 1440: starting from 0, the volume sync runs on tick 1441.
        If m_lVolumeSyncInterval >= 1440 Then         ' Check volume everyday
            Try
                m_serverConnect.SynchronizeVolume()
            Catch SNE As ServerNotSetException
                LogErrorMessage(SNE)
            Catch ex As Exception
                LogUnexpectedError(ex)
            Finally
                m_lVolumeSyncInterval = 0
            End Try
        Else
            m_lVolumeSyncInterval = m_lVolumeSyncInterval + 1
        End If
    End Sub

    Private Sub EnableButtons(ByVal bEnabled As Boolean)
        Try
            If bEnabled Then
                Me.Cursor = System.Windows.Forms.Cursors.Default
                SetIconIdle()

                If SyncTimerNeeded Then
                    SetPollTip()
                End If
            Else
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                SetIconBusy()
            End If

            ' Disabling the timer keeps a Tick from re-entering while a long server call runs.
            ' Re-enabling it restarts the full 60-second interval.
            tmrStatusCheck.Enabled = bEnabled
            btnSend.Enabled = bEnabled
            btnGetBatchClasses.Enabled = bEnabled
            btnDownloadBatches.Enabled = bEnabled
            btnCredentials.Enabled = bEnabled

            'NOTE: btnCheckNow, btnCheckLater and btnHide are not disabled so the user can manipulate the timer disable
        Catch ex As Exception
            LogUnexpectedError(ex)
        End Try
    End Sub

    Private Function CheckRSAInstallation() As Boolean
        Dim oProjectInstaller As ProjectInstaller = New ProjectInstaller()
        Dim sKey As String = "SYSTEM\CurrentControlSet\Services\" & oProjectInstaller.ServiceInstaller.ServiceName

        'Return whether the RSA service is installed
        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey)
            ' The service counts as installed when its key exists under HKLM Services. A missing
            ' key gives Nothing and so False; Using accepts Nothing and skips Dispose.
            Return Not regKey Is Nothing
        End Using

    End Function

    Private Sub closeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closeToolStripMenuItem.Click
        'Try to close our application, checking with the user first.
        Dim msgResult As MsgBoxResult
        msgResult = MsgBox(My.Resources.CheckOnClose, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Resources.Rsa)
        If msgResult = MsgBoxResult.Yes Then
            ' Application.Exit closes with reason ApplicationExitCall, which OnFormClosing does
            ' not cancel.
            Application.Exit()
        End If
    End Sub

    Private Sub statusToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles statusToolStripMenuItem.Click
        'Refresh the status, then show the UI.
        SetStatus(m_serverConnect.GetLastAttemptStatus)
        Me.Show()
    End Sub

    Public Sub SetStatus(ByVal status As String)
        'Set the main UI for the current form.
        txtStatus.Text = status
        ' Clears the selection so the read-only status text is not shown highlighted.
        txtStatus.Select(0, 0)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' Show then Hide leaves the form hidden in the tray unless it was launched for a single
        ' batch.
        Me.Show()
        If Not g_bFromCommandLine Then
            Me.Hide()
        End If
    End Sub

    Private Sub cmdHelpInteractive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelpInteractive.Click
        Help.Show(c_lBatchManagerContext)
    End Sub

    Private Sub cmdHelpRSA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelpRSA.Click
        Help.Show(c_lRSAHelpContext)
    End Sub

    Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
        MyBase.OnHelpRequested(hevent)
        If Not hevent.Handled Then
            ' F1 with no modifier key in command-line mode opens the batch manager topic; every
            ' other case opens the RSA topic.
            If Control.ModifierKeys = Keys.None And ACIRsa.g_bFromCommandLine = True Then
                cmdHelpInteractive.PerformClick()
            Else
                cmdHelpRSA.PerformClick()
            End If
            hevent.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Gates all work in tmrStatusCheck_Tick and the poll tooltip in EnableButtons.
    ''' </summary>
    Public Property SyncTimerNeeded() As Boolean
        Get
            Return m_bSynchTimerNeeded
        End Get

        Set(ByVal value As Boolean)
            m_bSynchTimerNeeded = value
        End Set
    End Property
End Class
