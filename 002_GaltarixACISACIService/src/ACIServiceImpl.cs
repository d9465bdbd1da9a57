/*
 * Entry point the hosting service process drives. Init hands over the IServiceUtil that
 * ACIServerLog uses for event log writes. Start registers the two remoting endpoints once per
 * process and touches the profile manager. Depending on registry flags, it then creates and starts
 * the broadcast and background worker threads. Stop stops and clears those threads, updates launch
 * statistics, and disposes and forgets the profile manager, so a later Start builds everything
 * anew. The remaining members describe the service to the host: protocol, dependency, display
 * name, help ID, key, logon need, and the folders it must be able to create.
 */
using System;
using System.Threading;
using Galtarix.ACIS.ACISInterface;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Configuration;
using System.Runtime.Remoting;
using Galtarix.RENLETEC.Xml;
using Galtarix.ACService;

namespace Galtarix.ACIS.ACIService {
    public class ACIServiceImpl : IAscentCaptureService {

        /// <summary>
        /// Static, so every instance shares the same threads. The fields are null while the service
        /// is stopped.
        /// </summary>
        private static BackgroundBroadcast sm_oBackgroundBroadcast = null;
        private static ACISBackgroundWorker sm_oBackgroundWorker = null;
        /// <summary>
        /// Remoting throws or duplicates if a type is registered twice. This flag makes repeated
        /// Start calls after Stop skip registration.
        /// </summary>
        private static bool sm_bRegistered = false;

        // -------------------------------------------------------------------
        // PURPOSE: Gets called when service is initialized by service process
        // -------------------------------------------------------------------
        public void Init ( Galtarix.ACService.IServiceUtil oServiceUtil ) {
            ACIServerLog.ServiceUtil = oServiceUtil;
        }	// end Init ()

        internal static ACISBackgroundWorker BackgroundWorker {
            get {
                return sm_oBackgroundWorker;
            }
        }   // end static Accessor BackgroundWorker

        internal static BackgroundBroadcast BackgroundBroadcast {
            get {
                return sm_oBackgroundBroadcast;
            }
        }   // end static Accessor BackgroundBroadcast

        // -------------------------------------------------------------------
        // PURPOSE: Gets called when service should be prepared to be started
        // -------------------------------------------------------------------
        public void Start () {
            using ( KdbLog oLog = new KdbLog () ) {
                if ( !sm_bRegistered ) {
                    // a well-known service type stays registered for the life of the process, also over Stop
                System.Runtime.Remoting.RemotingConfiguration.RegisterWellKnownServiceType ( typeof ( ACIServerConnection ), "IACIServer", WellKnownObjectMode.SingleCall );
                // IACIServer uses SingleCall, so each remote call gets a new ACIServerConnection
                // and keeps no state between calls. IACIServerInstall is Singleton, so one
                // InstallConnection serves every caller.
                System.Runtime.Remoting.RemotingConfiguration.RegisterWellKnownServiceType ( typeof ( InstallConnection ), "IACIServerInstall", WellKnownObjectMode.Singleton );
                    sm_bRegistered = true;
                }

                // Make sure that the profile manager is created before we can start using the pool.
                Galtarix.ACIS.ACISConfiguration.IAcisProfileManager oProfileManager = ACISData.ACISProfileManager;

                bool runForgroundFlag = true;

                try {
                    // Only a value of exactly 1 runs the broadcast thread: 2 disables it. A
                    // missing or unparsable value leaves it enabled.
                    runForgroundFlag = int.Parse(ACISData.GetACISRegistryValue("RunForeground", 1).ToString()) == 1;
                } catch {
                }

                if (runForgroundFlag) {
                    // Stop nulls the field, so the first Start after a Stop creates a new
                    // broadcaster.
                    if (sm_oBackgroundBroadcast == null) {
                        sm_oBackgroundBroadcast = new BackgroundBroadcast();
                    }   // endif not created
                    sm_oBackgroundBroadcast.OnStart();
                }

                if ( sm_oBackgroundWorker == null ) {
                    // Lowest is used unless the registry gives a priority as a numeric string. For
                    // example, "2" is cast to ThreadPriority.Normal. A non-string value or
                    // non-numeric text falls into the catch block, logs warning 2007, and keeps
                    // Lowest.
                    ThreadPriority enumThreadPriority = ThreadPriority.Lowest;
                    object oPriorityRegValue = ACISData.GetACISRegistryValue ( "Priority" );
                    if ( oPriorityRegValue != null ) {
                        try {
                            enumThreadPriority = (ThreadPriority)int.Parse ( (String)oPriorityRegValue );
                            oLog.LogVariable ( "Priority", enumThreadPriority );
                        } catch ( Exception ) {
                            ACIServerLog.LogWarning ( ACIServerExceptionsEnum.WRN_2007_INVALID_WORKER_PRIORITY_VALUE, null );
                        }	// end try catch
                    }	// end if reg value

                    bool backgroundFlag = true;

                    try {
                        // Unlike RunForeground, any non-zero value enables the worker.
                        backgroundFlag = int.Parse( ACISData.GetACISRegistryValue("RunWorker", 1).ToString() ) != 0;
                    } catch {
                    }

                    if (backgroundFlag) {
                        // The TimeSpan arguments are days, hours, minutes, seconds and
                        // milliseconds, so the worker period is 20 seconds.
                        sm_oBackgroundWorker = new ACISBackgroundWorker(new System.TimeSpan(0, 0, 0, 20, 0), enumThreadPriority);
                    }
                }   // endif not created

                // When RunWorker is 0, no worker exists and there is nothing to start.
                if ( sm_oBackgroundWorker != null ) {
                    sm_oBackgroundWorker.OnStart ();
                }	// endif not null
            }	// end using log
        }       // end Start() method

