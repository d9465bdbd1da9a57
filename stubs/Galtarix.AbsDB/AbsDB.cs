// Stand-in for Galtarix.AbsDB, the capture system's administration database (a COM library): the login
// (AbsLoginClass: site record, operations sessions, error log), operations sessions (batch info, batch locks,
// unique document ID, transactions), and the batch's definition (document classes and their release setups).
// The data is the system database of the Galtarix.IKdoLib stand-in: tables BatchCatalog (database/acsystem.sql)
// and SiteInfo, AbsCounters, DocumentClass, ReleaseSetup (database/dbutil.sql). The error log is
// Galtarix.RENLETEC's CaptureLog.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.Log;

namespace Galtarix.AbsDB
{
	/// <summary>Batch states: the State column of BatchCatalog. A closed batch has completed its workflow.</summary>
	public enum AbsBatchState
	{
		ABS_BATCHSTATUS_READY = 2,
		ABS_BATCHSTATUS_INPROGRESS = 4,
		ABS_BATCHSTATUS_SUSPENDED = 8,
		ABS_BATCHSTATUS_ERROR = 32,
		ABS_BATCHSTATUS_COMPLETED = 64,
		ABS_BATCHSTATUS_RESERVED = 128,
		absBatchClosed = 64,
		absBatchReindexed = 128
	}

	public enum AbsClass
	{
		ABS_BATCH_CLASS = 1,
		ABS_DOCUMENT_CLASS = 2
	}

	public enum AbsCollType
	{
		ABS_COLL_ALL = 0,
		ABS_COLL_ACTIVE = 1
	}

	internal static class AbsData
	{
		public static KdoRecordset Query(KdoDatabase oDatabase, string strSQL, params object[] aoParameters)
		{
			return Command(oDatabase, strSQL, aoParameters).OpenRecordset();
		}

		public static void Execute(KdoDatabase oDatabase, string strSQL, params object[] aoParameters)
		{
			Command(oDatabase, strSQL, aoParameters).Execute();
		}

		private static KdoCommand Command(KdoDatabase oDatabase, string strSQL, object[] aoParameters)
		{
			KdoCommand oCommand = oDatabase.GetNewCommand(strSQL, CommandType.KdoCmdText);
			for (int i = 0; i + 1 < aoParameters.Length; i += 2)
				oCommand.AddParameter((string)aoParameters[i], aoParameters[i + 1], 0, ParameterType.KdoParameterInput);
			return oCommand;
		}

		public static KdoDatabase Open()
		{
			KdoDatabase oDatabase = new KdoDatabaseClass();
			oDatabase.Open();
			return oDatabase;
		}
	}

	/// <summary>The login to the administration database.</summary>
	public class AbsLoginClass
	{
		private string m_strUserID;

		/// <summary>
		/// Logs the user on. With user profiles defined (users in UserProfile), only a known user ID may log on;
		/// else anyone may.
		/// </summary>
		public void Login(string strUserID)
		{
			KdoDatabase oDatabase = AbsData.Open();
			try
			{
				KdoRecordset oRs = AbsData.Query(oDatabase, "SELECT COUNT(*) AS Users, SUM(CASE WHEN UserID = @strUser COLLATE NOCASE THEN 1 ELSE 0 END) AS Known FROM UserProfile WHERE IsGroup = 0",
					"strUser", strUserID);
				bool bRefused = oRs.get_FieldValueLong("Users") > 0 && Convert.ToInt32(oRs.get_FieldValue("Known") ?? 0) == 0;
				oRs.Close();
				if (bRefused)
					throw new COMException("The user " + strUserID + " has no user profile.", unchecked((int)0x80040E4D));
				m_strUserID = strUserID;
			}
			finally
			{
				oDatabase.Close();
			}
		}

		public string UserID
		{
			get { return m_strUserID; }
		}

		/// <summary>The site record.</summary>
		public AbsSiteInfo SiteInfo
		{
			get { return new AbsSiteInfo(); }
		}

		public AbsOpsSession OpenOpsSession(int nFlags)
		{
			return new AbsOpsSession();
		}

