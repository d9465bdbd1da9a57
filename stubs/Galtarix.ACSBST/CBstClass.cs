// Stand-in for the outside COM library Galtarix.ACSBST, for DBUtil (005): the coclass CBstClass, which also keeps
// the Security Boost setting (whether the capture programs run as another Windows account, and that account's
// DOMAIN\user and password). The setting is HKLM "Software\Galtarix Image Products\Ascent Capture\3.0\Security Boost"
// (values Enabled, User, Password).
using Microsoft.Win32;

namespace Galtarix.ACSBST
{
	public class CBstClass : CBst
	{
		private const string cm_strKey = @"Software\Galtarix Image Products\Ascent Capture\3.0\Security Boost";

		/// <summary>Whether Security Boost is on.</summary>
		public bool IsBoostEnabled
		{
			get { return (int)Read("Enabled", 0) != 0; }
		}

		/// <summary>The boost account, DOMAIN\user.</summary>
		public string GBWUI()
		{
			return (string)Read("User", "");
		}

		/// <summary>The boost account's password.</summary>
		public string GBWUP()
		{
			return (string)Read("Password", "");
		}

		/// <summary>Turns Security Boost on with the account DOMAIN\user and its password, or off.</summary>
		public void SBWU(bool bEnable, string strUser, string strPassword)
		{
			using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey(cm_strKey))
			{
				oKey.SetValue("Enabled", bEnable ? 1 : 0, RegistryValueKind.DWord);
				oKey.SetValue("User", strUser ?? "");
				oKey.SetValue("Password", bEnable ? strPassword ?? "" : "");
			}
		}

		private static object Read(string strName, object oDefault)
		{
			using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(cm_strKey))
				return oKey == null ? oDefault : oKey.GetValue(strName, oDefault);
		}
	}
}
