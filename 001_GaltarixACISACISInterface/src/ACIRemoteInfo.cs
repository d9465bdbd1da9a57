using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface
{
	/// <summary>
	/// Remote info object to store info from remote ACIS Clients.  Since this object is created in the Remote Client,
	/// Remote Client version numbers are stored in this object, not local site version numbers.
	/// </summary>
	[System.Runtime.InteropServices.Guid("2842C176-FCF4-4198-AD53-DEB93B606073")]
	[System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IACIRemoteInfo {

        /// <value>Site Name.</value>
        string SiteName { get; }

        /// <value>Site ID.</value>
        [System.Runtime.InteropServices.ComVisible(false)]
		System.Guid SiteGuid { get; }

        /// <value>Site ID.</value>
        int SiteID { get; }

        /// <value>Station ID.</value>
        string StationID { get; }

        /// <value>Remote Client Ascent Capture Version.</value>
		string ACVersion { get; }

        /// <value>Remote Client Batch Manager Schema Version.</value>
        int BatchSchemaVersion { get; }

        /// <value>Remote Client Batch Class Schema Version.</value>
        int BatchCatSchemaVersion { get; }

		/// <value>Language in which ACIS is running.</value>
		string CultureName { get; }
		
		/// <value>(for V7FP2 scripts only) String formatted version of SiteGuid.</value>
		/// <summary>
		/// Site ID in String format
		/// </summary>
		string SiteGuidString { get; }
	}

    /// <summary>
    /// Remote info object to store info from remote ACIS Clients.  Since this object is created in the Remote Client,
    /// Remote Client version numbers are stored in this object, not local site version numbers.
    /// </summary>
    [Serializable]
    [System.Runtime.InteropServices.Guid("BBC160B4-EFB0-4752-86CB-EF3F9C64E8F6")]
	[System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.None)]
	public class ACIRemoteInfo : IACIRemoteInfo {

        private string m_strSiteName;
		private Guid m_oSiteGuid;
        private int m_nSiteID;
        private string m_strStationID;
        private string m_strACVersion;
        private int m_nBatchSchemaVersion;
        private int m_nBatchCatSchemaVersion;
		private string m_strCultureName;

        public ACIRemoteInfo(string strSiteName, Guid oSiteGuid, int nSiteID, string strStationID, string strACVersion, int nBatchSchemaVersion, int nBatchCatSchemaVersion, string strCultureName)
        {
            m_strSiteName = strSiteName;
			m_oSiteGuid = oSiteGuid;
            m_nSiteID = nSiteID;
            m_strStationID = strStationID;
            m_strACVersion = strACVersion;
            m_nBatchSchemaVersion = nBatchSchemaVersion;
            m_nBatchCatSchemaVersion = nBatchCatSchemaVersion;
			m_strCultureName = strCultureName;
        }

        public string SiteName
        {
			get { return m_strSiteName; }
        }

        [System.Runtime.InteropServices.ComVisible(false)]
		public Guid SiteGuid {
			get { return m_oSiteGuid; }
		}

		public int SiteID {
            get { return m_nSiteID; }
        }

        public string StationID
        {
            get { return m_strStationID; }
        }

        public string ACVersion
        {
            get { return m_strACVersion; }
        }

        public int BatchSchemaVersion
        {
            get { return m_nBatchSchemaVersion; }
        }

        public int BatchCatSchemaVersion
        {
            get { return m_nBatchCatSchemaVersion; }
        }

		public string CultureName {
			get { return m_strCultureName; }
		}

		public string SiteGuidString {
			get { return m_oSiteGuid.ToString("B"); }
		}
	}

    /// <summary>
    /// Remote info object to store ACIS V8 driver info from remote ACIS Clients.  Since this object is created in the Remote Client,
    /// Remote Client version numbers are stored in this object, not local site version numbers.
    /// </summary>
    [Serializable]
    [System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.None)]
    [System.Runtime.InteropServices.Guid("9C01B3A6-7472-4f1d-B79F-6E3509499344")]
	public class ACIRemoteInfoV8 : ACIRemoteInfo {

        private Guid m_oPrimarySiteGuid;

        public ACIRemoteInfoV8(string strSiteName, Guid oSiteGuid, int nSiteID, string strStationID, string strACVersion, int nBatchSchemaVersion, int nBatchCatSchemaVersion, string strCultureName, Guid oPrimaryCentralSiteGuid)
			: base(strSiteName, oSiteGuid, nSiteID, strStationID, strACVersion, nBatchSchemaVersion, nBatchCatSchemaVersion, strCultureName){
            m_oPrimarySiteGuid = oPrimaryCentralSiteGuid;
        }

        public Guid PrimarySiteGuid
        {
            get { return m_oPrimarySiteGuid; }
        }
    }
}
