using System;
using System.Runtime.InteropServices;
using System.Text;
using System.IO;
using System.Diagnostics;
using System.Threading;
using Microsoft.Win32;


namespace Galtarix.RENLETEC.Configuration
{
   /// <summary> This can read and write to Ascent Registry entries. </summary>
   [ComVisible(true), ClassInterface(ClassInterfaceType.None), GuidAttribute("0B9586CE-879C-4f03-A638-644AD82B09EF")]
   public class AscentInfo : IAscentInfo
   {
      #region Class Members 

      #region Registry Keys

      /// <summary>Registry key Ascent Capture (current user hive)</summary>
      private static readonly string cm_strACHKCU = "Software\\Galtarix Image Products\\Ascent Capture";

      /// <summary>Registry key Ascent Capture (local machine hive)</summary>
      private static readonly string cm_strACHKLM = "Software\\Galtarix Image Products\\Ascent Capture\\3.0";
      #endregion

      #region Registry Value Names
      /// <summary>Registry value name for the server path</summary>
      private static readonly string cm_strServerPath = "ServerPath";

      /// <summary>Registry value name for the local path</summary>
      private static readonly string cm_strLocalPath = "LocalPath";

      /// <summary>Registry value name for the station ID</summary>
      private static readonly string cm_strStationID = "StationID";

      /// <summary>Registry value name for the executable path</summary>
      private static readonly string cm_strExePath = "ExePath";

      private static readonly string cm_strInstallType = "InstallType";

      #endregion

      #region Embedded NT functions
      [DllImport("kernel32.dll", EntryPoint="GetShortPathName", CharSet=CharSet.Auto)]
      private static extern int GetShortPathName([MarshalAs(UnmanagedType.LPTStr)] string strPath, 
         [MarshalAs(UnmanagedType.LPTStr)] StringBuilder strShortPath, int nShortPathLength);
      #endregion

      /// <summary>Stores server path so we only have to read registry once </summary>
      private static string sm_strServerPath = "";
      /// <summary>Stores local path so we only have to read registry once </summary>
      private static string sm_strLocalPath = "";
      /// <summary>Stores exe path so we only have to read registry once </summary>
      private static string sm_strExePath = "";

      /// <summary>Stores station ID so we only have to read registry once </summary>
      private static string sm_strStationIDRaw = "";

      /// <summary>Stores instance id, used for AI </summary>
      private static int sm_nInstanceID = 0;

      #endregion

      #region Public methods and properties

      #region File Path properties

      /// <summary>Returns Server Path</summary>
      /// <returns>Server Path</returns>
      public static string ServerPath
      {
         get
         {
            //First look at the current user key
            if (string.IsNullOrEmpty(sm_strServerPath))
            {
               string strRegistryPath = GetRegistrySetting(cm_strServerPath, true);
               if (string.IsNullOrEmpty(strRegistryPath))
               {
                  //Next look at the local machine key
                  strRegistryPath = GetRegistrySetting(cm_strServerPath);
               }
               if (!string.IsNullOrEmpty(strRegistryPath))
               {
                  //Register can return a long name so convert ServerPath to short name
                  sm_strServerPath = GetShortPath(strRegistryPath);
               }
            }
            return sm_strServerPath;
         }
      }

      /// <summary>Returns Local Path</summary>
      /// <returns>Local Path</returns>
      public static string LocalPath
      {
         get
         {
            if (string.IsNullOrEmpty(sm_strLocalPath))
            {
               //Register can return a long name so convert LocalPath to short name
               sm_strLocalPath = GetShortPath(GetRegistrySetting(cm_strLocalPath));
            }
            return sm_strLocalPath;
         }
      }

      /// <summary>Returns Exe Path</summary>
      /// <returns>Exe Path</returns>
      public static string ExePath
      {
         get
         {
            if (sm_strExePath.Length == 0)
            {
               sm_strExePath = GetRegistrySetting(cm_strExePath);
            }
            return sm_strExePath;
         }
      }

