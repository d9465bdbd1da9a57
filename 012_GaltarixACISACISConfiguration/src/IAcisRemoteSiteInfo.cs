using System;
using System.Collections;
using System.Runtime.InteropServices;
using Galtarix.ACIS.ACISInterface;

namespace Galtarix.ACIS.ACISConfiguration
{
	#region IAcisRemoteSiteInfo
	/// <summary>
	/// Interface to object that contains the information needed to connect to a website.
	/// </summary>
	[GuidAttribute("6B9C52D3-0EBC-4775-9E67-BEA4F363C145"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IAcisRemoteSiteInfo
	{
		int DatabaseVersion { get; }
		/// <summary>
		/// The GUID of the site.
		/// </summary>
		string SiteGUID { get; set; }

		/// <summary>
		/// The name of the site.
		/// </summary>
		string SiteName { get; set; }

		/// <summary>
		/// The AC support internal siteID because IPM needs it. The well known guid and
		/// internal siteID won't change.   
		/// </summary>
		int SiteID { get; set; }

		/// <summary>
		/// The profile currently assigned to the site
		/// </summary>
		string ProfileID { get; }
		IAcisSiteProfile Profile { get; set;  }

		/// <summary>
		/// Convenience code to get the name of the profile currently assigned to the site.
		/// </summary>
		string ProfileName { get; }

		/// <summary>
		/// The revision of the AC Site configuration information.
		/// </summary>
		int Revision { get; }

		/// <summary>
		/// Gets or sets the AC version.
		/// </summary>
		/// <value>The AC version.</value>
		string ACVersion { get; set; }

		/// <summary>
		/// Gets/Sets the time of the last file upload.
		/// </summary>
		System.DateTime LastUpload { get; set; }

		/// <summary>
		/// Gets/Sets the time of the Last Download Start.
		/// </summary>
		System.DateTime LastDownloadStart { get; set; }

		/// <summary>
		/// Gets/Sets the time of the Last Download Complete.
		/// </summary>
		System.DateTime LastDownloadComplete { get; set; }

		/// <summary>
		/// Gets/Sets the last ACIS administrative revision.
		/// </summary>
		int LastACISAdminRevision { get; set; }

		/// <summary>
		/// Gets/Sets the last Batch Catalog Revision
		/// </summary>
		int BatchCatalogRevision { get; set; }

		/// <summary>
		/// Gets/Sets the last License Version
		/// </summary>
		int LicenseVersion { get; set; }

		int GetAdminVersion();

		/// <summary>
		/// Gets the polling settings.
		/// </summary>
		/// <returns>IACIProperties</returns>
		IACIProperties GetPollingSettings();

		/// <summary>
		/// Determines if according to the assigned
		/// profile this site needs remote site activation
		/// </summary>
		bool NeedAcisSiteActivation(int nAdminVersion);

		/// <summary>
		/// Determines whether the specified n original batch class ID is valid.
		/// </summary>
		/// <param name="nOriginalBatchClassID">Original batch class ID.</param>
		bool ValidateBatchClass(int nOriginalBatchClassID);
		/// <summary>
		/// Determines whether the specified STR unique ID is valid.
		/// </summary>
		/// <param name="strUniqueID">unique ID.</param>
		bool ValidateProfileProcess(string strUniqueID);

		/// <summary>
		/// Determines whether [is batch routing overriden].
		/// </summary>
		/// <param name="nOriginalBatchClassID">The n original batch class ID.</param>
		/// <returns>
		/// 	<c>true</c> if [is batch routing overriden]; otherwise, <c>false</c>.
		/// </returns>
		bool IsBatchRoutingOverridden(int nOriginalBatchClassID);

		/// <summary>
		/// The xml config based list of site priorities for this site.
		/// </summary>
		ICollection SitePriorityList { get; }

		bool HasLicensesAssigned { get; }
	}
	#endregion
}