		/// <summary>Writes an entry to the capture error log.</summary>
		public void LogError(int nErr1, string strSource, int nLine, int nPkg, int nErr2, int nErr3, int nFlags, string strMsg1, string strMsg2, string strMsg3)
		{
			new CaptureLog().LogError(strSource, nLine, nPkg, nErr1, nErr2, nErr3, strMsg1, strMsg2, strMsg3);
		}
	}

	/// <summary>The site record: read when made, written by Update.</summary>
	public class AbsSiteInfo
	{
		internal AbsSiteInfo()
		{
			KdoDatabase oDatabase = AbsData.Open();
			try
			{
				KdoRecordset oRs = AbsData.Query(oDatabase, "SELECT SiteID, SiteName, SiteGUID FROM SiteInfo WHERE ID = 1");
				SiteID = oRs.get_FieldValueShort("SiteID");
				SiteName = oRs.get_FieldValueString("SiteName");
				SiteGUID = oRs.get_FieldValueString("SiteGUID");
				oRs.Close();
			}
			finally
			{
				oDatabase.Close();
			}
		}

		public short SiteID { get; set; }
		public string SiteName { get; set; }
		public string SiteGUID { get; set; }

		public void Update()
		{
			KdoDatabase oDatabase = AbsData.Open();
			try
			{
				AbsData.Execute(oDatabase, "UPDATE SiteInfo SET SiteID = @nID, SiteName = @strName, SiteGUID = @strGUID WHERE ID = 1", "nID", (int)SiteID, "strName", SiteName, "strGUID", SiteGUID);
			}
			finally
			{
				oDatabase.Close();
			}
		}
	}

	/// <summary>A batch of the catalog.</summary>
	public class AbsBatchInfo
	{
		internal int ExternalBatchID;
		internal int BatchDefID;

		public string Name { get; internal set; }
		public string BatchClassName { get; internal set; }
		public int State { get; internal set; }

		/// <summary>The release script version of the batch class's active release setups (ReleaseSetup.RelVersion).</summary>
		public int RelVersion { get; internal set; }
	}

	/// <summary>An operations session: one connection to the administration database.</summary>
	public class AbsOpsSession
	{
		private KdoDatabase m_oDatabase = AbsData.Open();

		internal KdoDatabase Database
		{
			get
			{
				if (m_oDatabase == null)
					throw new COMException("The operations session is closed.", unchecked((int)0x80040E4D));
				return m_oDatabase;
			}
		}

		public int UniqueDocID
		{
			get
			{
				KdoRecordset oRs = AbsData.Query(Database, "SELECT UniqueDocID FROM AbsCounters WHERE ID = 1");
				int nID = oRs.get_FieldValueLong("UniqueDocID");
				oRs.Close();
				return nID;
			}
			set { AbsData.Execute(Database, "UPDATE AbsCounters SET UniqueDocID = @nID WHERE ID = 1", "nID", value); }
		}

		/// <summary>Whether setting a batch class's values (release setups) is allowed.</summary>
		public bool AllowBatchClassUpdates { get; set; }

		public void CloseBatchCatDb()
		{
			if (m_oDatabase != null)
				m_oDatabase.Close();
			m_oDatabase = null;
		}

		/// <summary>The batch with the external batch ID, or null when the catalog has none.</summary>
		public AbsBatchInfo GetBatchInfo(int nExternalBatchID)
		{
			KdoRecordset oRs = AbsData.Query(Database, "SELECT c.ExternalBatchID, c.BatchName, c.ClassName, c.State, COALESCE(d.BatchDefID, c.BatchDefID) AS DefID, " +
				"(SELECT COALESCE(MAX(r.RelVersion), 1) FROM ReleaseSetup r WHERE r.BatchDefID = COALESCE(d.BatchDefID, c.BatchDefID) AND r.Active <> 0) AS RelVersion " +
				"FROM BatchCatalog c LEFT JOIN BatchDef d ON d.BatchDefID = c.BatchDefID OR (c.BatchDefID = 0 AND d.Name = c.ClassName AND d.PublishedBatchDefID = 0) " +
				"WHERE c.ExternalBatchID = @nID", "nID", nExternalBatchID);
			AbsBatchInfo oInfo = null;
			if (!oRs.EOF)
				oInfo = new AbsBatchInfo
				{
					ExternalBatchID = oRs.get_FieldValueLong("ExternalBatchID"),
					Name = oRs.get_FieldValueString("BatchName"),
					BatchClassName = oRs.get_FieldValueString("ClassName"),
					State = oRs.get_FieldValueLong("State"),
					BatchDefID = oRs.get_FieldValueLong("DefID"),
					RelVersion = oRs.get_FieldValueLong("RelVersion")
				};
			oRs.Close();
			return oInfo;
		}

