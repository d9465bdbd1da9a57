/*
 * Static logging hub that sends each error, warning or info message to several sinks. These are
 * the debug KdbLog, the Windows event log via the injected IServiceUtil, a text log file, and,
 * once InitMonitorLog has run, the capture event writer. The static constructor reads retry
 * settings from the ACIServer element of the configuration before any message is logged. Event log
 * writes depend on ServiceUtil, which ACIServiceImpl.Init sets. Without it, LogToEvent only notes
 * the fact in the debug log. The Log* overloads fill in a missing transfer ID or module name and
 * then call the full overload.
 */
using System;
using System.Diagnostics;
using Galtarix.ACIS.ACISInterface;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Log;
using Galtarix.ACService;
using Galtarix.Capture.WmiProvider;

namespace Galtarix.ACIS.ACIService {
	internal class ACIServerLog {

		/// <summary>
		/// Text log writer placed in ACISData.ACISLogFolder, with ACISAltLogFolder as the alternate
		/// folder, and file names built from the "ACIS" prefix.
		/// </summary>
		private class ACISLog : ServerLog {
			/// <summary>
			/// Each text line is prefixed with the local time and ", ", followed by the formatted
			/// message from ACIServiceRes.GetTextLogMessage.
			/// </summary>
			protected override string MakeHeader () {
				return new System.Text.StringBuilder ().AppendFormat ( "{0}, ", DateTime.Now ).ToString ();
			}	// MakeHeader ()
			public ACISLog () : base ( ACISData.ACISLogFolder, ACISData.ACISAltLogFolder, ACIServerLog.cm_strFilenamePrefix ) {
				m_bUseUnderscoreInname = false;
			}	// end constructor ACISLog ()
		}	// end ACISLog class

		// Instance Data
		private const string cm_strFilenamePrefix = "ACIS";
		/// <summary>
		/// Static field initializers run before the static constructor body, so this object already
		/// exists when the constructor assigns its retry settings.
		/// </summary>
		private static ACISLog sm_oTextLog = new ACISLog ();
		private static IServiceUtil sm_oServiceUtil;
		/// <summary>
		/// Starts off; InitMonitorLog switches it on for the rest of the process, and nothing here
		/// switches it back off.
		/// </summary>
		private static bool sm_bMonitoringEnabled = false;

		#region  Properties
		// -------------------------------------------------------------------
		public static IServiceUtil ServiceUtil {
			get {
				return sm_oServiceUtil;
			}	// get ()
			set {
				sm_oServiceUtil = value;
			}	// set ()
		}	// end ServiceUtil property
		#endregion

		/// <summary>
		/// Defaults are 50 retries and 100 for the interval. Any failure while loading or parsing
		/// the configuration is swallowed, which leaves whatever values were reached so far.
		/// </summary>
		static ACIServerLog () {
			int nRetryCount = 50;
			int nInterval = 100;
			try {
				Galtarix.ACConfiguration.ACConfig xmlCfg = new Galtarix.ACConfiguration.ACConfig ();
				xmlCfg.Initialize ( Galtarix.RENLETEC.Configuration.AscentInfo.ServerPath, Galtarix.RENLETEC.Configuration.AscentInfo.LocalPath );
				Galtarix.RENLETEC.Xml.DataElement oConfigRoot = new Galtarix.RENLETEC.Xml.DataElement ();
				oConfigRoot.SetXmlString ( xmlCfg.Read () );
				Galtarix.RENLETEC.Xml.DataElement oACIServerElement = oConfigRoot.FindChildElementByName ( "ACIServer" );
				if ( oACIServerElement != null ) {
					string strRetryCount = oACIServerElement.GetStringAttribute ( "LogRetryCount" );
					if ( !String.IsNullOrEmpty ( strRetryCount ) ) {
						// A failed TryParse sets the out value to 0, so the default is restored
						// explicitly. A parsed count is not range-checked, so "-3" is kept as is.
						if ( !Int32.TryParse ( strRetryCount, out nRetryCount ) ) {
							nRetryCount = 50;
						}
					}
					string strInterval = oACIServerElement.GetStringAttribute ( "LogRetryInterval" );
					if ( !String.IsNullOrEmpty ( strInterval ) ) {
						// Negative intervals fall back to the default: "-5" gives 100. "0" is
						// accepted.
						if ( !Int32.TryParse ( strInterval, out nInterval ) || -1 >= nInterval ) {
							nInterval = 100;
						}
					}
				}
			} catch ( Exception ) {
			}
			sm_oTextLog.RetryCount = nRetryCount;
			sm_oTextLog.RetryInterval = nInterval;
		}    // ACIServerLog() ctor