      #endregion File Path properties

      #region File version properties

      /// <summary>Returns Ascent Product version </summary>
      /// <returns>Ascent Product version </returns>
      public static string ProductVersion
      {
         get
         {
            return GetAbsdbFileVersionInfo().ProductVersion;
         }
      }

      /// <summary>Returns Ascent File version</summary>
      /// <returns>Ascent File version</returns>
      public static string FileVersion
      {
         get
         {
            return GetAbsdbFileVersionInfo().FileVersion;
         }
      }

      
      /// <summary>Returns Ascent Product Major version </summary>
      /// <returns>Ascent Product version </returns>
      public static int ProductVersionMajor
      {
         get
         {
            return GetAbsdbFileVersionInfo().ProductMajorPart;
         }
      }

      /// <summary>Returns Ascent Product Minor version </summary>
      /// <returns>Ascent Product version </returns>
      public static int ProductVersionMinor
      {
         get
         {
            return GetAbsdbFileVersionInfo().ProductMinorPart;
         }
      }

      /// <summary>Returns Ascent File Major version</summary>
      /// <returns>Ascent File version</returns>
      public static int FileVersionMajor
      {
         get
         {
            return GetAbsdbFileVersionInfo().FileMajorPart;
         }
      }

      /// <summary>Returns Ascent File Minor version</summary>
      /// <returns>Ascent File version</returns>
      public static int FileVersionMinor
      {
         get
         {
            return GetAbsdbFileVersionInfo().FileMinorPart;
         }
      }

      /// <summary>Returns Ascent File version info</summary>
      /// <returns>Ascent File version</returns>
      public static FileVersionInfo GetFileVersionInfo()
      {
         return GetAbsdbFileVersionInfo();
      }


      #endregion File version properties

      #region StationID and InstancID properties

      /// <summary>Returns our station ID formatted for logging </summary>
      /// <returns>Station ID</returns>
      public static string StationID
      {
         get
         {
            string strStationID = StationIDRaw;

            // Add additional info if this is TSR or EWS
            int nSessionID = 0;

            // Execute in a thread to get around impersonation issues
            EventWaitHandle oWaitHandle = new EventWaitHandle(false, EventResetMode.ManualReset);
            ThreadPool.QueueUserWorkItem((o) =>
               {
                  nSessionID = Process.GetCurrentProcess().SessionId;
                  oWaitHandle.Set();
               });
            oWaitHandle.WaitOne();

            if (nSessionID > 0)
            {
               string strSession = ACLog.Properties.Resources.Session;
               strStationID = String.Format("{0}:{1} {2}", strStationID, strSession, nSessionID.ToString());
            }

           int nInstanceID = InstanceID;
            if (nInstanceID > 0)
            {
               string strInstanceId = ACLog.Properties.Resources.InstanceId;
               strStationID = String.Format("{0}:{1} {2}", strStationID, strInstanceId, nInstanceID.ToString());
            }
            if (strStationID.Length > 32)
            {
               strStationID = StationIDRaw;
            }
            return strStationID;
         }
      }


      /// <summary>Returns our station ID formatted as in the reg key</summary>
      /// <returns>Raw Station ID</returns>
      public static string StationIDRaw
      {
         get
         {
            if (sm_strStationIDRaw.Length == 0)
            {
               sm_strStationIDRaw = GetRegistrySetting(cm_strStationID);
            }
            return sm_strStationIDRaw;
         }
      }

      /// <summary>Returns Instance ID for Advanced Imaging services </summary>
      /// <returns>Instance ID</returns>
      public static int InstanceID
      {
         get
         {
            lock (typeof(AscentInfo))
            {
               return sm_nInstanceID;
            }
         }
         set
         {
            lock (typeof(AscentInfo))
            {
               sm_nInstanceID = value;
            }
         }
      }
      #endregion StationID and InstancID properties

      #region static methods

