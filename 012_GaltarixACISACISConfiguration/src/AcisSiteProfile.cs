using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISConfiguration
{
	/// <summary>
	/// <para>Class AcisSiteProfile.</para>
	/// <para>Project ACISConfiguration</para>
	/// <para>Comments:  Data structure to store the ACIS system profile. </para>
	/// </summary>
	/// <ver>1.0.0</ver>
	[ProgId("ACISConfiguration.AcisSiteProfile"), Guid("E276C25C-03A2-4d9a-9714-3BBAE1AB3374")]
	[ClassInterface(ClassInterfaceType.None),ComVisible(true)]
	public  class AcisSiteProfile : IAcisSiteProfile, IAcisSiteProfile_v7, IAcisSiteProfile_v8
	{
		#region Private fields
		private int m_nRevision;
		private ProfileEnum m_eSystemProfile;
		private bool m_bAllBatchClasses;
		private AcisPolling m_oPollingSetting;
		private Galtarix.ACIS.ACISInterface.ACIProcessLocationEnum m_eRescanLocation;
		private string m_strProfileID = "";
		private string m_strName = "";
		private Hashtable m_oModuleHash = new Hashtable();
		private Hashtable m_oBatchClassHash = new Hashtable();
		private Hashtable m_oFeatureLicenseHash = new Hashtable();
		private Hashtable m_oVolumeLicenseLimitHash = new Hashtable();
		private bool m_bRetainImages = true;
		private ArrayList m_oSitePriorityList = new ArrayList();
		#endregion

		/// <summary>
		/// Constructor.
		/// </summary>
		public AcisSiteProfile()
		{
			m_strProfileID = AcisConstant.NewGuid();
			m_oPollingSetting = new AcisPolling();
		}
	

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="oProfile">An existent profile instance to copy from.</param>
		public AcisSiteProfile(IAcisSiteProfile oProfile)
		{
			m_strProfileID = AcisConstant.NewGuid();
			CopyProfileSettings(oProfile);
		}

		/// <summary>
		/// Constructor.
		/// Create an AcisSiteProfile object from a profile recordset.
		/// </summary>
		/// <param name="oRecordset">A profile recordset to use for initialization.</param>
		internal AcisSiteProfile(Galtarix.IKdoLib.IKdoRecordset oRecordset)
		{
			m_strProfileID = "";
			m_strName = "";
			m_oModuleHash = new Hashtable();
			m_oBatchClassHash = new Hashtable();
			m_oFeatureLicenseHash = new Hashtable();
			m_oVolumeLicenseLimitHash = new Hashtable();
			m_bRetainImages = true;
			m_oSitePriorityList = new ArrayList();

			m_strProfileID = oRecordset.get_FieldValueString(AcisConstant.Profile_Fld_ProfileID.FieldName);
			m_strName = oRecordset.get_FieldValueString(AcisConstant.Profile_Fld_Name.FieldName);
			m_nRevision = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_Revision.FieldName);
			m_eSystemProfile = (ProfileEnum)oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_SystemProfile.FieldName);
			m_bAllBatchClasses = (oRecordset.get_FieldValueShort(AcisConstant.Profile_Fld_AllBatchClasses.FieldName)==0?false:true);
			m_oPollingSetting = new AcisPolling(oRecordset);
			m_eRescanLocation = (Galtarix.ACIS.ACISInterface.ACIProcessLocationEnum)oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_RescanLocation.FieldName);
			m_bRetainImages = (oRecordset.get_FieldValueShort(AcisConstant.Profile_Fld_RetainImages.FieldName)==0?false:true);
		}

		#region IAcisSiteProfile members

		/// <summary>
		/// Gets the ProfileID.
		/// </summary>
		public string ProfileID
		{
			get{return m_strProfileID;}
			set{m_strProfileID = value;}
		}

		/// <summary>
		/// Gets the  profile name.
		/// </summary>
		public string Name
		{
			get{return m_strName;}
			set{m_strName = value;}
		}

		/// <summary>
		/// Gets the  profile revision.
		/// </summary>
		public int Revision
		{
			get{return m_nRevision;}
			set{m_nRevision = value;}
		}

		/// <summary>
		/// Flag to indicate what batch classes to process.
		/// If false, only the batch class registered in the batch class collection will be processed.
		/// If true, all the batch classes will be processed.
		/// </summary>
		public bool AllBatchClasses
		{
			get{return m_bAllBatchClasses;}
			set{m_bAllBatchClasses = value;}
		}

		/// <summary>
		/// Gets the system profile specified.
		/// </summary>
		public ProfileEnum SystemProfile
		{
			get{return m_eSystemProfile;}
			set{m_eSystemProfile = value;}
		}

		/// <summary>
		/// Gets the polling setting.
		/// </summary>
		public AcisPolling PollingSetting
		{
			get{return m_oPollingSetting;}
			set{m_oPollingSetting = value;}
		}

		/// <summary>
		/// Gets the process list.
		/// </summary>
		public ICollection ModuleList
		{
			get{return m_oModuleHash.Values;}
		}

		/// <summary>
		/// Gets the batch class list.
		/// </summary>
		public ICollection BatchClassList
		{
			get{return m_oBatchClassHash.Values;}
		}

		/// <summary>
		/// Gets the list of feature licenses.
		/// </summary>
		public ICollection FeatureLicenseList
		{
			get{return m_oFeatureLicenseHash.Values;}
		}

		/// <summary>
		/// Gets the list of volume license limits.
		/// </summary>
		public ICollection VolumeLicenseLimitList
		{
			get{return m_oVolumeLicenseLimitHash.Values;}
		}
		#endregion

		#region Implementation of Rescan property

        /// <summary>
        /// Gets or sets whether to perform rescan.
        /// </summary>
		/// <value>Rescan on client or server.</value>
		public Galtarix.ACIS.ACISInterface.ACIProcessLocationEnum RescanLocation
		{
			get{return m_eRescanLocation;}
			set{m_eRescanLocation = value;}
		}

		/// <summary>
		/// Gets or sets whether to retain images locally once routing is done.
		/// </summary>
		public bool RetainImages
		{
			get{return m_bRetainImages;}
			set{m_bRetainImages = value;}
		}
		#endregion

		#region Implementation of Testing site specifications
		/// <summary>
		/// Gets the site priority list.
		/// </summary>
		public ICollection SitePriorityList
		{
			get
			{
				return new ArrayList(m_oSitePriorityList);
			}
		}

		/// <summary>
		/// Add site priority specifications.
		/// </summary>
		/// <param name="nPriority">The priority value.</param>
		/// <param name="oSiteGUID">The site GUID.</param>
		public void AddSitePriority(int nPriority, Guid oSiteGUID)
		{
			foreach (SitePriority item in m_oSitePriorityList)
			{
				// Furnish the existing entry.
				if (item.SiteGuid.Equals(oSiteGUID))
				{
					item.Priority = nPriority;
					return;
				}
			}

			// Not a existent one then just add it.
			m_oSitePriorityList.Add(new SitePriority(nPriority, oSiteGUID, new Guid(ProfileID)));
		}

		/// <summary>
		/// Delete a site priority specification.
		/// </summary>
		/// <param name="oSiteGUID">The site GUID.</param>
		public void DeleteSitePriority(Guid oSiteGUID)
		{
			foreach (SitePriority item in m_oSitePriorityList)
			{
				if (item.SiteGuid.Equals(oSiteGUID))
				{
					m_oSitePriorityList.Remove(item);
					return;
				}
			}
		}

		/// <summary>
		/// Clear the site priority list.
		/// </summary>
		public void ClearSitePriorityList()
		{
			m_oSitePriorityList.Clear();
		}
		#endregion

		#region Public methods

		/// <summary>
		/// Function to copy the profile settings from another one.
		/// </summary>
		/// <param name="oProfile">An instance to copy from.</param>
		public void CopyFrom(IAcisSiteProfile oProfile)
		{
			// Copy settings only if it is not this profile itself
			if (string.Compare(oProfile.ProfileID, ProfileID, StringComparison.OrdinalIgnoreCase) != 0)
			{
				CopyProfileSettings(oProfile);
			}
		}

		/// <summary>
		/// Add a record to module hash.
		/// </summary>
		/// <param name="oModule">The module profile to add.</param>
		public void AddModule(AcisProfileModule oModule)
		{
			m_oModuleHash.Add(oModule.UniqueID, oModule);
		}

		/// <summary>
		/// Remove a record from module hash.
		/// </summary>
		/// <param name="strUniqueID">The unique ID of the record to remove.</param>
		public void RemoveModule(string strUniqueID)
		{
			m_oModuleHash.Remove(strUniqueID);
		}

		/// <summary>
		/// Add a record to batch class hash.
		/// </summary>
		/// <param name="oBatchClass">The batch class profile to add.</param>
		public void AddBatchClass(AcisProfileBatchClass oBatchClass)
		{
			m_oBatchClassHash.Add(oBatchClass.BatchClassID, oBatchClass);
		}

		/// <summary>
		/// Remove a record from batch class hash.
		/// </summary>
		/// <param name="nBatchClassID">The unique ID of the record to remove.</param>
		public void RemoveBatchClass(int nBatchClassID)
		{
			m_oBatchClassHash.Remove(nBatchClassID);
		}

		/// <summary>
		/// Add a feature license to the hash.
		/// </summary>
		/// <param name="oLicense">The license profile to add.</param>
		public void AddFeatureLicense(AcisProfileFeatureLicense oLicense)
		{
			// Added new one if not exist
			if (!m_oFeatureLicenseHash.ContainsKey(oLicense.LicenseID))
				m_oFeatureLicenseHash.Add(oLicense.LicenseID, oLicense);
				// Add to the list otherwise
			else
			{
				AcisProfileFeatureLicense oLic = (AcisProfileFeatureLicense)m_oFeatureLicenseHash[oLicense.LicenseID];
				oLic.Count = oLic.Count + oLicense.Count;
			}
		}

		/// <summary>
		/// Remove a license from the hash.
		/// </summary>
		/// <param name="oLicense">The license to remove.</param>
		public void RemoveFeatureLicense(AcisProfileFeatureLicense oLicense)
		{
			// Remove from the cache if the count greater than that of cache.
			if (m_oFeatureLicenseHash.ContainsKey(oLicense.LicenseID))
			{
				AcisProfileFeatureLicense oLic = (AcisProfileFeatureLicense)m_oFeatureLicenseHash[oLicense.LicenseID];
				if (oLic.Count>oLicense.Count)
					oLic.Count = oLic.Count - oLicense.Count;
				else
					m_oFeatureLicenseHash.Remove(oLicense.LicenseID);
			}
		}

		/// <summary>
		/// Add a volume license limit to the hash.
		/// </summary>
		/// <param name="oLimit">The limit profile to add.</param>
		public void AddVolumeLicenseLimit(AcisProfileVolLicenseLimit oLimit)
		{
			if (!m_oVolumeLicenseLimitHash.ContainsKey(oLimit.LicenseID))
			{
				m_oVolumeLicenseLimitHash.Add(oLimit.LicenseID, oLimit);
			}
			else
			{
				m_oVolumeLicenseLimitHash[oLimit.LicenseID] = oLimit;
			}
		}

        /// <summary>
        /// Remove a volume license limit from the hash.
        /// </summary>
        /// <param name="oLimit">The limit profile to remove.</param>
        public void RemoveVolumeLicenseLimit(AcisProfileVolLicenseLimit oLimit)
        {
            m_oVolumeLicenseLimitHash.Remove(oLimit.LicenseID); 
        }

		/// <summary>
		/// Clear the volume license limit table.
		/// </summary>
		public void ClearVolumeLicenseLimits()
		{
			m_oVolumeLicenseLimitHash.Clear();
		}
		#endregion

		#region Helper methods
		/// <summary>
		/// Function to validate if a batch class is included in the profile.
		/// </summary>
		/// <param name="nBatchClassID">The batch class ID.</param>
		/// <returns>True if the batch class is included in the profile, false otherwise.</returns>
		public bool ValidateBatchClass(int nBatchClassID)
		{
			// All batch are allowed
			if (AllBatchClasses)
				return true;
			
			// Contains batch class?
			return ContainsBatchClass(nBatchClassID);
		}

		/// <summary>
		/// Function to validate if a process is included in the profile.
		/// </summary>
		/// <param name="strUniqueID">The unique ID of the process.</param>
		/// <returns>True if the process is included in the profile, false otherwise.</returns>
		public bool ValidateProfileProcess(string strUniqueID)
		{
			// Contains that process?
			return ContainsModule(strUniqueID);
		}

		/// <summary>
		/// Checks whether the routing is changed for the specified batch class.
		/// </summary>
		/// <param name="nOriginalBatchClassID">The batch class ID to query for.</param>
		/// <returns>True if overridden.</returns>
		public bool IsBatchRoutingOverridden(int nOriginalBatchClassID)
		{
			AcisProfileBatchClass oBatchClass = (AcisProfileBatchClass)m_oBatchClassHash[nOriginalBatchClassID];
			return (oBatchClass != null)&&(oBatchClass.IsOverriden());
		}
		
		/// <summary>
		/// Gets the module override collection.
		/// </summary>
		/// <param name="nOriginalBatchClassID">The original batch class whose routing to be overridden.</param>
		/// <returns>Module override list.</returns>
		public ICollection GetOverriddenBatchRoutingProcesses(int nOriginalBatchClassID)
		{
			// Gets all the module instances of the batch class.
			ICollection oModuleList = null;
			AcisProfileBatchClass oBatchClass = (AcisProfileBatchClass)m_oBatchClassHash[nOriginalBatchClassID];
			if (oBatchClass != null)
			{
				oModuleList = oBatchClass.OverriddenModuleList;
			}
			return oModuleList;
		}

		/// <summary>
		/// Function to get the module specified by uniqueID.
		/// </summary>
		/// <param name="strUniqueID">The unique ID.</param>
		/// <returns>An IAcisProfileModule instance.</returns>
		public AcisProfileModule GetModuleByID(string strUniqueID)
		{
			if (ContainsModule(strUniqueID))
				return (AcisProfileModule)m_oModuleHash[strUniqueID];

			else
				return null;
		}

		/// <summary>
		/// Function to get the module specified by batch class.
		/// </summary>
		/// <param name="nBatchClassID">The unique ID, which could be batch class ID.</param>
		/// <returns>An IAcisProfileModule instance.</returns>
		public AcisProfileBatchClass GetBatchClass(int nBatchClassID)
		{
			AcisProfileBatchClass oBatchClass = null;
			if (ContainsBatchClass(nBatchClassID))
				oBatchClass = (AcisProfileBatchClass)m_oBatchClassHash[nBatchClassID];
			
			return oBatchClass;
		}

		/// <summary>
		/// Function to validate if the module specified is included in the profile.
		/// </summary>
		/// <param name="strUniqueID">The unique ID.</param>
		/// <returns>True if included, false otherwise.</returns>
		public bool ContainsModule(string strUniqueID)
		{
			return m_oModuleHash.ContainsKey(strUniqueID);
		}

		/// <summary>
		/// Function to validate if the batch class is included in the profile.
		/// </summary>
		/// <param name="nBatchClassID">The batch class ID.</param>
		/// <returns>True if included, false otherwise.</returns>
		public bool ContainsBatchClass(int nBatchClassID)
		{
			return m_oBatchClassHash.ContainsKey(nBatchClassID);
		}

		/// <summary>
		/// Function to get the count of a license.
		/// </summary>
		/// <param name="nLicenseID">The license ID.</param>
		/// <returns>The license count.</returns>
		public int GetLicenseCount(int nLicenseID)
		{
			if (m_oFeatureLicenseHash.ContainsKey(nLicenseID))
			{
				return ((AcisProfileFeatureLicense)m_oFeatureLicenseHash[nLicenseID]).Count;
			}
			else
				return 0;
		}
		

		/// <summary>
		/// Function to get the license name.
		/// </summary>
		/// <param name="nLicenseID">The license ID.</param>
		/// <returns>The license name.</returns>
		public string GetLicenseNameByID(int nLicenseID)
		{
			if (m_oFeatureLicenseHash.ContainsKey(nLicenseID))
			{
				return ((AcisProfileFeatureLicense)m_oFeatureLicenseHash[nLicenseID]).LicenseName;
			}
			return string.Empty;
		}
		#endregion
		
		#region Internal methods

		/// <summary>
		/// Function to update the profile recordset.
		/// </summary>
		/// <param name="oRs">An IKdoRecordset instance.</param>
		internal void Update(Galtarix.IKdoLib.IKdoRecordset oRs)
		{
			oRs.set_FieldValue(AcisConstant.Profile_Fld_ProfileID.FieldName, m_strProfileID);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_Name.FieldName, m_strName);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_Revision.FieldName, m_nRevision);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_SystemProfile.FieldName, m_eSystemProfile);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_AllBatchClasses.FieldName, m_bAllBatchClasses);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_RescanLocation.FieldName, (int)m_eRescanLocation);
			oRs.set_FieldValue(AcisConstant.Profile_Fld_RetainImages.FieldName, m_bRetainImages);

			m_oPollingSetting.Update(oRs);
		}
		#endregion

		#region Private methods

		/// <summary>
		/// Function to copy the profile settings from another one.
		/// </summary>
		/// <param name="oProfile">An instance to copy from.</param>
		private void CopyProfileSettings(IAcisSiteProfile oProfile)
		{
			m_nRevision = oProfile.Revision;
			m_eSystemProfile = oProfile.SystemProfile;
			m_bAllBatchClasses = oProfile.AllBatchClasses;
			m_eRescanLocation = oProfile.RescanLocation;
			m_bRetainImages = oProfile.RetainImages;
			m_oSitePriorityList = new ArrayList();
			foreach (ISitePriority item in oProfile.SitePriorityList)
				m_oSitePriorityList.Add(new SitePriority(item.Priority, item.SiteGuid, new Guid(ProfileID)));
			
			// Should not just copy reference be here. otherwise changing the setting of one profile 
			// will change the setting of other profile as well.
			m_oPollingSetting = new AcisPolling(oProfile.PollingSetting);
			
			// clear the profile hash and lists
			m_oModuleHash = new Hashtable();
			m_oBatchClassHash = new Hashtable();
			m_oFeatureLicenseHash = new Hashtable();
			m_oVolumeLicenseLimitHash = new Hashtable();

			// copy uniqueID-module info
			ICollection oColl;
			oColl = oProfile.ModuleList;
			if (oColl!=null)
				foreach (AcisProfileModule module in oColl)
				{
					AcisProfileModule mod = new AcisProfileModule(module);
					mod.ProfileID = ProfileID;	// Resets the profile ID
					AddModule(mod);
				}

			// copy batch class info
			oColl = oProfile.BatchClassList;
			if (oColl!=null)
				foreach (AcisProfileBatchClass batchClass in oColl)
				{
					AcisProfileBatchClass bc = new AcisProfileBatchClass(batchClass);
					bc.ProfileID = ProfileID;	// Resets the profile ID
					AddBatchClass(bc);
				}
			
			// copy feature license info
			oColl = oProfile.FeatureLicenseList;
			if (oColl!=null)
				foreach (AcisProfileFeatureLicense feaLicense in oColl)
				{
					AddFeatureLicense(new AcisProfileFeatureLicense(feaLicense));
				}

			// copy volume license limit info
			oColl = oProfile.VolumeLicenseLimitList;
			if (oColl!=null)
				foreach (AcisProfileVolLicenseLimit volLicenseLimit in oColl)
				{
					AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(volLicenseLimit));
				}
		}
		#endregion
	}
}
