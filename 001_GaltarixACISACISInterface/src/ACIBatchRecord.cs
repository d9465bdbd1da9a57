using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface
{
	[System.Runtime.InteropServices.Guid("A74E9C8C-331E-4eca-B7F8-DCD1E0E1370A")]
	[System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IACIBatchRecord {
		/// <summary>
		/// Gets and sets the BatchName for this record data
		/// </summary>
    	string BatchName { get; set; }

		/// <summary>
		/// Gets and sets the ClassName for this record data
		/// </summary>
		string ClassName { get; set; }

		/// <summary>
		/// Gets and sets the Batch filepath creation date. 
		/// DateTime.Kind is stored with value DateTimeKind.Utc.
		/// </summary>
		DateTime CreationDate { get; set; }

		/// <summary>
		/// Gets and sets whether this batch has errors or not.
		/// </summary>
		bool ContainsErrors { get; set; }
		
		/// <summary>
		/// Gets and sets the BatchClassID for this record data
		/// </summary>
		int BatchClassID { get; set; }
		
		/// <summary>
		/// Gets and sets the batch's creation TZ
		/// </summary>
		int CreationTimeZone { get; set; }

		/// <summary>
		/// Gets and sets the batch's creation TZ Name
		/// </summary>
		string CreationSiteTZName { get; set; }

		/// <summary>
		/// Gets and sets the batch class's validation profile (in the immediate site)
		/// </summary>
		int ValProfileKey { get; set; }

		/// <summary>
		/// Gets and sets the batch class's creation site GUID (V7FP2)
		/// </summary>
		string BatchClassCreationSiteGUID { get; set; }
	}

	[Serializable]
	[System.Runtime.InteropServices.Guid("0F403020-630A-496a-99D7-78A48A88F1DA")]
	[System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.None)]
	public class ACIBatchRecord : IACIBatchRecord {
		private string m_strBatchName;
		private string m_strClassName;
		private DateTime m_dtmCreationDate;
		private bool m_bContainsErrors;
		private int m_nBatchClassID;
		private int m_nCreationTimeZone;
		private string m_strCreationSiteTZName;
		private int m_nValProfileKey;
		private string m_strBatchClassCreationSiteGUID;

		public ACIBatchRecord() {
		}

		public ACIBatchRecord(string strBatchName, string strClassName, DateTime dtmCreationDate, bool bContainsErrors, int nBatchClassID, int nCreationTimeZone, string strCreationSiteTZName, int nValProfileKey, string strBatchClassCreationSiteGUID) {
			m_strBatchName = strBatchName;
			m_strClassName = strClassName;
			m_dtmCreationDate = dtmCreationDate;
			m_bContainsErrors = bContainsErrors;
			m_nBatchClassID = nBatchClassID;
			m_nCreationTimeZone = nCreationTimeZone;
			m_strCreationSiteTZName = strCreationSiteTZName;
			m_nValProfileKey = nValProfileKey;
			m_strBatchClassCreationSiteGUID = strBatchClassCreationSiteGUID;
		}

		public string BatchName {
			get { return m_strBatchName; }
			set { m_strBatchName = value; }
		}

		public string ClassName {
			get { return m_strClassName; }
			set { m_strClassName = value; }
		}

		public DateTime CreationDate {
			get { return m_dtmCreationDate; }
			set { m_dtmCreationDate = value; }
		}

		public bool ContainsErrors {
			get { return m_bContainsErrors; }
			set { m_bContainsErrors = value; }
		}

		public int BatchClassID {
			get { return m_nBatchClassID; }
			set { m_nBatchClassID = value; }
		}
		
		public int CreationTimeZone {
			get { return m_nCreationTimeZone; }
			set { m_nCreationTimeZone = value; }
		}

		public string CreationSiteTZName {
			get { return m_strCreationSiteTZName; }
			set { m_strCreationSiteTZName = value; }
		}

		public int ValProfileKey {
			get { return m_nValProfileKey; }
			set { m_nValProfileKey = value; }
		}

		public string BatchClassCreationSiteGUID {
			get { return m_strBatchClassCreationSiteGUID; }
			set { m_strBatchClassCreationSiteGUID = value; }
		}
	}
}