		/// <summary>
		/// Locks the batch for this session: the batch takes the given state until it is unlocked. A batch in
		/// progress in a module can't be locked.
		/// </summary>
		public AbsBatch LockBatch(AbsBatchInfo oInfo, AbsBatchState eState)
		{
			KdoRecordset oRs = AbsData.Query(Database, "SELECT State FROM BatchCatalog WHERE ExternalBatchID = @nID", "nID", oInfo.ExternalBatchID);
			if (oRs.EOF)
			{
				oRs.Close();
				throw new COMException("The batch " + oInfo.Name + " no longer exists.", unchecked((int)0x80040E4D));
			}
			int nOldState = oRs.get_FieldValueLong("State");
			oRs.Close();
			if (nOldState == (int)AbsBatchState.ABS_BATCHSTATUS_INPROGRESS)
				throw new COMException("The batch " + oInfo.Name + " is in use.", unchecked((int)0x80040E4E));
			AbsData.Execute(Database, "UPDATE BatchCatalog SET State = @nState WHERE ExternalBatchID = @nID", "nState", (int)eState, "nID", oInfo.ExternalBatchID);
			return new AbsBatch(this, oInfo, nOldState);
		}

		public void BeginTransaction()
		{
			Database.BeginTransaction();
		}

		public void EndTransaction()
		{
			Database.CommitTransaction();
		}

		public void CancelTransaction()
		{
			Database.RollbackTransaction();
		}

		public bool InTransaction()
		{
			return m_oDatabase != null && m_oDatabase.IsInTransaction;
		}
	}

	/// <summary>A locked batch.</summary>
	public class AbsBatch
	{
		private readonly AbsOpsSession m_oSession;
		private readonly AbsBatchInfo m_oInfo;
		private readonly int m_nOldState;
		private bool m_bLocked = true;

		internal AbsBatch(AbsOpsSession oSession, AbsBatchInfo oInfo, int nOldState)
		{
			m_oSession = oSession;
			m_oInfo = oInfo;
			m_nOldState = nOldState;
			BatchDef = new AbsBatchDef(oSession, oInfo.BatchDefID);
		}

		public AbsBatchDef BatchDef { get; private set; }

		/// <summary>Gives the batch back in the state it had when it was locked.</summary>
		public void UnlockBatch()
		{
			if (!m_bLocked)
				return;
			AbsData.Execute(m_oSession.Database, "UPDATE BatchCatalog SET State = @nState WHERE ExternalBatchID = @nID", "nState", m_nOldState, "nID", m_oInfo.ExternalBatchID);
			m_bLocked = false;
		}
	}

	/// <summary>The batch class of a batch.</summary>
	public class AbsBatchDef
	{
		private readonly AbsOpsSession m_oSession;
		private readonly int m_nBatchDefID;

		internal AbsBatchDef(AbsOpsSession oSession, int nBatchDefID)
		{
			m_oSession = oSession;
			m_nBatchDefID = nBatchDefID;
		}

		public AbsDocumentDefColl GetDocumentDefColl(AbsClass eClass, AbsCollType eColl)
		{
			AbsDocumentDefColl oColl = new AbsDocumentDefColl();
			KdoRecordset oRs = AbsData.Query(m_oSession.Database, "SELECT Name FROM DocumentClass WHERE BatchDefID = @nDef AND (@nAll = 1 OR Active <> 0) ORDER BY Name",
				"nDef", m_nBatchDefID, "nAll", eColl == AbsCollType.ABS_COLL_ALL ? 1 : 0);
			for (; !oRs.EOF; oRs.MoveNext())
				oColl.Add(new AbsDocumentDef(oRs.get_FieldValueString("Name")));
			oRs.Close();
			return oColl;
		}

