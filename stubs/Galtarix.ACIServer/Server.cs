// Stand-in for the outside native COM module Galtarix.ACIServer, the central site's batch import server that the
// ACI service (002) drives. It keeps its results in the system database (Galtarix.IKdoLib stand-in): an uploaded
// batch goes into the batch catalog (BatchCatalog) and its transfer (AcisCTransfer) is marked complete; a batch
// class goes into BatchDef. What it imports is read from the upload folder it is given: BatchProperties.xml
// (BatchName, BatchDefGUID, ProcessID, RetainImages) and BatchClass.xml (BatchDef@BatchDefID,@SiteGUID, BatchDef/Name).
// Errors of an action are reported in ErrorMsg, as the native module does, not thrown.
using System;
using System.IO;
using System.Xml;
using Galtarix.IKdoLib;

namespace Galtarix.ACIServer
{
	public class Server : IDisposable
	{
		// ACIActionEnum values (001) of the actions DoAction takes.
		private const int cm_nActionBatchClassUpdate = 3;
		private const int cm_nActionUpdate = 4;
		private const int cm_nActionExportUpdate = 6;
		private const int cm_nActionComplete = 7;
		private const int cm_nBatchCompleted = 64;   // BatchCatalog.State of a completed batch
		private const int cm_nTransferComplete = 3;  // ACITransferStatusEnum.Complete

		private string m_strTransferID;
		private string m_strUploadFolder;
		private bool m_bInserted;

		public Server()
		{
			ErrorMsg = "";
			WarningMsg = "";
			InfoMsg = "";
		}

		public string ErrorMsg { get; private set; }
		public string WarningMsg { get; private set; }
		public string InfoMsg { get; private set; }
		public bool BatchesInSqlServer { get; set; }

		// The batch BeginInsertBatch prepared.
		public int ExternalBatchID { get; private set; }
		public string BatchName { get; private set; }
		public string BatchClassName { get; private set; }
		public string BatchImageDir { get; private set; }
		public bool RetainImages { get; private set; }
		private int m_nBatchDefID;
		private int m_nProcessID;

		public void ClearErrorMsg() { ErrorMsg = ""; }
		public void ClearInfoMsg() { InfoMsg = ""; }
		public void ClearWarningMsg() { WarningMsg = ""; }

		public void Dispose()
		{
			m_strTransferID = null;
		}

		#region Batches

		/// <summary>
		/// Prepares the insert of the batch uploaded into strFolder for transfer strTransferID: its name, class and
		/// the retain-images flag come from the folder's BatchProperties.xml, its ID from the catalog (the same ID
		/// when the batch was inserted before). Returns the batch ID, or 0 with ErrorMsg set.
		/// </summary>
		public int BeginInsertBatch(string strTransferID, string strStationID, string strFolder)
		{
			ClearErrorMsg();
			m_strTransferID = strTransferID;
			m_strUploadFolder = strFolder;
			m_bInserted = false;
			try
			{
				if (!Directory.Exists(strFolder))
					throw new DirectoryNotFoundException("The batch folder '" + strFolder + "' does not exist.");
				XmlDocument oProperties = new XmlDocument();
				string strPropertiesFile = Path.Combine(strFolder, "BatchProperties.xml");
				if (File.Exists(strPropertiesFile))
					oProperties.Load(strPropertiesFile);
				BatchName = Text(oProperties, "BatchName", new DirectoryInfo(strFolder).Name);
				RetainImages = Text(oProperties, "RetainImages", "0") == "1" || Text(oProperties, "RetainImages", "").ToLower() == "true";
				int.TryParse(Text(oProperties, "ProcessID", "0"), out m_nProcessID);
				string strBatchDefGUID = Text(oProperties, "BatchDefGUID", "");

				using (Db oDb = new Db())
				{
					m_nBatchDefID = 0;
					BatchClassName = "";
					KdoRecordset oDef = oDb.Query("SELECT BatchDefID, Name FROM BatchDef WHERE BatchDefGUID = @strGUID", "strGUID", strBatchDefGUID);
					if (!oDef.EOF)
					{
						m_nBatchDefID = oDef.get_FieldValueLong("BatchDefID");
						BatchClassName = oDef.get_FieldValueString("Name");
					}
					KdoRecordset oBatch = oDb.Query("SELECT ExternalBatchID FROM BatchCatalog WHERE BatchGUID = @strTID", "strTID", strTransferID);
					if (!oBatch.EOF)
					{
						ExternalBatchID = oBatch.get_FieldValueLong("ExternalBatchID");
					}
					else
					{
						oDb.Query("UPDATE BatchCatalogVars SET NextExternalBatchID = NextExternalBatchID + 1 WHERE ID = 1");
						ExternalBatchID = oDb.Query("SELECT NextExternalBatchID - 1 AS ID FROM BatchCatalogVars WHERE ID = 1").get_FieldValueLong("ID");
					}
				}
				BatchImageDir = Path.Combine(ServerPath(), "Images");
				return ExternalBatchID;
			}
			catch (Exception e)
			{
				ErrorMsg = e.Message;
				return 0;
			}
		}

