/*
 * Holds the data for ACIS site configuration: per-profile license counts, volume license counters,
 * site priorities, remote site records, users and modules, plus a COM entry point for batch
 * routing. The license and site records are read from an IKdoRecordset by field names taken from
 * AcisConstant, and their Update methods write those fields back. AcisRemoteSiteInfo resolves its
 * profile through AcisProfileManager while loading. It then passes profile queries such as
 * polling, batch class validation and routing overrides on to that profile, and returns false,
 * null or an empty result when no profile is attached. AcisBatchRouting creates its profile
 * manager on first use and releases it in Dispose.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using Galtarix.ACIS.ACISInterface;
using Galtarix.IKdoLib;
using Galtarix.ACLicDefsLib;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.ACIS.ACISConfiguration
{
	/// <summary>
	/// License entry for one profile: a license ID, a display name and a count, with mutable
	/// properties and a copy constructor.
	/// </summary>
	public class AcisProfileFeatureLicense
	{
		int m_nLicenseID = 0;
		string m_strLicenseName = "";
		int m_nCount = 0;

		public AcisProfileFeatureLicense()
		{
		}

		public AcisProfileFeatureLicense(int nLicenseID, string strLicenseName, int nCount)
		{
			m_nLicenseID = nLicenseID;
			m_strLicenseName = strLicenseName;
			m_nCount = nCount;
		}

		/// <summary>
		/// No name column is read, so the name becomes the ID's text: a row with LicenseID 42
		/// yields LicenseName "42".
		/// </summary>
		internal AcisProfileFeatureLicense(IKdoRecordset oRds)
		{
			m_strLicenseName = "";
			m_nLicenseID = oRds.get_FieldValueLong(AcisConstant.License_Fld_LicenseID.FieldName);
			m_nCount = oRds.get_FieldValueLong(AcisConstant.License_Fld_Count.FieldName);
			m_strLicenseName = m_nLicenseID.ToString();
		}
					
		/// <summary>
		/// Copies field by field through the properties; a null argument throws
		/// NullReferenceException.
		/// </summary>
		public AcisProfileFeatureLicense(AcisProfileFeatureLicense oProfileLicense)
		{
			m_nLicenseID = oProfileLicense.LicenseID;
			m_strLicenseName = oProfileLicense.LicenseName;
			m_nCount = oProfileLicense.Count;
		}

		#region Properties
		public int LicenseID
		{
			get {return m_nLicenseID;}
			set {m_nLicenseID = value;}
		}

		public string LicenseName
		{
			get {return m_strLicenseName;}
			set {m_strLicenseName = value;}
		}

		public int Count
		{
			get {return m_nCount;}
			set {m_nCount = value;}
		}
		#endregion

		/// <summary>
		/// Each call stores a freshly generated GUID as the row ID, so repeated calls give distinct
		/// keys. The profile link comes from the passed profile, not from this object. LicenseName
		/// is not written, so a record read back gets its ID text as its name.
		/// </summary>
		internal void Update(IKdoRecordset oRds, AcisSiteProfile oProfile)
		{
			oRds.set_FieldValue(AcisConstant.License_Fld_ID.FieldName, AcisConstant.NewGuid());
			oRds.set_FieldValue(AcisConstant.License_Fld_ProfileID.FieldName, oProfile.ProfileID);
			oRds.set_FieldValue(AcisConstant.License_Fld_LicenseID.FieldName, m_nLicenseID);
			oRds.set_FieldValue(AcisConstant.License_Fld_Count.FieldName, m_nCount);
		}

	}

	/// <summary>
	/// Priority can be changed after construction, but the site GUID and profile ID are fixed by
	/// the constructor.
	/// </summary>
	internal class SitePriority: ISitePriority
	{
		int m_nPriority;
		Guid m_oSiteGuid;
		Guid m_oProfileID;

		public SitePriority(int nPriority, Guid oSiteGuid, Guid oProfileID)
		{
			m_nPriority = nPriority;
			m_oSiteGuid = oSiteGuid;
			m_oProfileID = oProfileID;
		}

		public int Priority
		{
			get{return m_nPriority;}
			set{m_nPriority = value;}
		}

		public Guid SiteGuid
		{
			get{return m_oSiteGuid;}
		}

		public Guid ProfileID
		{
			get{return m_oProfileID;}
		}
	}

	/// <summary>
	/// License counters with two available/maximum pairs, one periodic and one absolute, plus the
	/// period they apply to.
	/// </summary>
	public class AcisVolumeLicense
	{
		int m_nLicenseID = 0;
		string m_strLicenseType = "";
		/// <summary>
		/// Holds -1 cast to the enum until a constructor or the Period setter supplies a value.
		/// </summary>
		ACLicPeriodEnumTag m_ePeriod = (ACLicPeriodEnumTag)(-1);
		int m_nAbsoluteAvailable = 0;
		int m_nAbsoluteMaximum = 0;
		int m_nPeriodicAvailable = 0;
		int m_nPeriodicMaximum = 0;

		public AcisVolumeLicense()
		{
		}

		/// <summary>
		/// The parameters take the periodic pair before the absolute pair, an order that differs
		/// from the field declarations, so callers must pass them in parameter order.
		/// </summary>
		[CLSCompliant(false)]
		public AcisVolumeLicense(int nLicenseID, string strLicenseType,
								ACLicPeriodEnumTag ePeriod,
								int nPeriodicAvailable, int nPeriodicMaximum,
								int nAbsoluteAvailable, int nAbsoluteMaximum)
		{
			m_nLicenseID = nLicenseID;
			m_strLicenseType = strLicenseType;
			m_nAbsoluteAvailable = nAbsoluteAvailable;
			m_nAbsoluteMaximum = nAbsoluteMaximum;
			m_ePeriod = ePeriod;
			m_nPeriodicAvailable = nPeriodicAvailable;
			m_nPeriodicMaximum = nPeriodicMaximum;
		}

		public AcisVolumeLicense(AcisVolumeLicense oLicense)
		{
			m_nLicenseID = oLicense.LicenseID;
			m_strLicenseType = oLicense.LicenseType;
			m_nAbsoluteAvailable = oLicense.AbsoluteAvailable;
			m_nAbsoluteMaximum = oLicense.AbsoluteMaximum;
			m_ePeriod = oLicense.Period;
			m_nPeriodicAvailable = oLicense.PeriodicAvailable;
			m_nPeriodicMaximum = oLicense.PeriodicMaximum;
		}

		#region Properties

		public int LicenseID
		{
			get {return m_nLicenseID;}
			set {m_nLicenseID = value;}
		}

		public string LicenseType
		{
			get {return m_strLicenseType;}
			set {m_strLicenseType = value;}
		}

		public int AbsoluteAvailable
		{
			get {return m_nAbsoluteAvailable;}
			set {m_nAbsoluteAvailable = value;}
		}

		public int AbsoluteMaximum
		{
			get {return m_nAbsoluteMaximum;}
			set {m_nAbsoluteMaximum = value;}
		}

		[CLSCompliant(false)]
		public ACLicPeriodEnumTag Period
		{
			get {return m_ePeriod;}
			set {m_ePeriod = value;}
		}

		public int PeriodicAvailable
		{
			get {return m_nPeriodicAvailable;}
			set {m_nPeriodicAvailable = value;}
		}

		public int PeriodicMaximum
		{
			get {return m_nPeriodicMaximum;}
			set {m_nPeriodicMaximum = value;}
		}

		#endregion
	}





	/// <summary>
	/// COM-visible record of one remote site's row; it also answers profile-dependent questions
	/// through the attached profile.
	/// </summary>
	[ComVisible(true), ProgId("ACISConfiguration.AcisRemoteSiteInfo")]
	[Guid("F3609AD6-7EA0-48a9-A1FB-B33151384C2D"), ClassInterface(ClassInterfaceType.None)]
	public class AcisRemoteSiteInfo: IAcisRemoteSiteInfo
	{
		string m_strSiteGUID = null;
		string m_strSiteName = null;
		int m_nSiteID = 0;
		int m_nRevision = 0;
		string m_strACVersion = null;

		DateTime m_dtmLastUpload;
		DateTime m_dtmLastDownloadStart;
		DateTime m_dtmLastDownloadComplete;
		int m_nLastACISAdminRevision = 0;
		int m_nBatchCatalogRevision = 0;

		string m_strProfileID;
		int m_nLicenseVersion = 0;
		int m_nDatabaseVersion;
		
		/// <summary>
		/// Kept in step with m_strProfileID by the Profile setter. After the recordset constructor
		/// it may still be null when the stored ID is empty or the lookup fails.
		/// </summary>
		IAcisSiteProfile m_oProfile = null;


		#region Constructors
		internal AcisRemoteSiteInfo()
		{
		}

		/// <summary>
		/// Fills every field from the current recordset row first, then resolves the profile, so
		/// the profile manager sees a populated site when it is called.
		/// </summary>
		internal AcisRemoteSiteInfo(AcisProfileManager oProfileManager, IKdoRecordset oRecordset)
		{
			m_strSiteGUID = oRecordset.get_FieldValueString(AcisConstant.Site_Fld_SiteGUID.FieldName);
			m_strSiteName = oRecordset.get_FieldValueString(AcisConstant.Site_Fld_SiteName.FieldName);
			m_nSiteID = oRecordset.get_FieldValueLong (AcisConstant.Site_Fld_SiteID.FieldName);
			m_nRevision = oRecordset.get_FieldValueLong (AcisConstant.Site_Fld_Revision.FieldName);
			m_strACVersion = oRecordset.get_FieldValueString(AcisConstant.Site_Fld_ACVersion.FieldName);
			m_dtmLastUpload = GetDateTimeField(oRecordset, AcisConstant.Site_Fld_LastUpload.FieldName);
			m_dtmLastDownloadStart = GetDateTimeField(oRecordset, AcisConstant.Site_Fld_LastDownloadStart.FieldName);
			m_dtmLastDownloadComplete = GetDateTimeField(oRecordset, AcisConstant.Site_Fld_LastDownloadComplete.FieldName);
			m_nLastACISAdminRevision = oRecordset.get_FieldValueLong (AcisConstant.Site_Fld_LastACISAdminRevision.FieldName);
			m_nBatchCatalogRevision = oRecordset.get_FieldValueLong(AcisConstant.Site_Fld_BatchCatalogRevision.FieldName);
			m_nLicenseVersion = oRecordset.get_FieldValueLong(AcisConstant.Site_Fld_LicenseVersion.FieldName);
			m_nDatabaseVersion = oRecordset.get_FieldValueLong(AcisConstant.Site_Fld_DatabaseVersion.FieldName);

			m_strProfileID = oRecordset.get_FieldValueString(AcisConstant.Site_Fld_ProfileID.FieldName);
			// An empty stored profile ID skips the lookup and leaves the profile null.
			if (m_strProfileID.Length > 0)
			{
				m_oProfile = oProfileManager.GetProfileByID(m_strProfileID);
				if (m_oProfile == null)
				{
					// The lookup found no profile, so this partly constructed site is handed to
					// the manager to receive the default profile before the constructor returns.
					oProfileManager.AssignDefaultProfileToSite(this);
				}
			}
		}

		internal DateTime GetDateTimeField(IKdoRecordset oRecordset, string strFieldName)
		{
			return AcisConstant.GetDateTimeField(oRecordset, strFieldName);
		}

		/// <summary>
		/// The profile reference is shared with the source site rather than duplicated, so both
		/// copies point to the same profile object.
		/// </summary>
		public AcisRemoteSiteInfo(AcisRemoteSiteInfo oSite)
		{
			m_strSiteGUID = oSite.SiteGUID;
			m_strSiteName = oSite.SiteName;
			m_nSiteID = oSite.SiteID;
			m_nRevision = oSite.Revision;
			m_strACVersion = oSite.ACVersion;
			m_dtmLastUpload = oSite.LastUpload;
			m_dtmLastDownloadStart = oSite.LastDownloadStart;
			m_dtmLastDownloadComplete = oSite.LastDownloadComplete;
			m_nLastACISAdminRevision = oSite.LastACISAdminRevision;
			m_nBatchCatalogRevision = oSite.BatchCatalogRevision;
			m_nLicenseVersion = oSite.LicenseVersion;
			m_strProfileID = oSite.ProfileID;
			m_oProfile = oSite.m_oProfile;

			m_nDatabaseVersion = oSite.DatabaseVersion;
		}
		#endregion

		#region Properties
		public string SiteGUID
		{
			get{return m_strSiteGUID;}
			set{m_strSiteGUID = value;}
		}

		public string SiteName
		{
			get{return m_strSiteName;}
			set{m_strSiteName = value;}
		}

		public int SiteID
		{
			get{return m_nSiteID;}
			set{m_nSiteID = value;}
		}

		public int Revision
		{
			get{return m_nRevision;}
			set{m_nRevision = value;}
		}

		public string ACVersion
		{
			get{return m_strACVersion;}
			set{m_strACVersion = value;}
		}

		/// <summary>
		/// Returns "" when no profile is attached.
		/// </summary>
		public string ProfileName
		{
			get
			{
				if (m_oProfile != null)
				{
					return m_oProfile.Name;
				}
				return "";
			}
		}

		public string ProfileID
		{
			get{return m_strProfileID;}
		}

		/// <summary>
		/// Setting a profile also replaces the stored ID with that profile's ID. Setting null
		/// clears both, leaving the ID as "", which the recordset constructor treats as "no
		/// profile".
		/// </summary>
		public IAcisSiteProfile Profile
		{
			get {return m_oProfile;}
			set
			{
				if (value != null)
				{
					m_oProfile = value;
					m_strProfileID = value.ProfileID;
				}
				else
				{
					m_oProfile = null;
					m_strProfileID = "";
				}
			}
		}

		/// <summary>
		/// Read-only; it comes only from the recordset constructor or the copy constructor, and
		/// Update does not write it back.
		/// </summary>
		public int DatabaseVersion
		{
			get { return m_nDatabaseVersion; }
		}

		public DateTime LastUpload 
		{
			get{return m_dtmLastUpload;} 
			set{m_dtmLastUpload = value;}
		}

		public DateTime LastDownloadStart
		{
			get{return m_dtmLastDownloadStart;}
			set{m_dtmLastDownloadStart = value;}
		}

		public DateTime LastDownloadComplete
		{
			get{return m_dtmLastDownloadComplete;}
			set{m_dtmLastDownloadComplete = value;}
		}

		/// <summary>
		/// Setting Int32.MaxValue - 1 stores 0 instead: 2147483646 becomes 0. Int32.MaxValue itself
		/// and every other value are stored unchanged.
		/// </summary>
		public int LastACISAdminRevision
		{
			get{return m_nLastACISAdminRevision;}
			set
			{
				m_nLastACISAdminRevision = value;
				if (Int32.MaxValue - 1 == m_nLastACISAdminRevision)
				{
					m_nLastACISAdminRevision = 0;
				}
			}	
		}

		public int BatchCatalogRevision
		{
			get{return m_nBatchCatalogRevision;}
			set{m_nBatchCatalogRevision = value;}
		}


		public int LicenseVersion
		{
			get{return m_nLicenseVersion;}
			set{m_nLicenseVersion = value;}
		}
		#endregion

		#region IAcisRemoteSiteInfo Methods
		/// <summary>
		/// Returns the same value as LastACISAdminRevision.
		/// </summary>
		public int GetAdminVersion()
		{
			return m_nLastACISAdminRevision;
		}

		/// <summary>
		/// Without a profile, returns an empty property set rather than null. Otherwise it copies
		/// the profile's polling values under fixed key names. CentralControl goes through
		/// Convert.ToInt32, and the start time is converted to UTC and formatted with DataElement's
		/// date format.
		/// </summary>
		public IACIProperties GetPollingSettings()
		{
			ACIProperties oSettings = new ACIProperties();

			if (m_oProfile == null)
			{
				return oSettings;
			}

			AcisPolling oPolling = m_oProfile.PollingSetting;

			oSettings.AddInt32("Central Control", Convert.ToInt32(oPolling.CentralControl));
			oSettings.AddInt32("RSA Polling Interval", oPolling.RSAPollingInterval);
			string format = DataElement.GetDateFormat();
			oSettings.AddString("RSA Polling Start", oPolling.RSAPollingStart.ToUniversalTime().ToString( format ) );
			oSettings.AddInt32("RSA Retry Interval", oPolling.RSARetryInterval);
			oSettings.AddInt32("RSA Retry Max", oPolling.RSARetryUpto);
			oSettings.AddInt32("RSA Status Polling Interval", oPolling.RSAStatusPollingInterval);

			return oSettings;
		}

		/// <summary>
		/// True whenever the given revision differs from the stored one, whether it is higher or
		/// lower.
		/// </summary>
		public bool NeedAcisSiteActivation(int nAdminVersion)
		{
			if (nAdminVersion != m_nLastACISAdminRevision)
				return true;
			else
				return false;
		}

		/// <summary>
		/// Returns null when no profile is attached.
		/// </summary>
		public ICollection SitePriorityList
		{
			get
			{
				return (m_oProfile != null) ? m_oProfile.SitePriorityList : null;
			}
		}
		
		/// <summary>
		/// Derived from LastDownloadStart alone. DateTime's default is MinValue, so a site built
		/// with the parameterless constructor, or one whose start time is never set, reports false.
		/// </summary>
		public bool HasLicensesAssigned
		{
			get
			{
				return (LastDownloadStart != DateTime.MinValue);
			}
		}

		/// <summary>
		/// This and the next three members return false or null without a profile; otherwise they
		/// return the profile's own answer.
		/// </summary>
		public bool ValidateBatchClass(int nOriginalBatchClassID)
		{
			return (m_oProfile != null) ? m_oProfile.ValidateBatchClass(nOriginalBatchClassID) : false;
		}

		public bool ValidateProfileProcess(string strUniqueID)
		{
			return (m_oProfile != null) ? m_oProfile.ValidateProfileProcess(strUniqueID) : false;
		}

		public bool IsBatchRoutingOverridden(int nOriginalBatchClassID)
		{
			return (m_oProfile != null) ? m_oProfile.IsBatchRoutingOverridden(nOriginalBatchClassID) : false;
		}

		public ICollection GetOverriddenBatchRoutingProcesses(int nOriginalBatchClassID)
		{
			return (m_oProfile != null) ? m_oProfile.GetOverriddenBatchRoutingProcesses(nOriginalBatchClassID) : null;
		}

		#endregion

		/// <summary>
		/// Writes every stored field to the current recordset row except DatabaseVersion. The
		/// profile is written only as its ID string, so a later load resolves it again through the
		/// profile manager.
		/// </summary>
		internal void Update(IKdoRecordset oRecordset)
		{
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_SiteGUID.FieldName,m_strSiteGUID);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_SiteName.FieldName,m_strSiteName);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_SiteID.FieldName,m_nSiteID);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_Revision.FieldName,m_nRevision);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_ACVersion.FieldName,m_strACVersion);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_LastUpload.FieldName,m_dtmLastUpload);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_LastDownloadStart.FieldName,m_dtmLastDownloadStart);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_LastDownloadComplete.FieldName,m_dtmLastDownloadComplete);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_LastACISAdminRevision.FieldName,m_nLastACISAdminRevision);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_BatchCatalogRevision.FieldName,m_nBatchCatalogRevision);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_ProfileID.FieldName, m_strProfileID);
			oRecordset.set_FieldValue(AcisConstant.Site_Fld_LicenseVersion.FieldName, m_nLicenseVersion);
		}
	}


	/// <summary>
	/// User record whose values are fixed at construction; the parameterless form leaves PrimaryKey
	/// at -1 and the strings null.
	/// </summary>
	public class AcisUser
	{
		int m_nPrimaryKey = -1;
		string m_strUserID = null;
		string m_strUserName = null;
		string m_strDescription = null;
		bool m_bLinked = false;

		public AcisUser()
		{

		}

		public AcisUser(int nPrimaryKey, string strUserID, string strUserName, string strDes, bool bLinked)
		{
			m_nPrimaryKey = nPrimaryKey;
			m_strUserID = strUserID;
			m_strUserName = strUserName;
			m_strDescription = strDes;
			m_bLinked = bLinked;
		}

		public int PrimaryKey
		{
			get { return m_nPrimaryKey; }
		}

		public string UserID
		{
			get{return m_strUserID;}
		}

		public string UserName
		{
			get{return m_strUserName;}
		}

		public string Description
		{
			get { return m_strDescription; }
		}

		public bool Linked
		{
			get{return m_bLinked;}
		}
	}

	/// <summary>
	/// COM-visible entry point that removes site routing for a batch through a profile manager it
	/// owns.
	/// </summary>
	[ComVisible(true), ProgId("ACISConfiguration.AcisBatchRouting")]
	[Guid("D10F5025-D2C3-4a2e-8906-13A119CB923D"), ClassInterface(ClassInterfaceType.None)]
	public class AcisBatchRouting : IAcisBatchRouting, IDisposable
	{
		private IAcisProfileManager m_oProfileManager = null;

		public AcisBatchRouting()
		{
		}

		/// <summary>
		/// Creates the profile manager on the first call and reuses it after that, passing 0 and ""
		/// as the manager's extra arguments. Any exception is passed to ThrowAcisConfigException
		/// with this object as the source.
		/// </summary>
		[CLSCompliant(false)]
		public void RemoveSiteRouting(int nBatchID, Galtarix.IKdoLib.IKdoDatabase oBatchDatabase)
		{
			try
			{
				if (null == m_oProfileManager)
				{
					m_oProfileManager = new AcisProfileManager(this);
				}
				m_oProfileManager.RemoveSiteRouting(nBatchID, oBatchDatabase, 0, "");
			}
			catch(Exception oException)
			{
				AcisConfigException.ThrowAcisConfigException(this, oException);
			}
		}

		#region IDisposable Members

		/// <summary>
		/// Disposes the manager and clears the reference, so a second Dispose does nothing. A later
		/// RemoveSiteRouting would create a new manager.
		/// </summary>
		public void Dispose()
		{
			if (m_oProfileManager != null)
			{
				m_oProfileManager.Dispose();
				m_oProfileManager = null;
			}
		}

		#endregion
	}

	/// <summary>
	/// Read-only description of a module, given by unique ID, process ID, name and description; the
	/// copy constructor duplicates all four values.
	/// </summary>
	public class ACModule
	{
		private int m_nModuleProcessID = 0;
		private string m_strModuleUniqueID = string.Empty;
		private string m_strModuleName = string.Empty;
		private string m_strModuleDescription = string.Empty;

		public ACModule(string strUniqueID, int nProcessID, string strModuleName, string strModuleDescription)
		{
			m_strModuleUniqueID = strUniqueID;
			m_nModuleProcessID = nProcessID;
			m_strModuleName = strModuleName;
			m_strModuleDescription = strModuleDescription;
		}

		public ACModule(ACModule oModule)
		{
			m_strModuleUniqueID = oModule.UniqueID;
			m_nModuleProcessID = oModule.ProcessID;
			m_strModuleName = oModule.ModuleName;
			m_strModuleDescription = oModule.Description;
		}

		public string UniqueID
		{
			get {return m_strModuleUniqueID;}
		}

		public int ProcessID
		{
			get {return m_nModuleProcessID;}
		}

		public string ModuleName
		{
			get {return m_strModuleName;}
		}

		public string Description
		{
			get {return m_strModuleDescription;}
		}

	}
}