		public AbsReleaseSetupColl GetReleaseSetupCollFromDocDef(AbsDocumentDef oDoc, AbsClass eClass, AbsCollType eColl)
		{
			AbsReleaseSetupColl oColl = new AbsReleaseSetupColl();
			KdoRecordset oRs = AbsData.Query(m_oSession.Database, "SELECT ReleaseSetupID FROM ReleaseSetup WHERE BatchDefID = @nDef AND DocClassName = @strDoc AND (@nAll = 1 OR Active <> 0) ORDER BY ReleaseSetupID",
				"nDef", m_nBatchDefID, "strDoc", oDoc.Name, "nAll", eColl == AbsCollType.ABS_COLL_ALL ? 1 : 0);
			for (; !oRs.EOF; oRs.MoveNext())
				oColl.Add(new AbsReleaseSetup(m_oSession, oRs.get_FieldValueLong("ReleaseSetupID")));
			oRs.Close();
			return oColl;
		}

		/// <summary>The document class's active release setup, or null.</summary>
		public AbsReleaseSetup GetReleaseSetup(AbsDocumentDef oDoc)
		{
			foreach (AbsReleaseSetup oSetup in GetReleaseSetupCollFromDocDef(oDoc, AbsClass.ABS_DOCUMENT_CLASS, AbsCollType.ABS_COLL_ACTIVE))
				return oSetup;
			return null;
		}
	}

	public class AbsDocumentDef
	{
		internal AbsDocumentDef(string strName)
		{
			Name = strName;
		}

		public string Name { get; private set; }
	}

	/// <summary>The items of an AbsDB collection, in the order read.</summary>
	public class AbsColl<T> : IEnumerable
	{
		private readonly List<T> m_oItems = new List<T>();

		internal void Add(T oItem)
		{
			m_oItems.Add(oItem);
		}

		public IEnumerator GetEnumerator()
		{
			return m_oItems.GetEnumerator();
		}
	}

	public class AbsDocumentDefColl : AbsColl<AbsDocumentDef> { }

	public class AbsReleaseSetupColl : AbsColl<AbsReleaseSetup> { }

	/// <summary>A release setup: read from the database on every get; set only with batch class updates allowed.</summary>
	public class AbsReleaseSetup
	{
		private readonly AbsOpsSession m_oSession;
		private readonly int m_nID;

		internal AbsReleaseSetup(AbsOpsSession oSession, int nID)
		{
			m_oSession = oSession;
			m_nID = nID;
		}

		public string ConnectString
		{
			get { return Get("ConnectString"); }
			set { Set("ConnectString", value); }
		}

		public string ReleaseDir
		{
			get { return Get("ReleaseDir"); }
			set { Set("ReleaseDir", value); }
		}

		public string TextFileDir
		{
			get { return Get("TextFileDir"); }
			set { Set("TextFileDir", value); }
		}

		public string GaltarixPDFDir
		{
			get { return Get("GaltarixPDFDir"); }
			set { Set("GaltarixPDFDir", value); }
		}

		private string Get(string strField)
		{
			KdoRecordset oRs = AbsData.Query(m_oSession.Database, "SELECT " + strField + " FROM ReleaseSetup WHERE ReleaseSetupID = @nID", "nID", m_nID);
			string strValue = oRs.EOF ? "" : oRs.get_FieldValueString(strField);
			oRs.Close();
			return strValue;
		}

		private void Set(string strField, string strValue)
		{
			if (!m_oSession.AllowBatchClassUpdates)
				throw new COMException("Batch class updates are not allowed in this session.", unchecked((int)0x80040E4F));
			AbsData.Execute(m_oSession.Database, "UPDATE ReleaseSetup SET " + strField + " = @strValue WHERE ReleaseSetupID = @nID", "strValue", strValue ?? "", "nID", m_nID);
		}
	}
}
