using System;
using Galtarix.VrsInfo;
using Galtarix.RENLETEC.Interop;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: The VRS profile change notification of the scan source: a changed VRS profile marks the source's
	// profiles locally modified (OnVRSProfileModified).
	//********************************************************************************************************************
	public partial class ScanSource
	{
		public void ConnectVRSProfileNotify()
		{
			if (m_oVRSProfNotify != null)
				return;

			m_oVRSProfNotify = new ProfNotifyClass();
			m_oVRSProfNotify.ProfileModified += OnVRSProfileModified;
		}

		public void DisconnectVRSProfileNotify()
		{
			if (m_oVRSProfNotify == null)
				return;

			m_oVRSProfNotify.ProfileModified -= OnVRSProfileModified;
			using (new ComDisposer(m_oVRSProfNotify))
			{
				m_oVRSProfNotify = null;
			}
		}
	}
}
