/*
 * Keeps the central site's configuration of its remote sites in the system database and mirrors it
 * in two in-memory tables: site profiles keyed by profile ID, and remote sites keyed by braced
 * GUID. The constructor opens the database and calls Refresh, which reloads both tables, creates
 * any missing None, Default or Central system profile, and runs again on every change
 * notification. Changes are written through SaveProfile and SaveSite, mostly inside InTransaction,
 * and the cache is updated afterwards. Every SQL call passes through NewCommand under m_oLock,
 * which serialises use of the one connection. Batch routings are read from a batch database the
 * caller passes in, and licence questions go to the licence server through LicenseGranted.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ACLicInf;
using Galtarix.ACIS.ACISInterface;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.ACLicClnt;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACISConfiguration
{
	/// <summary>
	/// The central site's configuration of its remote sites: the site profiles and the sites assigned to
	/// them, kept in the system database (tables of database/acis.sql) and cached here; the batches' routings
	/// to sites; the administration data of the capture system; the licences, which the licence server grants.
	/// </summary>
	[ComVisible(true), ProgId("ACISConfiguration.AcisProfileManager"), ClassInterface(ClassInterfaceType.None)]
	[CLSCompliant(false)]
	public class AcisProfileManager : IAcisProfileManager, IDisposable
	{
		// Feature licences of the enterprise edition: the licence itself, or the upgrade to it (the numbers 005 DBUtil checks).
		private const int cm_nEnterpriseLicense = 15;
		private const int cm_nEnterpriseUpgradeLicense = 518;
		/// <summary>
		/// Name this client gives the licence server on each connection in LicenseGranted.
		/// </summary>
		private const string cm_strLicenseClientName = "ACIS Configuration";

		private object m_oOwner;
		private IKdoDatabase m_oDatabase;
		private ACDataReader m_oDataReader;
		/// <summary>
		/// Profiles keyed by ProfileID, compared case-insensitively like the COLLATE NOCASE
		/// queries.
		/// </summary>
		private Hashtable m_oProfileHash = new Hashtable(StringComparer.OrdinalIgnoreCase);
		/// <summary>
		/// Sites keyed by SiteGUID in braced "B" form; lookups pass keys through NormalGuid so
		/// other GUID spellings still match.
		/// </summary>
		private Hashtable m_oSiteHash = new Hashtable(StringComparer.OrdinalIgnoreCase);
		/// <summary>
		/// Guards both caches and the shared connection; C# lock is reentrant, so Refresh and the
		/// update methods can call Query and Execute while holding it.
		/// </summary>
		private readonly object m_oLock = new object();

		public AcisProfileManager(object oOwner)
		{
			m_oOwner = oOwner;
			try
			{
				m_oDatabase = new KdoDatabaseClass();
				// A failed open leaves m_oDatabase null, and the failure is rethrown as an
				// AcisConfigException, so no half-opened manager is returned.
				m_oDatabase.Open();
			}
			catch (Exception oException)
			{
				m_oDatabase = null;
				throw new AcisConfigException(this, oException);
			}
			// Fills the caches, so a constructed manager can answer lookups at once.
			Refresh();
		}

		#region Profiles

		public void Refresh()
		{
			lock (m_oLock)
			{
				Hashtable oProfiles = new Hashtable(StringComparer.OrdinalIgnoreCase);
				// The new profile table is installed before loading so that GetSystemProfile and
				// AddProfile, called further down, read and fill this same table.
				m_oProfileHash = oProfiles;
				m_oSiteHash = new Hashtable(StringComparer.OrdinalIgnoreCase);

				IKdoRecordset oRs = Query("SELECT * FROM " + AcisConstant.Profile_Table + " ORDER BY Name");
				for (; !oRs.EOF; oRs.MoveNext())
				{
					AcisSiteProfile oProfile = new AcisSiteProfile(oRs);
					LoadProfileDetails(oProfile);
					oProfiles[oProfile.ProfileID] = oProfile;
				}
				oRs.Close();

				// The two arrays run in parallel: index i pairs a system profile kind with the
				// name given to it when it is missing.
				ProfileEnum[] aeSystem = new ProfileEnum[] { ProfileEnum.None, ProfileEnum.Default, ProfileEnum.Central };
				string[] astrSystemName = new string[] { "None", "Default", "Central" };
				for (int i = 0; i < aeSystem.Length; i++)
				{
					// Creates and saves a system profile only when none of that kind was loaded,
					// so the None, Default and Central profiles always exist after a refresh.
					if (GetSystemProfile(aeSystem[i]) == null)
					{
						AcisSiteProfile oProfile = new AcisSiteProfile();
						oProfile.Name = astrSystemName[i];
						oProfile.SystemProfile = aeSystem[i];
						AddProfile(oProfile);
					}
				}

				Hashtable oSites = new Hashtable(StringComparer.OrdinalIgnoreCase);
				oRs = Query("SELECT * FROM " + AcisConstant.Site_Table + " ORDER BY SiteName");
				for (; !oRs.EOF; oRs.MoveNext())
				{
					AcisRemoteSiteInfo oSite = new AcisRemoteSiteInfo(this, oRs);
					oSites[oSite.SiteGUID] = oSite;
				}
				oRs.Close();
				// Sites are installed only after they are fully loaded; until then lookups see an
				// empty site table.
				m_oSiteHash = oSites;
			}
		}

		/// <summary>
		/// Builds a profile's details with one query per detail table. Modules with BatchClassID 0
		/// belong to the profile itself; for each batch class, a second module query fetches the
		/// rows tagged with that class's ID. SaveProfile writes the modules with the same tags.
		/// </summary>
		private void LoadProfileDetails(AcisSiteProfile oProfile)
		{
			IKdoRecordset oRs = Query("SELECT * FROM " + AcisConstant.Module_Table + " WHERE ProfileID = @strID COLLATE NOCASE AND BatchClassID = 0", "strID", oProfile.ProfileID);
			for (; !oRs.EOF; oRs.MoveNext())
				oProfile.AddModule(new AcisProfileModule(oRs));
			oRs.Close();

			oRs = Query("SELECT * FROM " + AcisConstant.BatchClass_Table + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", oProfile.ProfileID);
			for (; !oRs.EOF; oRs.MoveNext())
			{
				AcisProfileBatchClass oBatchClass = new AcisProfileBatchClass(oRs);
				IKdoRecordset oModules = Query("SELECT * FROM " + AcisConstant.Module_Table + " WHERE ProfileID = @strID COLLATE NOCASE AND BatchClassID = @nBatchClassID",
					"strID", oProfile.ProfileID, "nBatchClassID", oBatchClass.BatchClassID);
				for (; !oModules.EOF; oModules.MoveNext())
					oBatchClass.AddOverriddenModule(new AcisProfileModule(oModules));
				oModules.Close();
				oProfile.AddBatchClass(oBatchClass);
			}
			oRs.Close();

			oRs = Query("SELECT * FROM " + AcisConstant.License_Table + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", oProfile.ProfileID);
			for (; !oRs.EOF; oRs.MoveNext())
				oProfile.AddFeatureLicense(new AcisProfileFeatureLicense(oRs));
			oRs.Close();

			oRs = Query("SELECT * FROM " + AcisConstant.VolLicenseLimit_Table + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", oProfile.ProfileID);
			for (; !oRs.EOF; oRs.MoveNext())
				oProfile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(oRs));
			oRs.Close();

			oRs = Query("SELECT * FROM " + AcisConstant.SitePriority_Table + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", oProfile.ProfileID);
			for (; !oRs.EOF; oRs.MoveNext())
				oProfile.AddSitePriority(oRs.get_FieldValueLong(AcisConstant.SitePriority_Fld_Priority.FieldName),
					new Guid(oRs.get_FieldValueString(AcisConstant.SitePriority_Fld_SiteGUID.FieldName)));
			oRs.Close();
		}

		/// <summary>Writes the profile's row and replaces its detail rows.</summary>
		private void SaveProfile(AcisSiteProfile oProfile)
		{
			string strID = oProfile.ProfileID;
			// Upsert: the existing profile row is updated in place, and only when the query finds
			// none is a new row added through an insert recordset.
			IKdoRecordset oRs = Query("SELECT * FROM " + AcisConstant.Profile_Table + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", strID);
			if (oRs.EOF)
			{
				oRs.Close();
				oRs = m_oDatabase.OpenTableForInsert(AcisConstant.Profile_Table);
				oRs.AddNew();
			}
			oProfile.Update(oRs);
			oRs.Update();
			oRs.Close();

			// Detail rows are replaced wholesale: every row of the profile is deleted and
			// everything is written again from memory. Callers run this inside InTransaction so a
			// failure does not leave the profile without its details.
			foreach (string strTable in new string[] { AcisConstant.Module_Table, AcisConstant.BatchClass_Table, AcisConstant.License_Table,
				AcisConstant.VolLicenseLimit_Table, AcisConstant.SitePriority_Table })
			{
				Execute("DELETE FROM " + strTable + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", strID);
			}

			// The module recordset stays open while the batch classes are written, so profile
			// modules (tag 0) and each class's overridden modules (tagged with the class ID) all
			// go into one table.
			IKdoRecordset oModules = m_oDatabase.OpenTableForInsert(AcisConstant.Module_Table);
			foreach (AcisProfileModule oModule in oProfile.ModuleList)
			{
				oModules.AddNew();
				oModule.Update(oModules, strID, 0);
				oModules.Update();
			}

			oRs = m_oDatabase.OpenTableForInsert(AcisConstant.BatchClass_Table);
			foreach (AcisProfileBatchClass oBatchClass in oProfile.BatchClassList)
			{
				oRs.AddNew();
				oBatchClass.Update(oRs, oProfile);
				oRs.Update();
				foreach (AcisProfileModule oModule in oBatchClass.OverriddenModuleList)
				{
					oModules.AddNew();
					oModule.Update(oModules, strID, oBatchClass.BatchClassID);
					oModules.Update();
				}
			}
			oRs.Close();
			oModules.Close();

			InsertRows(AcisConstant.License_Table, oProfile.FeatureLicenseList,
				delegate(IKdoRecordset oRow, object oItem) { ((AcisProfileFeatureLicense)oItem).Update(oRow, oProfile); });
			InsertRows(AcisConstant.VolLicenseLimit_Table, oProfile.VolumeLicenseLimitList,
				delegate(IKdoRecordset oRow, object oItem) { ((AcisProfileVolLicenseLimit)oItem).Update(oRow, oProfile); });
			// Site priorities have no Update method of their own, so their three fields are set
			// here, with the GUID written in braced "B" form to match how the load parses it.
			InsertRows(AcisConstant.SitePriority_Table, oProfile.SitePriorityList, delegate(IKdoRecordset oRow, object oItem)
			{
				ISitePriority oPriority = (ISitePriority)oItem;
				oRow.set_FieldValue(AcisConstant.SitePriority_Fld_ProfileID.FieldName, strID);
				oRow.set_FieldValue(AcisConstant.SitePriority_Fld_SiteGUID.FieldName, oPriority.SiteGuid.ToString("B"));
				oRow.set_FieldValue(AcisConstant.SitePriority_Fld_Priority.FieldName, oPriority.Priority);
			});
		}

		/// <summary>Inserts one row into the table for each item; oWrite sets the row's fields.</summary>
		private void InsertRows(string strTable, ICollection oItems, Action<IKdoRecordset, object> oWrite)
		{
			IKdoRecordset oRs = m_oDatabase.OpenTableForInsert(strTable);
			foreach (object oItem in oItems)
			{
				oRs.AddNew();
				oWrite(oRs, oItem);
				oRs.Update();
			}
			oRs.Close();
		}

		/// <summary>
		/// Reads the cache without taking the lock; returns null for an unknown ID, and the match
		/// ignores case.
		/// </summary>
		public IAcisSiteProfile GetProfileByID(string strProfileID)
		{
			return (IAcisSiteProfile)m_oProfileHash[strProfileID];
		}

		/// <summary>
		/// Linear scan; returns the first profile whose name matches ignoring case, or null.
		/// </summary>
		public IAcisSiteProfile GetProfileByName(string strProfileName)
		{
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
			{
				if (string.Compare(oProfile.Name, strProfileName, StringComparison.OrdinalIgnoreCase) == 0)
					return oProfile;
			}
			return null;
		}

		/// <summary>
		/// Returns the first profile of the given system kind, or null; Refresh relies on that null
		/// to decide which system profiles to create.
		/// </summary>
		public IAcisSiteProfile GetSystemProfile(ProfileEnum eProfile)
		{
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
			{
				if (oProfile.SystemProfile == eProfile)
					return oProfile;
			}
			return null;
		}

		public string[] GetProfileNames()
		{
			ArrayList oNames = new ArrayList();
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
				oNames.Add(oProfile.Name);
			// Sorted ignoring case, because the Hashtable returns profiles in no set order.
			oNames.Sort(StringComparer.OrdinalIgnoreCase);
			return (string[])oNames.ToArray(typeof(string));
		}

		/// <summary>The names of the profiles that route a module (of the profile or of a batch class) to the site.</summary>
		public string[] GetProfilesWithBatchRoutingsToSite(string strSiteGUID)
		{
			ArrayList oNames = new ArrayList();
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
			{
				// Gathers the profile's own modules together with every batch class's overridden
				// modules, so a routing counts wherever it is defined.
				ArrayList oModules = new ArrayList(oProfile.ModuleList);
				foreach (AcisProfileBatchClass oBatchClass in oProfile.BatchClassList)
					oModules.AddRange(oBatchClass.OverriddenModuleList);
				foreach (AcisProfileModule oModule in oModules)
				{
					// Only modules placed at a specified site count. Their GUID is compared
					// through SameGuid, so braces and letter case do not matter; the break adds
					// each profile name at most once.
					if (oModule.Location == ACIProcessLocationEnum.SpecifiedSite && SameGuid(oModule.SiteGUID, strSiteGUID))
					{
						oNames.Add(oProfile.Name);
						break;
					}
				}
			}
			return (string[])oNames.ToArray(typeof(string));
		}

		public ICollection GetProfiles()
		{
			// Returns a snapshot copy, so callers can enumerate it while the cache is being
			// changed.
			return new ArrayList(m_oProfileHash.Values);
		}

		public void AddProfile(AcisSiteProfile oProfile)
		{
			lock (m_oLock)
			{
				// The cache is written only after the transaction commits; if the save throws, the
				// profile stays out of the cache.
				InTransaction(delegate { SaveProfile(oProfile); });
				m_oProfileHash[oProfile.ProfileID] = oProfile;
			}
		}

		/// <summary>
		/// Saves a changed profile under a new revision. With bLicenseChanged, the volume licence limits the
		/// change removed are kept for LogDeletedLicenseLimits.
		/// </summary>
		public bool UpdateProfile(AcisSiteProfile oProfile, bool bLicenseChanged)
		{
			lock (m_oLock)
			{
				InTransaction(delegate
				{
					// This must run before SaveProfile, which deletes the profile's volume-limit
					// rows. It copies the stored limits into AcisDeletedLicenseLimit, excluding
					// every licence ID the edited profile still has. Example: stored limits 1, 2
					// and 3 with only 2 kept appends "AND LicenseID <> 2", so rows 1 and 3 are
					// logged as deleted.
					if (bLicenseChanged)
					{
						KdoCommand oCommand = NewCommand(
							"INSERT INTO AcisDeletedLicenseLimit (ProfileID, ProfileName, LicenseID, DeletedAt) " +
							"SELECT ProfileID, @strName, LicenseID, @dtmNow FROM " + AcisConstant.VolLicenseLimit_Table + " WHERE ProfileID = @strID COLLATE NOCASE",
							"strName", oProfile.Name, "dtmNow", DateTime.Now, "strID", oProfile.ProfileID);
						foreach (AcisProfileVolLicenseLimit oLimit in oProfile.VolumeLicenseLimitList)
						{
							// The licence ID is bound through FormatCommandValue on the same
							// command rather than spliced into the SQL as raw text.
							string strParameter = m_oDatabase.FormatCommandValue(AcisConstant.VolLicenseLimit_Table, "LicenseID", oLimit.LicenseID, oCommand);
							oCommand.Command += " AND LicenseID <> " + strParameter;
						}
						oCommand.Execute();
					}
					// Bumping the profile revision, and the admin revision of every site assigned
					// to it, marks them as changed; all of this is written in the same transaction
					// as the profile.
					oProfile.Revision = oProfile.Revision + 1;
					SaveProfile(oProfile);
					foreach (AcisRemoteSiteInfo oSite in GetAssignedSites(oProfile))
					{
						oSite.LastACISAdminRevision = oSite.LastACISAdminRevision + 1;
						SaveSite(oSite);
					}
				});
				m_oProfileHash[oProfile.ProfileID] = oProfile;
				// This is the only return, so the result is true whenever the method comes back
				// normally; a failure leaves through the exception InTransaction raises.
				return true;
			}
		}

		public bool UpdateAllProfiles(bool bLicenseChanged)
		{
			bool bResult = true;
			// Iterates GetProfiles' copy, because UpdateProfile writes into the profile hash, and
			// writing a Hashtable during enumeration of its values makes the enumeration throw.
			foreach (AcisSiteProfile oProfile in GetProfiles())
				bResult &= UpdateProfile(oProfile, bLicenseChanged);
			return bResult;
		}

		/// <summary>Deletes a profile that no site is assigned to.</summary>
		public void RemoveProfile(string strProfileName)
		{
			lock (m_oLock)
			{
				AcisSiteProfile oProfile = (AcisSiteProfile)GetProfileByName(strProfileName);
				// An unknown name is ignored rather than reported.
				if (oProfile == null)
					return;
				// A profile still assigned to any site cannot be removed; the check runs before
				// anything is deleted.
				if (GetAssignedSites(oProfile).Count > 0)
					throw new AcisConfigException(this, AcisConfigExceptionEnum.ProfileIsAssigned);
				InTransaction(delegate
				{
					// Deletes the profile row and its rows in every detail table in one
					// transaction; the cache entry goes only after the commit.
					foreach (string strTable in new string[] { AcisConstant.Profile_Table, AcisConstant.Module_Table, AcisConstant.BatchClass_Table,
						AcisConstant.License_Table, AcisConstant.VolLicenseLimit_Table, AcisConstant.SitePriority_Table })
					{
						Execute("DELETE FROM " + strTable + " WHERE ProfileID = @strID COLLATE NOCASE", "strID", oProfile.ProfileID);
					}
				});
				m_oProfileHash.Remove(oProfile.ProfileID);
			}
		}

		#endregion

		#region Sites

		public IAcisRemoteSiteInfo GetACISRemoteSiteInfo(IACIRemoteInfo oInfo)
		{
			return GetACISRemoteSiteInfo(oInfo, false);
		}

		/// <summary>The site of the remote info; a site connecting the first time is added with the default profile.</summary>
		public IAcisRemoteSiteInfo GetACISRemoteSiteInfo(IACIRemoteInfo oInfo, bool bNewSiteConnect)
		{
			lock (m_oLock)
			{
				// Cache keys are braced GUIDs, so the GUID is formatted the same way before the
				// lookup.
				string strSiteGUID = oInfo.SiteGuid.ToString("B");
				AcisRemoteSiteInfo oSite = (AcisRemoteSiteInfo)m_oSiteHash[strSiteGUID];
				// An unknown site is created only when the caller marks this as a new connection;
				// otherwise the result is null.
				if (oSite == null && bNewSiteConnect)
				{
					oSite = new AcisRemoteSiteInfo();
					oSite.SiteGUID = strSiteGUID;
					oSite.SiteName = oInfo.SiteName;
					oSite.SiteID = oInfo.SiteID;
					oSite.ACVersion = oInfo.ACVersion;
					// The site is saved with the Default system profile before it enters the
					// cache, and outside any transaction.
					AssignDefaultProfileToSite(oSite);
					m_oSiteHash[strSiteGUID] = oSite;
				}
				return oSite;
			}
		}

		/// <summary>Gives the site the default system profile and saves it.</summary>
		internal void AssignDefaultProfileToSite(AcisRemoteSiteInfo oSite)
		{
			oSite.Profile = GetSystemProfile(ProfileEnum.Default);
			SaveSite(oSite);
		}

		private void SaveSite(AcisRemoteSiteInfo oSite)
		{
			// Upsert keyed on SiteGUID, ignoring case, in the same way as SaveProfile.
			IKdoRecordset oRs = Query("SELECT * FROM " + AcisConstant.Site_Table + " WHERE SiteGUID = @strGUID COLLATE NOCASE", "strGUID", oSite.SiteGUID);
			if (oRs.EOF)
			{
				oRs.Close();
				oRs = m_oDatabase.OpenTableForInsert(AcisConstant.Site_Table);
				oRs.AddNew();
			}
			oSite.Update(oRs);
			oRs.Update();
			oRs.Close();
		}

		public IAcisRemoteSiteInfo GetSiteByID(string strSiteGUID)
		{
			// NormalGuid lets GUIDs written without braces or in other letter case find the braced
			// key.
			return (IAcisRemoteSiteInfo)m_oSiteHash[NormalGuid(strSiteGUID)];
		}

		public IAcisRemoteSiteInfo GetSiteByName(string strSiteName)
		{
			foreach (AcisRemoteSiteInfo oSite in m_oSiteHash.Values)
			{
				if (string.Compare(oSite.SiteName, strSiteName, StringComparison.OrdinalIgnoreCase) == 0)
					return oSite;
			}
			return null;
		}

		public ICollection GetSites()
		{
			return new ArrayList(m_oSiteHash.Values);
		}

		public void RemoveSite(string strSiteGuid)
		{
			lock (m_oLock)
			{
				// The same normalised GUID is used for the database row and the cache key, so both
				// are removed together.
				Execute("DELETE FROM " + AcisConstant.Site_Table + " WHERE SiteGUID = @strGUID COLLATE NOCASE", "strGUID", NormalGuid(strSiteGuid));
				m_oSiteHash.Remove(NormalGuid(strSiteGuid));
			}
		}

		public ArrayList GetAssignedSites(IAcisSiteProfile oProfile)
		{
			ArrayList oSites = new ArrayList();
			foreach (AcisRemoteSiteInfo oSite in m_oSiteHash.Values)
			{
				// Compares each site's ProfileID with the profile's, ignoring case, over the
				// cached sites.
				if (string.Compare(oSite.ProfileID, oProfile.ProfileID, StringComparison.OrdinalIgnoreCase) == 0)
					oSites.Add(oSite);
			}
			return oSites;
		}

		/// <summary>Assigns the profile to the sites (IAcisRemoteSiteInfo or site GUIDs) and saves them.</summary>
		public void AssignProfileToSites(IAcisSiteProfile oNewProfile, ArrayList oSiteArray)
		{
			lock (m_oLock)
			{
				InTransaction(delegate
				{
					foreach (object oItem in oSiteArray)
					{
						// Items may be site objects or anything whose string form is a GUID.
						string strGUID = oItem is IAcisRemoteSiteInfo ? ((IAcisRemoteSiteInfo)oItem).SiteGUID : Convert.ToString(oItem);
						AcisRemoteSiteInfo oSite = (AcisRemoteSiteInfo)m_oSiteHash[NormalGuid(strGUID)];
						// An unknown site throws inside the transaction, which rolls back the
						// sites already saved in this call.
						if (oSite == null)
							throw new AcisConfigException(this, AcisConfigExceptionEnum.DataMissing);
						oSite.Profile = oNewProfile;
						// Bumping the admin revision marks the site as changed, the same as
						// UpdateProfile does.
						oSite.LastACISAdminRevision = oSite.LastACISAdminRevision + 1;
						SaveSite(oSite);
					}
				});
			}
		}

		#endregion

		#region Central and alternate sites

		public ICentralSiteInfo GetCentralSite()
		{
			lock (m_oLock)
			{
				// The row with IsAlternate = 0 is the central site.
				IKdoRecordset oRs = Query("SELECT * FROM AcisCentralSite WHERE IsAlternate = 0");
				if (oRs.EOF)
				{
					oRs.Close();
					// When the central row is missing, one is created with a new GUID and this
					// machine's name, then read back, so the method always returns a central site.
					Execute("INSERT INTO AcisCentralSite (SiteGUID, SiteName, SiteURL, DatabaseVersion, IsAlternate) VALUES (@strGUID, @strName, '', 0, 0)",
						"strGUID", AcisConstant.NewGuid(), "strName", Environment.MachineName);
					oRs = Query("SELECT * FROM AcisCentralSite WHERE IsAlternate = 0");
				}
				CentralSiteInfo oInfo = new CentralSiteInfo(oRs);
				oRs.Close();
				return oInfo;
			}
		}

		public string GetCentralSiteGUID()
		{
			// Queries the database on every call (through GetCentralSite) and returns the GUID in
			// braced form.
			return GetCentralSite().SiteGuid.ToString("B");
		}

		public string GetCentralSiteName()
		{
			return GetCentralSite().SiteName;
		}

		public ICollection GetAlternateSites()
		{
			ArrayList oSites = new ArrayList();
			IKdoRecordset oRs = Query("SELECT * FROM AcisCentralSite WHERE IsAlternate = 1 ORDER BY SiteName");
			for (; !oRs.EOF; oRs.MoveNext())
				oSites.Add(new CentralSiteInfo(oRs));
			oRs.Close();
			return oSites;
		}

		public void AddAlternateSite(Guid oSiteGuid, string strSiteName, string strSiteURL)
		{
			Execute("INSERT INTO AcisCentralSite (SiteGUID, SiteName, SiteURL, DatabaseVersion, IsAlternate) VALUES (@strGUID, @strName, @strURL, 0, 1)",
				"strGUID", oSiteGuid.ToString("B"), "strName", strSiteName, "strURL", strSiteURL);
		}

		public void UpdateAlternateSite(Guid oSiteGuid, string strSiteName, string strSiteURL)
		{
			Execute("UPDATE AcisCentralSite SET SiteName = @strName, SiteURL = @strURL WHERE SiteGUID = @strGUID COLLATE NOCASE AND IsAlternate = 1",
				"strGUID", oSiteGuid.ToString("B"), "strName", strSiteName, "strURL", strSiteURL);
		}

		public void RemoveAlternateSite(Guid oSiteGuid)
		{
			Execute("DELETE FROM AcisCentralSite WHERE SiteGUID = @strGUID COLLATE NOCASE AND IsAlternate = 1", "strGUID", oSiteGuid.ToString("B"));
		}

		#endregion

		#region Batch routing

		/// <summary>The site the batch's queue is routed to; "" when it has no routing.</summary>
		public string GetDefaultSiteForQueue(int nBatchID, int nQueueID, IKdoDatabase oBatchDatabase)
		{
			// Runs on the batch database the caller passes in, not on the manager's connection, so
			// m_oLock is not taken.
			KdoCommand oCommand = oBatchDatabase.GetNewCommand("SELECT SiteGUID FROM AcisBatchRouting WHERE ExternalBatchID = @lBatchID AND QueueID = @lQueueID", CommandType.KdoCmdText);
			oCommand.AddParameter("lBatchID", nBatchID, 0, ParameterType.KdoParameterInput);
			oCommand.AddParameter("lQueueID", nQueueID, 0, ParameterType.KdoParameterInput);
			IKdoRecordset oRs = oCommand.OpenRecordset();
			string strSiteGUID = oRs.EOF ? "" : oRs.get_FieldValueString("SiteGUID");
			oRs.Close();
			return strSiteGUID;
		}

		/// <summary>"" when the site may open batches (it is known and has a profile); otherwise why not.</summary>
		public string SiteCanProcessBatch(string strSiteGUID, string strSiteName)
		{
			// GetSiteByID normalises the GUID, so only an unknown site or one without a profile is
			// refused.
			IAcisRemoteSiteInfo oSite = GetSiteByID(strSiteGUID);
			if (oSite == null)
				return string.Format("The site {0} {1} is not known to the central site.", strSiteName, strSiteGUID);
			if (oSite.Profile == null)
				return string.Format("The site {0} has no profile.", strSiteName);
			return "";
		}

		/// <summary>Removes the batch's routings to sites, so it is processed where it is; logs the reason given.</summary>
		public void RemoveSiteRouting(int nBatchID, IKdoDatabase oBatchDatabase, int nErr, string strLogMessage)
		{
			KdoCommand oCommand = oBatchDatabase.GetNewCommand("DELETE FROM AcisBatchRouting WHERE ExternalBatchID = @lBatchID", CommandType.KdoCmdText);
			oCommand.AddParameter("lBatchID", nBatchID, 0, ParameterType.KdoParameterInput);
			oCommand.Execute();
			// Logs only when there is an error code or a message; a plain removal leaves no log
			// entry.
			if (nErr != 0 || !string.IsNullOrEmpty(strLogMessage))
			{
				new CaptureLog().LogError("AcisProfileManager.RemoveSiteRouting()", 0, 0, nErr, nBatchID, 0, strLogMessage ?? "", "", "");
			}
		}

		/// <summary>Whether the batch is routed back to the central site.</summary>
		public bool IsBatchRecalled(int nBatchID)
		{
			// A batch counts as recalled when any of its routings points at the central site's
			// GUID; this looks up the central row again for every call.
			IKdoRecordset oRs = Query("SELECT COUNT(*) AS Routings FROM AcisBatchRouting WHERE ExternalBatchID = @lBatchID AND SiteGUID = @strGUID COLLATE NOCASE",
				"lBatchID", nBatchID, "strGUID", GetCentralSiteGUID());
			bool bRecalled = oRs.get_FieldValueLong("Routings") > 0;
			oRs.Close();
			return bRecalled;
		}

		#endregion

		#region Notification and options

		public void ChangeNotified()
		{
			// Reloads both caches from the database, dropping any cached objects that were not
			// saved.
			Refresh();
		}

		public void BroadcastChangeNotification()
		{
			ACIAdmin.BroadcastChangeNotification();
		}

		public void SaveOption(AcisOption eOption)
		{
			// Keeps a single option row with ID 1; INSERT OR REPLACE overwrites it in place.
			Execute("INSERT OR REPLACE INTO AcisOptionSetting (ID, OptionValue) VALUES (1, @nOption)", "nOption", (int)eOption);
		}

		public AcisOption GetOption()
		{
			IKdoRecordset oRs = Query("SELECT OptionValue FROM AcisOptionSetting WHERE ID = 1");
			// With no option row saved yet, the result is AcisOption.None.
			AcisOption eOption = oRs.EOF ? AcisOption.None : (AcisOption)oRs.get_FieldValueLong("OptionValue");
			oRs.Close();
			return eOption;
		}

		#endregion

		#region Administration data of the capture system

		public void InitAdminExtensions()
		{
			lock (m_oLock)
			{
				if (m_oDataReader == null)
				{
					// The reader is stored only after Init succeeds, so a failed Init leaves the
					// field null and the next call tries again.
					ACDataReader oReader = new ACDataReader();
					oReader.Init();
					m_oDataReader = oReader;
				}
				// Runs on every explicit call, even when the reader already exists.
				m_oDataReader.InitAdminExtensions(m_oDatabase);
			}
		}

		private ACDataReader DataReader
		{
			get
			{
				// Creates and initialises the reader on first use, so the getters below need no
				// setup call.
				if (m_oDataReader == null)
					InitAdminExtensions();
				return m_oDataReader;
			}
		}

		public ICollection GetACModuleList()
		{
			return DataReader.GetModuleList();
		}

		public ICollection GetACBatchClassList()
		{
			return DataReader.GetBatchClassList();
		}

		public ICollection GetUsers()
		{
			return DataReader.GetUsers();
		}

		public ICollection GetACModulesByUser(int nProfilePrimaryKey)
		{
			return DataReader.GetModulesByUser(nProfilePrimaryKey);
		}

		public ICollection GetACBatchClassesByUser(int nProfilePrimaryKey)
		{
			return DataReader.GetBatchClassesByUser(nProfilePrimaryKey);
		}

		public void DeleteUser(int nProfilePrimaryKey)
		{
			DataReader.DeleteUser(nProfilePrimaryKey);
		}

		#endregion

		#region Licences

		/// <summary>
		/// Asks the licence server for nCount of the feature licence (and gives them back): true when granted,
		/// false when refused. A server that can't be reached throws CantConnectToLicenseServer.
		/// </summary>
		private bool LicenseGranted(int nLicenseID, int nCount)
		{
			LicClientConnection oConnection = new LicClientConnection();
			try
			{
				oConnection.InitWithName(cm_strLicenseClientName);
				// aoRefArgs is only the by-ref argument that Execute requires; its contents are
				// not read afterwards.
				object[] aoRefArgs = new object[] { 0 };
				// A count of 1 or less asks for one licence; larger counts ask for that many in a
				// single clustered request.
				if (nCount <= 1)
					oConnection.Execute(LicOperationEnum.RequestFeatureLicense, new object[] { nLicenseID }, ref aoRefArgs);
				else
					oConnection.Execute(LicOperationEnum.RequestClusteredFeatureLicenses, new object[] { nLicenseID, nCount }, ref aoRefArgs);
				return true;
			}
			catch (LicClientException)
			{
				return false;
			}
			catch (Exception)
			{
				throw new AcisConfigException(this, AcisConfigExceptionEnum.CantConnectToLicenseServer);
			}
			finally
			{
				// The connection is disposed on every path, including after a grant or a refusal.
				oConnection.ClientDispose();
			}
		}

		/// <summary>Whether the licence server grants the enterprise licence (or its upgrade); false also when it can't be reached.</summary>
		public bool HasEnterpriseLicense()
		{
			try
			{
				// The upgrade licence is asked for only when the enterprise licence itself is
				// refused.
				return LicenseGranted(cm_nEnterpriseLicense, 1) || LicenseGranted(cm_nEnterpriseUpgradeLicense, 1);
			}
			catch (AcisConfigException)
			{
				return false;
			}
		}

		/// <summary>
		/// Gathers the distinct licence IDs used by all cached profiles, taken from either the
		/// volume limits or the feature licences. Boxed ints compare by value in Contains, so each
		/// ID appears once.
		/// </summary>
		private ArrayList GetProfileLicenseIDs(bool bVolume)
		{
			ArrayList oIDs = new ArrayList();
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
			{
				ICollection oList = bVolume ? oProfile.VolumeLicenseLimitList : oProfile.FeatureLicenseList;
				foreach (object oItem in oList)
				{
					int nID = bVolume ? ((AcisProfileVolLicenseLimit)oItem).LicenseID : ((AcisProfileFeatureLicense)oItem).LicenseID;
					if (!oIDs.Contains(nID))
						oIDs.Add(nID);
				}
			}
			return oIDs;
		}

		/// <summary>Checks that the licence server still grants every licence the profiles use.</summary>
		public void LoadLicenseFromServer()
		{
			// Feature IDs are checked first and then volume IDs; the first refusal throws
			// LoadLicenseError and stops the check.
			ArrayList oIDs = GetProfileLicenseIDs(false);
			oIDs.AddRange(GetProfileLicenseIDs(true));
			foreach (int nID in oIDs)
			{
				if (!LicenseGranted(nID, 1))
					throw new AcisConfigException(this, AcisConfigExceptionEnum.LoadLicenseError);
			}
		}

		/// <summary>The feature licences of the profiles that the licence server grants.</summary>
		public ICollection GetAvailableFeatureLicenses()
		{
			ArrayList oLicenses = new ArrayList();
			foreach (int nID in GetProfileLicenseIDs(false))
			{
				if (LicenseGranted(nID, 1))
					oLicenses.Add(new AcisProfileFeatureLicense(nID, GetSystemLicenseName(nID), 1));
			}
			return oLicenses;
		}

		/// <summary>The volume licences of the profiles' limits that the licence server grants.</summary>
		public ICollection GetAvailableVolumeLicenses()
		{
			ArrayList oLicenses = new ArrayList();
			foreach (int nID in GetProfileLicenseIDs(true))
			{
				if (LicenseGranted(nID, 1))
				{
					AcisVolumeLicense oLicense = new AcisVolumeLicense();
					oLicense.LicenseID = nID;
					oLicense.LicenseType = GetSystemLicenseName(nID);
					oLicenses.Add(oLicense);
				}
			}
			return oLicenses;
		}

		/// <summary>1 when the licence server grants the licence, 0 when it refuses (it tells no counts).</summary>
		public int GetLicenseRemainingCountByID(int nLicenseID)
		{
			return LicenseGranted(nLicenseID, 1) ? 1 : 0;
		}

		public string GetSystemLicenseName(int nLicenseID)
		{
			// Returns the name from the first profile that knows the licence; when none does, the
			// ID as text, so 42 becomes "42".
			foreach (AcisSiteProfile oProfile in m_oProfileHash.Values)
			{
				string strName = oProfile.GetLicenseNameByID(nLicenseID);
				if (strName.Length > 0)
					return strName;
			}
			return nLicenseID.ToString();
		}

		public bool ContainVolumeLicense(int nLicenseID)
		{
			return GetProfileLicenseIDs(true).Contains(nLicenseID);
		}

		/// <summary>0 when the licence server grants each feature licence of the profile for all the sites; else the first licence it refuses.</summary>
		public int CheckForSufficientLicensing(ArrayList oSiteArray, IAcisSiteProfile oNewProfile)
		{
			// Only the number of sites is used: each feature licence's per-site count is
			// multiplied by it.
			return CheckForSufficientACISRemoteSiteLicensing(oNewProfile, oSiteArray.Count);
		}

		/// <summary>As CheckForSufficientLicensing, for the changed licence counts (licence ID to count per site).</summary>
		public int CheckProfileForSufficientLicensing(IAcisSiteProfile oOldProfile, Hashtable oLicChangedHash, int nAssignedSiteCount)
		{
			foreach (DictionaryEntry oEntry in oLicChangedHash)
			{
				int nID = Convert.ToInt32(oEntry.Key);
				// Example: licence 7 with a changed count of 2 across 3 sites requests 6 in one
				// clustered call. Counts of zero or less are skipped, and the first refused ID is
				// returned.
				int nNeeded = Convert.ToInt32(oEntry.Value) * nAssignedSiteCount;
				if (nNeeded > 0 && !LicenseGranted(nID, nNeeded))
					return nID;
			}
			return 0;
		}

		public int CheckForSufficientACISRemoteSiteLicensing(IAcisSiteProfile oCurrentProfile, int nAssignedSiteCount)
		{
			foreach (AcisProfileFeatureLicense oLicense in oCurrentProfile.FeatureLicenseList)
			{
				// Example: a feature licence counted 2 per site, with 4 sites, requests 8; with 0
				// sites nothing is requested and the result is 0.
				int nNeeded = oLicense.Count * nAssignedSiteCount;
				if (nNeeded > 0 && !LicenseGranted(oLicense.LicenseID, nNeeded))
					return oLicense.LicenseID;
			}
			return 0;
		}

		public bool IsEvaluationMode()
		{
			return false;
		}

		/// <summary>The licence server offers no remote activation: refused.</summary>
		public string UseVolumeActivations(string strOldActivation, string strNewActivation, ref int nChallenge)
		{
			throw new AcisConfigException(this, AcisConfigExceptionEnum.UnableGetRemoteActivationCode);
		}

		/// <summary>The licence server offers no remote activation: refused.</summary>
		public string GetRemoteActivationCode(string strSiteGuid, ref int nChallenge)
		{
			throw new AcisConfigException(this, AcisConfigExceptionEnum.UnableGetRemoteActivationCode);
		}

		/// <summary>Logs the volume licence limits that profile changes removed, once.</summary>
		public void LogDeletedLicenseLimits()
		{
			lock (m_oLock)
			{
				IKdoRecordset oRs = Query("SELECT ProfileID, ProfileName, LicenseID, DeletedAt FROM AcisDeletedLicenseLimit");
				// With nothing recorded, returns without creating a log or running the delete.
				if (oRs.EOF)
				{
					oRs.Close();
					return;
				}
				CaptureLog oLog = new CaptureLog();
				for (; !oRs.EOF; oRs.MoveNext())
				{
					// The licence ID goes in the batch-ID slot of LogError, and the profile ID and
					// deletion time go in the two trailing text fields.
					oLog.LogError("AcisProfileManager.LogDeletedLicenseLimits()", 0, 0, 0, oRs.get_FieldValueLong("LicenseID"), 0,
						string.Format("The volume licence limit of licence {0} was deleted from profile {1}.", oRs.get_FieldValueLong("LicenseID"), oRs.get_FieldValueString("ProfileName")),
						oRs.get_FieldValueString("ProfileID"), oRs.get_FieldValueString("DeletedAt"));
				}
				oRs.Close();
				// The table is emptied only after every row has been logged, so each removed limit
				// is logged once.
				Execute("DELETE FROM AcisDeletedLicenseLimit");
			}
		}

		#endregion

		#region Database helpers

		private KdoCommand NewCommand(string strSQL, params object[] aoParameters)
		{
			// After Dispose the database is null, so every later query or command fails here with
			// CantOpenAcisDatabase.
			if (m_oDatabase == null)
				throw new AcisConfigException(this, AcisConfigExceptionEnum.CantOpenAcisDatabase);
			KdoCommand oCommand = m_oDatabase.GetNewCommand(strSQL, CommandType.KdoCmdText);
			// Parameters come as name/value pairs; ("strID", x) adds one parameter named strID,
			// and a trailing unpaired element is ignored.
			for (int i = 0; i + 1 < aoParameters.Length; i += 2)
				oCommand.AddParameter((string)aoParameters[i], aoParameters[i + 1], 0, ParameterType.KdoParameterInput);
			return oCommand;
		}

		// The manager's one connection serves the service's threads one at a time.
		private IKdoRecordset Query(string strSQL, params object[] aoParameters)
		{
			lock (m_oLock)
				return NewCommand(strSQL, aoParameters).OpenRecordset();
		}

		private void Execute(string strSQL, params object[] aoParameters)
		{
			lock (m_oLock)
				NewCommand(strSQL, aoParameters).Execute();
		}

		private void InTransaction(Action oWork)
		{
			// The work and the commit share one try block; on any exception a transaction that is
			// still open is rolled back, and the error is passed on as an AcisConfigException.
			m_oDatabase.BeginTransaction();
			try
			{
				oWork();
				m_oDatabase.CommitTransaction();
			}
			catch (Exception oException)
			{
				if (m_oDatabase.IsInTransaction)
					m_oDatabase.RollbackTransaction();
				AcisConfigException.ThrowAcisConfigException(this, oException);
			}
		}

		private static string NormalGuid(string strGuid)
		{
			try
			{
				// Rewrites any GUID the Guid parser accepts into braced "B" form; text it cannot
				// parse is returned unchanged, so lookups with it simply miss.
				return new Guid(strGuid).ToString("B");
			}
			catch (Exception)
			{
				return strGuid;
			}
		}

		private static bool SameGuid(string strGuid1, string strGuid2)
		{
			// Both sides are normalised first, then compared ignoring case.
			return string.Compare(NormalGuid(strGuid1), NormalGuid(strGuid2), StringComparison.OrdinalIgnoreCase) == 0;
		}

		#endregion

		public void Dispose()
		{
			// Releases the reader and then the database, and nulls both, so a second Dispose does
			// nothing.
			lock (m_oLock)
			{
				if (m_oDataReader != null)
				{
					m_oDataReader.Dispose();
					m_oDataReader = null;
				}
				if (m_oDatabase != null)
				{
					m_oDatabase.Close();
					m_oDatabase = null;
				}
			}
		}
	}

	/// <summary>The central site, or an alternate central site, as a row of AcisCentralSite.</summary>
	internal class CentralSiteInfo : ICentralSiteInfo
	{
		private int m_nDatabaseVersion;
		private Guid m_oSiteGuid;
		private string m_strSiteName;
		private string m_strSiteURL;

		/// <summary>
		/// Reads the recordset's current row without moving it, so callers advance the recordset
		/// themselves; a SiteGUID that is not a GUID makes the Guid constructor throw.
		/// </summary>
		internal CentralSiteInfo(IKdoRecordset oRs)
		{
			m_nDatabaseVersion = oRs.get_FieldValueLong("DatabaseVersion");
			m_oSiteGuid = new Guid(oRs.get_FieldValueString("SiteGUID"));
			m_strSiteName = oRs.get_FieldValueString("SiteName");
			m_strSiteURL = oRs.get_FieldValueString("SiteURL");
		}

		public int DatabaseVersion
		{
			get { return m_nDatabaseVersion; }
		}

		public Guid SiteGuid
		{
			get { return m_oSiteGuid; }
		}

		public string SiteName
		{
			get { return m_strSiteName; }
		}

		public string SiteURL
		{
			get { return m_strSiteURL; }
		}
	}
}
