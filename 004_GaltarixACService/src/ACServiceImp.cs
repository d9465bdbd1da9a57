/*
 * Loads the plug-in capture services listed under the service's registry key, orders them so each
 * starts after the services it depends on, opens the TCP and HTTP remoting channels they ask for,
 * and starts them one by one. The loaded array is held in a static field, so ResourcesValidation
 * reads the same set through ActiveServices while the host runs. GetServices must fill that array
 * before RegisterChannel, since a channel is only opened when a loaded service names its protocol.
 * When the licensing service is among them, a timer pings it and, on a failed ping, tears
 * everything down and starts again.
 */
using System;
using System.Collections;
using System.Collections.Specialized;

using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Configuration;
using Microsoft.Win32;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Tcp;
using System.Threading;

using Galtarix.RENLETEC.ACLicClnt;
using System.Reflection;
using CaptureService;
using System.IO;
using System.Net;

using Galtarix.RENLETEC.Remoting;

#region Comments
/// 
/// This class is used to configure and to reload the small Ascent Capture Services.
/// 
#endregion
namespace Galtarix.ACService
{
    /// <summary>
    /// Orders two services by direct dependency only: a positive result means x lists y's Key in
    /// its Dependencies and so must follow y, negative means the reverse, and zero means neither
    /// names the other. It gives no total order, so OrderByDependencies uses it only for pairwise
    /// checks.
    /// </summary>
    class ServiceDependencyComparer : IComparer
    {
        public ServiceDependencyComparer()
        { }