		/// <summary>Puts the prepared batch into the batch catalog (ready, waiting for its next module).</summary>
		public void InsertBatch()
		{
			using (Db oDb = new Db())
			{
				oDb.Query("INSERT OR REPLACE INTO BatchCatalog (ExternalBatchID, BatchGUID, BatchName, ClassName, BatchDefID, ProcessID, State, ImageDir) " +
					"VALUES (@nID, @strTID, @strName, @strClass, @nDefID, @nProcessID, 2, @strImageDir)",
					"nID", ExternalBatchID, "strTID", m_strTransferID, "strName", BatchName, "strClass", BatchClassName,
					"nDefID", m_nBatchDefID, "nProcessID", m_nProcessID, "strImageDir", BatchImageDir);
			}
			m_bInserted = true;
		}

		/// <summary>
		/// Ends the insert: the transfer is complete. nDelayMinutes is the replication delay, after which the
		/// replicated data may be cleaned up.
		/// </summary>
		public void EndInsertBatch(int nReplicationStatus, string strSiteGUID, int nDelayMinutes)
		{
			using (Db oDb = new Db())
			{
				oDb.Query("UPDATE AcisCTransfer SET TStatus = @nStatus, ErrorDescription = '', " +
					"CleanupAt = datetime('now', @strDelay) WHERE TID = @strTID AND SiteGUID = @strSiteGUID",
					"nStatus", cm_nTransferComplete,
					"strDelay", "+" + nDelayMinutes + " minutes", "strTID", m_strTransferID, "strSiteGUID", strSiteGUID);
			}
		}

		/// <summary>Takes an inserted batch back out of the catalog.</summary>
		public void CancelInsertBatch()
		{
			if (!m_bInserted)
				return;
			using (Db oDb = new Db())
				oDb.Query("DELETE FROM BatchCatalog WHERE ExternalBatchID = @nID AND BatchGUID = @strTID", "nID", ExternalBatchID, "strTID", m_strTransferID);
			m_bInserted = false;
		}

		/// <summary>
		/// An action on a batch or batch class that is already at the central site: a batch update takes the batch's
		/// name and next module from the folder's BatchProperties.xml, a completion marks the batch completed, a batch
		/// class update takes the class's name from BatchClass.xml.
		/// </summary>
		public void DoAction(string strSiteName, string strSiteGUID, int nSiteID, string strACVersion, string strStationID,
			string strTransferID, int nAction, string strFolder)
		{
			ClearErrorMsg();
			try
			{
				using (Db oDb = new Db())
				{
					int nChanged;
					switch (nAction)
					{
						case cm_nActionUpdate:
							XmlDocument oProperties = Load(Path.Combine(strFolder, "BatchProperties.xml"));
							nChanged = oDb.Execute("UPDATE BatchCatalog SET BatchName = @strName, ProcessID = @nProcessID WHERE BatchGUID = @strTID",
								"strName", Text(oProperties, "BatchName", ""), "nProcessID", int.Parse(Text(oProperties, "ProcessID", "0")), "strTID", strTransferID);
							break;
						case cm_nActionComplete:
						case cm_nActionExportUpdate:
							nChanged = oDb.Execute("UPDATE BatchCatalog SET State = @nState WHERE BatchGUID = @strTID", "nState", cm_nBatchCompleted, "strTID", strTransferID);
							break;
						case cm_nActionBatchClassUpdate:
							XmlDocument oClass = Load(Path.Combine(strFolder, "BatchClass.xml"));
							nChanged = oDb.Execute("UPDATE BatchDef SET Name = @strName WHERE BatchDefGUID = @strGUID",
								"strName", Text(oClass, "BatchDef/Name", ""), "strGUID", strTransferID);
							break;
						default:
							throw new NotSupportedException("The action " + nAction + " is not supported.");
					}
					if (nChanged == 0)
						throw new InvalidOperationException("Nothing at the central site belongs to the transfer " + strTransferID + ".");
				}
			}
			catch (Exception e)
			{
				ErrorMsg = e.Message;
			}
		}

		/// <summary>Cleans up after a batch insert that a server process left unfinished: the batch leaves the catalog.</summary>
		public void CleanupAction(string strTransferID, int nAction, string strACVersion, string strPath)
		{
			ClearErrorMsg();
			try
			{
				using (Db oDb = new Db())
					oDb.Execute("DELETE FROM BatchCatalog WHERE BatchGUID = @strTID", "strTID", strTransferID);
			}
			catch (Exception e)
			{
				ErrorMsg = e.Message;
			}
		}

