Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports Galtarix.ACIClient
Imports Galtarix.ACIS.ACISInterface
Imports Galtarix.RENLETEC.Configuration
Imports Microsoft.Win32
Imports Mono.Data.Sqlite

''' <summary>
''' Runs three groups of tests: a logger writing to a temporary folder, and a client talking over
''' HTTP remoting to a central site started as a separate host process. CentralSite starts that host
''' on a free port, waits until it accepts connections and has created its Default profile, then
''' seeds its SQLite system database and server folders, tells the server about the change, and
''' writes the registry values the client reads. ClientTests shares one CentralSite across its tests
''' through the class fixture. Tests that change a registry value restore it in a Finally block, so
''' the tests that follow still reach the fixture's host.
''' </summary>
Public Class LoggerTests
    <Fact>
    Public Sub Logger_WritesTheMonthsFile_AndShowsEachOfTheLastLinesOnceAsHtmlStatus()
        ' A new folder per run, so the month's log file starts empty and holds exactly the three
        ' lines written below.
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "acic-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Using oLog As New Global.ACIClient.Logger()
            oLog.LogFilePath = strDir
            oLog.UserLogWriteString(1000, "sent")
            oLog.UserLogWriteString(2500, "slow")
            oLog.UserLogWrite(3001, 0, "failed")   ' no native message texts here: the unknown-error text
            ' The file name is ACIC, then the two-digit year and two-digit month of the current
            ' date, then .TXT.
            Dim astrLines() As String = File.ReadAllLines(Path.Combine(strDir, String.Format("ACIC{0:yyMM}.TXT", Date.Now)))
            Assert.Equal(3, astrLines.Length)
            Assert.EndsWith("(3001) Unknown error -  3001:  failed", astrLines(2))
            ' LogReadStatus(2) gives the last two lines joined by a newline, oldest first.
            Assert.Equal(astrLines(1) & Environment.NewLine & astrLines(2), oLog.LogReadStatus(2))
            Dim strHtml As String = oLog.LogReadStatusHtml()
            ' Entries are split on <BR>, and each colour is the text after "bullet_" (seven
            ' characters) up to the next dot; the codes 1000, 2500 and 3001 are expected to show
            ' green, yellow and red in that order.
            Assert.Equal({"green", "yellow", "red"}, strHtml.Split({"<BR>"}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(s) s.Substring(s.IndexOf("bullet_") + 7).Split("."c)(0)).ToArray())
            ' no number: whatever the text holds in parentheses, the entry shows red
            oLog.UserLogWriteString(0, "The remote server returned an error: (401) Unauthorized.")
            oLog.UserLogWriteString(0, "sent again, (by hand)")
            ' The closing $ makes the two newest entries the end of the HTML, both with the red
            ' bullet.
            Assert.Matches("bullet_red\.gif""> [^<]*\(401\) Unauthorized\.<BR><img src=""images/bullet_red\.gif""> [^<]*\(by hand\)<BR>$", oLog.LogReadStatusHtml())
        End Using
        ' Deleted only after the Using block, once the logger has been disposed.
        Directory.Delete(strDir, True)
    End Sub
End Class

''' <summary>
''' The central site: the service host (004) with the ACI service in a process of its own, on run data of its own
''' (scripts/run with BACKEND_RUN and BACKEND_HTTP_PORT), with a published batch class, a batch routed to the remote
''' site and the remote site in the default profile (all batch classes). This test process is the remote site.
''' </summary>
Public Class CentralSite
    Implements IDisposable

    ''' <summary>
    ''' Filled in the constructor by binding a listener to port 0, reading the port the system gave
    ''' it, and stopping the listener.
    ''' </summary>
    Public ReadOnly Port As Integer
    Public ReadOnly Run As String = Path.Combine(Path.GetTempPath(), "acic-central-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SiteGuid As Guid = Guid.NewGuid()
    Public ReadOnly BatchGuid As String = Guid.NewGuid().ToString("B")
    Private ReadOnly m_oHost As Process

    Public Sub New()
        Dim oListener As New TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Port = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Dim strBin As String = Path.GetDirectoryName(GetType(Client).Assembly.Location)
        ' The run script sits in a scripts folder beside the directory of AscentInfo.ExePath; the
        ' host's lock file goes under Run, and -d points at this test assembly's folder.
        Dim oStart As New ProcessStartInfo(Path.Combine(Path.GetDirectoryName(AscentInfo.ExePath.TrimEnd("/"c)), "scripts", "run"),
            "--reset mono-service --no-daemon -l:" & Run & "/host.lock -d:" & strBin & " Galtarix.ACService.exe") With {.UseShellExecute = False}
        oStart.EnvironmentVariables("BACKEND_RUN") = Run
        oStart.EnvironmentVariables("BACKEND_HTTP_PORT") = Port.ToString()
        m_oHost = Process.Start(oStart)
        ' Up to 300 tries 200 ms apart, about 60 seconds, for the host's port to accept a
        ' connection.
        For i As Integer = 1 To 300
            Try
                ' The empty Using block connects and closes at once; a refused connection raises
                ' SocketException and the loop sleeps.
                Using New TcpClient("localhost", Port) : End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next

        ' the service creates the system profiles as it starts
        For i As Integer = 1 To 300
            Try
                ' Until the host has created the database, the query throws SqliteException, which
                ' is ignored; the loop stops once exactly one Default profile exists.
                If CLng(Sql("SELECT COUNT(*) FROM AcisProfile WHERE Name = 'Default'")) = 1 Then Exit For
            Catch ex As SqliteException
            End Try
            Threading.Thread.Sleep(200)
        Next
        Dim strServer As String = Path.Combine(Run, "server")
        ' Write creates any missing folders before writing the file.
        Write(Path.Combine(strServer, "PubTypes", "00000001.pub", "00000001.unv"),
            "<Setup><DatabaseVars SiteGUID="""" SiteName="""" SiteID=""0""/><BatchClass OriginalBatchDefID=""1""/></Setup>")
        Write(Path.Combine(strServer, "Images", "00000009", "page1.tif"), "central page")
        Sql("INSERT INTO BatchDef (BatchDefID, Name, BatchDefGUID) VALUES (1, 'Invoices', '{22222222-0000-0000-0000-000000000001}')")
        ' 1800 is the polling interval the client test reads back.
        Sql("UPDATE AcisProfile SET AllBatchClasses = 1, RSAPollingInterval = 1800 WHERE Name = 'Default'")
        ' The site GUID is stored in braced form, the same form written to the registry below.
        Sql("INSERT INTO AcisRemoteSite (SiteGUID, SiteName, SiteID, ProfileID) VALUES (@p0, 'Remote', 1, 'none')", SiteGuid.ToString("B"))
        ' Batch 9's ImageDir points at the Images folder holding 00000009/page1.tif, the page the
        ' client test later expects to download.
        Sql("INSERT INTO BatchCatalog (ExternalBatchID, BatchGUID, BatchName, ClassName, BatchDefID, ProcessID, ImageDir) VALUES (9, @p0, 'Central 9', 'Invoices', 1, 15000, @p1)",
            BatchGuid, Path.Combine(strServer, "Images"))
        Sql("INSERT INTO AcisBatchRouting (ExternalBatchID, QueueID, SiteGUID) VALUES (9, 1, @p0)", SiteGuid.ToString("B"))
        ' (the client's own address is left to the client: a proxy is kept per address, with the first one's channel)
        CType(RemotingServices.Connect(GetType(IACIServer), "http://127.0.0.1:" & Port & "/IACIServer"), IACIServer).ChangeNotified()

        ' The client reads the central site's port, its own site GUID and the cache folder from
        ' this key.
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Galtarix Image Products\Ascent Capture\3.0\ACI Client")
            oKey.SetValue("ServerPort", Port.ToString())
            oKey.SetValue("SiteGUID", SiteGuid.ToString("B"))
            oKey.SetValue("CacheFolder", Path.Combine(strServer, "ACIS", "Cache"))
        End Using
        ' the licence server this site asks is the central host's
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Galtarix Image Products\Ascent Capture Service")
            oKey.SetValue("HttpPort", Port.ToString())
        End Using
    End Sub

    Public Shared Sub Write(ByVal strFile As String, ByVal strText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText)
    End Sub

    ''' <summary>Runs SQL on the central site's system database.</summary>
    Public Function Sql(ByVal strSql As String, ByVal ParamArray aoValues() As Object) As Object
        ' Each call opens its own connection; parameters are bound by position as @p0, @p1 and so
        ' on, and the result is the first column of the first row.
        Using oConnection As New SqliteConnection("Data Source=" & Path.Combine(Run, "server", "Database", "ACSystem.db"))
            oConnection.Open()
            Using oCommand As New SqliteCommand(strSql, oConnection)
                For i As Integer = 0 To aoValues.Length - 1
                    oCommand.Parameters.AddWithValue("@p" & i, aoValues(i))
                Next
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Waits for the host to exit before deleting Run, so its files are no longer held open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_oHost.HasExited Then m_oHost.Kill()
        m_oHost.WaitForExit()
        Directory.Delete(Run, True)
    End Sub
End Class

''' <summary>
''' The fixture makes all tests in this class share one CentralSite and one host process.
''' </summary>
Public Class ClientTests
    Implements IClassFixture(Of CentralSite)

    Private ReadOnly F As CentralSite

    Public Sub New(ByVal oFixture As CentralSite)
        F = oFixture
    End Sub

    ''' <summary>
    ''' Resolves a path under the server path the client uses.
    ''' </summary>
    Private Shared Function Remote(ByVal strRelative As String) As String
        Return Path.Combine(AscentInfo.ServerPath, strRelative)
    End Function

    ''' <summary>
    ''' Polls up to 120 times, one second apart; the final Assert.True makes a timeout fail the
    ''' test.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal oDone As Func(Of Boolean))
        For i As Integer = 1 To 120
            If oDone() Then Return
            Threading.Thread.Sleep(1000)
        Next
        Assert.True(oDone())
    End Sub

    <Fact>
    Public Sub Client_ReadsPolling_SendsABatchUntilComplete_GetsClassesAndBatches()
        Using oClient As New Client()
            Dim astrStatus As New List(Of String)
            ' Gathers every status message so the test can check the send was reported.
            AddHandler oClient.Status, Sub(ByRef s As String) astrStatus.Add(s)
            oClient.SynchronizeStart()
            Dim oPolling As clsPollingSettings = oClient.GetPollingSettings()
            Assert.Equal(1800, oPolling.RSAPollingInterval)
            Assert.Equal(30, oPolling.InteractivePollingInterval)

            CentralSite.Write(Remote("ACIS/Outgoing/7/BatchProperties.xml"),
                "<BatchProperties><BatchName>Remote 7</BatchName><BatchDefGUID>{22222222-0000-0000-0000-000000000001}</BatchDefGUID></BatchProperties>")
            CentralSite.Write(Remote("ACIS/Outgoing/7/Images/00000001.tif"), "remote page")
            ' Batch 7 is taken from the ACIS/Outgoing/7 folder written just above.
            Assert.False(oClient.SendBatch(7, False))
            Assert.Contains("Sending batch 7", astrStatus)
            ' The test treats 0 from CheckStatus as the batch being finished at the central site.
            WaitFor(Function() oClient.CheckStatus(7) = 0)
            Assert.Equal(1L, F.Sql("SELECT COUNT(*) FROM BatchCatalog WHERE BatchName = 'Remote 7'"))
            Assert.Contains("Batch 7 was received by the central site", oClient.ReadStatus(5))

            oClient.GetClasses()
            ' The published setup file on the remote side is expected to carry this site's GUID;
            ' case is ignored since its casing may differ.
            Assert.Contains(F.SiteGuid.ToString("B"), File.ReadAllText(Remote("PubTypes/00000001.pub/00000001.unv")), StringComparison.OrdinalIgnoreCase)
            Assert.Contains("Invoices", File.ReadAllText(Remote("PubTypes/classes.xml")))

            ' Downloaded batches land in a folder named by the upper-case batch GUID.
            Dim strPage As String = Remote(Path.Combine("ACIS", "Incoming", F.BatchGuid.ToUpperInvariant(), "Images", "page1.tif"))
            WaitFor(Function() oClient.GetBatches() AndAlso File.Exists(strPage))
            Assert.Equal("central page", File.ReadAllText(strPage))
            Assert.Equal(3L, F.Sql("SELECT DownloadState FROM AcisCBatchDownload WHERE ExternalBatchID = 9"))
        End Using
    End Sub

    <Fact>
    Public Sub Client_WhenTheCentralSiteIsNotReached_RaisesACOMError()
        ' A free port that nothing listens on, so the client's connection fails.
        Dim oListener As New TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Using oClient As New Client()
            Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Galtarix Image Products\Ascent Capture\3.0\ACI Client")
                oKey.SetValue("ServerPort", nPort.ToString())
                Try
                    ' not the InvalidOperationException of refused credentials
                    Assert.Throws(Of COMException)(Sub() oClient.GetBatches())
                Finally
                    ' Restored whatever the assertion does, so later tests reach the fixture's
                    ' host.
                    oKey.SetValue("ServerPort", F.Port.ToString())
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Client_WithoutAServer_RaisesServerNotSet_AndTheLicenceIsRefused()
        Using oClient As New Client()
            ' Feature licence 15 is expected to be refused.
            Assert.False(oClient.CheckFeatureLicense(15))
            Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Galtarix Image Products\Ascent Capture\3.0\ACI Client")
                ' An empty server name makes GetBatches raise a COMException whose ErrorCode is
                ' Client.ServerNotSetError.
                oKey.SetValue("ServerName", "")
                Try
                    Assert.Equal(Client.ServerNotSetError, Assert.Throws(Of COMException)(Sub() oClient.GetBatches()).ErrorCode)
                Finally
                    ' Put back to localhost for the tests that follow.
                    oKey.SetValue("ServerName", "localhost")
                End Try
            End Using
        End Using
    End Sub
End Class