        public int Compare(object x, object y)
        {
            IAscentCaptureService oScvX = x as IAscentCaptureService;
            IAscentCaptureService oScvY = y as IAscentCaptureService;
            if (oScvX == null)
            {
                throw new System.ArgumentException("First parameter of ServiceDependencyComparer.Compare must be a valid IAscentCaptureService", "x");
            }

            if (oScvY == null)
            {
                throw new System.ArgumentException("Second parameter of ServiceDependencyComparer.Compare must be a valid IAscentCaptureService", "y");
            }

            // x is checked first, so when both name each other the result is 1.
            if (oScvX.Dependencies != null)
            {
                foreach (string strService in oScvX.Dependencies)
                {
                    // Keys match ignoring case: x.Dependencies holding "licensing\licensing
                    // service" against y.Key "Licensing\Licensing Service" returns 1.
                    if (String.Compare(strService, oScvY.Key, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return 1;
                    }
                }
            }

            if (oScvY.Dependencies != null)
            {
                foreach (string strService in oScvY.Dependencies)
                {
                    if (String.Compare(strService, oScvX.Key, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return -1;
                    }
                }
            }

            return 0;
        }
    } // End of class ServiceDependencyComparer

    #region Resources
    /// <summary>
    /// Resource keys read through GetString and used as format strings: StartSuccess and
    /// StopSuccess get the display name as {0}, CannotOpenPort the port and the socket message,
    /// CannotFindClass and InterfaceNotImplemented the class and assembly name.
    /// </summary>
    public class ACServiceRes : DorvolinResourceManager
    {
        public const string cm_strStartSuccess = "StartSuccess";
        public const string cm_strStopSuccess = "StopSuccess";
        public const string cm_strCannotOpenPort = "CannotOpenPort";
        public const string cm_strCannotFindClass = "CannotFindClass";
        public const string cm_strInterfaceNotImplemented = "InterfaceNotImplemented";
        public const string cm_strDisplayName = "DisplayName";

        public ACServiceRes() : base(typeof(ACServiceRes).FullName) { }
    }
    #endregion

    public class ACServiceImp
    {
        const string cm_strServiceRegKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        /// <summary>
        /// Key of the licensing service; only a service whose Key equals this exactly, with case
        /// counting unlike in the comparer, arms the license pinger.
        /// </summary>
        const string cm_strLSServiceKey = @"Licensing\Licensing Service";
        const string cm_strLSPingerName = "AcLicSvrPinger";

        #region Initializations
        /// <summary>
        /// Static, so the set loaded by the last Start is shared with ResourcesValidation; Stop
        /// sets it to null.
        /// </summary>
        private static IAscentCaptureService[] m_oServices;
        private static bool m_bValidationRegistered = false;

        /// <summary>
        /// Filled from the registry by RegisterChannel; if that read fails the previous values
        /// stay, which are 0 before the first successful read.
        /// </summary>
        private int m_nTcpPort;
        private int m_nHttpPort;
        /// <summary>
        /// Non-null while registered; RegisterChannel skips a protocol whose channel already
        /// exists, and UnregisterChannel resets both to null.
        /// </summary>
        private HttpChannel m_oHttpChannel;
        private TcpChannel m_oTcpChannel;

        private IServiceUtil m_oServiceUtil;

        private Timer m_oLSPinger = null;
        private LicClientConnection m_oLicClntConn = null;

        internal static IAscentCaptureService[] ActiveServices
        {
            get
            {
                return m_oServices;
            }
        }

        #endregion

        #region Construction
        public ACServiceImp(IServiceUtil oServiceUtil)
        {
            m_oServiceUtil = oServiceUtil;
            // The single-argument Timer constructor leaves the timer disabled, so it only fires
            // after Start calls Change for the licensing service.
            m_oLSPinger = new Timer(new TimerCallback(TimerCallBackProc));
        }
        #endregion

        #region Methods
        public void Start()
        {
            // Null when delay load is set, when nothing enabled loads, or when reading the
            // registry fails; Start then opens no channels and starts nothing, but still reports
            // running.
            m_oServices = GetServices();

            // Must follow GetServices, because NeedProtocol looks at m_oServices to decide which
            // channels to open.
            RegisterChannel();
            if (!m_bValidationRegistered)
            {
                // a well-known service type stays registered for the life of the process, also over Stop
                RemotingConfiguration.RegisterWellKnownServiceType(typeof(ResourcesValidation), "ACService", WellKnownObjectMode.SingleCall);
                m_bValidationRegistered = true;
            }

            if (m_oServices != null && m_oServices.Length > 0)
            {
                // Stop walks this ordered array backwards, so each service stops before the
                // services it depends on.
                m_oServices = OrderByDependencies(m_oServices);
                foreach (IAscentCaptureService oService in m_oServices)
                {
                    if (oService != null)
                    {
                        // Each service is initialised and started in its own try, so one failing
                        // only logs a warning and the rest still start.
                        try
                        {
                            oService.Init(m_oServiceUtil);
                            oService.Start();
                            m_oServiceUtil.WriteEventLogEntryInfo(string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strStartSuccess), oService.DisplayName));
                            if (oService.Key.Equals(cm_strLSServiceKey))
                            {
                                m_oLicClntConn = new LicClientConnection();
                                m_oLicClntConn.InitWithName(cm_strLSPingerName);
                                // First ping after 60 seconds, then every 2 minutes, until Stop
                                // disables the timer.
                                m_oLSPinger.Change(TimeSpan.FromSeconds(60), TimeSpan.FromMinutes(2));
                            }
                        }
                        catch (Exception oExc)
                        {
                            m_oServiceUtil.WriteEventLogEntryWarning(oExc.Message);
                            m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                        }
                    }
                }
            }
            // Set whatever the per-service results were; the service leaves the start-pending
            // state OnStart set only when this worker thread gets here.
            ServiceInterop.CurrentState = ServiceState.SERVICE_RUNNING;
        }

