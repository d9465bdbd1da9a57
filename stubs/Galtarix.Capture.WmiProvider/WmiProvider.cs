// Stand-in for the outside library Galtarix.Capture.WmiProvider (the capture products' WMI instrumentation
// read by the system monitor): published applications are plain holders of their values and log events go to
// the trace; there is no WMI here.
using System.Diagnostics;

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
		public static IApplication PublishApplication(int nApplicationType)
		{
			return new Application();
		}

		private class Application : IApplication
		{
			public string ActiveBatchName { get; set; }
			public int BatchesCompleted { get; set; }

			public void Revoke()
			{
			}
		}
	}

	public class GaltarixCapture_LogEvent
	{
		private static readonly GaltarixCapture_LogEvent sm_oInstance = new GaltarixCapture_LogEvent();

		public static GaltarixCapture_LogEvent Instance
		{
			get { return sm_oInstance; }
		}

		public void WriteMessage(string strMessage)
		{
			Trace.WriteLine(strMessage, "GaltarixCapture_LogEvent");
		}
	}
}
