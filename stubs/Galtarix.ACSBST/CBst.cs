// Stand-in for the outside COM library Galtarix.ACSBST (the capture security token): CBst answers with the
// user the process runs as.
using System;

namespace Galtarix.ACSBST
{
	public partial class CBst
	{
		private bool m_bInitialized;

		public void Init(ref string strKey)
		{
			m_bInitialized = true;
		}

		// DOMAIN\user form of the current user.
		public string GetSamCompatibleName()
		{
			CheckInitialized();
			return Environment.UserDomainName + "\\" + Environment.UserName;
		}

		// The current user's display name: none is known here.
		public string GetNameDisplay()
		{
			CheckInitialized();
			return "";
		}

		public string GetInteractiveUser()
		{
			CheckInitialized();
			return Environment.UserName;
		}

		public void Cleanup()
		{
			m_bInitialized = false;
		}

		private void CheckInitialized()
		{
			if (!m_bInitialized)
				throw new InvalidOperationException("CBst.Init has not been called.");
		}
	}
}
