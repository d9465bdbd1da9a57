/*
 * Looks up display strings by name in the ScanSourceResources resource set embedded in this
 * assembly. Each property passes its own name as the key to GetString, which asks one shared
 * ResourceManager. The lookup follows the current UI culture, and a name missing from the
 * resources yields null instead of an exception.
 */
using System.Resources;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: Strongly typed access to the strings of ScanSourceResources.resx.
	//********************************************************************************************************************
	internal static class ScanSourceResources
	{
		/// <summary>
		/// The base name must match the embedded resource's namespace-qualified name; if no
		/// resource set is found under it, every lookup throws MissingManifestResourceException.
		/// </summary>
		private static readonly ResourceManager sm_oResourceManager =
			new ResourceManager("Galtarix.AscentCapture.ScanSource.ScanSourceResources", typeof(ScanSourceResources).Assembly);

		/// <summary>
		/// Each key is spelled as a literal equal to the property name, so renaming a property
		/// without its resource entry leaves the key unchanged, and renaming only the resource
		/// entry makes that property return null.
		/// </summary>
		internal static string ShowAddScannerError { get { return GetString("ShowAddScannerError"); } }
		internal static string ShowAddScannerErrorTitle { get { return GetString("ShowAddScannerErrorTitle"); } }
		internal static string LoadProfileTitle { get { return GetString("LoadProfileTitle"); } }
		internal static string SaveProfileTitle { get { return GetString("SaveProfileTitle"); } }
		internal static string DeleteProfileTitle { get { return GetString("DeleteProfileTitle"); } }
		internal static string ScanSourceLabel { get { return GetString("ScanSourceLabel"); } }
		internal static string ProfilesLabel { get { return GetString("ProfilesLabel"); } }
		internal static string ProfileNameLabel { get { return GetString("ProfileNameLabel"); } }
		internal static string LoadButton { get { return GetString("LoadButton"); } }
		internal static string SaveButton { get { return GetString("SaveButton"); } }
		internal static string DeleteButton { get { return GetString("DeleteButton"); } }
		internal static string CancelButton { get { return GetString("CancelButton"); } }

		/// <summary>
		/// One shared lookup point, so all properties resolve culture and fallback the same way.
		/// </summary>
		private static string GetString(string strName)
		{
			return sm_oResourceManager.GetString(strName);
		}
	}
}