        // -------------------------------------------------------------------
        // PURPOSE: Gets called when service is to be stopped.
        // -------------------------------------------------------------------
        public void Stop () {
            using ( KdbLog oLog = new KdbLog () ) {
                // Broadcast stops first, then the worker. Each field is nulled so that Start can
                // recreate it.
                if ( sm_oBackgroundBroadcast != null ) {
                    oLog.Log ( "Stopping background broadcast thread..." );
                    sm_oBackgroundBroadcast.OnStop();
                    sm_oBackgroundBroadcast = null;
                    oLog.Log( "Background broadcast thread stopped." );
                }   // endif not null

                if ( sm_oBackgroundWorker != null ) {
                    oLog.Log ( "Stopping background worker thread..." );
                    sm_oBackgroundWorker.OnStop ();
                    sm_oBackgroundWorker = null;
                    oLog.Log ( "Background worker thread stopped." );
                }	// endif not null

				try {
					// A statistics failure is swallowed so the profile manager is still disposed
					// below.
					Stats.UpdateStatsModuleLaunchRecord ();
				} catch {
				}

				ACISData.ACISProfileManager.Dispose ();
				ACISData.ForgetProfileManager ();	// a restart makes a new one
            }	// end using log
        }   // end Stop() method

        #region IServiceInfo Members

        /// <summary>
        /// On failure this returns null. ValidateWarningResources instead returns the exception
        /// text as its only entry.
        /// </summary>
        public string[] ValidateErrorResources () {
            string[] arrErrorStrings = null;
            try {
            arrErrorStrings = (new InstallConnection ()).CheckServiceForErrors ();
            } catch {
            }
            return arrErrorStrings;
        }   // end ValidateErrorResources () method

        public string[] ValidateWarningResources () {
            string[] arrWarningStrings = null;
            try {
                arrWarningStrings = (new InstallConnection()).CheckServiceForWarnings();
            } catch ( Exception oException ) {
                arrWarningStrings = new string[] { oException.ToString () };
            }
            return arrWarningStrings;
        }   // end ValidateWarningResources () method

        public string Protocol {
            get {
                return "http";
            }
        }   // end Protocol accessor

        public string[] Dependencies {
      get {
        return new string[] { "Licensing\\Licensing Service" };
      }
    }   // end Dependencies accessor

    public string DisplayName {
      get {
        return new ACIServiceRes ().GetString ( "DisplayName" );
      }
    }   // end DisplayName accessor

    public long HelpID {
      get {
        return 25707;
      }
    }   // end HelpID accessor

    public string Key {
      get {
        return "ACIS\\ACI Service";
      }
    }   // end Key accessor

    public bool RequiredLogonUser {
      get {
        return true;
      }
    }   // end RequiredLogonUser accessor

    public RequiredResource[] RequiredResources {
      get {
                // Reading the cache folders is optional: if it fails, only the two base paths are
                // returned.
                string[] arrCacheFolders = null;
                try {
            ACISData oData = new ACISData();
            arrCacheFolders = oData.CacheFolders;
                } catch {
                }
                // Two fixed entries plus one per cache folder. With three cache folders the array
                // has 5 slots, filled in order: server path, local path, then the folders.
                RequiredResource[] roResources = new RequiredResource[2 + ((arrCacheFolders != null) ? arrCacheFolders.Length : 0)];
                int nIndex = 0;

        roResources [nIndex++] = new RequiredResource ( AscentInfo.ServerPath, AccessTypeEnum.CreateFolderTree );
        roResources [nIndex++] = new RequiredResource ( AscentInfo.LocalPath, AccessTypeEnum.CreateFolderTree );

                if (arrCacheFolders != null && arrCacheFolders.Length != 0) {
                    foreach (string strFolder in arrCacheFolders) {
                        roResources[nIndex++] = new RequiredResource(strFolder, AccessTypeEnum.CreateFolderTree);
                    }   // end foreach
                }   // endif not null

                return roResources;
      }
    }   // end RequiredResources accessor

        #endregion
    }   // end ACIServiceImpl Class
}	// end namespace