        public void Stop()
        {
            if (m_oServices != null && m_oServices.Length > 0)
            {
                // Reverse of the start order; each Stop is wrapped so a failing service does not
                // keep the others from stopping.
                for (int i = m_oServices.Length - 1; i >= 0; i--)
                {
                    try
                    {
                        m_oServices[i].Stop();
                        m_oServiceUtil.WriteEventLogEntryInfo(string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strStopSuccess), m_oServices[i].DisplayName));
                    }
                    catch (Exception oExc)
                    {
                        m_oServiceUtil.WriteEventLogEntryWarning(oExc.Message);
                        m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                    }
                }
                m_oServices = null;
            }
            m_oLSPinger.Change(Timeout.Infinite, 0);
            // Channels are released last, after every service has stopped.
            UnregisterChannel();
        }

        private void RegisterChannel()
        {
            RegistryKey oServiceKey = null;
            try
            {
                // If the key is missing, OpenSubKey returns null and the next line throws into the
                // catch, leaving the ports unchanged. Values absent from the key fall back to 3581
                // for TCP and 2424 for HTTP.
                oServiceKey = Registry.LocalMachine.OpenSubKey(cm_strServiceRegKey);
                m_nTcpPort = int.Parse(oServiceKey.GetValue("TcpPort", 3581).ToString());
                m_nHttpPort = int.Parse(oServiceKey.GetValue("HttpPort", 2424).ToString());
            }
            catch (Exception oExc)
            {
                m_oServiceUtil.WriteEventLogEntryError(oExc.Message);
                m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
            }
            finally
            {
                if (oServiceKey != null)
                {
                    oServiceKey.Close();
                    oServiceKey = null;
                }
            }

            // For high load ACC, the channel may be busy in listening for communicationss. Stop is not completed and in turn won't give 
            // up the port. Need to retry for 20 seconds.
            if (m_oTcpChannel == null && NeedProtocol("tcp"))
            {
                try
                {
                    // Retries construction on SocketException until more than 20 seconds have
                    // passed since the first try, then rethrows to the outer catch, which logs the
                    // port as unusable and leaves the channel null.
                    DateTime start = DateTime.Now;
                    while (m_oTcpChannel == null)
                    {
                        try
                        {
                            m_oTcpChannel = new TcpChannel(GetChannelProperties(m_nTcpPort, "tcp"), new BinaryClientFormatterSinkProvider(),
                                                             new BinaryServerFormatterSinkProvider());
                        }
                        catch (System.Net.Sockets.SocketException)
                        {
                            if ((DateTime.Now - start).TotalSeconds > 20)
                                throw;
                        }
                    }
                    ChannelServices.RegisterChannel(m_oTcpChannel, false);
                }
                catch (System.Net.Sockets.SocketException oExc)
                {
                    string strMessage = string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strCannotOpenPort), m_nTcpPort, oExc.Message);
                    m_oServiceUtil.WriteEventLogEntryError(strMessage);
                    m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, strMessage, "", oExc.StackTrace);
                }
            }
            if (m_oHttpChannel == null && NeedProtocol("http"))
            {
                try
                {
                    // Server sink chain: the SOAP formatter comes first and hands on to the binary
                    // formatter, so the HTTP channel accepts both encodings.
                    BinaryServerFormatterSinkProvider oProviderBinary = new BinaryServerFormatterSinkProvider();
                    SoapServerFormatterSinkProvider  oProviderSoap = new SoapServerFormatterSinkProvider();
                    oProviderSoap.Next = oProviderBinary;

                    // Create the channel with the Provider 
                    DateTime start = DateTime.Now;
                    // Same 20-second retry as the TCP channel.
                    while (m_oHttpChannel == null)
                    {
                        try
                        {
                            m_oHttpChannel = new HttpChannel(GetChannelProperties(m_nHttpPort, "http"), new CaptureClientFormatterSinkProvider(), oProviderSoap);
                        }
                        catch (System.Net.Sockets.SocketException)
                        {
                            if ((DateTime.Now - start).TotalSeconds > 20)
                                throw;
                        }
                    }
                    ChannelServices.RegisterChannel(m_oHttpChannel, false);
                }
                catch (System.Net.Sockets.SocketException oExc)
                {
                    string strMessage = string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strCannotOpenPort), m_nHttpPort, oExc.Message);
                    m_oServiceUtil.WriteEventLogEntryError(strMessage);
                    m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, strMessage, "", oExc.StackTrace);
                }
            }
        }

        // We cannot use BindIP
        private IDictionary GetChannelProperties(int nPort, string strName)
        {
            // Example: port 3581 and "tcp" give {port=3581, name=tcp}; machineName is added only
            // when the host has more than one address or a machine name is configured.
            ListDictionary dctChannelProps = new ListDictionary();

            dctChannelProps.Add("port", nPort);
            dctChannelProps.Add("name", strName);

            string machineName = AscentInfo.GetRegistrySetting("MachineName").ToString();
            if (HasMultipleIPs() || machineName.Length > 0)
            {
                // An empty setting on a host with several addresses falls back to the local
                // computer name.
                if (machineName.Length == 0)
                    machineName = System.Environment.MachineName;
                dctChannelProps.Add("machineName", machineName);
            }

            return dctChannelProps;
        }

        /// <summary>
        /// Each channel is unregistered only if it was created, then cleared so the next
        /// RegisterChannel builds it anew.
        /// </summary>
        private void UnregisterChannel()
        {
            if (m_oTcpChannel != null)
            {
                ChannelServices.UnregisterChannel(m_oTcpChannel);
                m_oTcpChannel = null;
            }
            if (m_oHttpChannel != null)
            {
                ChannelServices.UnregisterChannel(m_oHttpChannel);
                m_oHttpChannel = null;
            }
        }

        /// <summary>
        /// Returns null at once when DelayLoad is 1. Each subkey of the service key is expected to
        /// hold a machine subkey, and only the first one GetSubKeyNames returns is used, so "Foo"
        /// with machine subkey "M1" becomes "Foo\M1". Any exception outside the per-service load,
        /// such as a subkey with no children, lands in the outer catch and the method returns null.
        /// </summary>
        private IAscentCaptureService[] GetServices()
        {
            ArrayList oServices = new ArrayList();
            IAscentCaptureService[] oReturnServices = null;
            try
            {
                bool bIsDelayLoad = false;
                RegistryKey oServiceRegKey;
                using (oServiceRegKey = Registry.LocalMachine.OpenSubKey(cm_strServiceRegKey))
                {
                    bIsDelayLoad = ((int)oServiceRegKey.GetValue("DelayLoad", 0)) == 1;
                    if (bIsDelayLoad)
                    {
                        return null;
                    }
                }

                string[] oServiceKeys;
                using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(cm_strServiceRegKey))
                {
                    oServiceKeys = rk.GetSubKeyNames();
                    for (int i = 0; i < oServiceKeys.Length; i++)
                    {
                        using (RegistryKey key = rk.OpenSubKey(oServiceKeys[i]))
                        {
                            string[] oMachines = key.GetSubKeyNames();
                            oServiceKeys[i] = string.Format("{0}\\{1}", oServiceKeys[i], oMachines[0]);
                        }
                    }
                }

                foreach (string strKey in oServiceKeys)
                {
                    using (RegistryKey oChildKey = Registry.LocalMachine.OpenSubKey(Path.Combine(cm_strServiceRegKey, strKey)))
                    {
                        string strClassName = (string)oChildKey.GetValue("Class");
                        string strAssemblyName = (string)oChildKey.GetValue("Assembly Name");
                        // Only services whose Enabled value is 1 are loaded; a missing value
                        // counts as disabled.
                        bool bEnabled = ((int)oChildKey.GetValue("Enabled", 0)) == 1;

                        if (bEnabled)
                        {
                            // A load failure is logged and skipped so the other services still
                            // load.
                            try
                            {
                                IAscentCaptureService oService = LoadService(strAssemblyName, strClassName);
                                if (oService != null)
                                    oServices.Add(oService);
                            }
                            catch (Exception oLoadExc)
                            {
                                m_oServiceUtil.WriteEventLogEntryError(oLoadExc.Message);
                                m_oServiceUtil.WriteCaptureLogEntry(oLoadExc.Source, 0, 0, 0, 0, 0, oLoadExc.Message, "", oLoadExc.StackTrace);
                            }
                        }
                    }
                }

                // Returns null, not an empty array, when nothing loaded.
                if (oServices.Count > 0)
                {
                    oReturnServices = new IAscentCaptureService[oServices.Count];
                    for (int i = 0; i < oServices.Count; i++)
                    {
                        oReturnServices[i] = (IAscentCaptureService)oServices[i];
                    }
                }
                return oReturnServices;
            }
            catch (Exception oExc)
            {
                m_oServiceUtil.WriteEventLogEntryError(oExc.Message);
                m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
            }

            return null;
        }

        /// <summary>
        /// The assembly is loaded from the folder of the running host assembly, not the working
        /// directory. Returns null after logging when the class is missing or does not implement
        /// IAscentCaptureService; exceptions from LoadFrom go up to GetServices, which logs and
        /// skips that service.
        /// </summary>
        private IAscentCaptureService LoadService(string strAssemblyName, string strClass)
        {
            IAscentCaptureService oRetVal = null;
            string strExecutingAssemblyPath = Assembly.GetExecutingAssembly().Location;

            // Determine which directory has the assemblies, and load the object assembly
            strExecutingAssemblyPath = Path.GetDirectoryName(strExecutingAssemblyPath);

            Assembly oAssembly = Assembly.LoadFrom(Path.Combine(strExecutingAssemblyPath, strAssemblyName));
            object oObject = oAssembly.CreateInstance(strClass);

            if (oObject == null)
            {
                string strMessage = string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strCannotFindClass), strClass, strAssemblyName);
                m_oServiceUtil.WriteEventLogEntryError(strMessage);
                m_oServiceUtil.WriteCaptureLogEntry("ACService.LoadService", 0, 0, 0, 0, 0, strMessage, "", "");
            }
            else
            {
                //
                // Create a reference for the object based upon IAscentCaptureService interface. This is as opposed to late binding.
                //
                oRetVal = oObject as IAscentCaptureService;
                if (oRetVal == null)
                {
                    string strMessage = string.Format(new ACServiceRes().GetString(ACServiceRes.cm_strInterfaceNotImplemented), strClass, strAssemblyName);
                    m_oServiceUtil.WriteEventLogEntryError(strMessage);
                    m_oServiceUtil.WriteCaptureLogEntry("ACService.LoadService", 0, 0, 0, 0, 0, strMessage, "", "");
                }
            }

            return oRetVal;
        }

        /// <summary>
        /// Repeatedly takes the first pending service that depends on no other pending service, so
        /// ties keep registry order. Example: pending [A, B] where A lists B's key: A against B
        /// gives 1, so A is not ready; B against A gives -1, so B is picked, then A, giving [B, A].
        /// If every pending service depends on another, nPick stays 0 and the first pending one is
        /// taken, so the loop still ends.
        /// </summary>
        private static IAscentCaptureService[] OrderByDependencies(IAscentCaptureService[] oServices)
        {
            ServiceDependencyComparer oComparer = new ServiceDependencyComparer();
            ArrayList oPending = new ArrayList(oServices);
            ArrayList oOrdered = new ArrayList();
            while (oPending.Count > 0)
            {
                int nPick = 0;
                for (int i = 0; i < oPending.Count; i++)
                {
                    bool bReady = true;
                    for (int j = 0; j < oPending.Count; j++)
                    {
                        if (i != j && oComparer.Compare(oPending[i], oPending[j]) > 0)
                        {
                            bReady = false;
                            break;
                        }
                    }
                    if (bReady)
                    {
                        nPick = i;
                        break;
                    }
                }
                oOrdered.Add(oPending[nPick]);
                oPending.RemoveAt(nPick);
            }
            return (IAscentCaptureService[])oOrdered.ToArray(typeof(IAscentCaptureService));
        }

        /// <summary>
        /// True if any loaded service's Protocol equals the name, ignoring case; false when nothing
        /// is loaded.
        /// </summary>
        private bool NeedProtocol(string strProtocol)
        {
            bool needed = false;

            if (m_oServices != null && m_oServices.Length > 0)
            {
                foreach (IAscentCaptureService oService in ActiveServices)
                {
                    if ((oService != null) && String.Compare(oService.Protocol, strProtocol, true) == 0)
                    {
                        needed = true;
                        break;
                    }
                }
            }
            return needed;
        }

        /// <summary>
        /// A lookup failure is logged and counted as multiple addresses, so the machine name gets
        /// set; errors while logging are swallowed.
        /// </summary>
        private bool HasMultipleIPs()
        {
            try
            {
                // Get the local host DNS name.
                string strHostName = Dns.GetHostName();
                // Get the DNS IPHostEntry by name, if needed.
                IPHostEntry oHost = Dns.GetHostEntry(strHostName);
                return (oHost.AddressList.Length > 1);
            }
            catch (Exception oExc)
            {
                try
                {
                    m_oServiceUtil.WriteEventLogEntryError(oExc.Message);
                    m_oServiceUtil.WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                }
                catch
                {
                    // Swallow the exception
                }
                return true;
            }
        }

        /// <summary>
        /// Runs on a timer thread. A failed ping stops every service and channel, then Start
        /// reloads everything from the registry.
        /// </summary>
        private void TimerCallBackProc(Object state)
        {
            try
            {
                m_oLicClntConn.Ping();
            }
            catch (Exception exc)
            {
                LicLog.Logger.UpdateLog(exc.Message);
                Stop();
                Start();
            }
        }
        #endregion
    }
}
