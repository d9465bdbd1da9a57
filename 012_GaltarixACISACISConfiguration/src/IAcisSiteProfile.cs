using System;
using System.Collections;
using System.Runtime.InteropServices;
using Galtarix.ACIS.ACISInterface;

namespace Galtarix.ACIS.ACISConfiguration
{
    #region IAcisSiteProfile
    /// <summary>
	/// Summary description for IAcisSiteProfile.
	/// </summary>
	[GuidAttribute("828F0CC3-F95B-49ca-B4EB-7E7B800D4D1C"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IAcisSiteProfile : IAcisSiteProfile_v7, IAcisSiteProfile_v8
	{
		/// <summary>
		/// Used to explicitly set the profile ID during an XML import
		/// </summary>
		string ProfileID { get; set; }

		/// <summary>
		///  profile name
		/// </summary>
		string Name { get; set; }

		/// <summary>
		///  is a system profile - cannot perform changes to this profile
		/// </summary>
		ProfileEnum SystemProfile { get; set; }

		/// <summary>
		///  profile changed - updates revision number
		/// </summary>
		int Revision { get; set; }

		/// <summary>
		///  true if all batch classes match the list of batch classes
		/// </summary>
		bool AllBatchClasses { get; set; }

		/// <summary>
		/// Sets and gets the pollign settings for a site profile
		/// </summary>
		AcisPolling PollingSetting { get; set; }

		/// <summary>
		///  acis module list
		/// </summary>
		ICollection ModuleList { get; }

		/// <summary>
		///  batch class list
		/// </summary>
		ICollection BatchClassList { get; }

		/// <summary>
		///  feature licensing list
		/// </summary>
		ICollection FeatureLicenseList { get; }

		/// <summary>
		///  volume licensing (profile specific limits)
		/// </summary>
		ICollection VolumeLicenseLimitList { get; }

		/// <summary>
		///  removes the selected module 
		/// </summary>
		void RemoveModule(string strUnique);

		/// <summary>
		///  removes the batch class
		/// </summary>
		void RemoveBatchClass(int nBatchClassID);

		/// <summary>
		///  returns the batch class or null
		/// </summary>
		AcisProfileBatchClass GetBatchClass(int nBatchClassID);

		void AddFeatureLicense(AcisProfileFeatureLicense oLicense);

		/// <summary>
		///  returns the count of the license
		/// </summary>
		int GetLicenseCount(int nLicenseID);

		/// <summary>
		/// removes the license from this profile (active == false) unless
		/// count is negative.  Safeguards against mistakes.
		/// </summary>
		void RemoveFeatureLicense(AcisProfileFeatureLicense oLicense);

		/// <summary>
		/// just for safety - this is checked also as a batch is repromoting
		/// </summary>
		bool ValidateBatchClass(int nOriginalBatchClassID);
		
		/// <summary>
		/// just for safety - this is checked also as a batch is repromoting
		/// </summary>
		bool ValidateProfileProcess(string strUniqueID);

		bool IsBatchRoutingOverridden(int nOriginalBatchClassID);

		/// <summary>
		/// gets the license name by id
		/// </summary>
		string GetLicenseNameByID(int nLicenseID);

		void AddVolumeLicenseLimit(AcisProfileVolLicenseLimit oLimit);

		void RemoveVolumeLicenseLimit(AcisProfileVolLicenseLimit oLimit);

		/// <summary>
		/// empties the volumelicenselimitlist
		/// </summary>
		void ClearVolumeLicenseLimits();
	}
	#endregion

	#region IAcisSiteProfile_v7
	/// <summary>
	///  these are items appended in ACS 7.0 and indicate newly-visible settings from the
	///  the Admin UI
	/// </summary>
	[GuidAttribute("A32F4F45-E3BC-42c6-9449-9C18D208924C"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IAcisSiteProfile_v7
	{
		/// <summary>
		///  controls where the rescan occurs (ACS)
		/// </summary>
		ACIProcessLocationEnum RescanLocation { get; set; }

		/// <summary>
		/// retain images
		/// </summary>
		bool RetainImages { get; set; }

		/// <summary>
		/// gets a reference to a particular module;
		/// </summary>
		AcisProfileModule GetModuleByID(string strUniqueID);

		/// <summary>
		/// safeguard again asking unknown processes
		/// </summary>
		ICollection GetOverriddenBatchRoutingProcesses(int nOriginalBatchClassID);
	}
	#endregion

	#region IAcisSiteProfile_v8
	/// <summary>
	///  these are items appended in ACS 8.0 and indicate newly-visible settings from the
	///  Admin UI
	/// </summary>
	[Guid("0A25E254-D393-4744-88A2-A1363EC13EB5"), ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IAcisSiteProfile_v8
	{
		/// <summary>
		/// gets list of site priorities
		/// </summary>
		ICollection SitePriorityList { get; }

		/// <summary>
		/// add site priority
		/// </summary>
		/// <param name="nPriority"></param>
		/// <param name="oSiteGUID"></param>
		void AddSitePriority(int nPriority, Guid oSiteGUID);

		/// <summary>
		/// delete site priority
		/// </summary>
		/// <param name="oSiteGUID"></param>
		void DeleteSitePriority(Guid oSiteGUID);

		/// <summary>
		/// clear list
		/// </summary>
		void ClearSitePriorityList();
	}
	#endregion

	#region ISitePriority
	/// <summary>
	/// Interface for the site priority object
	/// </summary>
	public interface ISitePriority
	{
		int Priority { get; }
		Guid SiteGuid { get; }
		Guid ProfileID { get; }
	}
	#endregion

	#region ProfileEnum
	/// <summary>
	/// Enumeration that defines the default profiles
	/// </summary>
	[ComVisible(true)]
	public enum ProfileEnum
	{
		/// <summary>
		/// Not a default profile
		/// </summary>
		NonSystem = 0,
		/// <summary>
		/// Represents a NONE default profile
		/// </summary>
		None = 1,
		/// <summary>
		/// Represents a DEFAULT default profile
		/// </summary>
		Default = 2,
		/// <summary>
		/// Represents a CENTRAL default profile
		/// </summary>
		Central = 3,
		/// <summary>
		/// The system profile remote sites get (the DEFAULT default profile)
		/// </summary>
		kC_System = Default
	}
	#endregion

	#region ICentralSiteInfo
	/// <summary>
	/// Central site info for alternate site
	/// </summary>
	public interface ICentralSiteInfo
	{
		int DatabaseVersion { get; }
		Guid SiteGuid { get; }
		string SiteName { get; }
		string SiteURL { get; }
	}
	#endregion
}