      #region Registry methods
      /// <summary>Returns the contents of the value passed from the registry as a string.
      /// This only looks at the local machine (HKLM) setting.
      /// </summary>
      /// <param name="strSetting">The value name stored under the Ascent Capture key.</param>
      /// <returns>The value as a string, or an empty string if not found</returns> 
      public static string GetRegistrySetting(string strSetting)
      {
         return GetRegistrySetting(strSetting, false);
      }

      /// <summary>Returns the contents of the value passed from the registry as a string.
      /// </summary>
      /// <param name="strSetting">The value name stored under the Ascent Capture key.</param>
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param>
      /// <returns>The value as a string, or an empty string if not found</returns> 
      public static string GetRegistrySetting(string strSetting, bool bCurrentUserKey)
      {
         string strDefaultValue = "";
         object objTemp = GetRegistrySetting(strSetting, strDefaultValue, bCurrentUserKey);
         return objTemp.ToString();
      }

      /// <summary>Returns an object with the contents of the value passed from the registry.
      /// </summary>
      /// <param name="strSetting">The value name stored under the Ascent Capture key.</param>
      /// <param name="oDefaultValue">The default to return if the value name is not found.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param>
      /// <returns>The value found or the default</returns> 
      public static object GetRegistrySetting(string strSetting, object oDefaultValue, bool bCurrentUserKey)
      {
         string strSubKey = null;
         return GetSubKeyValue(strSubKey, strSetting, oDefaultValue, bCurrentUserKey);
      }

      /// <summary>Sets a value under the Ascent Capture key to a new value.</summary>
      /// <param name="strSetting">The value name we are looking to save</param>
      /// <param name="oValue">The value we are saving.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to write to Current User Key(HKCU) or to local machine key(HKLM)
      /// </param>
      public static void SetRegistrySetting(string strSetting, object oValue, bool bCurrentUserKey)
      {
         string strSubKey = null;
         SetSubKeyValue(strSubKey, strSetting, oValue, bCurrentUserKey);
      }
      #endregion Registry methods

      #region Generic Values
      /// <summary>This returns a value from a sub key under the local machine Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to look for</param>
      /// <returns>The value found or null</returns> 
      public static object GetSubKeyValue(string strSubKey, string strValueName)
      {
         bool bCurrentUserKey = false;
         return GetSubKeyValue(strSubKey, strValueName, bCurrentUserKey);
      }

      /// <summary>This returns a value from a sub key under the Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to look for</param>
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param> 
      /// <returns>The value found or null</returns> 
      public static object GetSubKeyValue(string strSubKey, string strValueName, bool bCurrentUserKey)
      {
         object objDefault = null;
         return GetSubKeyValue(strSubKey, strValueName, objDefault, bCurrentUserKey);
      }

      /// <summary>This returns a value from a sub key under the Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to look for</param>
      /// <param name="oDefaultValue">The default to return if the value is not found.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param> 
      /// <returns>The value found or the default</returns> 
      public static object GetSubKeyValue(string strSubKey, string strValueName, object oDefaultValue, bool bCurrentUserKey)
      {
         RegistryKey RegKey = null;
         object oReturnValue = oDefaultValue;
         try
         {
            bool bWriteable = false;
            RegKey = OpenAscentSubKey(strSubKey, bCurrentUserKey, bWriteable);
            if (RegKey != null)
            {
               oReturnValue = RegKey.GetValue(strValueName, oDefaultValue);
            }
         }
         finally
         {
            if (RegKey != null)
            {
               RegKey.Close();
               RegKey = null;
            }
         }
         return oReturnValue;
      }

      /// <summary>This sets a value in a sub key under the local machine Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to save</param>
      /// <param name="oValue">The value we are saving.</param> 
      public static void SetSubKeyValue(string strSubKey, string strValueName, object oValue)
      {
         bool bCurrentUserKey = false;
         SetSubKeyValue(strSubKey, strValueName, oValue, bCurrentUserKey);
      }

