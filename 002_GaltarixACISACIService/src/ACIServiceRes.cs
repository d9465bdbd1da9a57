/*
 * Resource lookups for the service, built on DorvolinResourceManager with this class's resource
 * base name. The message builders fill resource format strings in layers. The text log line takes
 * the message ID, module, machine name and the complete event log message. That event log message
 * in turn holds the server file version, transfer ID, remote site details, message text and stack
 * trace. Each public getter reads a named string on every call.
 */
using System;
using System.Resources;
using Galtarix.RENLETEC.Error;

namespace Galtarix.ACIS.ACIService {
	[System.Reflection.Obfuscation(Exclude=true)]
	internal class ACIServiceRes : DorvolinResourceManager {
		public ACIServiceRes () : base ( "Galtarix.ACIS.ACIService.ACIServiceRes" ) {
		}

        public string ServiceName {
            get {
                return GetString ( "ServiceName" );
            }	// end ServiceName accessor
        }	// end ServiceName property

        public string ContactCentralSite {
            get {
                return GetString ( "ContactCentralSite" );
            }	// end ContactCentralSite accessor
        }	// end ContactCentralSite property

        /// <summary>
        /// Static, so callers need no instance; each read builds a new resource manager.
        /// </summary>
        public static string EnterpriseLicenseRequiredForDRFeatures {
            get {
                ACIServiceRes oResource = new ACIServiceRes();
                string strResource = oResource.GetString( "EnterpriseLicenseRequiredForDRFeatures" );
                return strResource;
            }
        }	// end EnterpriseLicenseRequiredForDRFeatures property

		public string GetEventLogMessage ( ACISInterface.IACIRemoteInfo oInfo, Guid oTransferID, string strMessage, string strStackTrace ) {
			// The EventLogMessage format gets its arguments in this order: {0} version, {1}
			// transfer ID, {2} remote site info, {3} message, {4} stack trace.
			return new System.Text.StringBuilder ().AppendFormat ( GetString ( "EventLogMessage" ), GetCentralSiteVersion (), oTransferID.ToString (), GetRemoteSiteInfo ( oInfo ), strMessage, strStackTrace ).ToString ();
		}	// end GetEventLogMessage ()

		public string GetTextLogMessage ( ACISInterface.IACIRemoteInfo oInfo, Guid oTransferID, int nMessageID, string strMessage, string strModule, string strStackTrace ) {
			// The TextLogMessage format gets {0} message ID, {1} module, {2} machine name, and {3}
			// the whole event log message.
			return new System.Text.StringBuilder ().AppendFormat ( GetString ( "TextLogMessage" ), nMessageID, strModule, System.Environment.MachineName, GetEventLogMessage ( oInfo, oTransferID, strMessage, strStackTrace ) ).ToString ();
		}	// end GetTextLogMessage ()

		public string GetRemoteSiteInfo ( ACISInterface.IACIRemoteInfo oInfo ) {
            // A null remote info gives an empty string, so local messages still fill placeholder
            // {2}.
            if ( oInfo == null ) {
                return "";
            }   // end oInfo is null
			return new System.Text.StringBuilder ().AppendFormat ( GetString ( "RemoteSiteInfo" ), oInfo.SiteName, oInfo.StationID, oInfo.ACVersion ).ToString ();
		}	// end GetRemoteSiteInfo ()

		public string GetCentralSiteVersion () {
			return new System.Text.StringBuilder ().AppendFormat ( GetString ( "CentralSiteVersion" ), ACISData.ServerVersion.FileVersion ).ToString ();
		}	// end GetCentralSiteVersion ()

		public string GetString ( int nResId, string strCultureName ) {
			// Numeric IDs map to keys with an "IDS_" prefix, so 101 becomes "IDS_101" looked up in
			// the named culture. The CultureInfo constructor throws for an unknown culture name.
			return GetString ( "IDS_" + nResId.ToString (), new System.Globalization.CultureInfo (strCultureName) );
		}	// end GetString ()
	}   // end class ACIServiceRes
}   // end namespace
