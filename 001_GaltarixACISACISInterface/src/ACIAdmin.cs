using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Collections.Generic;
using Galtarix.ACConfiguration;
using Galtarix.RENLETEC.Configuration;
using System.Runtime.Remoting;
using System.Xml;

namespace Galtarix.ACIS.ACISInterface
{
	/// <summary>
	/// Some administrative ACIS methods that are only run locally, so they are not in the interface.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(false)]
	public sealed class ACIAdmin {
        private struct ACIServiceInfo {
            public string Host;
            public string Protocol;
            public string Port;
        }

		/// <summary>
		/// Call other ACIServers to tell them to reread the Admin data from the database (called when the ACISAdmin revision changes in the DB)
		/// </summary>
		public static void BroadcastChangeNotification() {
            List<ACIServiceInfo> colServices = new List<ACIServiceInfo>();
            
            string strACConfigXml;

            // Get the AC folder paths
            string strACServerPath;
            string strACLocalPath;
            GetACPathFromRegistry(out strACServerPath, out strACLocalPath);

            //
            // Create the ACConfig object
            //
            IACConfig oConfig = new ACConfig();

            //Instantiate the config object
            oConfig.Initialize(strACServerPath, strACLocalPath);

            //Load and parse the config file.
            strACConfigXml = oConfig.Read();
            XmlDocument oACConfig = new XmlDocument();
            oACConfig.LoadXml(strACConfigXml);

            //
            // Get the ACIS entries from the list of Services defined in the the Ascent Capture configuration file
            //
            XmlNodeList ACISListParent = oACConfig.GetElementsByTagName("Services");
            if (ACISListParent[0] != null)
            {
                XmlNodeList ACISListXml = ACISListParent[0].SelectNodes("ACIS");
                if (ACISListXml.Count < 1) {
                    return;
                }

                XmlNodeList ACISList = ACISListXml[0].ChildNodes;
                if (ACISList == null || ACISList.Count < 1) {
                    return;         // No ACIS entries
                }
                for (int i = 0; i < ACISList.Count; i++) {
                    ACIServiceInfo oInfo;

                    oInfo.Host = ACISList[i].Attributes["Host"].Value;
                    oInfo.Protocol = ACISList[i].Attributes["Protocol"].Value;
                    oInfo.Port = ACISList[i].Attributes["Port"].Value;
                    colServices.Add(oInfo);
                }
            }

			// Use a worker thread to send the notification to each ACIS Service
			ThreadPool.QueueUserWorkItem(delegate(object o) {
				for (int i = 0; i < colServices.Count; i++) {
					try {
						string strURL = "http://" + colServices[i].Host + ":" + colServices[i].Port;
                        IACIServer oIACIServer = (IACIServer)RemotingServices.Connect(typeof(IACIServer), strURL + "/IACIServer");
                        oIACIServer.ChangeNotified();
					}
					catch {
                        // Do not care about results or errors.
                        // Only interested in notifying as many servers as possible
                    }
				}
			});
		}

        // Get Ascent Capture folder paths
        private static void GetACPathFromRegistry(out string strACServerPath, out string strACLocalPath)
        {
            strACServerPath = AscentInfo.ServerPath;
            strACLocalPath = AscentInfo.LocalPath;
        }
	}
}
