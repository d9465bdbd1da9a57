Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Galtarix.ACIS.ACISInterface
Imports Galtarix.RENLETEC.Configuration
Imports Microsoft.Win32

''' <summary>The remote site: this test's run data; the agent runs in processes of its own or, for the form, in this one.</summary>
Public Module Rsa
    ''' <summary>
    ''' Bin is the folder of the assembly that holds ACIRsa.frmMain, so Start launches the
    ''' ACIRsa.exe next to the form that the form test loads into this process.
    ''' </summary>
    Public ReadOnly Bin As String = Path.GetDirectoryName(GetType(ACIRsa.frmMain).Assembly.Location)
    ''' <summary>
    ''' The registry path under HKEY_LOCAL_MACHINE where SetClient writes, and where the schedule
    ''' tests read and restore ServerName and ServerPort.
    ''' </summary>
    Public Const ClientKey As String = "Software\Galtarix Image Products\Ascent Capture\3.0\ACI Client"

    ''' <summary>
    ''' Runs the agent under mono, with the exe path quoted so a Bin containing spaces stays one
    ''' argument. UseShellExecute is off so the returned Process gives HasExited, ExitCode and Kill.
    ''' The caller owns and disposes that Process.
    ''' </summary>
    Public Function Start(ByVal strArgs As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Bin, "ACIRsa.exe") & """ " & strArgs) With {.UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Every run-data path the tests touch goes through here, relative to AscentInfo.ServerPath:
    ''' logs, outgoing batches, AdminData.xml and PubTypes.
    ''' </summary>
    Public Function Remote(ByVal strRelative As String) As String
        Return Path.Combine(AscentInfo.ServerPath, strRelative)
    End Function

    ''' <summary>
    ''' The parent folders are created first because File.WriteAllText fails on a missing directory.
    ''' An existing file is overwritten.
    ''' </summary>
    Public Sub Write(ByVal strFile As String, ByVal strText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText)
    End Sub

    ''' <summary>The ACI client's status log (Logs\ACIC&lt;yyMM&gt;.TXT).</summary>
    Public Function Log() As String
        ' The name changes each month: yyMM is the two-digit year followed by the month. A run
        ' that crosses a month boundary therefore reads a different file from the one written
        ' before it.
        Dim strFile As String = Remote(Path.Combine("Logs", String.Format("ACIC{0:yyMM}.TXT", Date.Now)))
        ' A missing log reads as empty, so Contains checks and Regex counts see nothing instead of
        ' throwing.
        If Not File.Exists(strFile) Then Return ""
        ' FileShare.ReadWrite lets this read succeed while the agent process still has the log
        ' open for writing.
        Using oReader As New StreamReader(New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return oReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Calls oDone once a second, at most nSeconds times, then checks once more and fails through
    ''' Assert.True if it is still false. With nSeconds 0 only that final check runs. The real wait
    ''' is longer than nSeconds by however long oDone itself takes.
    ''' </summary>
    Public Sub WaitFor(ByVal oDone As Func(Of Boolean), ByVal nSeconds As Integer)
        For i As Integer = 1 To nSeconds
            If oDone() Then Return
            Thread.Sleep(1000)
        Next
        Assert.True(oDone())
    End Sub

    ''' <summary>Runs the agent until oDone, then ends it with the shutdown file.</summary>
    Public Sub RunUntil(ByVal strArgs As String, ByVal oDone As Func(Of Boolean), ByVal nSeconds As Integer)
        Using oAgent As Process = Start(strArgs)
            Try
                WaitFor(oDone, nSeconds)
                ' A fixed 3-second pause comes between the met condition and the shutdown request.
                Thread.Sleep(3000)
                ' The agent is expected to stop when RSAShutD.txt appears in the local path. It
                ' must then exit within 30 s with exit code 0.
                File.WriteAllText(Path.Combine(AscentInfo.LocalPath, "RSAShutD.txt"), "")
                Assert.True(oAgent.WaitForExit(30000))
                Assert.Equal(0, oAgent.ExitCode)
            Finally
                ' If any assertion above fails, a still-running agent is killed so it does not
                ' outlive the test and keep writing the shared run data.
                If Not oAgent.HasExited Then oAgent.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Creates batch nBatch under ACIS/Outgoing/&lt;n&gt;: a BatchProperties.xml that names it
    ''' "Remote &lt;n&gt;", plus one image file holding plain text. The tests treat that folder's
    ''' removal as proof the batch was sent.
    ''' </summary>
    Public Sub Outgoing(ByVal nBatch As Integer)
        Write(Remote("ACIS/Outgoing/" & nBatch & "/BatchProperties.xml"), "<BatchProperties><BatchName>Remote " & nBatch &
            "</BatchName><BatchDefGUID>{22222222-0000-0000-0000-000000000001}</BatchDefGUID></BatchProperties>")
        Write(Remote("ACIS/Outgoing/" & nBatch & "/Images/00000001.tif"), "remote page")
    End Sub

    ''' <summary>The polling settings the client keeps from the central site's admin data (seconds; -1: off).</summary>
    Public Sub Polling(ByVal strStart As String, ByVal nInterval As Integer, ByVal nRetryInterval As Integer, ByVal nRetryMax As Integer)
        ' The four arguments fill the placeholders by position. For example, Polling(start, 1800,
        ' 600, -1) writes RSAPOLLINGINTERVAL 1800, RSARETRYINTERVAL 600 and RSARETRYMAX -1. Status
        ' polling is always 300 and interactive polling is always 2.
        Write(Remote("ACIS/AdminData.xml"), String.Format("<AdminData Revision=""1"" Profile=""Default""><PollingSettings CENTRALCONTROL=""0"" " &
            "RSAPOLLINGSTART=""{0}"" RSAPOLLINGINTERVAL=""{1}"" RSARETRYINTERVAL=""{2}"" RSARETRYMAX=""{3}"" RSASTATUSPOLLINGINTERVAL=""300"" " &
            "INTERACTIVEPOLLINGINTERVAL=""2"" /></AdminData>", strStart, nInterval, nRetryInterval, nRetryMax))
    End Sub

    Public Sub SetClient(ByVal strName As String, ByVal strValue As String)
        ' CreateSubKey opens the key, or creates it if it is missing, so the value is written even
        ' on a fresh registry.
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(ClientKey)
            oKey.SetValue(strName, strValue)
        End Using
    End Sub

    Public Function FreePort() As Integer
        ' Port 0 makes the OS pick a free loopback port. The listener is stopped at once, so
        ' nothing listens on the returned port afterwards, although another process could take it
        ' later.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function
End Module

''' <summary>A desktop's system tray for the agent's icon: this test's own X connection owns the tray selection.</summary>
Public Class SystemTray
    Implements IDisposable

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal display As IntPtr) As IntPtr
    Private Declare Function XCreateSimpleWindow Lib "libX11.so.6" (ByVal display As IntPtr, ByVal parent As IntPtr, ByVal x As Integer, ByVal y As Integer,
        ByVal width As Integer, ByVal height As Integer, ByVal borderWidth As Integer, ByVal border As IntPtr, ByVal background As IntPtr) As IntPtr
    Private Declare Ansi Function XInternAtom Lib "libX11.so.6" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Integer) As IntPtr
    Private Declare Function XSetSelectionOwner Lib "libX11.so.6" (ByVal display As IntPtr, ByVal selection As IntPtr, ByVal owner As IntPtr, ByVal time As IntPtr) As Integer
    Private Declare Function XFlush Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal display As IntPtr) As Integer
    ''' <summary>
    ''' A zero name pointer opens the display named by DISPLAY. The connection stays open for the
    ''' object's lifetime, because the selection is held only while it is open.
    ''' </summary>
    Private ReadOnly m_display As IntPtr = XOpenDisplay(IntPtr.Zero)

    Public Sub New()
        ' Makes a 1x1 child of the root window the owner of the _NET_SYSTEM_TRAY_S0 selection,
        ' with time 0 (CurrentTime). To other X clients on screen 0, this is what a running system
        ' tray looks like.
        XSetSelectionOwner(m_display, XInternAtom(m_display, "_NET_SYSTEM_TRAY_S0", 0),
            XCreateSimpleWindow(m_display, XDefaultRootWindow(m_display), 0, 0, 1, 1, 0, IntPtr.Zero, IntPtr.Zero), IntPtr.Zero)
        ' Xlib buffers requests, so the flush sends the ownership to the server now, before the
        ' agent is started.
        XFlush(m_display)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the connection releases the selection, so the tray vanishes when the Using block
        ' ends.
        XCloseDisplay(m_display)
    End Sub
End Class

''' <summary>The central site of the client's tests, whose default profile here polls every minute and checks a single batch's status every 2 seconds.</summary>
Public Class CentralSite
    Inherits Global.ACIClient.Tests.CentralSite

    Public Sub New()
        ' Changes the default profile in the base fixture's database to a 60-second agent poll and
        ' a 2-second interactive poll.
        Sql("UPDATE AcisProfile SET RSAPollingInterval = 60, InteractivePollingInterval = 2 WHERE Name = 'Default'")
        ' Port is the inherited fixture's server port. ChangeNotified is called through a remoting
        ' proxy to that server's IACIServer endpoint, after the profile update.
        CType(RemotingServices.Connect(GetType(IACIServer), "http://127.0.0.1:" & Port & "/IACIServer"), IACIServer).ChangeNotified()
        ' Deletes the AdminData.xml that an earlier Polling call may have written, so no locally
        ' written polling settings remain.
        File.Delete(Remote("ACIS/AdminData.xml"))
    End Sub
End Class

''' <summary>
''' Agent runs against the shared CentralSite fixture. xUnit creates the fixture once for this class
''' and passes it to each test instance.
''' </summary>
Public Class AgentTests
    Implements IClassFixture(Of CentralSite)

    Private ReadOnly F As CentralSite

    Public Sub New(ByVal oFixture As CentralSite)
        F = oFixture
    End Sub

    <Fact>
    Public Sub TrayAgent_SendsGetsClassesAndBatchesOnItsFirstTick_AndTheShutdownFileEndsIt()
        ' Batch 7 exists before the agent starts, so the first tick has a batch to send.
        Outgoing(7)
        ' with a system tray, whose icon the agent removes as it ends
        Using New SystemTray()
            ' All three log messages must appear within 120 seconds. Each poll reads the log once
            ' for every message it checks.
            RunUntil("", Function() Log().Contains("Batch 7 sent") AndAlso Log().Contains("Batch classes received") AndAlso Log().Contains("downloaded"), 120)
        End Using
        ' The sent batch's outgoing folder is gone, and the fetched batch classes are in
        ' PubTypes/classes.xml.
        Assert.False(Directory.Exists(Remote("ACIS/Outgoing/7")))
        Assert.True(File.Exists(Remote("PubTypes/classes.xml")))
    End Sub

    <Fact>
    Public Sub SingleBatch_SendsItUntilTheCentralSiteHasIt_AndExits()
        Outgoing(8)
        ' No shutdown file is written here: the agent has to exit by itself within 150 seconds.
        Using oAgent As Process = Start("/b:8 /w:0 /m:1024")
            Try
                Assert.True(oAgent.WaitForExit(150000))
            Finally
                If Not oAgent.HasExited Then oAgent.Kill()
            End Try
        End Using
        Assert.Contains("Batch 8 sent", Log())
        ' Exactly one catalog row with this name: the batch reached the central site, and it is
        ' there only once.
        Assert.Equal(1L, F.Sql("SELECT COUNT(*) FROM BatchCatalog WHERE BatchName = 'Remote 8'"))
    End Sub

    ''' <summary>The service's key as Mono keeps it on disk (another process writes and deletes it).</summary>
    Private Shared Function ServiceKeyFile() As String
        ' Walks the Mono on-disk registry one key level at a time under
        ' MONO_REGISTRY_PATH/LocalMachine.
        Dim strDir As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine")
        For Each strPart As String In {"SYSTEM", "CurrentControlSet", "Services", "ACIS Remote Synchronization Agent"}
            ' Returns Nothing at the first missing level; this is how the uninstall check sees
            ' that the key is gone.
            If Not Directory.Exists(strDir) Then Return Nothing
            ' Folder names are matched ignoring case, so a key stored on disk in a different case
            ' is still found.
            strDir = Directory.GetDirectories(strDir).FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), strPart, StringComparison.OrdinalIgnoreCase))
            If strDir Is Nothing Then Return Nothing
        Next
        Return Path.Combine(strDir, "values.xml")
    End Function

    ''' <summary>
    ''' Requires only that the agent exits within 60 s; the exit code is not checked.
    ''' </summary>
    Private Shared Sub RunToEnd(ByVal strArgs As String)
        Using oAgent As Process = Start(strArgs)
            Assert.True(oAgent.WaitForExit(60000))
        End Using
    End Sub

    <Fact>
    Public Sub Service_IsInstalledRunsIsStoppedAndUninstalled()
        RunToEnd("/install")
        Try
            ' The file is XML, so the quote after the exe path appears as &quot; in the stored
            ' value.
            Assert.Contains("ACIRsa.exe&quot; /SERVICE", File.ReadAllText(ServiceKeyFile()))
            ' Counts the sync messages already in the log, so only a new sync by this service run
            ' satisfies the wait below.
            Dim nSyncs As Integer = Regex.Matches(Log(), "Batch classes received").Count
            Using oService As Process = Start("/SERVICE")
                Try
                    ' past the enterprise licence check (a connection to the central host's licence server), it synchronizes
                    WaitFor(Function() Regex.Matches(Log(), "Batch classes received").Count > nSyncs, 60)
                    Assert.False(oService.HasExited)
                    ' A second process run with /stop must make the running service exit within 30
                    ' s.
                    RunToEnd("/stop")
                    Assert.True(oService.WaitForExit(30000))
                Finally
                    If Not oService.HasExited Then oService.Kill()
                End Try
            End Using
        Finally
            ' Uninstall runs even when an assertion fails, so no service key is left for other
            ' tests. The Null check after it confirms the key was removed.
            RunToEnd("/uninstall")
        End Try
        Assert.Null(ServiceKeyFile())
    End Sub

    <Fact>
    Public Sub Form_ShowsStatus_AndItsButtonsAndMenusSynchronize()
        ' My.Application first, as in the program: its type initializer readies the form's thread for remoting
        Assert.NotNull(ACIRsa.My.MyProject.Application)
        ' Forms.frmMain is the project's default instance, and Show runs its load.
        Dim oForm As ACIRsa.frmMain = ACIRsa.My.MyProject.Forms.frmMain
        oForm.Show()
        Try
            ' loaded hidden, as a tray agent, after its first tick
            Assert.False(oForm.Visible)
            Assert.Equal("<< RSA >>", oForm.Text)
            ' The last-send label no longer shows "<None>", so the load has already run a send.
            Assert.NotEqual("<None>", oForm.lblLastSend.Text)

            oForm.statusToolStripMenuItem.PerformClick()
            Assert.True(oForm.Visible)
            Assert.Contains("Batch classes received", oForm.txtStatus.Text)

            ' classes.xml is deleted first, so the assertion proves the button fetched it again
            ' rather than finding an old copy.
            File.Delete(Remote("PubTypes/classes.xml"))
            oForm.btnGetBatchClasses.PerformClick()
            Assert.True(File.Exists(Remote("PubTypes/classes.xml")))

            Outgoing(6)
            oForm.btnDownloadBatches.PerformClick()
            ' Downloading leaves batch 6's outgoing folder in place; only Send removes it.
            Assert.True(Directory.Exists(Remote("ACIS/Outgoing/6")))
            oForm.btnSend.PerformClick()
            Assert.False(Directory.Exists(Remote("ACIS/Outgoing/6")))
            ' The last non-empty log line, with lines split on both CRLF and LF, must start with
            ' the status box's text.
            Assert.StartsWith(Log().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last(), oForm.txtStatus.Text)
            ' a picture of the status window, in the run data's local folder
            System.Windows.Forms.Application.DoEvents()
            ' The DoEvents call before this lets the form repaint, so the screen copy shows the
            ' current status text.
            Using oPicture As New System.Drawing.Bitmap(oForm.Width, oForm.Height)
                ' Copies the screen area under the form into the bitmap, starting at its top-left
                ' corner.
                System.Drawing.Graphics.FromImage(oPicture).CopyFromScreen(oForm.Location, System.Drawing.Point.Empty, oForm.Size)
                oPicture.Save(Path.Combine(AscentInfo.LocalPath, "rsa-status.png"))
            End Using

            ' The close is queued with BeginInvoke before the click. It runs once the About box's
            ' modal loop pumps messages, closing every open AboutBoxForm so PerformClick can
            ' return.
            oForm.BeginInvoke(New Action(Sub() System.Windows.Forms.Application.OpenForms.OfType(Of Galtarix.AscentCapture.UserInterface.AboutBoxForm)().ToList().ForEach(Sub(o) o.Close())))
            oForm.aboutToolStripMenuItem.PerformClick()

            oForm.btnHide.PerformClick()
            Assert.False(oForm.Visible)
        Finally
            ' Disposes the form's default instance even when an assertion fails.
            oForm.Dispose()
        End Try
    End Sub
End Class

''' <summary>The agent's rules with no central site: connect times from the polling settings, and refused credentials.</summary>
Public Class ScheduleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this delete keeps one test's polling settings
    ''' away from the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Remote("ACIS/AdminData.xml"))
    End Sub

    ''' <summary>
    ''' The UTC 08:00 start written by Polling, converted to local time, so the expected values hold
    ''' in any time zone.
    ''' </summary>
    Private Shared ReadOnly Start8 As Date = New Date(2026, 1, 1, 8, 0, 0, DateTimeKind.Utc).ToLocalTime()

    <Fact>
    Public Sub NextConnect_IsTheStartThenTheNextIntervalAfterNow_OrNoneWithoutAnInterval()
        ' Start at 08:00 UTC, a 1800 s (30 min) interval, a 600 s retry interval, and retry max -1
        ' (off).
        Polling("2026-01-01 08:00:00", 1800, 600, -1)
        Using oConnect As New ACIRsa.ServerConnect()
            ' Before the start time, the next connect is the start itself.
            Assert.Equal(Start8, oConnect.GetNextConnectTime(Start8.AddMinutes(-60)))
            ' At start+70 min the slots are +60 and +90, so the next one after now is +90. At +80
            ' it is still +90.
            Assert.Equal(Start8.AddMinutes(90), oConnect.GetNextConnectTime(Start8.AddMinutes(70)))
            Assert.Equal(Start8.AddMinutes(90), oConnect.GetNextConnectTime(Start8.AddMinutes(80)))
            ' At +90 min 40 s the result is still +90, so times compare by minute and a slot in
            ' the current minute counts as due.
            Assert.Equal(Start8.AddMinutes(90), oConnect.GetNextConnectTime(Start8.AddMinutes(90).AddSeconds(40)))
        End Using
        Polling("2026-01-01 08:00:00", -1, 600, -1)
        Using oConnect As New ACIRsa.ServerConnect()
            ' With interval -1 there is no regular connect, and the far-future sentinel is
            ' returned.
            Assert.Equal(New Date(9999, 12, 31, 23, 59, 0), oConnect.GetNextConnectTime(Start8.AddMinutes(1)))
        End Using
    End Sub

    <Fact>
    Public Sub AfterAFailedConnect_RetriesComeEveryRetryInterval_OnlyInsideTheRetryWindow()
        ' all in one minute
        If Date.Now.Second > 50 Then Thread.Sleep(10000)
        Dim dtStart As Date = Date.Now.AddMinutes(-1)
        ' The start is one minute ago, with a 3 h interval, a 600 s retry interval and a 1800 s
        ' retry window. The string is in UTC, like Start8.
        Polling(dtStart.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"), 3 * 3600, 600, 1800)
        Using oConnect As New ACIRsa.ServerConnect()
            Dim strServer As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\" & ClientKey, "ServerName", ""))
            ' A blank ServerName makes the connect fail at once with "No central site server is
            ' set". The Finally restores the saved value.
            SetClient("ServerName", "")
            Try
                oConnect.ConnectToServerAt(False)
            Finally
                SetClient("ServerName", strServer)
            End Try
            Assert.Contains("No central site server is set", Log())
            Dim dtFail As Date = oConnect.GetTimeMinute(Date.Now)
            Dim dtRegular As Date = oConnect.GetTimeMinute(dtStart).AddHours(3)
            ' After a failure in minute F: at F+1 the next connect is F+10, and at F+25 it is
            ' F+30, the last retry inside the 30-minute window. At F+35 the window is over and the
            ' regular start+3h slot applies.
            Assert.Equal(dtFail.AddMinutes(10), oConnect.GetNextConnectTime(dtFail.AddMinutes(1)))
            Assert.Equal(dtFail.AddMinutes(30), oConnect.GetNextConnectTime(dtFail.AddMinutes(25)))
            Assert.Equal(dtRegular, oConnect.GetNextConnectTime(dtFail.AddMinutes(35)))
        End Using
    End Sub

    <Fact>
    Public Sub InvalidPollingSettings_RaiseTheSettingsAndPeriodErrors()
        ' Each case is (interval, retry interval, retry max) with the expected Err.Number.
        ' Interval 0 gives 20001; a zero retry interval or zero retry max gives 20002.
        For Each oCase In {({0, 600, -1}, 20001), ({1800, 0, 3600}, 20002), ({1800, 600, 0}, 20002)}
            Polling("2026-01-01 08:00:00", oCase.Item1(0), oCase.Item1(1), oCase.Item1(2))
            Using oConnect As New ACIRsa.ServerConnect()
                Dim nError As Integer = 0
                Try
                    oConnect.GetNextConnectTime(Start8)
                Catch ex As Exception
                    ' The VB Err object is set from the caught exception; nError stays 0 if
                    ' nothing is thrown.
                    nError = Err.Number
                End Try
                Assert.Equal(oCase.Item2, nError)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub NewSite_CentralSiteNotReached_IsLoggedEachTime_WithNoConnectDue()
        ' With no AdminData.xml there are no polling settings, as on a new site.
        File.Delete(Remote("ACIS/AdminData.xml"))
        Dim strPort As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\" & ClientKey, "ServerPort", ""))
        ' Nothing listens on a FreePort port, so every connect attempt is refused. The Finally
        ' restores the saved port.
        SetClient("ServerPort", FreePort().ToString())
        Dim nErrors As Integer = Regex.Matches(Log(), "refused").Count
        Try
            Using oConnect As New ACIRsa.ServerConnect()
                ' Two calls, each returning the sentinel. The count check below requires exactly
                ' one new "refused" log entry per call.
                Assert.Equal(New Date(9999, 12, 31, 23, 59, 0), oConnect.GetNextConnectTime(Date.Now))
                Assert.Equal(New Date(9999, 12, 31, 23, 59, 0), oConnect.GetNextConnectTime(Date.Now))
            End Using
        Finally
            SetClient("ServerPort", strPort)
        End Try
        Assert.Equal(nErrors + 2, Regex.Matches(Log(), "refused").Count)
    End Sub

    <Fact>
    Public Sub RefusedCredentials_EndTheSynchronization()
        Dim nPort As Integer = FreePort()
        Dim nRequests As Integer = 0
        Dim oListener As New HttpListener()
        oListener.Prefixes.Add("http://localhost:" & nPort & "/")
        oListener.Start()
        ' A background thread cannot keep the test process alive. Once Stop is called, GetContext
        ' throws, and the loop ends.
        Dim oServer As New Thread(Sub()
                                      While oListener.IsListening
                                          Try
                                              Dim oContext As HttpListenerContext = oListener.GetContext()
                                              ' Interlocked because the test thread reads
                                              ' nRequests in RunUntil's condition while this
                                              ' thread writes it.
                                              Interlocked.Increment(nRequests)
                                              oContext.Response.StatusCode = 401
                                              oContext.Response.Close()
                                          Catch ex As Exception
                                              Exit While
                                          End Try
                                      End While
                                  End Sub) With {.IsBackground = True}
        oServer.Start()
        Dim strPort As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\" & ClientKey, "ServerPort", ""))
        SetClient("ServerPort", nPort.ToString())
        Polling("2026-01-01 08:00:00", 60, 600, -1)
        Outgoing(5)
        ' Counts the 401 lines already logged, so the final check needs a new one.
        Dim nRefused As Integer = Regex.Matches(Log(), "\(401\)").Count
        Try
            ' silent (/s): the credentials dialog counts as cancelled
            RunUntil("/s", Function() nRequests >= 3, 60)
        Finally
            SetClient("ServerPort", strPort)
            oListener.Stop()
            ' Batch 5 was never accepted, so its outgoing folder is removed here so it does not
            ' reach other tests.
            Directory.Delete(Remote("ACIS/Outgoing/5"), True)
        End Try
        ' the synchronization failed: the classes that were not fetched are in the status log
        Assert.True(Regex.Matches(Log(), "\(401\)").Count > nRefused)
    End Sub
End Class
