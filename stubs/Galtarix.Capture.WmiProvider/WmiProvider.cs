// Stand-in for the outside library Galtarix.Capture.WmiProvider (the capture products' WMI instrumentation
// read by the system monitor): published applications and log events are plain holders; there is no WMI here.
using System;
using System.Collections.Generic;

namespace Galtarix.Capture.WmiProvider
{
	public interface IApplication
	{
		string ActiveBatchName { get; set; }
		int BatchesCompleted { get; set; }
		void Revoke();
	}

	public static class InstrumentationProvider
	{
		private static readonly List<IApplication> sm_oApplications = new List<IApplication>();

		// The running applications that are published.
		public static IApplication[] Applications
		{
			get { lock (sm_oApplications) return sm_oApplications.ToArray(); }
		}

		public static IApplication PublishApplication(int nApplicationType)
		{
			Application oApplication = new Application(nApplicationType);
			lock (sm_oApplications)
				sm_oApplications.Add(oApplication);
			return oApplication;
		}

		private class Application : IApplication
		{
			public Application(int nApplicationType)
			{
				ApplicationType = nApplicationType;
			}

			public int ApplicationType { get; private set; }
			public string ActiveBatchName { get; set; }
			public int BatchesCompleted { get; set; }

			public void Revoke()
			{
				lock (sm_oApplications)
					sm_oApplications.Remove(this);
			}
		}
	}

	public class GaltarixCapture_LogEvent
	{
		private static readonly GaltarixCapture_LogEvent sm_oInstance = new GaltarixCapture_LogEvent();
		private readonly List<string> m_oMessages = new List<string>();

		public static GaltarixCapture_LogEvent Instance
		{
			get { return sm_oInstance; }
		}

		// The messages written, oldest first.
		public string[] Messages
		{
			get { lock (m_oMessages) return m_oMessages.ToArray(); }
		}

		public void WriteMessage(string strMessage)
		{
			lock (m_oMessages)
				m_oMessages.Add(strMessage);
		}
	}
}