      /// <summary>This sets a value in a sub key under the Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to save</param>
      /// <param name="oValue">The value we are saving.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to write to Current User Key(HKCU) or to local machine key(HKLM)
      /// </param> 
      public static void SetSubKeyValue(string strSubKey, string strValueName, object oValue, bool bCurrentUserKey)
      {
         RegistryKey RegKey = null;
         try
         {
            bool bWriteable = true;
            RegKey = OpenAscentSubKey(strSubKey, bCurrentUserKey, bWriteable);
            RegKey.SetValue(strValueName, oValue);
         }
         finally
         {
            if (RegKey != null)
            {
               RegKey.Close();
               RegKey = null;
            }
         }
         if (strSubKey == null)
         {
            string strKey = strValueName.ToLower();
            if (strKey.Equals(cm_strServerPath.ToLower()))
            {
               sm_strServerPath = oValue.ToString();
            }
            else if (strKey.Equals(cm_strStationID.ToLower()))
            {
               sm_strStationIDRaw = oValue.ToString();
            }
            else if (strKey.Equals(cm_strLocalPath.ToLower()))
            {
               sm_strLocalPath = oValue.ToString(); 
            }
            else if (strKey.Equals(cm_strExePath.ToLower()))
            {
               sm_strExePath = oValue.ToString(); 
            }
         }
      }
      #endregion Generic Values

      #region Misc functions
      /// <summary>Returns if License is a Standalone version (Passport not installed). </summary>
      /// <returns>True if this is a standalone version</returns>
      public static bool IsStandalone()
      {
         string strInstallType = GetRegistrySetting(cm_strInstallType, false);
         return strInstallType.ToLowerInvariant().CompareTo("standalone") == 0;
      }

      public static string AscentHKLM
      {
         get { return cm_strACHKLM; }
      }
         
      public static string AscentHKCU
      {
         get { return cm_strACHKCU; }
      }

      #endregion Misc functions

      #endregion static methods

      #endregion Public methods and properties

      #region IAscentInfo Members

      string IAscentInfo.ServerPath
      {
         get { return ServerPath; }
      }

      string IAscentInfo.LocalPath
      {
         get { return LocalPath; }
      }

      string IAscentInfo.StationID
      {
         get { return StationID; }
      }

      string IAscentInfo.StationIDRaw
      {
         get { return StationIDRaw; }
      }

      string IAscentInfo.ExePath
      {
         get { return ExePath; }
      }

      bool IAscentInfo.IsStandalone()
      {
         return IsStandalone();
      }

      int IAscentInfo.InstanceID
      {
         get
         {
            return InstanceID;
         }
         set
         {
           InstanceID = value;
         }
      }

      string IAscentInfo.ProductVersion
      {
         get { return ProductVersion; }
      }

      string IAscentInfo.FileVersion
      {
         get { return FileVersion; }
      }

      int IAscentInfo.ProductVersionMajor
      {
         get { return ProductVersionMajor; }
      }

      int IAscentInfo.ProductVersionMinor
      {
         get { return ProductVersionMinor; }
      }

      int IAscentInfo.FileVersionMajor
      {
         get { return FileVersionMajor; }
      }

      int IAscentInfo.FileVersionMinor
      {
         get { return FileVersionMinor; }
      }

      string IAscentInfo.AscentHKLM
      {
         get
         {
            return AscentHKLM;
         }
      }

      string IAscentInfo.AscentHKCU
      {
         get
         {
            return AscentHKCU;
         }
      }

      object IAscentInfo.GetRegistrySetting(string strSetting, object oDefaultValue, bool bCurrentUserKey)
      {
         return GetRegistrySetting(strSetting, oDefaultValue, bCurrentUserKey);
      }

      void IAscentInfo.SetRegistrySetting(string strSetting, object oValue, bool bCurrentUserKey)
      {
         SetRegistrySetting(strSetting, oValue, bCurrentUserKey);
      }