		#endregion

		#region Batch classes

		/// <summary>Imports a batch class that another site created: a BatchDef row keyed by the transfer's GUID.</summary>
		public void ImportBatchClassXml(string strBatchClassXml, string strTransferID, KdoDatabase oXmlDatabase)
		{
			XmlDocument oClass = Load(strBatchClassXml);
			string strName = Text(oClass, "BatchDef/Name", "");
			string strSiteGUID = Attribute(oClass, "BatchDef", "SiteGUID");
			using (Db oDb = new Db())
			{
				if (oDb.Execute("UPDATE BatchDef SET Name = @strName, SiteGUID = @strSite WHERE BatchDefGUID = @strGUID",
					"strName", strName, "strSite", strSiteGUID, "strGUID", strTransferID) == 0)
					oDb.Execute("INSERT INTO BatchDef (BatchDefID, Name, BatchDefGUID, SiteGUID) " +
						"SELECT IFNULL(MAX(BatchDefID), 0) + 1, @strName, @strGUID, @strSite FROM BatchDef",
						"strName", strName, "strGUID", strTransferID, "strSite", strSiteGUID);
			}
		}

		/// <summary>Imports a batch class back into the site that created it (this one), under its own ID.</summary>
		public void ImportBatchClassXmlToOriginalSite(string strBatchClassXml, int nBatchDefID)
		{
			XmlDocument oClass = Load(strBatchClassXml);
			using (Db oDb = new Db())
			{
				oDb.Execute("INSERT OR REPLACE INTO BatchDef (BatchDefID, Name, BatchDefGUID, SiteGUID) VALUES (@nID, @strName, " +
					"(SELECT BatchDefGUID FROM BatchDef WHERE BatchDefID = @nID), @strSite)",
					"nID", nBatchDefID, "strName", Text(oClass, "BatchDef/Name", ""), "strSite", Attribute(oClass, "BatchDef", "SiteGUID"));
			}
		}

		/// <summary>The same for a batch class of an older database version (its ID is in the file).</summary>
		public void ImportOldBatchClassXmlToOriginalSite(string strBatchClassXml, short nDatabaseVersion, short nServicePack)
		{
			int nBatchDefID = int.Parse(Attribute(Load(strBatchClassXml), "BatchDef", "BatchDefID"));
			ImportBatchClassXmlToOriginalSite(strBatchClassXml, nBatchDefID);
		}

		#endregion

		#region Helpers

		private static XmlDocument Load(string strFile)
		{
			XmlDocument oDocument = new XmlDocument();
			oDocument.Load(strFile);
			return oDocument;
		}

		// Text of the first element at strPath below the document element (or an element with that name anywhere).
		private static string Text(XmlDocument oDocument, string strPath, string strDefault)
		{
			if (oDocument.DocumentElement == null)
				return strDefault;
			XmlNode oNode = oDocument.DocumentElement.SelectSingleNode(strPath) ?? oDocument.DocumentElement.SelectSingleNode("//" + strPath);
			return oNode == null ? strDefault : oNode.InnerText.Trim();
		}

		private static string Attribute(XmlDocument oDocument, string strElement, string strAttribute)
		{
			XmlElement oElement = (XmlElement)oDocument.SelectSingleNode("//" + strElement);
			if (oElement == null)
				return "";
			if (oElement.HasAttribute(strAttribute))
				return oElement.GetAttribute(strAttribute);
			XmlNode oChild = oElement.SelectSingleNode(strAttribute);
			return oChild == null ? "" : oChild.InnerText.Trim();
		}

		private static string ServerPath()
		{
			return Path.GetDirectoryName(Path.GetDirectoryName(KdoDatabase.SystemDatabasePath));
		}

		/// <summary>A connection to the system database for one step.</summary>
		private sealed class Db : IDisposable
		{
			private readonly KdoDatabase m_oDatabase = new KdoDatabaseClass();

			public Db()
			{
				m_oDatabase.Open();
			}

			public KdoRecordset Query(string strSQL, params object[] aoParameters)
			{
				return Command(strSQL, aoParameters).OpenRecordset();
			}

			public int Execute(string strSQL, params object[] aoParameters)
			{
				return Command(strSQL, aoParameters).Execute(true);
			}

			private KdoCommand Command(string strSQL, object[] aoParameters)
			{
				KdoCommand oCommand = m_oDatabase.GetNewCommand(strSQL, CommandType.KdoCmdText);
				for (int i = 0; i + 1 < aoParameters.Length; i += 2)
					oCommand.AddParameter((string)aoParameters[i], aoParameters[i + 1], 0, ParameterType.KdoParameterInput);
				return oCommand;
			}

			public void Dispose()
			{
				m_oDatabase.Close();
			}
		}

		#endregion
	}
}
