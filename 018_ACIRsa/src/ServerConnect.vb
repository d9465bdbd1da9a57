' Drives synchronization with a server through one client object held in m_oACIClient, and mirrors
' progress on frmMain's labels, tip and buttons. Public entry points arm a one-time credential
' prompt, then call the ACIClient* wrappers. The wrappers turn the client's server-not-set COM
' error into ServerNotSetException, and after an unauthorized HTTP error they show the credentials
' dialog once and repeat the call. Each connect attempt records its time and outcome in
' m_dtLastConnect and m_nLastConnectStatus, and failures stamp m_dtFirstConnectFail.
' GetNextConnectTime reads these to pick the next scheduled time, switching to a retry series
' after a failure.
Imports System.Runtime.InteropServices
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class ServerConnect
    Implements IDisposable
    ''' <summary>
    ''' Outcome of the latest connect attempt. Only Never makes GetLastAttempt report no attempt,
    ''' and only Fail lets GetNextConnectTime use the retry series.
    ''' </summary>
    Private Enum dorvolinLastConnectStatus
        dorvolinLastConnectNever = 0
        dorvolinLastConnectSuccess = 1
        dorvolinLastConnectFail = 2
    End Enum

    Private WithEvents m_oACIClient As Galtarix.ACIClient.Client
    ''' <summary>
    ''' Start of the retry series in GetNextConnectTime. The constructor sets it to the current
    ''' minute, every failed ConnectToServerAt sets it again, and a success never clears it.
    ''' </summary>
    Private m_dtFirstConnectFail As Date
    ''' <summary>
    ''' Last retry time allowed. Each GetNextConnectTime call recomputes it as m_dtFirstConnectFail
    ''' plus the retry window, truncated to the minute.
    ''' </summary>
    Private m_dtFinalRetry As Date
    Private m_dtLastConnect As Date
    Private m_nLastConnectStatus As dorvolinLastConnectStatus
    ''' <summary>
    ''' True only when the registry value is exactly "1". In that case SynchronizeBatchesAndClasses
    ''' rethrows the first step failure instead of carrying on.
    ''' </summary>
    Private m_bThrowOnFirstSynchError As Boolean

    ''' <summary>
    ''' Returned by StatusCheckWaitPeriod and not changed anywhere in this class.
    ''' </summary>
    Private m_lStatusCheckInterval As Integer = 300
    Private m_lInteractiveInterval As Integer = 10

    ''' <summary>
    ''' Each public operation arms this and GetAuthenticationAfterError clears it, so the
    ''' credentials dialog appears at most once per armed operation.
    ''' </summary>
    Private m_bShowAuthDialogOnAuthError As Boolean

    Public Sub New()
        m_oACIClient = New Galtarix.ACIClient.Client
        m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectNever

        m_dtFirstConnectFail = GetTimeMinute(Date.Now)

        Dim setting As String = Galtarix.RENLETEC.Configuration.AscentInfo.GetRegistrySetting("RsaThrowOnFirstSynchError")
        m_bThrowOnFirstSynchError = setting = "1"

    End Sub

    Public ReadOnly Property StatusCheckWaitPeriod() As Integer
        Get
            Return m_lStatusCheckInterval
        End Get
    End Property


    Public Sub SynchronizeStart()
        m_oACIClient.SynchronizeStart()
    End Sub


    ''' <summary>
    ''' Runs one full synchronization and absorbs any exception. The error is logged through the
    ''' client and the failure time and status are recorded, and the Finally always replaces the
    ''' in-process text with the attempt time and Done.
    ''' </summary>
    Public Sub ConnectToServerAt(ByVal bDownloadBatchesOnly As Boolean)
        Dim strError As String = String.Empty

        ' Shows the start time and in-process text until the Finally replaces them.
        frmMain.lblLastSend.Text = Date.Now.ToString
        frmMain.lblLastStatus.Text = My.Resources.Resources.InProcess

        Try
            SynchronizeBatchesAndClasses(bDownloadBatchesOnly)
            m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectSuccess
        Catch ex As COMException
            m_dtFirstConnectFail = GetTimeMinute(Date.Now)
            m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectFail
            ' COM errors keep their ErrorCode in the log, while other exceptions are logged with
            ' code 0.
            LogErrorMessage(ex.ErrorCode, ex.Message)
        Catch ex As Exception
            m_dtFirstConnectFail = GetTimeMinute(Date.Now)
            m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectFail
            LogErrorMessage(0, ex.Message)

        Finally
            ' Set before GetLastAttempt so the label shows this attempt's time.
            m_dtLastConnect = Date.Now
            frmMain.lblLastSend.Text = GetLastAttempt()
            frmMain.lblLastStatus.Text = My.Resources.Resources.Done
        End Try

    End Sub

    ''' <summary>
    ''' Sends one batch, and if the send does not report success, keeps the user in a countdown loop
    ''' that rechecks status. The loop ends when a check succeeds or the user picks Check Later, and
    ''' both cases return True. Exceptions from the wrappers propagate after the Finally records a
    ''' failure.
    ''' </summary>
    Public Function SendBatch(ByVal lBatchID As Integer, ByVal bDialogsVisible As Boolean) As Boolean
        Dim bConnected As Boolean
        m_bShowAuthDialogOnAuthError = True

        ' Fetched before any form changes, so a failure here leaves the buttons untouched.
        Dim oPollingSettings As Galtarix.ACIClient.clsPollingSettings = ACIClientGetPollingSettings()
        Dim lInteractiveInterval As Integer = oPollingSettings.InteractivePollingInterval
        frmMain.lblLastSend.Text = Date.Now.ToString
        frmMain.lblLastStatus.Text = My.Resources.Resources.InProcess

        ' Switches the form into interactive mode, where only Check Now, Check Later and the
        ' interactive help stay visible and Check Later becomes the form's cancel button.
        frmMain.btnCheckNow.Enabled = False
        frmMain.btnCheckLater.Visible = True
        frmMain.btnCheckLater.Enabled = False
        VB6.SetCancel(frmMain.btnCheckLater, True)

        frmMain.btnCheckNow.Visible = True
        frmMain.btnCheckNow.Enabled = False

        frmMain.cmdHelpInteractive.Visible = True
        frmMain.cmdHelpInteractive.Enabled = True

        frmMain.btnSend.Visible = False
        frmMain.btnSend.Enabled = False

        frmMain.btnDownloadBatches.Visible = False
        frmMain.btnDownloadBatches.Enabled = False

        frmMain.btnGetBatchClasses.Visible = False
        frmMain.btnGetBatchClasses.Enabled = False

        frmMain.btnCredentials.Visible = False
        frmMain.btnCredentials.Enabled = False

        frmMain.btnHide.Visible = False
        frmMain.btnHide.Enabled = False

        frmMain.cmdHelpRSA.Visible = False
        frmMain.cmdHelpRSA.Enabled = False
        frmMain.Refresh()

        Try
            frmMain.SetTip(My.Resources.Resources.SendingBatches)
            bConnected = ACIClientSendBatch(lBatchID, bDialogsVisible)

            ' ACIClientSendBatch returns False both when the send did not succeed and when
            ' credentials were refused. In the refused case it sets g_bCheckLater, so the first
            ' countdown tick exits and the method returns True.
            While Not bConnected
                frmMain.btnCheckNow.Enabled = True
                VB6.SetDefault(frmMain.btnCheckNow, True)
                frmMain.btnCheckNow.Focus()
                frmMain.btnCheckLater.Enabled = True
                frmMain.Refresh()

                ' Counts down from the polling interval to 0 inclusive, one second per tick. With
                ' an interval of 10 the label shows 10 through 0 and the wait is about 11 seconds.
                ' DoEvents lets the form process input that sets g_bCheckNow or g_bCheckLater.
                While lInteractiveInterval >= 0
                    frmMain.lblLastStatus.Text = String.Format(My.Resources.Resources.StatCheckInSeconds, lInteractiveInterval)
                    lInteractiveInterval -= 1
                    System.Windows.Forms.Application.DoEvents()
                    If frmMain.g_bCheckNow Or frmMain.g_bCheckLater Then
                        ' Only g_bCheckNow is reset here, so g_bCheckLater stays set for the test
                        ' below.
                        frmMain.g_bCheckNow = False
                        Exit While
                    End If

                    System.Threading.Thread.Sleep(1000)
                End While

                ' Check Later ends the wait and counts as success, so the Finally records Success.
                If frmMain.g_bCheckLater Then
                    bConnected = True
                    Return True
                End If

                frmMain.btnCheckNow.Enabled = False
                VB6.SetDefault(frmMain.btnCheckNow, False)
                frmMain.btnCheckLater.Enabled = False

                ' Reloads the countdown for the next round. A status code of 0 is treated as
                ' connected and ends the outer loop.
                lInteractiveInterval = oPollingSettings.InteractivePollingInterval
                bConnected = (ACIClientCheckStatus(lBatchID) = 0)
            End While

            Return bConnected

        Finally
            ' Runs on return and on exceptions, and an exception leaves bConnected False so a
            ' failure is recorded.
            m_dtLastConnect = Date.Now
            If bConnected Then
                m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectSuccess
            Else
                m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectFail
            End If
            frmMain.btnCheckNow.Enabled = False
            frmMain.lblLastSend.Text = GetLastAttempt()
            frmMain.lblLastStatus.Text = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Checks status with 0 as the batch argument and without the credential-retry wrapper. Only
    ''' the server-not-set COM error is translated, and other exceptions propagate unchanged after
    ''' the labels are restored.
    ''' </summary>
    Public Function CheckBatchStatus() As Integer
        frmMain.lblLastSend.Text = Date.Now.ToString
        frmMain.lblLastStatus.Text = My.Resources.Resources.InProcess
        frmMain.btnCheckNow.Enabled = False
        frmMain.btnCheckLater.Enabled = False

        Try
            frmMain.SetTip(My.Resources.Resources.CheckingStatus)
            Return m_oACIClient.CheckStatus(0)
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Finally
            frmMain.lblLastSend.Text = GetLastAttempt()
            frmMain.lblLastStatus.Text = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Starts from the regular schedule from GetConnectParams. The retry series replaces it only
    ''' when the last attempt failed, retries are enabled, the retry time is no later than
    ''' m_dtFinalRetry and it comes sooner than the regular time.
    ''' </summary>
    Public Function GetNextConnectTime(ByRef dtNow As Date) As Date
        Dim bCheckTime As Boolean
        Dim bRetryBeforeTime As Boolean
        Dim dtPollInterval As TimeSpan
        Dim dtConnectTimeSimple As Date, dtConnectTimeInterval As Date
        Dim dtConnectTimeIntervalRetry As Date
        Dim dtRetryWindow As TimeSpan
        Dim dtRetryInterval As TimeSpan

        GetConnectParams(dtConnectTimeSimple, bCheckTime, dtPollInterval, bRetryBeforeTime, dtRetryInterval, dtRetryWindow)

        dtConnectTimeInterval = GetNextInterval(dtConnectTimeSimple, bCheckTime, dtPollInterval, dtNow)

        'if it has failed before, then check to see if we need to back off.

        If m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectFail And bRetryBeforeTime Then
            LogMessage("Failed to connect last time and they want to retry")
            'this retry job get its time based on the first connection failure not based on
            'any times the user has set

            'its not a fixed back off necessarily, it is interval that always goes forward from 
            'the first error time for a portion of the days until the next daily set time.
            m_dtFinalRetry = GetTimeMinute(m_dtFirstConnectFail + dtRetryWindow)
            ' For example, a first failure at 09:00 with a 15-minute retry interval, a 2-hour
            ' window and now at 09:20 gives a retry at 09:30 and a final retry of 11:00. The 09:30
            ' retry is used if the regular time is later.
            dtConnectTimeIntervalRetry = GetNextInterval(m_dtFirstConnectFail, bRetryBeforeTime, dtRetryInterval, dtNow)
            ' Once the retry series passes m_dtFinalRetry, only the regular schedule applies.
            If dtConnectTimeIntervalRetry <= m_dtFinalRetry Then

                'choose the first correct one
                If dtConnectTimeInterval > dtConnectTimeIntervalRetry Then _
                    dtConnectTimeInterval = dtConnectTimeIntervalRetry

            End If
        End If

        Return dtConnectTimeInterval

    End Function

    ''' <summary>
    ''' Truncates to the whole minute, dropping seconds and fractions, so 09:41:37.5 becomes
    ''' 09:41:00. The argument is not modified despite ByRef.
    ''' </summary>
    Public Function GetTimeMinute(ByRef dtIn As Date) As Date
        Return New Date(dtIn.Year, dtIn.Month, dtIn.Day, dtIn.Hour, dtIn.Minute, 0)
    End Function

    ''' <summary>
    ''' Returns the first point at or after dtNow on the grid dtStart, dtStart + dtInterval, and so
    ''' on, at minute precision. When intervals are off and dtStart has passed, it returns
    ''' Date.MaxValue truncated to the minute, a time that never arrives.
    ''' </summary>
    Private Function GetNextInterval( _
        ByVal dtStart As Date, ByVal bUseInterval As Boolean, ByVal dtInterval As TimeSpan, ByVal dtNow As Date) _
        As Date
        Dim dtResult As Date
        Dim dtStartMinute As Date, dtNowMinute As Date
        Dim dtIntervalStart As Date
        Dim dtElapsed As TimeSpan
        Dim lIntervals As Integer

        LogVariable("dtStart = ", dtStart)
        LogVariable("dtInterval = ", dtInterval)
        LogVariable("dtNow = ", dtNow)

        'get rid of the seconds part for our calcs
        dtStartMinute = GetTimeMinute(dtStart)
        dtNowMinute = GetTimeMinute(dtNow)

        ' A start time still ahead of now, or equal to it at minute precision, is returned as is,
        ' even with intervals on.
        If dtStartMinute >= dtNowMinute Then
            'if we haven't gotten to the start time yet, then that's the one
            dtResult = dtStartMinute
        Else
            If bUseInterval Then
                'determine how many intervals we've already has since the start time
                dtElapsed = dtNowMinute - dtStartMinute
                ' CInt rounds to nearest, so the count can be one too high, and the comparison
                ' below handles both cases. With start 08:00 and a 60-minute interval, now 10:20
                ' gives 2.33, rounded to 2, then 10:00 and a result of 11:00. Now 10:40 gives
                ' 2.67, rounded to 3, so 11:00 is not before now and stays.
                lIntervals = CInt(dtElapsed.TotalSeconds / dtInterval.TotalSeconds)

                'this is the last time we would have checked based on the interval
                dtIntervalStart = dtStartMinute.AddSeconds(dtInterval.TotalSeconds * lIntervals)

                'if we did not already check, then check it now
                'otherwise check it the next time in the future 
                If dtNowMinute > dtIntervalStart Then
                    dtResult = dtIntervalStart + dtInterval
                Else
                    dtResult = dtIntervalStart
                End If
            Else
                'if interval check is off, then only check at the start time
                dtResult = Date.MaxValue
            End If
        End If

        dtResult = GetTimeMinute(dtResult)
        Return dtResult
    End Function

    ''' <summary>
    ''' Looks one minute ahead, so a scheduled time in the current minute is skipped and the
    ''' following one is shown.
    ''' </summary>
    Public Function GetTooltipConnectTime() As Date
        Return GetNextConnectTime(Date.Now.AddMinutes(1))
    End Function


    Public Function GetLastAttempt() As String
        If m_nLastConnectStatus = dorvolinLastConnectStatus.dorvolinLastConnectNever Then
            Return My.Resources.Resources.None
        End If

        ' CStr formats the date in the current culture.
        Return CStr(m_dtLastConnect)
    End Function

    ''' <summary>
    ''' Reads the client's status text and returns its lines in reverse order, each followed by a
    ''' newline. For example, lines "a", "b", "c" come back as "c", "b", "a".
    ''' </summary>
    Public Function GetLastAttemptStatus() As String

        Dim oStrBuilder As System.Text.StringBuilder

        With New System.IO.StringReader(m_oACIClient.ReadStatus(50))
            oStrBuilder = New System.Text.StringBuilder(50)
            Do While .Peek <> -1
                oStrBuilder.Insert(0, Environment.NewLine)
                oStrBuilder.Insert(0, .ReadLine)
            Loop
        End With

        Return oStrBuilder.ToString()
    End Function

    Public Sub LogErrorMessage(ByRef lNum As Integer, ByRef strMsg As String)
        m_oACIClient.LogMessage(lNum, strMsg)

    End Sub

    ''' <summary>
    ''' Client progress messages go to both the status label and the form's tip.
    ''' </summary>
    Private Sub m_oACIClient_Status(ByRef strMessage As String) Handles m_oACIClient.Status
        frmMain.lblLastStatus.Text = strMessage
        frmMain.SetTip(strMessage)
    End Sub

    ''' <summary>
    ''' Re-reads the status through GetLastAttemptStatus each time the client reports a log change.
    ''' </summary>
    Private Sub m_oACIClient_LogUpdated() Handles m_oACIClient.LogUpdated
        'log is updated, so read the end

        frmMain.SetStatus(GetLastAttemptStatus())

    End Sub

    ''' <summary>
    ''' Re-arms the one-time credential prompt before the wrapped call, and the next two methods do
    ''' the same.
    ''' </summary>
    Public Sub GetClasses()
        m_bShowAuthDialogOnAuthError = True
        ACIClientGetClasses()
    End Sub

    Public Sub SynchronizeAdminIfNeed()
        m_bShowAuthDialogOnAuthError = True
        ACIClientSynchronizeAdminIfNeeded()
    End Sub

    Public Sub SynchronizeVolume()
        m_bShowAuthDialogOnAuthError = True
        ACIClientSynchronizeVolume()
    End Sub

    ''' <summary>
    ''' Repeats sending, downloading and a single class fetch until every step reports done. A False
    ''' from ACIClientSendBatches or ACIClientGetBatches leaves that step pending for another pass.
    ''' A caught exception marks its step done and calls SynchronizeStart again, and unless
    ''' m_bThrowOnFirstSynchError is set, it is kept and rethrown after
    ''' ACIClientChangePrimaryIfNeeded. With bDownloadBatchesOnly only the download runs, repeated
    ''' until it returns True.
    ''' </summary>
    Private Sub SynchronizeBatchesAndClasses(ByVal bDownloadBatchesOnly As Boolean)
        Dim bGotBatches As Boolean
        ' Download-only mode starts with classes and sends already counted as done, so the loop
        ' waits only on bGotBatches.
        Dim bGotClasses As Boolean = bDownloadBatchesOnly
        Dim bSendBatches As Boolean = bDownloadBatchesOnly
        Dim bDownloadFailed, bFailAfterSend As Boolean
        Dim lastException As Exception = Nothing

        m_bShowAuthDialogOnAuthError = True

        ' Calling SynchronizeStart Even if only downloading batches.
        ' - Galtarix ACI Client connects to ACI Server gateway which can hung on AA service 
        '   if download batches attempt to connect to the internet at same time.
        SynchronizeStart()
        Do
            ' Runs on each pass until a send has thrown, so later passes retry a send that
            ' returned False.
            If Not (bDownloadBatchesOnly Or bFailAfterSend) Then
                Try
                    frmMain.SetTip(My.Resources.Resources.SendingBatches)
                    bSendBatches = ACIClientSendBatches()
                Catch ex As Exception
                    If m_bThrowOnFirstSynchError Then
                        Throw
                    Else
                        lastException = ex
                    End If
                    bSendBatches = True
                    ' bFailAfterSend blocks both send blocks for the rest of the loop.
                    bFailAfterSend = True
                    SynchronizeStart()
                End Try
            End If

            If Not (bDownloadBatchesOnly Or bGotClasses) Then
                Try
                    frmMain.SetTip(My.Resources.Resources.GettingClasses)
                    ACIClientGetClasses()
                Catch ex As Exception
                    If m_bThrowOnFirstSynchError Then
                        Throw
                    Else
                        lastException = ex
                    End If
                    SynchronizeStart()
                End Try
                ' Set even after a caught failure, so classes are fetched at most once per call.
                bGotClasses = True
            End If

            If Not bDownloadFailed Then
                Try
                    frmMain.SetTip(My.Resources.Resources.DownloadingBatches)
                    bGotBatches = ACIClientGetBatches()
                Catch ex As Exception
                    If m_bThrowOnFirstSynchError Then
                        Throw
                    Else
                        lastException = ex
                    End If
                    bGotBatches = True
                    ' Once a download has failed, bDownloadFailed stops further downloads and the
                    ' sends that follow them.
                    bDownloadFailed = True
                    SynchronizeStart()
                End Try

                ' A second send follows each download when the last send reported done. If that
                ' send returns False, the top send retries it on the next pass.
                If Not bDownloadBatchesOnly Then
                    If bSendBatches Then
                        If Not bFailAfterSend Then
                            Try
                                frmMain.SetTip(My.Resources.Resources.SendingBatches)
                                bSendBatches = ACIClientSendBatches()
                            Catch ex As Exception
                                If m_bThrowOnFirstSynchError Then
                                    Throw
                                Else
                                    lastException = ex
                                End If
                                bSendBatches = True
                                bFailAfterSend = True
                                SynchronizeStart()
                            End Try
                        End If
                    End If
                End If
            End If
        Loop While Not (bSendBatches And bGotClasses And bGotBatches)

        ' Runs after the loop, also when a step failed, and before any kept exception is rethrown.
        ACIClientChangePrimaryIfNeeded()

        If lastException IsNot Nothing Then
            ' Only the most recently kept exception reaches the caller.
            Throw lastException
        End If

    End Sub

    ''' <summary>
    ''' Passes the flag to the client's InterruptSynchronization property and leaves the argument
    ''' unchanged.
    ''' </summary>
    Public Sub SetCancelInACIClient(ByRef bCancel As Boolean)
        m_oACIClient.InterruptSynchronization = bCancel
    End Sub

    Public Function CheckLicense(ByVal lLicType As Integer) As Boolean
        Return m_oACIClient.CheckFeatureLicense(lLicType)
    End Function

    ''' <summary>
    ''' Skips the dialog and reports Cancel when the command line contains /s or -s as a whole word,
    ''' or "silent" ending at a word boundary, case-insensitively. For example, "/S" and "-silent"
    ''' both match.
    ''' </summary>
    Friend Function ShowCredentialsDialog( _
        ByVal nHwndParent As Integer) As Galtarix.ACIClient.AuthDialogResult
        If Not System.Text.RegularExpressions.Regex.IsMatch(Command(), "[/-]s\b|silent\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Return m_oACIClient.ShowCredentialsDialog(nHwndParent, "")
        Else
            Return Galtarix.ACIClient.AuthDialogResult.daCancel
        End If
    End Function

    ''' <summary>
    ''' Returns True only after the user completes the credentials dialog for an unauthorized HTTP
    ''' error. A Retry result reopens the dialog, and any other result gives False.
    ''' </summary>
    Private Function GetAuthenticationAfterError() As Boolean
        If m_bShowAuthDialogOnAuthError AndAlso _
                m_oACIClient.IsLastHTTPErrorUnauthorized Then
            ' Cleared before the dialog so later failures do not prompt again until an operation
            ' re-arms it.
            m_bShowAuthDialogOnAuthError = False
            Dim authResult = Galtarix.ACIClient.AuthDialogResult.daRetry

            While authResult = Galtarix.ACIClient.AuthDialogResult.daRetry
                authResult = ShowCredentialsDialog(frmMain.Handle.ToInt32)
            End While

            If authResult = Galtarix.ACIClient.AuthDialogResult.daDone Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shows the pattern shared by the ACIClient* members. The server-not-set COM error becomes
    ''' ServerNotSetException and other COM errors propagate. An InvalidOperationException gets one
    ''' credential prompt and one repeated call, and errors from that call propagate. Here refused
    ''' credentials rethrow the original exception.
    ''' </summary>
    Function ACIClientGetPollingSettings() As Galtarix.ACIClient.clsPollingSettings
        Try
            Return m_oACIClient.GetPollingSettings
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                Return m_oACIClient.GetPollingSettings
            Else
                Throw
            End If
        End Try
    End Function


    ''' <summary>
    ''' On refused credentials this sets g_bCheckLater and falls out of the Catch, returning False.
    ''' SendBatch turns that into a True result on its first countdown tick.
    ''' </summary>
    Function ACIClientSendBatch(ByVal lBatchID As Object, Optional ByVal bDialogsVisible As Boolean = True) As Boolean
        Try
            Return m_oACIClient.SendBatch(lBatchID, bDialogsVisible)
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                Return m_oACIClient.SendBatch(lBatchID, bDialogsVisible)
            Else
                frmMain.g_bCheckLater = True
            End If
        End Try
    End Function


    ''' <summary>
    ''' Refused credentials rethrow, which ends SendBatch's wait loop with an exception.
    ''' </summary>
    Function ACIClientCheckStatus(ByVal lBatchID As Object) As Integer
        Try
            Return m_oACIClient.CheckStatus(lBatchID)
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                Return m_oACIClient.CheckStatus(lBatchID)
            Else
                Throw
            End If
        End Try
    End Function

    Function ACIClientSendBatches() As Boolean
        Try
            Return m_oACIClient.SendBatches(False)
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                Return m_oACIClient.SendBatches(False)
            Else
                ' Returning True on refused credentials marks the send as done, so the
                ' synchronize loop ends instead of retrying.
                Return True
            End If
        End Try
    End Function

    ''' <summary>
    ''' Refused credentials rethrow, and SynchronizeBatchesAndClasses then counts the class step as
    ''' done.
    ''' </summary>
    Sub ACIClientGetClasses()
        Try
            m_oACIClient.GetClasses()
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                m_oACIClient.GetClasses()
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Refused credentials return True, so the download step is treated as done.
    ''' </summary>
    Function ACIClientGetBatches() As Boolean
        Try
            Return m_oACIClient.GetBatches
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                Return m_oACIClient.GetBatches
            Else
                Return True
            End If
        End Try
    End Function


    ''' <summary>
    ''' Refused credentials end the call with no exception.
    ''' </summary>
    Sub ACIClientSynchronizeVolume()
        Try
            m_oACIClient.SynchronizeVolume()
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                m_oACIClient.SynchronizeVolume()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Handles refused credentials the same way as ACIClientSynchronizeVolume, and always passes
    ''' True to the client.
    ''' </summary>
    Sub ACIClientSynchronizeAdminIfNeeded()
        Try
            m_oACIClient.SynchronizeAdminIfNeeded(True)
        Catch ex As COMException
            If ex.ErrorCode = Galtarix.ACIClient.Client.ServerNotSetError Then
                Throw New ServerNotSetException(ex.Message, ex)
            End If
            Throw
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                m_oACIClient.SynchronizeAdminIfNeeded(True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Catches only InvalidOperationException, so server-not-set COM errors propagate untranslated.
    ''' </summary>
    Sub ACIClientChangePrimaryIfNeeded()
        Try
            m_oACIClient.ChangeToNewPrimarySite()
        Catch ex As InvalidOperationException
            If GetAuthenticationAfterError() Then
                m_oACIClient.ChangeToNewPrimarySite()
            End If
        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first call so repeated Dispose calls do no further work.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Releases the client only on the Dispose() path and only when it is a COM object.
                If Runtime.InteropServices.Marshal.IsComObject(m_oACIClient) Then Runtime.InteropServices.Marshal.ReleaseComObject(m_oACIClient)
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
