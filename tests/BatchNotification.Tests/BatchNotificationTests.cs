/*
 * Integration tests for a batch-notification plug-in that talks over .NET remoting on HTTP.
 * HostFixture is shared by every test in the class. It points the registry HttpPort at a fresh
 * port, loads, initializes and starts the plug-in, and writes a config section that sends
 * notifications to a local NotificationServer. Its Dispose restores the registry value and config
 * file it found. Workstations relays remoting calls to the fixture's port and records the port and
 * body of each call, so tests can wait for and inspect fan-out. Because the plug-in and the
 * notification server are shared, tests compare request counts against a value read before acting.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Text;
using System.Threading;
using Galtarix.ACService;
using Galtarix.AscentCapture.BatchNotification;
using Galtarix.RENLETEC.Configuration;
using KfsNotificationServer;
using Microsoft.Win32;
using Xunit;

namespace BatchNotification.Tests
{
    // Plays the service host: loads the plug-in named by the seeded registry entry, opens the HTTP
    // channel on HttpPort, Init and Start; and puts a <KFSNotification> section into ACConfig.xml that
    // sends to the stand-in notification service.
    public class HostFixture : IDisposable, IServiceUtil
    {
        /// <summary>
        /// Registry path under HKLM. The fixture writes HttpPort here before the plug-in starts and
        /// restores it in Dispose; one test rewrites it temporarily.
        /// </summary>
        public const string ServiceKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        /// <summary>
        /// Collects the messages the plug-in reports through the capture-log and error-event
        /// callbacks. Writers lock the list itself, and so does the fan-out test when it reads and
        /// clears it.
        /// </summary>
        public readonly List<string> Errors = new List<string>();
        /// <summary>
        /// Two ports picked by the OS at construction: Port is for the plug-in's HTTP channel and
        /// KfsPort is for the NotificationServer.
        /// </summary>
        public readonly int Port = FreePort(), KfsPort = FreePort();
        public IAscentCaptureService Plugin;
        /// <summary>
        /// Not readonly because the back-off test stops this server and replaces it with a new
        /// instance on the same KfsPort.
        /// </summary>
        public NotificationServer Kfs;
        /// <summary>
        /// The HttpPort value that existed before the fixture overwrote it, or null if there was
        /// none. Dispose puts it back or deletes the value.
        /// </summary>
        private readonly object m_oldPort;
        /// <summary>
        /// The config file path and its earlier text, which is null when the file did not exist.
        /// Dispose uses both to restore or delete the file.
        /// </summary>
        private readonly string m_configFile, m_oldConfig;
        private readonly HttpChannel m_channel;

        public HostFixture()
        {
            // HttpPort is written before Init. The workstation test relies on the same order when
            // it changes this value and calls Init again.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                m_oldPort = key.GetValue("HttpPort");
                key.SetValue("HttpPort", Port.ToString());
            }
            // The plug-in's registry entry must be enabled; a missing Enabled value reads as 0 and
            // fails the assert. Its Assembly Name is resolved next to the test assembly, and its
            // Class is created by reflection.
            using (RegistryKey entry = Registry.LocalMachine.OpenSubKey(ServiceKey + @"\BatchNotification\Batch Notification Service"))
            {
                Assert.Equal(1, (int)entry.GetValue("Enabled", 0));
                Assembly assembly = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(typeof(HostFixture).Assembly.Location), (string)entry.GetValue("Assembly Name")));
                Plugin = (IAscentCaptureService)assembly.CreateInstance((string)entry.GetValue("Class"));
            }
            // The channel listens on Port, the same number written to HttpPort, so proxies from
            // Remote(Port) reach the plug-in's objects in this process. Remoting needs a channel
            // name that is unique in the process.
            m_channel = new HttpChannel(new System.Collections.Hashtable { { "name", "BatchNotification.Tests" }, { "port", Port } }, null, null);
            ChannelServices.RegisterChannel(m_channel, false);
            // Init receives the fixture as its IServiceUtil, so the plug-in's error and
            // capture-log calls land in Errors.
            Plugin.Init(this);
            Plugin.Start();

            m_configFile = Path.Combine(AscentInfo.ServerPath, "Config", "ACConfig.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(m_configFile));
            // The earlier contents are kept so Dispose can write them back.
            m_oldConfig = File.Exists(m_configFile) ? File.ReadAllText(m_configFile) : null;
            // Sends go to localhost:KfsPort over http with RetryCount 1 and a 2-second back-off.
            // The back-off test's timing depends on these two numbers.
            File.WriteAllText(m_configFile, "<ACConfig><KFSNotification><KFSService Host=\"localhost\" Protocol=\"http\" Port=\"" + KfsPort
                + "\" /><RetryCount>1</RetryCount><RetryBackoffSeconds>2</RetryBackoffSeconds></KFSNotification></ACConfig>");
            Kfs = new NotificationServer(KfsPort);
            Kfs.Start();
            // Each fixture starts with no failure log, so the back-off test's single-line check
            // sees only its own failure.
            File.Delete(FailureLog);
        }

        /// <summary>
        /// The file where the notifier records a failed send. The back-off test reads its first
        /// line as UTC ticks and expects the file to be gone after a successful send.
        /// </summary>
        public static string FailureLog
        {
            get { return Path.Combine(AscentInfo.LocalPath, @"Galtarix\Front Office Server", "notify.txt"); }
        }

        /// <summary>
        /// Binds port 0 on loopback so the OS assigns an unused port, reads that port back and
        /// releases it.
        /// </summary>
        public static int FreePort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>
        /// Builds a remoting proxy for the BatchNotificationService URI on the given port. No
        /// network call happens until a method is invoked on the proxy.
        /// </summary>
        public IBatchNotificationService Remote(int port)
        {
            return (IBatchNotificationService)Activator.GetObject(typeof(BatchNotificationService),
                "http://localhost:" + port + "/BatchNotificationService");
        }

        /// <summary>
        /// Stops the notification server, unregisters the channel, then restores the config file
        /// and HttpPort to what the constructor found.
        /// </summary>
        public void Dispose()
        {
            Kfs.Stop();
            ChannelServices.UnregisterChannel(m_channel);
            if (m_oldConfig != null) File.WriteAllText(m_configFile, m_oldConfig); else File.Delete(m_configFile);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                if (m_oldPort != null) key.SetValue("HttpPort", m_oldPort); else key.DeleteValue("HttpPort", false);
            }
        }

        /// <summary>
        /// Only the first message of a capture-log entry is kept. Info and warning entries are
        /// dropped, so Errors holds only capture-log and error entries.
        /// </summary>
        public void WriteCaptureLogEntry(string strSource, int nLine, int nPkg, int nErr1, int nErr2, int nErr3, string strMsg1, string strMsg2, string strMsg3) { lock (Errors) Errors.Add(strMsg1); }
        public void WriteEventLogEntryError(string strMessage) { lock (Errors) Errors.Add(strMessage); }
        public void WriteEventLogEntryInfo(string strMessage) { }
        public void WriteEventLogEntryWarning(string strMessage) { }
    }

    // Workstations seen from the server: HTTP endpoints (one per port) that record each remoting call
    // and pass it on to this process's own Batch Notification Service.
    public class Workstations : IDisposable
    {
        /// <summary>
        /// The ports the listener serves, in the order given to the constructor; tests register and
        /// check workstations by these.
        /// </summary>
        public readonly List<int> Ports = new List<int>();
        /// <summary>
        /// Holds the port of each relayed call in completion order, parallel to Bodies. Both lists
        /// are updated together while holding the Calls lock.
        /// </summary>
        public readonly List<int> Calls = new List<int>();
        public readonly List<string> Bodies = new List<string>();
        /// <summary>
        /// One listener carries every prefix, and Request.Url.Port tells which workstation a call
        /// was meant for.
        /// </summary>
        private readonly HttpListener m_listener = new HttpListener();

        /// <summary>
        /// target is the port of the service the calls are relayed to; each entry in ports becomes
        /// one workstation endpoint.
        /// </summary>
        public Workstations(int target, params int[] ports)
        {
            Ports.AddRange(ports);
            foreach (int port in ports)
                m_listener.Prefixes.Add("http://localhost:" + port + "/");
            m_listener.Start();
            // A single thread relays calls one at a time in arrival order. As a background thread,
            // it does not keep the test process alive.
            new Thread(() =>
            {
                while (true)
                {
                    HttpListenerContext context;
                    // GetContext throws once Dispose closes the listener, which ends the loop and
                    // the thread.
                    try { context = m_listener.GetContext(); } catch (Exception) { return; }
                    // Reads the number of bytes the request declares as its length.
                    byte[] body = new BinaryReader(context.Request.InputStream).ReadBytes((int)context.Request.ContentLength64);
                    // RawUrl keeps the path, so a call to /BatchNotificationService on any
                    // workstation port reaches the same object on target.
                    HttpWebRequest request = (HttpWebRequest)WebRequest.Create("http://localhost:" + target + context.Request.RawUrl);
                    request.Method = "POST";
                    request.ContentType = context.Request.ContentType;
                    // The content type and SOAPAction header are copied so the remoting server on
                    // target can decode the message the same way.
                    request.Headers["SOAPAction"] = context.Request.Headers["SOAPAction"];
                    using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
                    HttpWebResponse response;
                    // An HTTP error status still carries the server's reply, such as a remoting
                    // fault, so that reply is passed back to the caller unchanged.
                    try { response = (HttpWebResponse)request.GetResponse(); }
                    catch (WebException e) { response = (HttpWebResponse)e.Response; }
                    context.Response.StatusCode = (int)response.StatusCode;
                    context.Response.ContentType = response.ContentType;
                    using (Stream s = response.GetResponseStream()) s.CopyTo(context.Response.OutputStream);
                    context.Response.Close();
                    // The call is recorded only after the reply is sent, so a successful
                    // WaitForCalls means the caller already has its answer. PulseAll wakes every
                    // waiter so each can recheck its count.
                    lock (Calls) { Calls.Add(context.Request.Url.Port); Bodies.Add(Encoding.UTF8.GetString(body)); Monitor.PulseAll(Calls); }
                }
            }) { IsBackground = true }.Start();
        }

        /// <summary>
        /// The URI form that the tests register and that the server calls back on; the fixture's
        /// Remote uses the same path.
        /// </summary>
        public static string Uri(int port) { return "http://localhost:" + port + "/BatchNotificationService"; }

        /// <summary>
        /// Waits until at least count calls have been relayed in total, across all ports. Each wait
        /// gets a fresh timeout in milliseconds. For example, with count 6 and timeout 10000, five
        /// calls arriving a few seconds apart keep it waiting, while 10 silent seconds return
        /// false.
        /// </summary>
        public bool WaitForCalls(int count, int timeout)
        {
            lock (Calls)
                while (Calls.Count < count)
                    if (!Monitor.Wait(Calls, timeout)) return false;
            return true;
        }

        public void Dispose() { m_listener.Close(); }
    }

    /// <summary>
    /// All tests share one HostFixture, so the plug-in, the workstations and process ids it has
    /// registered, and the notification server's counters carry over between tests.
    /// </summary>
    public class BatchNotificationTests : IClassFixture<HostFixture>
    {
        /// <summary>
        /// {0} takes the API key, and {{ }} are string.Format escapes that become {Batch Name} and
        /// {Batch Error}. ID 7 has reason BatchClosed with the macros Batch and Site; ID 8 has
        /// BatchError with the macro Error.
        /// </summary>
        private const string Xml =
            "<KFSNotification><APIKey>{0}</APIKey><ServiceURL>https://kfs.example.com/kfs/services/NotificationService</ServiceURL>" +
            "<NotificationList>" +
            "<NotificationData><ID>7</ID><Reason>BatchClosed</Reason><MacroExpansionList>" +
            "<MacroExpansion><Key>Batch</Key><Value>{{Batch Name}}</Value></MacroExpansion>" +
            "<MacroExpansion><Key>Site</Key><Value>Main office</Value></MacroExpansion></MacroExpansionList></NotificationData>" +
            "<NotificationData><ID>8</ID><Reason>BatchError</Reason><MacroExpansionList>" +
            "<MacroExpansion><Key>Error</Key><Value>{{Batch Error}}</Value></MacroExpansion></MacroExpansionList></NotificationData>" +
            "</NotificationList></KFSNotification>";

        private readonly HostFixture m_host;

        public BatchNotificationTests(HostFixture host)
        {
            m_host = host;
        }

        /// <summary>
        /// Opens or creates the named manual-reset event in the Global namespace for a process id.
        /// A manual-reset event stays set until Reset, so a waiter still sees a signal that came
        /// earlier.
        /// </summary>
        private static EventWaitHandle Event(int pid)
        {
            return new EventWaitHandle(false, EventResetMode.ManualReset, @"Global\GaltarixBatchNotificationEvent_" + pid);
        }

        // First waits for a send still in progress (the tests wait only until the service received it).
        private static BatchNotifier Notifier(string apiKey, bool wait = true)
        {
            // Passing wait as false skips the wait, so the queue test can add notifications while
            // an earlier send is held.
            if (wait)
                new BatchNotifier().KFSShutdown();
            BatchNotifier notifier = new BatchNotifier();
            // string.Format fills in the key and also turns the doubled braces into single ones.
            notifier.KFSSetNotificationXML(string.Format(Xml, apiKey));
            return notifier;
        }

        [Fact]
        public void HostStartsPluginAsServerThatRegistersWorkstations()
        {
            // DisplayName and Key must match the registry entry the fixture loaded the plug-in
            // from.
            Assert.Equal("Batch Notification Service", m_host.Plugin.DisplayName);
            Assert.Equal("BatchNotification\\Batch Notification Service", m_host.Plugin.Key);
            using (Workstations workstation = new Workstations(m_host.Port, HostFixture.FreePort()))
            {
                IBatchNotificationService remote = m_host.Remote(m_host.Port);
                // Registers one relaying workstation and fires the handler, which must fan out one
                // call to it within 10 s. The workstation is unregistered before its listener
                // closes.
                remote.RegisterWorkstation(Workstations.Uri(workstation.Ports[0]));
                remote.ServiceBatchAvailableEventHandler(101);
                Assert.True(workstation.WaitForCalls(1, 10000));
                remote.UnregisterWorkstation(Workstations.Uri(workstation.Ports[0]));
            }
            // Errors is shared, so anything the plug-in logged since the fixture started, in any
            // earlier test, fails this check.
            Assert.Empty(m_host.Errors);
        }

        [Fact]
        public void WithAServerNameInitMakesAWorkstationThatRegistersWithTheServer()
        {
            const string CaptureKey = @"SOFTWARE\Galtarix Image Products\Ascent Capture\3.0";
            // ServerName set to localhost turns a second service into a workstation, and HttpPort
            // points it at a relay. Its registration call then goes through the relay to the
            // fixture's plug-in, and the relayed body can be inspected.
            using (Workstations server = new Workstations(m_host.Port, HostFixture.FreePort()))
            {
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.CreateSubKey(CaptureKey))
                        key.SetValue("ServerName", "localhost");
                    using (RegistryKey key = Registry.LocalMachine.CreateSubKey(HostFixture.ServiceKey))
                        key.SetValue("HttpPort", server.Ports[0].ToString());
                    BatchNotificationService workstation = new BatchNotificationService();
                    workstation.Init(m_host);
                    // Registering a process id locally on the workstation is what produces the
                    // call to the server in this test.
                    workstation.RegisterProcessIdLocally(505);
                    Assert.True(server.WaitForCalls(1, 10000));
                    // The body must carry the workstation's own callback URI, built from this
                    // machine's host name and the HttpPort it read.
                    Assert.Contains("http://" + Dns.GetHostName() + ":" + server.Ports[0] + "/BatchNotificationService", server.Bodies[0]);
                }
                finally
                {
                    // The registry is restored and Init is repeated on the fixture's plug-in, so
                    // later tests again share a plug-in set up as the server.
                    using (RegistryKey key = Registry.LocalMachine.CreateSubKey(CaptureKey))
                        key.DeleteValue("ServerName", false);
                    using (RegistryKey key = Registry.LocalMachine.CreateSubKey(HostFixture.ServiceKey))
                        key.SetValue("HttpPort", m_host.Port.ToString());
                    m_host.Plugin.Init(m_host);
                }
            }
        }

        [Fact]
        public void ServiceBatchAvailableSetsTheEventOfARegisteredProcess()
        {
            IBatchNotificationService remote = m_host.Remote(m_host.Port);
            // Registers pid 202 with the plug-in, then ServiceBatchAvailableEventHandler(202) must
            // set the global event for that pid.
            remote.RegisterProcessIdLocally(202);
            using (EventWaitHandle ev = Event(202))
            {
                // Reset first because the manual-reset event may already be signalled, and only a
                // new Set should let WaitOne pass.
                ev.Reset();
                remote.ServiceBatchAvailableEventHandler(202);
                Assert.True(ev.WaitOne(10000));
            }
        }

        [Fact]
        public void BatchNotifierRaisesBatchAvailableUntilDisabled()
        {
            BatchNotifier notifier = new BatchNotifier();
            // The counting semaphore (maximum 100) holds one count per handler call, so two raises
            // need two successful waits.
            Semaphore raised = new Semaphore(0, 100);
            notifier.BatchAvailableEventHandler += () => raised.Release();
            notifier.EnableBatchNotificationEvents(303, 1);
            Assert.True(raised.WaitOne(10000));     // the event starts signalled: look for batches at once
            notifier.RaiseBatchAvailableEvent(303);
            Assert.True(raised.WaitOne(10000));
            notifier.DisableBatchNotificationEvents();
            notifier.RaiseBatchAvailableEvent(303);
            // After disabling, a raise must produce no handler call within 1.5 s.
            Assert.False(raised.WaitOne(1500));
        }

        [Fact]
        public void NotifySendsTheMatchingNotificationWithExpandedMacrosToTheConfiguredService()
        {
            BatchNotifier notifier = Notifier("key-notify");
            string[] keys, values;
            // Keys come back as Batch and Error in document order. Site, whose value is plain
            // text, is not among them.
            notifier.KFSGetMacros(out keys, out values);
            Assert.Equal(new[] { "Batch", "Error" }, keys);
            Assert.Equal(new[] { "{Batch Name}", "{Batch Error}" }, values);
            // The new values are given in the same order as keys, and the returned XML carries
            // each one as ExpandedValue.
            string xml = notifier.KFSSetMacroValues(keys, values, new[] { "Invoices 12", "none" });
            Assert.Contains("<ExpandedValue>Invoices 12</ExpandedValue>", xml);

            // Requests counts every request since this server started, including those from
            // earlier tests, so before + 1 identifies this send.
            int before = m_host.Kfs.Requests;
            // The reason is given in lower case but selects BatchClosed (ID 7), so reason matching
            // ignores case.
            notifier.KFSBatchNotify("batchclosed");
            Assert.True(m_host.Kfs.WaitForRequests(before + 1, 20000));
            ReceivedNotification sent = m_host.Kfs.Notifications.Single(n => n.Request == before + 1);
            Assert.Equal("key-notify", sent.ApiKey);
            Assert.Equal("7", sent.ID);
            Assert.Equal("BatchClosed", sent.Reason);
            // Only notification 7 is sent, with Batch expanded and Site's plain value unchanged.
            Assert.Equal(new[] { "Batch=Invoices 12", "Site=Main office" }, sent.Fields.Select(f => f.Key + "=" + f.Value));
        }

        [Fact]
        public void NotificationsQueuedWhileSendingMergeByApiKey()
        {
            ManualResetEvent gate = new ManualResetEvent(false);
            // The handler blocks the server on each received notification until gate is set,
            // keeping the key-a send in flight while three more are queued.
            Action<ReceivedNotification> hold = n => gate.WaitOne(20000);
            m_host.Kfs.Received += hold;
            try
            {
                int before = m_host.Kfs.Requests;
                Notifier("key-a").KFSBatchNotify("BatchClosed");
                Assert.True(m_host.Kfs.WaitForRequests(before + 1, 20000));   // the sender now waits on the service
                // wait is false so these calls do not block on the held key-a send.
                Notifier("key-b", false).KFSBatchNotify("BatchClosed");
                Notifier("key-b", false).KFSBatchNotify("BatchError");
                Notifier("key-c", false).KFSBatchNotify("BatchClosed");
                gate.Set();
                Assert.True(m_host.Kfs.WaitForRequests(before + 3, 20000));
                List<ReceivedNotification> sent = m_host.Kfs.Notifications.Where(n => n.Request > before + 1).ToList();
                Assert.Equal(new[] { "key-b 7", "key-b 8", "key-c 7" }, sent.Select(n => n.ApiKey + " " + n.ID));
                // key-b's two notifications (ID 7 and ID 8) went out together in request before +
                // 2, and key-c went out alone in request before + 3.
                Assert.Equal(new[] { before + 2, before + 2, before + 3 }, sent.Select(n => n.Request));
            }
            finally
            {
                m_host.Kfs.Received -= hold;
                // gate is set again in finally so a failed assert does not leave the server
                // blocked for up to 20 s per notification.
                gate.Set();
            }
        }

        [Fact]
        public void FailedSendIsLoggedAndBacksOffUntilTheWaitIsOver()
        {
            string log = HostFixture.FailureLog;
            BatchNotifier notifier = Notifier("key-backoff");
            // With the server stopped, the send fails. KFSShutdown waits for it to finish, so the
            // log is complete when it is read.
            m_host.Kfs.Stop();
            try
            {
                notifier.KFSBatchNotify("BatchClosed");
                notifier.KFSShutdown();
                Assert.Single(File.ReadAllLines(log));
            }
            finally
            {
                // A new server on the same port starts Requests at 0, and the checks below use
                // that as an absolute count.
                m_host.Kfs = new NotificationServer(m_host.KfsPort);
                m_host.Kfs.Start();
            }
            // The log's first line is the failure time, stored as UTC ticks.
            DateTime failed = new DateTime(long.Parse(File.ReadAllLines(log)[0]), DateTimeKind.Utc);
            notifier.KFSBatchNotify("BatchClosed");
            notifier.KFSShutdown();
            Assert.Equal(0, m_host.Kfs.Requests);               // still in the back-off (2 s after 1 failure)

            // Sleeps until 2.5 s after the failure, which is 0.5 s past the 2 s back-off, or not
            // at all if that time has passed. For example, a failure at time t with the clock now
            // at t+0.8 s gives a 1.7 s sleep.
            Thread.Sleep(TimeSpan.FromTicks(Math.Max(0, (failed.AddSeconds(2.5) - DateTime.UtcNow).Ticks)));
            notifier.KFSBatchNotify("BatchClosed");
            Assert.True(m_host.Kfs.WaitForRequests(1, 20000));
            notifier.KFSShutdown();
            Assert.False(File.Exists(log));                      // success clears the failure log
        }

        [Fact]
        public void FanOutReachesEveryWorkstationOnceAfterOneFails()
        {
            IBatchNotificationService remote = m_host.Remote(m_host.Port);
            // No listener is bound to this port, so every call to it fails.
            int failing = HostFixture.FreePort();
            using (Workstations workstations = new Workstations(m_host.Port, Enumerable.Range(0, 6).Select(i => HostFixture.FreePort()).ToArray()))
            {
                for (int round = 1; round <= 4; round++)
                {
                    // failing one second: the random start reaches it before the wrap in 5 of 6 rounds
                    List<int> ports = new List<int>(workstations.Ports);
                    ports.Insert(1, failing);
                    foreach (int port in ports)
                        remote.RegisterWorkstation(Workstations.Uri(port));
                    remote.ServiceBatchAvailableEventHandler(404);
                    // 6 * round because the call total accumulates across rounds.
                    Assert.True(workstations.WaitForCalls(6 * round, 10000));
                    // A short pause lets any duplicate call arrive before each port is checked for
                    // exactly round calls.
                    Thread.Sleep(300);
                    Assert.All(workstations.Ports, p => Assert.Equal(round, workstations.Calls.Count(c => c == p)));
                    foreach (int port in workstations.Ports)
                        remote.UnregisterWorkstation(Workstations.Uri(port));
                }
            }
            lock (m_host.Errors)
            {
                Assert.NotEmpty(m_host.Errors);               // the failing workstation is reported
                // Cleared so tests that run later and check Errors start from an empty list.
                m_host.Errors.Clear();
            }
            // A listener now runs on the formerly failing port, so a call here would mean the port
            // was still registered.
            using (Workstations back = new Workstations(m_host.Port, failing))
            {
                remote.ServiceBatchAvailableEventHandler(404);
                Assert.False(back.WaitForCalls(1, 1500));       // and was unregistered
            }
        }
    }
}