		// -------------------------------------------------------------------
		// PURPOSE: For logging to Event Viewer
		// -------------------------------------------------------------------
		private static void LogToEvent ( string strMessage, EventLogEntryType eEntryType, IACIRemoteInfo oRemoteInfo, Guid oTransferID, string strStackTrace ) {
			// All formatting and writing errors are caught and sent to the debug log, so logging
			// never throws to its caller.
			using ( KdbLog oLog = new KdbLog () ) {
				try {
					if ( ServiceUtil != null ) {
						// EventLogTypes is a bit mask tested against the EventLogEntryType value
						// (Error 1, Warning 2, Information 4). The default 1 lets only errors
						// through; a mask of 3 lets errors and warnings through; 7 lets all three
						// through.
						int nEventLogMask = int.Parse ( ACISData.GetACISRegistryValue ( "EventLogTypes", 1 ).ToString () );
						if ( ( nEventLogMask & (int)eEntryType ) != 0 ) {
							ACIServiceRes oServiceRes = new ACIServiceRes ();
							string strFormattedMsg = oServiceRes.GetEventLogMessage ( oRemoteInfo, oTransferID, strMessage, strStackTrace );

							// Entry types other than these three can pass the mask test but match
							// no case, so nothing is written for them.
							switch ( eEntryType ) {
								case EventLogEntryType.Error:
									ServiceUtil.WriteEventLogEntryError ( strFormattedMsg );
									break;
								case EventLogEntryType.Information:
									ServiceUtil.WriteEventLogEntryInfo ( strFormattedMsg );
									break;
								case EventLogEntryType.Warning:
									ServiceUtil.WriteEventLogEntryWarning ( strFormattedMsg );
									break;
							}	// end switch
						}	// endif level okay
					} else {
						oLog.Log ( "Could not write to event log... not initialized!" );
					}
				} catch ( Exception oException ) {
					oLog.Log ( oException );
				}	// end try catch
			}	// end using log
		}	// end LogToEvent ()

		// -------------------------------------------------------------------
		// PURPOSE: For logging to text log
		// -------------------------------------------------------------------
		private static void LogToText ( int nMessageID, string strMessage, IACIRemoteInfo oRemoteInfo, Guid oTransferID, string strModuleID, string strStackTrace ) {
			using ( KdbLog oLog = new KdbLog () ) {
				try {
					ACIServiceRes oServiceRes = new ACIServiceRes ();
					// The text line embeds the full event log message, so both sinks carry the
					// same body.
					string strFormattedMsg = oServiceRes.GetTextLogMessage ( oRemoteInfo, oTransferID, nMessageID, strMessage, strModuleID, strStackTrace );
					sm_oTextLog.LogString ( strFormattedMsg );
				} catch ( Exception oException ) {
					oLog.Log ( oException );
				}	// end try catch
			}	// end using log
		}	// end LogToText ()

		internal static void InitMonitorLog() {
			sm_bMonitoringEnabled = true;
		}

		internal static void LogError ( Exception oException, KdbLog oLog ) {
			LogError ( oException, oLog, null );
		}	// end LogError ()

		internal static void LogError ( Exception oException, KdbLog oLog, IACIRemoteInfo oRemoteInfo ) {
			// With no transfer given, the GUID that ACIServerConnection.TransferIDGUID returns for
			// 0 is used.
			LogError ( oException, oLog, oRemoteInfo, ACIServerConnection.TransferIDGUID ( 0 ) );
		}	// end LogError ()

		/// <summary>
		/// Non-Dorvolin exceptions are wrapped first, so every sink below can read Error, Source
		/// and StackTrace the same way. The sinks are called in order: monitor, debug log, event
		/// log, text log, capture log.
		/// </summary>
		internal static void LogError ( Exception oException, KdbLog oLog, IACIRemoteInfo oRemoteInfo, Guid oTransferID ) {
			DorvolinException oDorvolinException = null;
			if ( oException is DorvolinException ) {
				oDorvolinException = (DorvolinException)oException;
			} else {
				oDorvolinException = new ACISInternalException ( oException );
			}	// end is dorvolin exception

			if ( sm_bMonitoringEnabled ) {
				GaltarixCapture_LogEvent.Instance.WriteMessage ( oDorvolinException.Message );
			}
			oLog.Log ( oDorvolinException );
			LogToEvent ( oDorvolinException.Message, EventLogEntryType.Error, oRemoteInfo, oTransferID, oDorvolinException.StackTrace );
			LogToText ( oDorvolinException.Error, oDorvolinException.Message, oRemoteInfo, oTransferID, oDorvolinException.Source, oDorvolinException.StackTrace );
			ServiceUtil.WriteCaptureLogEntry ( oDorvolinException.Source, 0, 0, oDorvolinException.Error, 0, 0, oDorvolinException.Message, oDorvolinException.StackTrace, "" );
		}	// end LogError ()

