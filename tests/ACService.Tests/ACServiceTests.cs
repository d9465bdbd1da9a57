/*
 * Tests of the service host itself. The fixture picks a free port and disables every plug-in entry
 * outside the Licensing group, saving the old values. It then registers test plug-ins from this
 * assembly plus entries that can't load, and starts the host. Tests check that plug-ins start in
 * dependency order and stop in reverse, and that bad entries are reported. They check validation
 * messages collected over remoting, the licence server's session limit and Reconnect answers, and
 * the pinger restarting plug-ins once the licence server is gone. BasePlugin.Calls is static, so
 * Base and Dependent record into one list shared by all tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using ACLicInf;
using Galtarix.ACLicDefsLib;
using Galtarix.ACService;
using Galtarix.RENLETEC.ACLicClnt;
using Galtarix.RENLETEC.ACLicSrv;
using Microsoft.Win32;
using Xunit;

namespace ACService.Tests
{
    // The event log and capture log of the host, as the small services write them through IServiceUtil.
    public class RecordingServiceUtil : IServiceUtil
    {
        public readonly List<string> Entries = new List<string>();
        void Add(string s) { lock (Entries) Entries.Add(s); }
        /// <summary>
        /// Returns every entry with the prefix, prefix included.
        /// </summary>
        public string[] Get(string prefix) { lock (Entries) return Entries.Where(e => e.StartsWith(prefix)).ToArray(); }
        public void WriteCaptureLogEntry(string src, int line, int pkg, int e1, int e2, int e3, string m1, string m2, string m3) { Add("Capture:" + m1); }
        public void WriteEventLogEntryError(string m) { Add("Error:" + m); }
        public void WriteEventLogEntryInfo(string m) { Add("Info:" + m); }
        public void WriteEventLogEntryWarning(string m) { Add("Warning:" + m); }
    }

    // Test plug-ins the host loads from the program folder (this assembly); Dependent needs Licensing and Base.
    public class BasePlugin : IAscentCaptureService
    {
        /// <summary>
        /// Static, so both Base and Dependent write into the same list; it is locked because the
        /// host calls plug-ins while tests read it.
        /// </summary>
        public static readonly List<string> Calls = new List<string>();
        protected virtual string Name => "Base";
        public void Init(IServiceUtil u) { lock (Calls) Calls.Add("Init " + Name); }
        public void Start() { lock (Calls) Calls.Add("Start " + Name); }
        public void Stop() { lock (Calls) Calls.Add("Stop " + Name); }
        public string[] ValidateErrorResources() => new[] { Name + " folder missing" };
        public string[] ValidateWarningResources() => new[] { Name + " low disk" };
        public string Protocol => "http";
        public virtual string[] Dependencies => null;
        public string DisplayName => Name + " Service";
        public long HelpID => 0;
        public virtual string Key => "ZTest\\Base";
        public bool RequiredLogonUser => false;
        public RequiredResource[] RequiredResources => null;
    }

    public class DependentPlugin : BasePlugin
    {
        protected override string Name => "Dependent";
        /// <summary>
        /// "ZTEST\\base" differs in case from Base's Key; the start order test expects Base to
        /// start before Dependent's Init anyway.
        /// </summary>
        public override string[] Dependencies => new[] { "Licensing\\Licensing Service", "ZTEST\\base" };
        public override string Key => "ATest\\Dependent";
    }

    // Depends on nothing and nothing depends on it; the host lists it between Dependent and Base.
    public class UnrelatedPlugin : IAscentCaptureService
    {
        public void Init(IServiceUtil u) { }
        public void Start() { }
        public void Stop() { }
        public string[] ValidateErrorResources() => new string[0];
        public string[] ValidateWarningResources() => new string[0];
        public string Protocol => "http";
        public string[] Dependencies => null;
        public string DisplayName => "Unrelated Service";
        public long HelpID => 0;
        public string Key => "MTest\\Unrelated";
        public bool RequiredLogonUser => false;
        public RequiredResource[] RequiredResources => null;
    }

    /// <summary>
    /// Registered as a plug-in class so the host reports a class that does not implement the
    /// interface.
    /// </summary>
    public class NotAService { }

    // Seeds the host key (free HttpPort, only the Licensing plug-in plus the test plug-ins enabled) and starts the host.
    public class HostFixture : IDisposable
    {
        public const string ServiceKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        /// <summary>
        /// Every group this fixture creates; Dispose deletes each of them.
        /// </summary>
        static readonly string[] TestGroups = { "ATest", "MTest", "ZTest", "BTest", "CTest", "DTest" };
        public readonly int Port;
        public readonly RecordingServiceUtil Util = new RecordingServiceUtil();
        public readonly ACServiceImp Host;
        /// <summary>
        /// Null when HttpPort didn't exist, so Dispose deletes it instead.
        /// </summary>
        readonly object m_oldPort;
        /// <summary>
        /// Old Enabled value of each disabled entry, keyed "group\\name", null when it had none.
        /// </summary>
        readonly Dictionary<string, object> m_oldEnabled = new Dictionary<string, object>();

        public HostFixture()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                m_oldPort = key.GetValue("HttpPort");
                key.SetValue("HttpPort", Port.ToString());
                // Licensing is matched without regard to case, and its entries stay as they are so
                // the licence server still starts.
                foreach (string group in key.GetSubKeyNames())
                    using (RegistryKey g = key.OpenSubKey(group))
                    foreach (string name in g.GetSubKeyNames())
                        if (!string.Equals(group, "Licensing", StringComparison.OrdinalIgnoreCase))
                            using (RegistryKey entry = g.OpenSubKey(name, true))
                            {
                                m_oldEnabled[group + "\\" + name] = entry.GetValue("Enabled");
                                entry.SetValue("Enabled", 0);
                            }
            }
            // Only the file name is stored, as the Assembly Name value.
            string asm = Path.GetFileName(typeof(HostFixture).Assembly.Location);
            // the dependent plug-in goes under the group the host lists first and the unrelated one next, so only the sort can start Base before it
            string[] groups = { "ATest", "MTest", "ZTest" };
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                foreach (string group in groups) key.CreateSubKey(group).Close();
                var listed = key.GetSubKeyNames().Select(n => n.ToLowerInvariant()).ToList();
                // Reorders the three groups to the order the registry lists them in, compared in
                // lower case.
                groups = groups.OrderBy(g => listed.IndexOf(g.ToLowerInvariant())).ToArray();
            }
            Entry(groups[0] + "\\Service", typeof(DependentPlugin).FullName, asm);
            Entry(groups[1] + "\\Service", typeof(UnrelatedPlugin).FullName, asm);
            Entry(groups[2] + "\\Service", typeof(BasePlugin).FullName, asm);
            // The assembly exists but has no such class, so the host reports "Cannot find".
            Entry("BTest\\Missing Service", "ACService.Tests.NoSuchPlugin", asm);
            Entry("CTest\\Plain Service", typeof(NotAService).FullName, asm);
            // an assembly file that is missing keeps none of the other plug-ins from starting
            Entry("DTest\\Lost Service", "ACService.Tests.LostPlugin", "NoSuchFile.dll");

            Host = new ACServiceImp(Util);
            Host.Start();
        }

        /// <summary>
        /// Writes Class, Assembly Name and Enabled = 1 under the entry's key, creating it when
        /// needed.
        /// </summary>
        static void Entry(string key, string cls, string asm)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(ServiceKey + "\\" + key))
            {
                k.SetValue("Class", cls);
                k.SetValue("Assembly Name", asm);
                k.SetValue("Enabled", 1);
            }
        }

        /// <summary>
        /// Remoting proxy for the given URI on the fixture's port.
        /// </summary>
        public T Remote<T>(string uri) => (T)Activator.GetObject(typeof(T), "http://localhost:" + Port + "/" + uri);

        public void Dispose()
        {
            Host.Stop();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                if (m_oldPort != null) key.SetValue("HttpPort", m_oldPort); else key.DeleteValue("HttpPort", false);
                foreach (string group in TestGroups) key.DeleteSubKeyTree(group, false);
                foreach (var old in m_oldEnabled)
                    using (RegistryKey entry = key.OpenSubKey(old.Key, true))
                        if (old.Value != null) entry.SetValue("Enabled", old.Value); else entry.DeleteValue("Enabled", false);
            }
        }
    }

    public class ACServiceTests : IClassFixture<HostFixture>
    {
        readonly HostFixture m_host;
        public ACServiceTests(HostFixture host) { m_host = host; }

        /// <summary>
        /// Session key of this machine: host name and session number, for example "name:11".
        /// </summary>
        static string HostKey(int session) => Dns.GetHostName() + ":" + session;

        /// <summary>
        /// The licence server answers a failure with a serialized exception and success with null,
        /// so a null here fails the test.
        /// </summary>
        static Exception Deserialize(byte[] bytes)
        {
            Assert.NotNull(bytes);
            using (var stream = new MemoryStream(bytes))
                return (Exception)new BinaryFormatter().Deserialize(stream);
        }

        [Fact]
        public void Start_LoadsEnabledPluginsInDependencyOrder()
        {
            Assert.True(m_host.Util.Entries.Contains("Info:Licensing Service started."), string.Join("\n", m_host.Util.Entries));
            string[] calls;
            lock (BasePlugin.Calls) calls = BasePlugin.Calls.ToArray();
            // Base must have started, and before Dependent's Init.
            Assert.True(Array.IndexOf(calls, "Start Base") >= 0 && Array.IndexOf(calls, "Start Base") < Array.IndexOf(calls, "Init Dependent"),
                string.Join(", ", calls));
            Assert.Contains("Info:Dependent Service started.", m_host.Util.Entries);
        }

        [Fact]
        public void Start_ReportsMissingClassAndClassWithoutInterface()
        {
            Assert.Contains(m_host.Util.Get("Error:"), e => e.Contains("ACService.Tests.NoSuchPlugin") && e.Contains("Cannot find"));
            Assert.Contains(m_host.Util.Get("Error:"), e => e.Contains(typeof(NotAService).FullName) && e.Contains("does not implement"));
        }

        [Fact]
        public void Validation_ReturnsEveryPluginsMessages()
        {
            var validate = m_host.Remote<IValidate>("ACService");
            // the licence server finds its licence folder readable and writable, so only the test plug-ins report
            Assert.Equal(new[] { "Base folder missing", "Dependent folder missing" }, validate.ValidateErrors().OrderBy(s => s).ToArray());
            Assert.Equal(new[] { "Base low disk", "Dependent low disk" }, validate.ValidateWarnings().OrderBy(s => s).ToArray());
        }

        [Fact]
        public void LicenceClient_ConnectsPingsEnumeratesAndIsRefusedEveryFeature()
        {
            var client = new LicClientConnection();
            client.InitWithName("ACService.Tests");
            client.Ping();
            object[] refArgs = null;
            // EnumLicServers returns an empty array here.
            Assert.Empty((string[])client.Execute(LicOperationEnum.EnumLicServers, null, ref refArgs));
            refArgs = new object[] { 0 };
            // A request for feature 7 is refused with kernelNoLicenseFound.
            var refused = Assert.Throws<LicClientException>(() => client.Execute(LicOperationEnum.RequestFeatureLicense, new object[] { 7 }, ref refArgs));
            Assert.Equal((int)ACLicImpErrEnumTag.kernelNoLicenseFound, refused.Error);
            client.ClientDispose();
        }

        [Fact]
        public void LicenceServer_RefusesThirdSessionUntilOneDisconnects()
        {
            var lic = m_host.Remote<ILicInterface>("LicInterface");
            long key1 = 0, key2 = 0;
            Guid boot = Guid.Empty;
            // session 0 is the host's own pinger; session 1 is the second session of this machine
            Assert.Null(lic.GetLicSrvKey(HostKey(11), "second", ref key1, ref boot));
            // The third session of this machine is refused with kernelMaxSessionsExceeded.
            var refused = (LicSrvException)Deserialize(lic.GetLicSrvKey(HostKey(12), "third", ref key2, ref boot));
            Assert.Equal((int)ACLicImpErrEnumTag.kernelMaxSessionsExceeded, refused.Error);

            object ret = null;
            object[] refArgs = null;
            // Disconnecting the second session frees a place, so the third is then accepted.
            Assert.Null(lic.Execute(key1, boot, LicOperationEnum.Disconnect, null, ref ret, ref refArgs));
            Assert.Null(lic.GetLicSrvKey(HostKey(12), "third", ref key2, ref boot));
            Assert.Null(lic.Execute(key2, boot, LicOperationEnum.Disconnect, null, ref ret, ref refArgs));
            // a released key is answered with Reconnect
            var released = (LicSrvException)Deserialize(lic.Execute(key1, boot, LicOperationEnum.Disconnect, null, ref ret, ref refArgs));
            Assert.Equal(LicClientErrResponseEnum.Reconnect, released.ClientResponse);
        }

        [Fact]
        public void LicenceServer_AnswersStaleBootGuidWithReconnect()
        {
            var lic = m_host.Remote<ILicInterface>("LicInterface");
            object ret = null;
            object[] refArgs = null;
            // Key 0 with a boot GUID the server never issued is treated as released and answered
            // with Reconnect.
            var stale = (LicSrvException)Deserialize(lic.Execute(0, Guid.NewGuid(), LicOperationEnum.EnumLicServers, null, ref ret, ref refArgs));
            Assert.Equal((int)ACLicImpErrEnumTag.kernelLicenseKeyHasBeenReleased, stale.Error);
            Assert.Equal(LicClientErrResponseEnum.Reconnect, stale.ClientResponse);
        }

        [Fact]
        public void Pinger_RestartsPluginsWhenLicenceServerIsGone()
        {
            var oldClient = new LicClientConnection();
            oldClient.InitWithName("before restart");
            int starts = m_host.Util.Get("Info:Licensing Service started.").Length;

            // the licence server goes away under the host, then the pinger's timer fires
            var services = (IAscentCaptureService[])typeof(ACServiceImp).GetProperty("ActiveServices", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            services.Single(s => s.Key == "Licensing\\Licensing Service").Stop();
            // Runs the pinger's timer once with null state, which finds the licence server gone
            // and starts it again.
            typeof(ACServiceImp).GetMethod("TimerCallBackProc", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_host.Host, new object[] { null });

            // One more "started" entry shows the licence service was started exactly once more.
            Assert.Equal(starts + 1, m_host.Util.Get("Info:Licensing Service started.").Length);
            var newClient = new LicClientConnection();
            newClient.InitWithName("after restart");
            newClient.Ping();
            newClient.ClientDispose();
            // the old key belongs to the former server run
            Assert.Equal((int)ACLicImpErrEnumTag.kernelLicenseKeyHasBeenReleased, Assert.Throws<LicClientException>(() => oldClient.Ping()).Error);
        }

        [Fact]
        public void Stop_StopsPluginsInReverseOrderAndClosesThePort()
        {
            // Cleared so only the stop calls of this Stop are recorded.
            lock (BasePlugin.Calls) BasePlugin.Calls.Clear();
            m_host.Host.Stop();
            try
            {
                string[] calls;
                lock (BasePlugin.Calls) calls = BasePlugin.Calls.ToArray();
                // Dependent stops before Base, the reverse of the start order.
                Assert.Equal(new[] { "Stop Dependent", "Stop Base" }, calls);
                Assert.Contains("Info:Licensing Service stopped.", m_host.Util.Entries);
                using (var client = new TcpClient())
                    Assert.ThrowsAny<SocketException>(() => client.Connect("localhost", m_host.Port));
            }
            finally
            {
                // Restarts the host so the shared fixture serves the remaining tests.
                m_host.Host.Start();
            }
        }
    }
}
