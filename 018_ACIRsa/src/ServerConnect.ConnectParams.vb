Option Strict On
Option Explicit On

''' <summary>
''' The rest of ServerConnect: the connect schedule taken from the site's polling settings.
''' </summary>
Partial Friend Class ServerConnect

    ''' <summary>
    ''' Maps the polling settings (seconds; -1 switches interval polling or retries off) to the start
    ''' time, the interval polling flag and interval, and the retry flag, retry interval and retry
    ''' window. Also takes the status check interval. Raises absErrorInvalidSettings
    ''' for a polling or status interval that is not above zero, and absErrorInvalidPeriod for a
    ''' retry interval or window that is not above zero. Settings that can't be had are logged and give no connect time.
    ''' </summary>
    Private Sub GetConnectParams(ByRef dtConnectTimeSimple As Date, ByRef bCheckTime As Boolean, _
                                 ByRef dtPollInterval As TimeSpan, ByRef bRetryBeforeTime As Boolean, _
                                 ByRef dtRetryInterval As TimeSpan, ByRef dtRetryWindow As TimeSpan)
        Dim oPollingSettings As Galtarix.ACIClient.clsPollingSettings
        Try
            oPollingSettings = ACIClientGetPollingSettings()
        Catch ex As Exception
            ' No settings yet (a new site that can't get them from the central site): logged, and no connect is
            ' due; the next call asks again.
            LogErrorMessage(0, ex.Message)
            dtConnectTimeSimple = Date.MaxValue
            Return
        End Try

        dtConnectTimeSimple = oPollingSettings.RSAPollingStart

        bCheckTime = oPollingSettings.RSAPollingInterval <> -1
        If (bCheckTime And oPollingSettings.RSAPollingInterval <= 0) Or oPollingSettings.RSAStatusPollingInterval <= 0 Then
            Err.Raise(absErrorInvalidSettings, "ServerConnect", "The polling settings are invalid: polling intervals must be above zero.")
        End If
        dtPollInterval = TimeSpan.FromSeconds(Math.Max(oPollingSettings.RSAPollingInterval, 0))

        bRetryBeforeTime = oPollingSettings.RSARetryMax <> -1
        If bRetryBeforeTime And (oPollingSettings.RSARetryMax <= 0 Or oPollingSettings.RSARetryInterval <= 0) Then
            Err.Raise(absErrorInvalidPeriod, "ServerConnect", "The retry period is invalid: the retry interval and period must be above zero.")
        End If
        dtRetryInterval = TimeSpan.FromSeconds(Math.Max(oPollingSettings.RSARetryInterval, 0))
        dtRetryWindow = TimeSpan.FromSeconds(Math.Max(oPollingSettings.RSARetryMax, 0))

        m_lStatusCheckInterval = oPollingSettings.RSAStatusPollingInterval
    End Sub

End Class
