using System;
using System.Runtime.InteropServices;

namespace Galtarix.RENLETEC.Configuration
{
   /// <summary> Interface for value added reseller tools or .NET users to access AscentInfo </summary>
   [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual), GuidAttribute("F8E2A86D-A49C-40d6-80B4-15F4B6BE3052")]
   public interface IAscentInfo
   {
      #region Environment variables
      /// <summary> returns the current server location</summary>
      string ServerPath { get; }

      /// <summary> returns the current local path on your PC</summary>
      string LocalPath { get; }

      /// <summary> returns the current station ID which identifies your PC, formatted for logging</summary>
      string StationID { get; }

      /// <summary> returns the station ID exactly as it is stored in the registry</summary>
      string StationIDRaw { get; }

      /// <summary> Sets the current instance ID, used for AI </summary>
      int InstanceID { get; set; }

      /// <summary> Returns if License is a Standalone version (Passport not installed). </summary>
      /// <returns>True if this is a standalone version</returns>
      bool IsStandalone();

      /// <summary> returns the current local station path on your PC</summary>
      string ExePath { get; }
      #endregion Environment variables

      #region Function return File Version information

      /// <summary> returns the current product version of Ascent</summary>
      string ProductVersion { get; }

      /// <summary> returns the file version of Ascent. This may be different then
      /// the product version at times, such as Fix Pack releases.</summary>
      string FileVersion { get; }

      /// <summary> returns the major part of the current product version of Ascent</summary>
      int ProductVersionMajor { get; }

      /// <summary> returns the minor part of the current product version of Ascent</summary>
      int ProductVersionMinor { get; }

      /// <summary> returns the major part of the file version of Ascent. This may be different then
      /// the product version at times, such as Fix Pack releases.</summary>
      int FileVersionMajor { get; }

      /// <summary> returns the minor part of the file version of Ascent. This may be different then
      /// the product version at times, such as Fix Pack releases.</summary>
      int FileVersionMinor { get; }

      #endregion Function return File Version information

      /// <summary> The location in the local machine hive for storing Ascent Capture registry items</summary>
      string AscentHKLM { get; }

      /// <summary> The location in the current user hive for storing Ascent Capture registry items</summary>
      string AscentHKCU { get; }

      #region Function to read or set Registry values

      /// <summary>Returns an object with the contents of the value passed from the registry.
      /// </summary>
      /// <param name="strSetting">The value name stored under the Ascent Capture key.</param>
      /// <param name="oDefaultValue">The default to return if the value name is not found.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param> 
      /// <returns>The value found or the default</returns> 
      object GetRegistrySetting(string strSetting, object oDefaultValue, bool bCurrentUserKey);

      /// <summary>Sets a value under the Ascent Capture key to a new value.</summary>
      /// <param name="strSetting">The value name we are looking to save</param>
      /// <param name="oValue">The value we are saving.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to write to Current User Key(HKCU) or to local machine key(HKLM)
      /// </param> 
      void SetRegistrySetting(string strSetting, object oValue, bool bCurrentUserKey);

      /// <summary>This returns a value from a sub key under the Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to look for</param>
      /// <param name="oDefaultValue">The default to return if the value is not found.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to read from Current User Key(HKCU) or from local machine key(HKLM)
      /// </param> 
      /// <returns>The value found or the default</returns> 
      object GetSubKeyValue(string strSubKey, string strValueName, object oDefaultValue, bool bCurrentUserKey);

      /// <summary>This sets a value in a sub key under the Ascent Capture key</summary>
      /// <param name="strSubKey">The subkey we are looking for, or null for the Ascent Capture key itself.</param>
      /// <param name="strValueName">The value name in the subkey to save</param>
      /// <param name="oValue">The value we are saving.</param> 
      /// <param name="bCurrentUserKey">
      ///    Determines whether to write to Current User Key(HKCU) or to local machine key(HKLM)
      /// </param> 
      void SetSubKeyValue(string strSubKey, string strValueName, object oValue, bool bCurrentUserKey);
      #endregion functions to read or set registry values

      #region String-only versions of registry value access functions
      /// <summary>This returns a value from a subkey as a string</summary>
      /// <param name="strSubKey" >The subkey we are looking for.</param>
      /// <param name="strValueName">The value name in the subkey to look for</param>
      /// <param name="strDefaultValue">The default to return if value isn't found</param>
      /// <returns>string of configuration registry value</returns>
      string GetSubKeyValueString(string strSubKey, string strValueName, string strDefaultValue, bool bCurrentUserKey);

      /// <summary>Sets a value in a subkey to a new string value. The subkey is created
      /// if it does not exist</summary>
      /// <param name="strSubKey">The subkey we are looking for.</param>
      /// <param name="strValueName">The key we are looking to save</param>
      /// <param name="strValue">The string String we are saving.</param>
      void SetSubKeyValueString(string strSubKey, string strValueName, string strValue, bool bCurrentUserKey);

      /// <summary>Returns a value a string containing the contents of the value  
      /// passed from registry.This only looks at the first tier key for the product.</summary>
      /// <param name="strSetting">The value name in the subkey to look for</param>
      /// <param name="strDefaultValue">The default to return if value is not found.</param>
      /// <returns>A string containing the contents of the value  passed from registry.</returns>
      string GetRegistrySettingString(string strSetting, string strDefaultValue, bool bCurrentUserKey);

      /// <summary>Sets a value under the Ascent Capture key to a new string value.</summary>
      /// <param name="strSetting">The key we are looking to save</param>
      /// <param name="strValue">The string value we are saving.</param>
      void SetRegistrySettingString(string strSetting, string strValue, bool bCurrentUserKey);
      #endregion String only forms of registry read and set functions
   }
}
