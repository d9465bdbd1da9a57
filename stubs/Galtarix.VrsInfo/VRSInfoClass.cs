// Stand-in for Galtarix.VrsInfo, the COM interop of the scanner driver software ("VRS"): VRSInfoClass reads and
// sets the driver's active profile and saves its current settings as a profile; ProfNotifyClass tells listeners
// that a profile was saved. The driver keeps its settings in the registry keys that its older versions used:
// HKLM Software\Galtarix\Condor@Path (profile folder), HKCU Software\Galtarix\Condor\1.0\Settings
// @"Active profile name" (profile in that folder), and there also @"Active profile path" (a profile anywhere).
using System;
using System.IO;
using System.Text;
using Microsoft.Win32;

namespace Galtarix.VrsInfo
{
	public class VRSInfoClass
	{
		private const string cm_strSettingsKey = "Software\\Galtarix\\Condor\\1.0\\Settings";
		private const string cm_strFolderKey = "Software\\Galtarix\\Condor";
		private const string cm_strNameValue = "Active profile name";
		private const string cm_strPathValue = "Active profile path";
		private const string cm_strScannerValue = "Scanner";
		private const string cm_strProfileExt = ".cps";

		// The active profile's file, wherever it is; "" when none is active.
		public void GetFullProfilePath(ref string strPath)
		{
			string strFull = ReadSetting(Registry.CurrentUser, cm_strSettingsKey, cm_strPathValue);
			if (strFull.Length == 0)
			{
				string strName = ReadSetting(Registry.CurrentUser, cm_strSettingsKey, cm_strNameValue);
				string strFolder = ReadSetting(Registry.LocalMachine, cm_strFolderKey, "Path");
				strPath = (strName.Length == 0) ? "" : Path.Combine(strFolder, strName) + cm_strProfileExt;
			}
			else
			{
				strPath = strFull + cm_strProfileExt;
			}
		}

		public void GetProfileFolder(ref string strFolder)
		{
			strFolder = ReadSetting(Registry.LocalMachine, cm_strFolderKey, "Path");
		}

		public void GetDefaultProfile(ref string strName)
		{
			strName = ReadSetting(Registry.CurrentUser, cm_strSettingsKey, cm_strNameValue);
		}

		// Makes the profile <strPath>.cps (path without extension) the active one.
		public void SetFullProfilePath(string strPath)
		{
			using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(cm_strSettingsKey))
			{
				oKey.SetValue(cm_strPathValue, strPath ?? "");
			}
		}

		// Makes the profile of that name in the profile folder the active one.
		public void SetDefaultProfile(string strName)
		{
			using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(cm_strSettingsKey))
			{
				oKey.SetValue(cm_strNameValue, strName ?? "");
				oKey.SetValue(cm_strPathValue, "");
			}
		}

		// Saves the driver's current settings (those of the active profile) as <strPath>.cps, makes it the active
		// profile and notifies the listeners.
		public void SaveVRSProfile(string strPath)
		{
			string strTarget = strPath + cm_strProfileExt;
			string strActive = null;
			GetFullProfilePath(ref strActive);
			if (strActive.Length > 0 && File.Exists(strActive) && !string.Equals(Path.GetFullPath(strActive), Path.GetFullPath(strTarget)))
			{
				File.Copy(strActive, strTarget, true);
			}
			else if (!File.Exists(strTarget))
			{
				File.WriteAllText(strTarget, "[VRS]\r\nScanner=" + ReadSetting(Registry.CurrentUser, cm_strSettingsKey, cm_strScannerValue) + "\r\n");
			}
			else
			{
				File.SetLastWriteTime(strTarget, DateTime.Now);
			}
			SetFullProfilePath(strPath);
			ProfNotifyClass.RaiseProfileModified(strTarget);
		}

		private static string ReadSetting(RegistryKey oHive, string strKey, string strValue)
		{
			using (RegistryKey oKey = oHive.OpenSubKey(strKey))
			{
				return (oKey == null) ? "" : Convert.ToString(oKey.GetValue(strValue, ""));
			}
		}
	}
}