		internal static void LogWarning ( ACIServerExceptionsEnum eWarning, IACIRemoteInfo oRemoteInfo ) {
			// GetCallingAssembly names the assembly that called this overload. That name becomes
			// the module column of the text log line.
			LogWarning ( (int)eWarning, (new ACIServiceRes ()).GetString ( (int)eWarning ), System.Reflection.Assembly.GetCallingAssembly ().GetName ().Name, oRemoteInfo, ACIServerConnection.TransferIDGUID ( 0 ) );
		}	// end LogWarning ()

		internal static void LogWarning ( ACIServerExceptionsEnum eWarning, IACIRemoteInfo oRemoteInfo, Guid oTransferID ) {
			LogWarning ( (int)eWarning, (new ACIServiceRes ()).GetString ( (int)eWarning ), System.Reflection.Assembly.GetCallingAssembly ().GetName ().Name, oRemoteInfo, oTransferID );
		}	// end LogWarning ()

		internal static void LogWarning ( int nWarningID, string strWarning, string strModule, IACIRemoteInfo oRemoteInfo, Guid oTransferID ) {
			// A null or empty warning text is dropped before reaching any sink, including the
			// monitor.
			if ( strWarning != null && strWarning.Length > 0 ) {
				if ( sm_bMonitoringEnabled ) {
					GaltarixCapture_LogEvent.Instance.WriteMessage ( strWarning );
				}
				using ( KdbLog oLog = new KdbLog () ) {
					// Checks that the ID lies in the warning range 2000 to 2999. The message is
					// logged on the following lines either way.
					oLog.Assert ( 2000 <= nWarningID && nWarningID < 3000, "Invalid warning ID " + nWarningID.ToString () );
					oLog.Log ( strWarning );
					LogToEvent ( strWarning, EventLogEntryType.Warning, oRemoteInfo, oTransferID, "" );
					LogToText ( nWarningID, strWarning, oRemoteInfo, oTransferID, strModule, "" );
				}	// end using
			}	// endif lenght
		}	// end LogWarning ()

		internal static void LogInfo ( int nMessageID, string strMessage, IACIRemoteInfo oRemoteInfo ) {
			LogInfo ( nMessageID, strMessage, oRemoteInfo, ACIServerConnection.TransferIDGUID ( 0 ) );
		}	// end LogInfo ()

		internal static void LogInfo ( int nMessageID, string strMessage, IACIRemoteInfo oRemoteInfo, Guid oTransferID ) {
			if ( sm_bMonitoringEnabled ) {
				GaltarixCapture_LogEvent.Instance.WriteMessage ( strMessage );
			}
			using ( KdbLog oLog = new KdbLog () ) {
				oLog.Log ( strMessage );
				LogToEvent ( strMessage, EventLogEntryType.Information, oRemoteInfo, oTransferID, "" );
				// When the three-argument LogInfo is the caller, the calling assembly is this
				// service's own assembly, so that name is logged as the module.
				LogToText ( nMessageID, strMessage, oRemoteInfo, oTransferID, System.Reflection.Assembly.GetCallingAssembly ().GetName ().Name, "" );
			}	// end using
		}	// end LogInfo ()

		internal static void DebugLogMillisecondsFrom ( string strOperation, DateTime dtStart ) {
			// Only when replication debug logging is on. For example, an operation that started
			// 152.3 ms earlier logs "Sync: 152.3" as info message 1000 with no remote site.
			if ( ACISData.ReplicationDebugLog () ) {
				TimeSpan tmElapsed = DateTime.Now - dtStart;
				string strMSec = tmElapsed.TotalMilliseconds.ToString ();
				LogInfo ( 1000, string.Format ( "{0}: {1}", strOperation, strMSec ), null );
			}
		}	// end DebugLogMillisecondsFrom ()

	}	// end ACIServerLog class
}	// end namespace