      object IAscentInfo.GetSubKeyValue(string strSubKey, string strValueName, object oDefaultValue, bool bCurrentUserKey)
      {
         return GetSubKeyValue(strSubKey, strValueName, oDefaultValue, bCurrentUserKey);
      }

      void IAscentInfo.SetSubKeyValue(string strSubKey, string strValueName, object oValue, bool bCurrentUserKey)
      {
         SetSubKeyValue(strSubKey, strValueName, oValue, bCurrentUserKey);
      }

      string IAscentInfo.GetSubKeyValueString(string strSubKey, string strValueName, string strDefaultValue, bool bCurrentUserKey)
      {
         return GetSubKeyValue(strSubKey, strValueName, strDefaultValue, bCurrentUserKey).ToString();
      }

      void IAscentInfo.SetSubKeyValueString(string strSubKey, string strValueName, string strValue, bool bCurrentUserKey)
      {
         SetSubKeyValue(strSubKey, strValueName, strValue, bCurrentUserKey);
      }

      string IAscentInfo.GetRegistrySettingString(string strSetting, string strDefaultValue, bool bCurrentUserKey)
      {
         return GetRegistrySetting(strSetting, strDefaultValue, bCurrentUserKey).ToString();
      }

      void IAscentInfo.SetRegistrySettingString(string strSetting, string strValue, bool bCurrentUserKey)
      {
         SetRegistrySetting(strSetting, strValue, bCurrentUserKey);
      }
      #endregion

      #region private  methods
      /// <summary>Obtains File version from the Ascent directory</summary>
      /// <returns>Ascent File Version</returns>
      private static FileVersionInfo GetAbsdbFileVersionInfo()
      {
         return FileVersionInfo.GetVersionInfo(Path.Combine(ExePath, "absdb.dll"));
      }

      /// <summary>Opens a subkey of the Ascent Capture hive</summary>
      /// <param name="strSubKey">
      ///    This is the sub key we are looking for or null to look at the hive
      /// </param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param>
      /// <param name="bWriteable">
      ///    Whether it is open for read access or write access
      /// </param>
      /// <returns>The opened registry key or null</returns> 
      private static RegistryKey OpenAscentSubKey(string strSubKey, bool bCurrentUserKey, bool bWriteable)
      {
         // figure out where to start based on hkey
         if (strSubKey != null && (strSubKey.Length > 0))
         {
            char[] charsToTrim = { '\\', ' ' };
            strSubKey = strSubKey.Trim(charsToTrim);
         }
         RegistryKey RegKey = null;
         if (bCurrentUserKey)
         {
            string strKey = String.Format(@"{0}\{1}", cm_strACHKCU, strSubKey);
            RegKey = Registry.CurrentUser.OpenSubKey(strKey, bWriteable);
            if (bWriteable && (RegKey == null))
            {
               RegKey = Registry.CurrentUser.CreateSubKey(strKey);
            }
         }
         else
         {
            string strKey = String.Format(@"{0}\{1}", cm_strACHKLM, strSubKey);
            RegKey = Registry.LocalMachine.OpenSubKey(strKey, bWriteable);
            if (bWriteable && (RegKey == null))
            {
               RegKey = Registry.LocalMachine.CreateSubKey(strKey);
            }
         }
         return RegKey;
      }

      /// <summary>This converts a long path to a short path</summary>
      /// <param name="strPath">
      ///    Long name path
      /// </param> 
      /// <returns>Short name path, or the long path when the call fails</returns> 
      private static string GetShortPath(string strPath)
      {
         // kernel32 exists only on Windows: elsewhere the path stays as it is
         if (Environment.OSVersion.Platform != PlatformID.Win32NT) return strPath;
         StringBuilder strShortPath = new StringBuilder(1024);
         GetShortPathName(strPath, strShortPath, strShortPath.Capacity);
         return strShortPath.Length > 0 ? strShortPath.ToString() : strPath;
      }
      #endregion private helper methods
   }
}
