using System;
using System.ServiceProcess;

using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Error;
using System.Configuration.Install;
using CaptureService;
using System.Threading;
using System.Diagnostics;

#region Comments
/// 
/// This Ascent Capture Service is used to provide configured Ascent Capture services
/// 
/// This main Ascent Capture Service has a bunch of smaller Ascent Capture Services.
/// The small Ascent Capture Services may use and consume services provided by another Ascent Capture Service.
/// 
/// OnStart:
/// 1. Loop the registry for small Ascent Capture Service Components
/// 2. Check the IAscentCaptureService interface and implement them
/// 3. Initialize the Ascent Capture service
/// 4. Register Channel for remoting
/// 5. Add RemotingConfiguration for other ascent services to consume
/// 6. Run the ascent capture service component
/// OnStop:
/// 1. Loop all smaller Ascent Capture Services in reverse order and call its Stop method
/// 2. Unregister the channel
#endregion
namespace Galtarix.ACService
{
    // State of Service
    internal static class ServiceInterop
    {
        #region
        // handle for this service - used so that status can be accessed anywhere in this project, without passing hook around.
        public static IntPtr ServiceHandle { get; set; }


        // state for SetServiceStatus
        private static SERVICE_STATUS _serviceStatus;
        // function that does the actual state setting
        [System.Runtime.InteropServices.DllImport("ADVAPI32.DLL")]
        private static extern bool SetServiceStatus(IntPtr hServiceStatus, ref SERVICE_STATUS lpServiceStatus);

        static ServiceInterop()
        {
            _serviceStatus.currentState = (int)ServiceState.SERVICE_STOPPED;
        }

        // state of the service, this will attempt to get/set through hooks, but will have a default value
        // that it can use if it has no handle to get the value from, and thus cannot get initial value.
        public static ServiceState CurrentState
        {
            get
            {
                return (ServiceState)_serviceStatus.currentState;
            }
            set
            {
                _serviceStatus.currentState = (int)value;
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    SetServiceStatus(ServiceHandle, ref _serviceStatus);
            }
        }
        #endregion
    }

    public class ACService : System.ServiceProcess.ServiceBase, IServiceUtil
    {
        private Galtarix.RENLETEC.Log.CaptureLog m_oCaptureLog = null;
        private ACServiceImp m_oACServiceImp = null;

        private System.ComponentModel.Container components = null;
        #region Methods
        #region Initializations
        public ACService()
        {
            InitializeComponent();
        }

        private static void Main()
        {
            System.ServiceProcess.ServiceBase[] ServicesToRun;

            ServicesToRun = new System.ServiceProcess.ServiceBase[] { new ACService() };
            System.ServiceProcess.ServiceBase.Run(ServicesToRun);
        }

        private void InitializeComponent()
        {
            this.AutoLog = false;
            this.CanShutdown = true;
            this.ServiceName = "Ascent Capture Service";
        }

        protected override void Dispose(bool bDisposing)
        {
            if (bDisposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }

            base.Dispose(bDisposing);
        }
        #endregion

        #region OnStart
        protected override void OnStart(string[] strArgs)
        {
            // Okay to start.
            ServiceInterop.ServiceHandle = this.ServiceHandle;
            ServiceInterop.CurrentState = ServiceState.SERVICE_START_PENDING;

            m_oCaptureLog = new Galtarix.RENLETEC.Log.CaptureLog();

            m_oACServiceImp = new ACServiceImp(this);
            System.Threading.ThreadPool.QueueUserWorkItem(delegate { m_oACServiceImp.Start(); });
        }

        #endregion
        #region OnStop
        protected override void OnStop()
        {
            if (m_oACServiceImp != null)
            {
                m_oACServiceImp.Stop();
                m_oACServiceImp = null;
            }
        }

        protected override void OnShutdown()
        {
            OnStop();
        }

        #endregion
        #region Logging
        public void WriteCaptureLogEntry(string strSource, int nLine, int nPkg, int nErr1, int nErr2, int nErr3, 
                                            string strMsg1, string strMsg2, string strMsg3)
        {
            m_oCaptureLog.LogError(strSource, nLine, nPkg, nErr1, nErr2, nErr3, strMsg1, strMsg2, strMsg3);
        }

        public void WriteEventLogEntryError(string strMessage)
        {
            
            try
            {
                this.EventLog.WriteEntry(strMessage, EventLogEntryType.Error);
            }
            catch (Exception oExc)
            {
                WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                WriteCaptureLogEntry("ACService.WriteEventLogEntryError()", 0, 0, 0, 0, 0, strMessage, "", "");
            }
        }

        public void WriteEventLogEntryInfo(string strMessage)
        {
            try
            {
                this.EventLog.WriteEntry(strMessage, EventLogEntryType.Information);
            }
            catch (Exception oExc)
            {
                WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                WriteCaptureLogEntry("ACService.WriteEventLogEntryInfo()", 0, 0, 0, 0, 0, strMessage, "", "");
            }
        }

        public void WriteEventLogEntryWarning(string strMessage)
        {
            try
            {
                this.EventLog.WriteEntry(strMessage, EventLogEntryType.Warning);
            }
            catch (Exception oExc)
            {
                WriteCaptureLogEntry(oExc.Source, 0, 0, 0, 0, 0, oExc.Message, "", oExc.StackTrace);
                WriteCaptureLogEntry("ACService.WriteEventLogEntryWarning()", 0, 0, 0, 0, 0, strMessage, "", "");
            }
        }
        #endregion
        #endregion
    }

    #region Implementation
    public struct SERVICE_STATUS
    {
        public int serviceType;
        public int currentState;
        public int controlsAccepted;
        public int win32ExitCode;
        public int serviceSpecificExitCode;
        public int checkPoint;
        public int waitHint;
    }
    #endregion
}
