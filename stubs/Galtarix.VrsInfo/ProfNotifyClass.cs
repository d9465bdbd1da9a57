// Stand-in for Galtarix.VrsInfo.ProfNotifyClass of the scanner driver software's COM interop: the source of the
// "profile modified" event. The driver raises it for every listener when a profile is saved (VRSInfoClass.SaveVRSProfile).
using System;
using System.Collections.Generic;
using System.Text;

namespace Galtarix.VrsInfo
{
	// svProfilePath: the first character of the profile's path (a C string in the driver's interface).
	public delegate void ProfileModifiedEventHandler(ref sbyte svProfilePath);

	public class ProfNotifyClass
	{
		private static readonly List<WeakReference> sm_aListeners = new List<WeakReference>();

		public event ProfileModifiedEventHandler ProfileModified;

		public ProfNotifyClass()
		{
			lock (sm_aListeners)
			{
				sm_aListeners.Add(new WeakReference(this));
			}
		}

		internal static void RaiseProfileModified(string strProfilePath)
		{
			List<ProfNotifyClass> aListeners = new List<ProfNotifyClass>();
			lock (sm_aListeners)
			{
				sm_aListeners.RemoveAll(o => !o.IsAlive);
				foreach (WeakReference oRef in sm_aListeners)
				{
					ProfNotifyClass oListener = oRef.Target as ProfNotifyClass;
					if (oListener != null)
						aListeners.Add(oListener);
				}
			}
			byte[] abPath = Encoding.Default.GetBytes(strProfilePath + "\0");
			foreach (ProfNotifyClass oListener in aListeners)
			{
				ProfileModifiedEventHandler oHandler = oListener.ProfileModified;
				if (oHandler != null)
				{
					sbyte svFirst = unchecked((sbyte)abPath[0]);
					oHandler(ref svFirst);
				}
			}
		}
	}
}
