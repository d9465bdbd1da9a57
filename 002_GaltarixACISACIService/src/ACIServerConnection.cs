using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.DBCopy;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// The remote sites' connection to the central ACI service, published as "IACIServer" (see ACIServiceImpl.Start).
	/// Each operation of ACIClientOperationsEnum takes the arguments that IACIClientV5..V9SP2FP3 document for it
	/// (the remote info first where the method has one); ref arguments come back in oRefArgArray. A failure is
	/// returned, not thrown. Relative file names are relative to the server folder.
	/// </summary>
	public class ACIServerConnection : MarshalByRefObject, IACIServer
	{
		/// <summary>Size of one part of GetFilePart.</summary>
		private const int cm_nFilePartSize = 1024 * 1024;

		/// <summary>The filter for files sent to sites, shared by all calls; ChangeNotified makes a new one.</summary>
		private static Filter sm_oFilter;
		private static readonly object sm_oLock = new object();

		/// <summary>
		/// The transfer GUID of an old numeric transfer ID: the number in the GUID's first eight hex digits
		/// (ACISBackgroundWorker.GetTransferFolder reads it back). 0 gives the empty GUID.
		/// </summary>
		public static Guid TransferIDGUID(int nTransferID)
		{
			return new Guid(nTransferID, 0, 0, new byte[8]);
		}

		#region IACIServer

		public Exception Execute(ACIClientOperationsEnum eOperation, object[] oArgArray, ref object oReturn, ref object[] oRefArgArray)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					oLog.LogVariable("eOperation", eOperation);
					oReturn = Run(eOperation, oArgArray ?? new object[0], ref oRefArgArray);
					return null;
				}
				catch (Exception oException)
				{
					oLog.Log(oException);
					IACIRemoteInfo oInfo = oArgArray != null && oArgArray.Length > 0 ? oArgArray[0] as IACIRemoteInfo : null;
					try
					{
						ACIServerLog.LogError(oException, oLog, oInfo);
					}
					catch
					{
					}
					return InstallConnection.ExceptionForRemote(oException);
				}
			}
		}

		/// <summary>The admin data changed: profiles, sites and the filtered files are read again.</summary>
		public void ChangeNotified()
		{
			ACISData.ACISProfileManager.ChangeNotified();
			lock (sm_oLock)
			{
				sm_oFilter = null;
			}
			ClasssesFileListGen.GetClasssesFileListGen().SetCustomDataChanged(true);
		}

		#endregion

		private object Run(ACIClientOperationsEnum eOperation, object[] a, ref object[] oRefArgArray)
		{
			switch (eOperation)
			{
				case ACIClientOperationsEnum.GetFile:
					Site(a[0]);
					return GetFile((IACIRemoteInfo)a[0], (string)a[1], (DateTime)a[2]);

				case ACIClientOperationsEnum.GetAdminData:
					return GetAdminData(Site(a[0]), (int)a[1]);

				case ACIClientOperationsEnum.GetTIDStatus:
					Site(a[0]);
					return GetStatus((IACIRemoteInfo)a[0], (Guid)a[1]);

				case ACIClientOperationsEnum.Action:
					Site(a[0]);
					return Queue((IACIRemoteInfo)a[0], (ACIActionEnum)a[2], (Guid)a[3], (int)a[4], (bool)a[5], (int)a[6], (IACIBatchRecord)a[7]);

				case ACIClientOperationsEnum.UseVolumeActivations:
				{
					Site(a[0]);
					int nChallenge = (int)a[3];
					try
					{
						return ACISData.ACISProfileManager.UseVolumeActivations((string)a[1], (string)a[2], ref nChallenge);
					}
					finally
					{
						oRefArgArray = new object[] { nChallenge };
					}
				}

				case ACIClientOperationsEnum.GetFeatureActivation:
				{
					IAcisRemoteSiteInfo oSite = Site(a[0]);
					int nChallenge = (int)a[1];
					try
					{
						return ACISData.ACISProfileManager.GetRemoteActivationCode(oSite.SiteGUID, ref nChallenge);
					}
					finally
					{
						oRefArgArray = new object[] { nChallenge };
					}
				}

				case ACIClientOperationsEnum.ChangeUser:
					// No effect on this server (IACIClientV6.ChangeUser).
					Site(a[0]);
					return false;

				case ACIClientOperationsEnum.GetCentralSiteInfo:
					return new ACIRemoteInfo(ACISData.CentralSiteName, ACISData.CentralSiteGUID, ACISData.CentralSiteInfo.SiteID,
						AscentInfo.StationID, ACISData.ServerVersion.FileVersion, 0, 0, System.Globalization.CultureInfo.CurrentCulture.Name);

				case ACIClientOperationsEnum.GetNewTIDV5:
					Site(a[0]);
					using (TransferManager oManager = new TransferManager())
						return oManager.GetNew();

				case ACIClientOperationsEnum.GetTIDStatusV5:
					Site(a[0]);
					return GetStatus((IACIRemoteInfo)a[0], TransferIDGUID((int)a[1]));

				case ACIClientOperationsEnum.ActionV5:
					Site(a[0]);
					return Queue((IACIRemoteInfo)a[0], (ACIActionEnum)a[1], TransferIDGUID((int)a[2]), (int)a[3], (bool)a[4], (int)a[5], null);

				case ACIClientOperationsEnum.Lookup:
					return Lookup((string)a[0], (string)a[1]);

				case ACIClientOperationsEnum.GetBatchesToDownload:
					return GetBatchesToDownload(Site(a[0]));

				case ACIClientOperationsEnum.GetBatchProperties:
					Site(a[0]);
					return GetBatchProperties((string)a[1], (bool)a[2]);

				case ACIClientOperationsEnum.UpdateBatchDownloadStatus:
					Site(a[0]);
					UpdateBatchDownloadStatus((IACIRemoteInfo)a[0], (string)a[1], (InProgressStateEnum)a[2]);
					return null;

				case ACIClientOperationsEnum.NotifyBatchRemotelyDeleted:
					Site(a[0]);
					// The worker's remote delete takes the batch's GUID as the transfer ID.
					return Queue((IACIRemoteInfo)a[0], ACIActionEnum.RemotelyDeletedBatch, new Guid((string)a[1]), 5, false, 0, null);

				case ACIClientOperationsEnum.GetFileFromPath:
					Site(a[0]);
					return ReadFile(Path.Combine(ServerFile((string)a[1]), ((string)a[2]).Replace('\\', Path.DirectorySeparatorChar)), (DateTime)a[3]);

				case ACIClientOperationsEnum.HasPublishedBatchDef:
					return HasPublishedBatchDef((string)a[0]);

				case ACIClientOperationsEnum.GetScanProfileFiles:
					return GetScanProfileFiles((string)a[0]);

				case ACIClientOperationsEnum.GetFilePart:
					Site(a[0]);
					return GetFilePart(ServerFile((string)a[1]), (DateTime)a[2], (long)a[3]);

				case ACIClientOperationsEnum.HasPublishedBatchDef2:
					Site(a[0]);
					return HasPublishedBatchDef((string)a[1]);

				case ACIClientOperationsEnum.UpdateLastDownloadComplete:
					UpdateLastDownloadComplete(Site(a[0]), (string)a[1]);
					return null;

				default:
					throw new ACISInternalException(this, ACIServerExceptionsEnum.ACIERR_COMMAND_NOT_SUPPORTED, eOperation);
			}
		}

		/// <summary>The site's record at the central site; an unknown site has no profile.</summary>
		private IAcisRemoteSiteInfo Site(object oArg)
		{
			IACIRemoteInfo oInfo = (IACIRemoteInfo)oArg;
			IAcisRemoteSiteInfo oSite = ACISData.ACISProfileManager.GetACISRemoteSiteInfo(oInfo);
			if (oSite == null)
				throw new ACISInternalException(this, ACIServerExceptionsEnum.ACISE_NoSuchProfile, oInfo.SiteName);
			return oSite;
		}

		private static Filter SharedFilter
		{
			get
			{
				lock (sm_oLock)
				{
					if (sm_oFilter == null)
						sm_oFilter = new Filter();
					return sm_oFilter;
				}
			}
		}

		/// <summary>A server file name (relative to the server folder, with either separator) as a full path.</summary>
		private static string ServerFile(string strFile)
		{
			return Path.Combine(AscentInfo.ServerPath, strFile.Replace('\\', Path.DirectorySeparatorChar));
		}

		#region Files

		/// <summary>A file of the server folder; the catalog, the class list and published batch classes are filtered for the site.</summary>
		private IACIFile GetFile(IACIRemoteInfo oInfo, string strRelativeFile, DateTime dtmModified)
		{
			string strFile = ServerFile(strRelativeFile);
			Filter oFilter = SharedFilter;
			if (!oFilter.IsFiltered(strFile) && !oFilter.IsFiltered(strFile.Replace(Path.DirectorySeparatorChar, '\\')))
				return ReadFile(strFile, dtmModified);

			string strXml = oFilter.FilterFile(strFile, oInfo);
			DateTime dtmFile = oFilter.IsClassesXMLFile(strFile) ? oFilter.GetClassXMLFileCacheTime(strFile) : File.GetLastWriteTime(strFile);
			if (dtmFile.Ticks == dtmModified.Ticks)
				return null;
			return new ACIFile(Encoding.UTF8.GetBytes(strXml), dtmFile);
		}

		/// <summary>The file, or null when its time is the one the site has.</summary>
		private IACIFile ReadFile(string strFile, DateTime dtmModified)
		{
			if (!File.Exists(strFile))
				throw new ACISInternalException(this, ACIServerExceptionsEnum.FileNotFound, strFile);
			DateTime dtmFile = File.GetLastWriteTime(strFile);
			if (dtmFile.Ticks == dtmModified.Ticks)
				return null;
			return new ACIFile(File.ReadAllBytes(strFile), dtmFile);
		}

		private IACIFilePart GetFilePart(string strFile, DateTime dtmModified, long lStart)
		{
			if (!File.Exists(strFile))
				throw new ACISInternalException(this, ACIServerExceptionsEnum.FileNotFound, strFile);
			DateTime dtmFile = File.GetLastWriteTime(strFile);
			if (dtmFile.Ticks == dtmModified.Ticks)
				return null;
			using (FileStream oStream = File.OpenRead(strFile))
			{
				oStream.Seek(lStart, SeekOrigin.Begin);
				byte[] abyPart = new byte[Math.Max(0, Math.Min(cm_nFilePartSize, oStream.Length - lStart))];
				int nRead = 0;
				while (nRead < abyPart.Length)
					nRead += oStream.Read(abyPart, nRead, abyPart.Length - nRead);
				return new ACIFilePart(abyPart, dtmFile, oStream.Length);
			}
		}

		/// <summary>
		/// External processing information of a custom storage folder's index value: the XML file
		/// CustomDeployment\&lt;folder&gt;\&lt;index&gt;.xml.
		/// </summary>
		private string Lookup(string strCustomStorage, string strIndexValue)
		{
			string strFile = Path.Combine(Path.Combine(ACISData.CustomDeploymentFolder, strCustomStorage), strIndexValue + ".xml");
			if (!File.Exists(strFile))
				throw new ACISInternalException(this, ACIServerExceptionsEnum.FileNotFound, strFile);
			return File.ReadAllText(strFile);
		}

		/// <summary>
		/// The shared scan profile's files, each under its number with "Name" (relative name) and "Contents", and the
		/// shared profile list ("SharedProfileXML"). Property keys are stored in upper case, so names are values.
		/// </summary>
		private IACIProperties GetScanProfileFiles(string strScanSourceFolderName)
		{
			ACIProperties oFiles = new ACIProperties();
			ACIScanSource oScanSource = ACIScanSource.Instance();
			if (oScanSource == null)
				return oFiles;
			string strFolder = oScanSource.CopySourceProfilesForTransfer(strScanSourceFolderName);
			if (strFolder != null)
			{
				try
				{
					string strRoot = Path.GetFullPath(strFolder);
					foreach (string strFile in Directory.GetFiles(strRoot, "*", SearchOption.AllDirectories))
					{
						ACIProperties oFile = new ACIProperties();
						oFile.AddString("Name", strFile.Substring(strRoot.Length + 1));
						oFile.AddByteArray("Contents", File.ReadAllBytes(strFile));
						oFiles.AddAciProperties(oFiles.Count.ToString(), oFile);
					}
				}
				finally
				{
					Directory.Delete(strFolder, true);
				}
			}
			oFiles.AddString("SharedProfileXML", oScanSource.GetSharedProfileXMLString());
			return oFiles;
		}

		#endregion

		#region Admin data

		/// <summary>
		/// The site's admin data when its revision differs from the one the site has (else null): "Revision",
		/// "Site Name", "Site ID", "Profile", "Polling Settings" (the profile's polling settings, with the
		/// "Interactive Polling Interval") and "Batch Classes" (ID: 1 for each batch class the profile allows).
		/// </summary>
		private IACIProperties GetAdminData(IAcisRemoteSiteInfo oSite, int nACISAdminRevision)
		{
			if (!oSite.NeedAcisSiteActivation(nACISAdminRevision))
				return null;
			ACIProperties oData = new ACIProperties();
			oData.AddInt32("Revision", oSite.LastACISAdminRevision);
			oData.AddString("Site Name", oSite.SiteName);
			oData.AddInt32("Site ID", oSite.SiteID);
			oData.AddString("Profile", oSite.ProfileName);
			IACIProperties oPolling = oSite.GetPollingSettings();
			if (oSite.Profile != null)
				((ACIProperties)oPolling).AddInt32("Interactive Polling Interval", oSite.Profile.PollingSetting.InteractivePollingInterval);
			oData.AddAciProperties("Polling Settings", oPolling);
			ACIProperties oClasses = new ACIProperties();
			IKdoDatabase oDatabase = ACISData.OpenNewKdoDatabase();
			using (new KcDatabase(ref oDatabase))
			{
				IKdoRecordset oRs = oDatabase.OpenRecordset("SELECT BatchDefID FROM BatchDef WHERE BatchDefID <> 0 AND PublishedBatchDefID = 0");
				using (new KcRecordset(ref oRs))
				{
					for (; !oRs.EOF; oRs.MoveNext())
					{
						int nID = oRs.get_FieldValueLong("BatchDefID");
						if (oSite.ValidateBatchClass(nID))
							oClasses.AddInt32(nID.ToString(), 1);
					}
				}
			}
			oData.AddAciProperties("Batch Classes", oClasses);
			return oData;
		}

		private void UpdateLastDownloadComplete(IAcisRemoteSiteInfo oSite, string strStatus)
		{
			oSite.LastDownloadComplete = DateTime.Now;
			Execute("UPDATE AcisRemoteSite SET LastDownloadComplete = @dtmNow WHERE SiteGUID = @strSiteGUID COLLATE NOCASE",
				"dtmNow", oSite.LastDownloadComplete, "strSiteGUID", oSite.SiteGUID);
			using (KdbLog oLog = new KdbLog())
				oLog.Log(oSite.SiteName + " download complete: " + strStatus);
		}

		#endregion

		#region Transfers

		private ACITransferStatusEnum GetStatus(IACIRemoteInfo oInfo, Guid oTID)
		{
			using (TransferManager oManager = new TransferManager())
				return oManager.GetStatus(oTID, oInfo.SiteGuidString);
		}

		/// <summary>Queues the action for the worker; nFileCache is the index of the cache folder the site uploaded into.</summary>
		private ACITransferStatusEnum Queue(IACIRemoteInfo oInfo, ACIActionEnum eAction, Guid oTID, int nPriority, bool bInteractive, int nFileCache, IACIBatchRecord oBatchRec)
		{
			string[] astrCaches = new ACISData().CacheFolders;
			if (nFileCache < 0 || nFileCache >= astrCaches.Length)
				throw new ACISInternalException(this, ACIServerExceptionsEnum.InvalidCacheIdentifier, nFileCache);
			if (eAction == ACIActionEnum.ACI_ACTION_USERPROFILE_UPDATE)
			{
				lock (ACISBackgroundWorker.sm_oSyncRoot)
					ACISBackgroundWorker.sm_oSharedProfileUpdateActionQueue[oInfo.SiteGuid.ToString("B")] = oTID.ToString("B");
			}
			using (TransferManager oManager = new TransferManager())
			{
				oManager.Queue(oInfo, eAction, oTID, nPriority, bInteractive, astrCaches[nFileCache], oBatchRec);
				return oManager.GetStatus(oTID, oInfo.SiteGuidString);
			}
		}

		#endregion

		#region Batches for download

		/// <summary>The batches prepared for download that are routed to the site: batch GUID: batch name.</summary>
		private IACIProperties GetBatchesToDownload(IAcisRemoteSiteInfo oSite)
		{
			ACIProperties oBatches = new ACIProperties();
			IKdoRecordset oRs = Query("SELECT b.BatchGUID AS BatchGUID, b.BatchName AS BatchName FROM AcisCBatchDownload d " +
				"JOIN BatchCatalog b ON b.ExternalBatchID = d.ExternalBatchID WHERE d.DownloadState = @nState AND EXISTS " +
				"(SELECT 1 FROM AcisBatchRouting r WHERE r.ExternalBatchID = b.ExternalBatchID AND r.SiteGUID = @strSiteGUID COLLATE NOCASE) " +
				"ORDER BY b.Priority, b.ExternalBatchID",
				"nState", (int)InProgressStateEnum.ReadyForDownload, "strSiteGUID", oSite.SiteGUID);
			for (; !oRs.EOF; oRs.MoveNext())
				oBatches.AddString(oRs.get_FieldValueString("BatchGUID"), oRs.get_FieldValueString("BatchName"));
			oRs.Close();
			return oBatches;
		}

		/// <summary>
		/// The batch's properties: "BatchGUID", "BatchName", "ClassName", "ExternalBatchID", "Priority", "BatchDefGUID",
		/// "DownloadState" and "Folder" (its download folder, relative to the server folder); with the setup data also
		/// "BatchProperties" (the folder's BatchProperties.xml).
		/// </summary>
		private IACIProperties GetBatchProperties(string strBatchGUID, bool bWantSetupData)
		{
			IKdoRecordset oRs = Query("SELECT b.BatchGUID AS BatchGUID, b.ExternalBatchID AS ExternalBatchID, b.BatchName AS BatchName, b.ClassName AS ClassName, " +
				"b.Priority AS Priority, IFNULL(d.BatchDefGUID, '') AS BatchDefGUID, IFNULL(x.DownloadState, 0) AS DownloadState " +
				"FROM BatchCatalog b LEFT JOIN BatchDef d ON d.BatchDefID = b.BatchDefID LEFT JOIN AcisCBatchDownload x " +
				"ON x.ExternalBatchID = b.ExternalBatchID WHERE b.BatchGUID = @strBatchGUID COLLATE NOCASE", "strBatchGUID", strBatchGUID);
			try
			{
				if (oRs.EOF)
					throw new ACISInternalException(this, ACIServerExceptionsEnum.FileNotFound, strBatchGUID);
				// the catalog's spelling: it names the download folder
				strBatchGUID = oRs.get_FieldValueString("BatchGUID");
				ACIProperties oProperties = new ACIProperties();
				oProperties.AddString("BatchGUID", strBatchGUID);
				oProperties.AddString("BatchName", oRs.get_FieldValueString("BatchName"));
				oProperties.AddString("ClassName", oRs.get_FieldValueString("ClassName"));
				oProperties.AddInt32("ExternalBatchID", oRs.get_FieldValueLong("ExternalBatchID"));
				oProperties.AddInt32("Priority", oRs.get_FieldValueLong("Priority"));
				oProperties.AddString("BatchDefGUID", oRs.get_FieldValueString("BatchDefGUID"));
				oProperties.AddInt32("DownloadState", oRs.get_FieldValueLong("DownloadState"));
				string strFolder = Path.Combine(ACISData.AscentBatchDBFolder, strBatchGUID);
				oProperties.AddString("Folder", strFolder.Substring(AscentInfo.ServerPath.TrimEnd(Path.DirectorySeparatorChar).Length + 1));
				string strProperties = Path.Combine(strFolder, "BatchProperties.xml");
				if (bWantSetupData && File.Exists(strProperties))
					oProperties.AddString("BatchProperties", File.ReadAllText(strProperties));
				return oProperties;
			}
			finally
			{
				oRs.Close();
			}
		}

		private void UpdateBatchDownloadStatus(IACIRemoteInfo oInfo, string strBatchGUID, InProgressStateEnum eStatus)
		{
			if (eStatus == InProgressStateEnum.Downloading)
			{
				using (TransferManager oManager = new TransferManager())
					oManager.UpdateDownloadStarted(oInfo);
			}
			Execute("UPDATE AcisCBatchDownload SET DownloadState = @nState WHERE BatchGUID = @strBatchGUID COLLATE NOCASE",
				"nState", (int)eStatus, "strBatchGUID", strBatchGUID);
		}

		private bool HasPublishedBatchDef(string strBatchDefGUID)
		{
			IKdoRecordset oRs = Query("SELECT COUNT(*) AS Defs FROM BatchDef WHERE BatchDefGUID = @strGUID COLLATE NOCASE AND PublishedBatchDefID <> 0",
				"strGUID", strBatchDefGUID);
			bool bPublished = oRs.get_FieldValueLong("Defs") > 0;
			oRs.Close();
			return bPublished;
		}

		#endregion

		#region Helpers

		/// <summary>Runs a query with its parameters (name, value, ...) on a connection of its own.</summary>
		private static IKdoRecordset Query(string strSQL, params object[] aoParameters)
		{
			IKdoDatabase oDatabase = ACISData.OpenNewKdoDatabase();
			using (new KcDatabase(ref oDatabase))
			{
				try
				{
					IKdoCommand oCommand = oDatabase.GetNewCommand(strSQL, CommandType.KdoCmdText);
					for (int i = 0; i + 1 < aoParameters.Length; i += 2)
						oCommand.AddParameter((string)aoParameters[i], aoParameters[i + 1], 0, ParameterType.KdoParameterInput);
					return oCommand.OpenRecordset();
				}
				finally
				{
					oDatabase.Close();
				}
			}
		}

		private static void Execute(string strSQL, params object[] aoParameters)
		{
			Query(strSQL, aoParameters).Close();
		}

		#endregion
	}
}
