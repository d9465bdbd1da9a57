using System;
using System.Collections;
using System.Runtime.InteropServices;
using Galtarix.ACIS.ACISInterface;
using Galtarix.IKdoLib;

namespace Galtarix.ACIS.ACISConfiguration
{
	#region IAcisProfileManager
	/// <summary>
	/// Summary description for IAcisProfileManager.
	/// </summary>
    [GuidAttribute("F3492642-80B8-421e-A74B-A2C59C4A4A69"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual), CLSCompliant(false)]
	public interface IAcisProfileManager
	{
		/// <summary>
		///  returns remote site info
		/// </summary>
		IAcisRemoteSiteInfo GetACISRemoteSiteInfo(Galtarix.ACIS.ACISInterface.IACIRemoteInfo oInfo);

		/// <summary>
		///  returns remote site info
		/// </summary>
		/// <param name="bNewSiteConnect">Tells whether remote site is connecting for the first time</param>
		IAcisRemoteSiteInfo GetACISRemoteSiteInfo(Galtarix.ACIS.ACISInterface.IACIRemoteInfo oInfo, bool bNewSiteConnect);

		/// <summary>
		///  switches between old and new activation pattern
		/// </summary>
		string UseVolumeActivations(string strOldActivation, string strNewActivation, ref int nChallenge);

		/// <summary>
		///  signal to ipm and service quickly
		/// </summary>
		void ChangeNotified();

		/// <summary>
		///  initializes site admin extensions
		/// </summary>
		void InitAdminExtensions();

		/// <summary>
		///  reloads the profiles without firing notifications
		/// </summary>
		void Refresh();

		IAcisSiteProfile GetProfileByID(string strProfileID);

		IAcisSiteProfile GetProfileByName(string strProfileName);

		IAcisSiteProfile GetSystemProfile(ProfileEnum eProfile);

		string[] GetProfileNames();

		string[] GetProfilesWithBatchRoutingsToSite(string strSiteGUID);

		void AddProfile(AcisSiteProfile oProfile);

		bool UpdateProfile(AcisSiteProfile oProfile, bool bLicenseChanged);

		bool UpdateAllProfiles(bool bLicenseChanged);

		System.Collections.ICollection	GetSites();

		System.Collections.ICollection	GetProfiles();

		void RemoveSite(string strSiteGuid);

		void RemoveProfile(string strProfileName);

		ArrayList GetAssignedSites(IAcisSiteProfile oProfile);

		int CheckForSufficientLicensing(ArrayList oSiteArray, IAcisSiteProfile oNewProfile);

		int CheckProfileForSufficientLicensing(IAcisSiteProfile oOldProfile, Hashtable oLicChangedHash, int nAssignedSiteCount);

		int CheckForSufficientACISRemoteSiteLicensing(IAcisSiteProfile oCurrentProfile, int nAssignedSiteCount);

		/// <summary>
		/// for KTM
		///  note: this will likely move into a remote site configuration API
		/// </summary>
		void		AssignProfileToSites(IAcisSiteProfile oNewProfile, ArrayList oSiteArray);

		/// <summary>
		///  signals IPM, Service, and Admin directly (without registering for remote notification)
		/// </summary>
		void BroadcastChangeNotification();

		/// <summary>
		/// Load AC server license changes
		/// </summary>
		void LoadLicenseFromServer();

		System.Collections.ICollection		GetAvailableFeatureLicenses();

		System.Collections.ICollection		GetAvailableVolumeLicenses();

		void SaveOption(AcisOption eOption);

		AcisOption GetOption();

		System.Collections.ICollection GetACModuleList();

		System.Collections.ICollection GetACBatchClassList();

		System.Collections.ICollection GetUsers();

		System.Collections.ICollection GetACModulesByUser(int nProfilePrimaryKey);

		System.Collections.ICollection GetACBatchClassesByUser(int nProfilePrimaryKey);

		void DeleteUser(int nProfilePrimaryKey);

		/// <summary>
		/// A feature or volume license creates a license limit row
		/// which, as they are consumed, are depleted.
		/// </summary>
		int GetLicenseRemainingCountByID(int nLicenseID);

		/// <summary>
		///  returns volume and feature names of the system licenses
		/// </summary>
		string GetSystemLicenseName(int nLicenseID);
	
		/// <summary>
		///  Called when re-promoting a batch
		///  Based on the role will decide which sites to use
		/// </summary>
		string GetDefaultSiteForQueue(int nBatchID, int nQueueID, Galtarix.IKdoLib.IKdoDatabase oBatchDatabase);

		/// <summary>
		/// Call this routine when a Site is opening a batch.
		///  NOTE: When the central site opens a batch it will want
		/// to ignore the site routings
		/// </summary>
		string SiteCanProcessBatch(string strSiteGUID, string strSiteName);

		/// <summary>
		/// removes a routing to site for emergencies
		/// </summary>
		void RemoveSiteRouting(int nBatchID, IKdoDatabase oBatchDatabase, int nErr, string strLogMessage);

		/// <summary>
		///  determines if a batch was recalled
		///  to a peer based on the status (by seeing if the central site was part of
		///  the route)
		/// </summary>
		bool IsBatchRecalled(int nBatchID);

		/// <summary>
		/// gets site specific information
		/// </summary>
		IAcisRemoteSiteInfo GetSiteByID(string strSiteGUID);

		IAcisRemoteSiteInfo GetSiteByName(string strSiteName);

		/// <summary>
		/// returns the central site val
		/// </summary>
		string GetCentralSiteGUID();

		string GetCentralSiteName();

		ICentralSiteInfo GetCentralSite();

		void LogDeletedLicenseLimits();

		bool ContainVolumeLicense(int nLicenseID);

		void Dispose();

		bool IsEvaluationMode();

		/// <summary>
		/// Gets the remote activation code.
		/// </summary>
		/// <param name="strSiteGuid">The STR site Guid.</param>
		/// <param name="nChallenge">The N challenge.</param>
		string GetRemoteActivationCode(string strSiteGuid, ref int nChallenge);

		ICollection GetAlternateSites();

		void AddAlternateSite(Guid oSiteGuid, string strSiteName, string strSiteURL);
		void UpdateAlternateSite(Guid oSiteGuid, string strSiteName, string strSiteURL);
		void RemoveAlternateSite(Guid oSiteGuid);
		bool HasEnterpriseLicense();

	}
	#endregion
}
