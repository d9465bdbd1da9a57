using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.Configuration;
using Galtarix.ACIS.ACISConfiguration;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// The ACI service's settings, folders and databases. Settings are the values of the service's own
	/// registry entry (HKLM\Software\Galtarix Image Products\Ascent Capture Service\ACIS\ACI Service);
	/// folders lie under the server folder; the central site's identity comes from the profile manager.
	/// </summary>
	public class ACISData
	{
		private const string cm_strServiceRegKey = @"Software\Galtarix Image Products\Ascent Capture Service\ACIS\ACI Service";
		private static readonly object sm_oLock = new object();
		private static IAcisProfileManager sm_oProfileManager;

		/// <summary>The cache folders that remote sites upload into (registry value CacheFolders, separated by ';').</summary>
		public string[] CacheFolders
		{
			get
			{
				string strFolders = Convert.ToString(GetACISRegistryValue("CacheFolders", ""));
				List<string> oFolders = new List<string>();
				foreach (string strFolder in strFolders.Split(';'))
				{
					if (strFolder.Trim().Length > 0)
						oFolders.Add(strFolder.Trim());
				}
				if (oFolders.Count == 0)
					oFolders.Add(Path.Combine(AscentInfo.ServerPath, "ACIS", "Cache"));
				return oFolders.ToArray();
			}
		}

		#region Registry

		/// <summary>A value of the service's registry entry, or null.</summary>
		public static object GetACISRegistryValue(string strName)
		{
			return GetACISRegistryValue(strName, null);
		}

		/// <summary>A value of the service's registry entry, or the default.</summary>
		public static object GetACISRegistryValue(string strName, object oDefault)
		{
			using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(cm_strServiceRegKey))
			{
				return oKey == null ? oDefault : oKey.GetValue(strName, oDefault);
			}
		}

		private static int GetACISRegistryInt(string strName, int nDefault)
		{
			int nValue;
			return int.TryParse(Convert.ToString(GetACISRegistryValue(strName, nDefault)), out nValue) ? nValue : nDefault;
		}

		#endregion

		#region Folders

		public static string ACISLogFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "Logs"); }
		}

		public static string ACISAltLogFolder
		{
			get { return Path.Combine(AscentInfo.LocalPath, "Logs"); }
		}

		public static string AscentCatalogFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "BatchDB", "Catalog"); }
		}

		public static string AscentBatchDBFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "BatchDB"); }
		}

		public static string AscentPubTypesFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "PubTypes"); }
		}

		public static string CustomDeploymentFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "CustomDeployment"); }
		}

		public static string BatchClassXmlCacheFolder
		{
			get { return Path.Combine(AscentInfo.ServerPath, "ACIS", "BatchClassCache"); }
		}

		#endregion

		#region Settings

		/// <summary>The version of the central site's ACI service.</summary>
		public static FileVersionInfo ServerVersion
		{
			get { return FileVersionInfo.GetVersionInfo(typeof(ACISData).Assembly.Location); }
		}

		/// <summary>Whether elapsed times of the replication steps are logged (registry value ReplicationDebugLog).</summary>
		public static bool ReplicationDebugLog()
		{
			return GetACISRegistryInt("ReplicationDebugLog", 0) != 0;
		}

		/// <summary>Whether files are sent to remote sites while batch classes are published (registry value SyncWhilePublish).</summary>
		public static bool ACISSyncWhilePublish
		{
			get { return GetACISRegistryInt("SyncWhilePublish", 0) != 0; }
		}

		/// <summary>Where batches are kept: 1 = in SQL Server (registry value BatchStorageOption).</summary>
		public static int BatchStorageOption
		{
			get { return GetACISRegistryInt("BatchStorageOption", 0); }
		}

		public static ReplicationInfo ReplicationSetting
		{
			get { return new ReplicationInfo(); }
		}

		/// <summary>
		/// Replication of uploaded batches and batch classes to the peer servers: registry values ReplicationPath
		/// (none: no replication), ReplicationBatchClasses ('*' or names separated by ';') and ReplicationDelay (minutes).
		/// </summary>
		public class ReplicationInfo
		{
			public string ReplicationPath
			{
				get { return Convert.ToString(GetACISRegistryValue("ReplicationPath", "")); }
			}

			public TimeSpan Delay
			{
				get { return TimeSpan.FromMinutes(GetACISRegistryInt("ReplicationDelay", 0)); }
			}

			public bool CanReplicate(string strBatchClass)
			{
				if (ReplicationPath.Length == 0)
					return false;
				foreach (string strName in Convert.ToString(GetACISRegistryValue("ReplicationBatchClasses", "*")).Split(';'))
				{
					if (strName.Trim() == "*" || string.Compare(strName.Trim(), strBatchClass, true) == 0)
						return true;
				}
				return false;
			}
		}

		#endregion

		#region Profile manager and central site

		public static IAcisProfileManager ACISProfileManager
		{
			get
			{
				lock (sm_oLock)
				{
					if (sm_oProfileManager == null)
						sm_oProfileManager = new AcisProfileManager(typeof(ACISData));
					return sm_oProfileManager;
				}
			}
		}

		/// <summary>Drops the (disposed) profile manager: the next use makes a new one.</summary>
		internal static void ForgetProfileManager()
		{
			lock (sm_oLock)
				sm_oProfileManager = null;
		}

		public static string CentralSiteName
		{
			get { return ACISProfileManager.GetCentralSiteName(); }
		}

		public static Guid CentralSiteGUID
		{
			get { return new Guid(ACISProfileManager.GetCentralSiteGUID()); }
		}

		public static CentralSite CentralSiteInfo
		{
			get { return new CentralSite(0, CentralSiteName, AscentInfo.StationID); }
		}

		/// <summary>The central site as the statistics records name it.</summary>
		public class CentralSite
		{
			public CentralSite(int nSiteID, string strSiteName, string strStationID)
			{
				SiteID = nSiteID;
				SiteName = strSiteName;
				StationID = strStationID;
			}

			public int SiteID { get; private set; }
			public string SiteName { get; private set; }
			public string StationID { get; private set; }
		}

		#endregion

		#region Databases

		/// <summary>A new, unopened connection to the system database.</summary>
		public static IKdoDatabase NewKdoDatabase()
		{
			return new KdoDatabaseClass();
		}

		/// <summary>A new, opened connection to the system database.</summary>
		public static IKdoDatabase OpenNewKdoDatabase()
		{
			IKdoDatabase oDatabase = NewKdoDatabase();
			oDatabase.Open();
			return oDatabase;
		}

		/// <summary>A new, opened connection to the statistics tables (kept in the system database).</summary>
		public static IKdoDatabase OpenNewStatsDatabase()
		{
			return OpenNewKdoDatabase();
		}

		#endregion
	}
}
