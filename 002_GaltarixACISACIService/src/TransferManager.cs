using System;
using System.Collections;
using System.Runtime.InteropServices;

using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Log;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACIServer;
using Galtarix.IKdoLib;
using Galtarix.DBCopy;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// This class manages the communications between the various ACIS services and
	/// the central transfer manager database.
	/// Before dequeuing a transfer, this class checks for stale locks, repairs them and rolls
	/// back the associated pending commands.
	/// If there is an exception during this process, an error message is logged.
	/// </summary>
	public class TransferManager : IDisposable 
	{
		private const int cm_nRetryCount = 60;
		private const int cm_nRetryDelay = 100;
		private const int cm_nAbandonedRetryCount = 0;
		private const int cm_nAbandonedRetryDelay = 0;

		/// <summary>
		/// Maps an action enum onto a database integer value.
		/// </summary>
		private static IDictionary sm_oDBAction;

		/// <summary>
		/// Reverse map of sm_oDBAction.
		/// </summary>
		private static IDictionary sm_oEnumAction;
		private IKdoDatabase m_oDatabase;

		// The following 2 variables are set so that when it is time to log
		// a message about which TID went into error, this information can be
		// retrieved off the critical section for better performance
		// when multiple threads are running.

		private System.Guid m_oErrorGUID;
		private string m_strErrorDescription;
		private IKdoSemaphore m_oInProgressLock;

		public TransferManager()
		{
			if (!sm_bInitialized)
			{
				lock (sm_oLock)
				{
					if (!sm_bInitialized)
					{
						sm_oDBAction = new Hashtable();
						sm_oDBAction.Add(ACIActionEnum.ACIAction_BatchSourceCat, 90);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_ACFile, 100);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_ADCfgSection, 200);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_RelStartup, 300);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_Macro, 350);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_Station, 400);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_StorageDevDef, 500);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_WorkFlow, 600);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_CustomDocFile, 700);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_RemoteDeletion, 800);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_RuntimeBatchCat, 850);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_PDBFile, 900);
						sm_oDBAction.Add(ACIActionEnum.ACIAction_FieldNavFile, 950);

						// Make reverse action map.
						sm_oEnumAction = new Hashtable(sm_oDBAction.Count);
						IDictionaryEnumerator oActions = sm_oDBAction.GetEnumerator();
						while (oActions.MoveNext())
						{
							sm_oEnumAction.Add(oActions.Value, oActions.Key);
						}

						sm_bInitialized = true;
					}
				}
			}
		}

		#region IDisposable members

		public void Dispose()
		{
			using (KdbLog oLog = new KdbLog())
			{
				if (m_oInProgressLock != null)
				{
					if (m_oInProgressLock.IsSeized)
					{
						m_oInProgressLock.Relinquish();
					}
					if (Marshal.IsComObject(m_oInProgressLock)) Marshal.ReleaseComObject(m_oInProgressLock);
					m_oInProgressLock = null;
				}

				if (m_oDatabase != null)
				{
					// Roll back possible transaction to clean things up.
					if (m_oDatabase.IsInTransaction)
					{
						try
						{
							m_oDatabase.RollbackTransaction();
						}
						catch (Exception oException)
						{
							ACIServerLog.LogError(oException, oLog, null);
						}
					}
					// Close the database.
					if (m_oDatabase.IsOpen)
					{
						try
						{
							m_oDatabase.Close();
						}
						catch (Exception oException)
						{
							ACIServerLog.LogError(oException, oLog, null);
						}
					}
					if (Marshal.IsComObject(m_oDatabase)) Marshal.ReleaseComObject(m_oDatabase);
					m_oDatabase = null;
				}
			}
		}

		#endregion
		#region Public functions

		/// <summary>
		/// Gets a new, unique transfer ID from the shared database.
		/// </summary>
		/// <returns>A unique transfer ID.</returns>
		public int GetNew()
		{
			IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procGetNextAcisCTransferID", CommandType.KdoCmdProcedure);
			using (new KcCommand(ref oCommand))
			{
				KdoParameter oOutputValue = oCommand.AddParameter("lNextAcisCTransferID", 0, 0, ParameterType.KdoParameterOutput);
				using (new KcParameter(ref oOutputValue))
				{
					oCommand.Execute();
					return (int) oCommand.get_ParameterValue(0);
				}
			}
		}

		public ACITransferStatusEnum GetStatus(System.Guid oTransferGuid, string strSiteGUID)
		{
			try
			{
				// GetAcisCTransfer also checks to see if replication has occurred.
				// If replication has occurred, TStatus will be returned as ACICTransferStatusEnum.ACICTransferStatusEnum_Complete.
				IKdoRecordset oRs = UpdateStatusIfReplicationCompleted(oTransferGuid, strSiteGUID);

				using (new KcRecordset(ref oRs))
				{
					m_oErrorGUID = oTransferGuid;
					m_strErrorDescription = oRs.get_FieldValueString("ErrorDescription");
					ACITransferStatusEnum eStatus = (ACITransferStatusEnum)oRs.get_FieldValueLong("TStatus");
					oRs.Close();
					return eStatus;
				}
			}
			catch (ACISInternalException eException)
			{
				if (eException.Error == (int) ACIServerExceptionsEnum.ACISIntExceptTIDNotFound)
				{
					// Import and Export: In NT fault tolerance cluster situations, this can happen if there was a failover.
					// Ok for export to abort this transfer in that case.
					// Ok for import to keep copying files until SetComplete or SetError gets called.
					return ACITransferStatusEnum.ACITransferStatus_NotFound;
				}
				else
				{
					throw;
				}
			}
		}

		public void Queue(IACIRemoteInfo oInfo, ACIActionEnum eAction, 
			System.Guid oTransferGUID, int nPriority, bool bInteractive, string strFileCache,
			IACIBatchRecord oBatchRec)
		{
			IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procQueueAcisTransfer2", CommandType.KdoCmdProcedure);
			using (new KcCommand(ref oCommand))
			{
				KdoParameter oTID = oCommand.AddParameter("strTID", oTransferGUID.ToString ("B"), 38, ParameterType.KdoParameterInput);
				KdoParameter oActionOrder = oCommand.AddParameter("lActionOrder", DbAction (eAction), 0, ParameterType.KdoParameterInput);
				KdoParameter oPriority = oCommand.AddParameter("lPriority", nPriority, 0, ParameterType.KdoParameterInput);
				KdoParameter oInteractive = oCommand.AddParameter("bInteractive", bInteractive, 0, ParameterType.KdoParameterInput);
				KdoParameter oSiteName = oCommand.AddParameter("strSiteName", oInfo.SiteName, 32, ParameterType.KdoParameterInput);
				KdoParameter oSiteGUID = oCommand.AddParameter("strSiteGUID", oInfo.SiteGuid.ToString ("B"), 38, ParameterType.KdoParameterInput);
				KdoParameter oSiteID = oCommand.AddParameter("lSiteID", oInfo.SiteID, 0, ParameterType.KdoParameterInput);
				KdoParameter oStationID = oCommand.AddParameter("strStationID", oInfo.StationID, 32, ParameterType.KdoParameterInput);
				KdoParameter oACVersion = oCommand.AddParameter("strACVersion", oInfo.ACVersion, 45, ParameterType.KdoParameterInput);
				KdoParameter oDatabaseVersion = oCommand.AddParameter("lBatchDBVersion", oInfo.BatchSchemaVersion, 0, ParameterType.KdoParameterInput);
				KdoParameter oCatDatabaseVersion = oCommand.AddParameter("lBatchCatDBVersion", oInfo.BatchCatSchemaVersion, 0, ParameterType.KdoParameterInput);
				KdoParameter oCultureInfo = oCommand.AddParameter("strCultureName", oInfo.CultureName, 254, ParameterType.KdoParameterInput);
				KdoParameter oFileCache = oCommand.AddParameter("strFileCache", strFileCache, 254, ParameterType.KdoParameterInput);
				using (new KcParameter(ref oTID))
				using (new KcParameter(ref oActionOrder))
				using (new KcParameter(ref oPriority))
				using (new KcParameter(ref oInteractive))
				using (new KcParameter(ref oSiteName))
				using (new KcParameter(ref oSiteGUID))
				using (new KcParameter(ref oSiteID))
				using (new KcParameter(ref oStationID))
				using (new KcParameter(ref oACVersion))
				using (new KcParameter(ref oDatabaseVersion))
				using (new KcParameter(ref oCatDatabaseVersion))
				using (new KcParameter(ref oCultureInfo))
				using (new KcParameter(ref oFileCache))
				{
					oCommand.Execute();
				}
			}
		}

		/// <summary>
		/// The function is of great value only when multiple ACIService components are running.
		/// This will be the case when the ACIService is running and the Export Action Center puts something
		/// in the queue of both instances.
		/// In this scanario, only one instance will get granted the lock and proceed with the transfer.
		/// All other instances will block until forward cursor on AcisCTransfer is reset after the
		/// transfer has forwarded its operation to SetComplete, SetError or Delete.
		/// </summary>
		public IACIRemoteInfo Dequeue(ref ACIActionEnum eAction, ref System.Guid oTransferGUID, ref string strFileCache)
		{
			using (KdbLog oLog = new KdbLog())
			{
				// Release any abandoned semaphores before spawning any new actions.
				this.ReleaseAbandonedSemaphores();

				if (m_oInProgressLock != null)
				{
					throw new ACISInternalException(
						this,
						ACIServerExceptionsEnum.ACISIntExceptTIDNotFound,
						"Call SetError or SetComplete before dequeuing another transfer.");
				}

				try
				{
					for (int nTries=1;;nTries++)
					{
						try
						{
							return this.DequeueInternal(ref eAction, ref oTransferGUID, ref strFileCache);
						}
						catch (Exception oException)
						{
							HandleRetryException(oException, nTries);
						}
					}
				}
				catch
				{
					// Release the lock so that an exception in a previous background worker pass
					// does not leave the semaphore for that transfer in use and all further transfers blocked.
					if (m_oInProgressLock != null)
					{
						if (Marshal.IsComObject(m_oInProgressLock)) Marshal.ReleaseComObject(m_oInProgressLock);
						m_oInProgressLock = null;
					}

					throw;
				}
			}
		}

		/// <summary>
		/// Close any running transfer. This call releases the lock on a Transfer Process which is
		/// executing (therefore allowing me do access that Transfer Process from ACCT) and then resets the
		/// TransferProcess GUID to the empty string, so that we don't release the lock twice
		/// </summary>
		public void SetComplete(IACIRemoteInfo oInfo, System.Guid oTransferGUID)
		{
			FinishTransfer(oTransferGUID, oInfo.SiteGuidString, ACITransferStatusEnum.ACITransferStatus_Complete, "");
		}

		/// <summary>
		/// Mark the transfer complete with an error.
		/// </summary>
		public void SetError(IACIRemoteInfo oInfo, System.Guid oTransferGUID, string strErrorMessage)
		{
			FinishTransfer(oTransferGUID, oInfo.SiteGuidString, ACITransferStatusEnum.ACITransferStatus_Failed, strErrorMessage);
		}

		public void Delete(IACIRemoteInfo oInfo, System.Guid oTransferGUID)
		{
			using (new KdbLog())
            {
				if (m_oInProgressLock == null)
				{
					throw new ACISInternalException(
						this,
						ACIServerExceptionsEnum.ACISIntExceptTIDNotFound,
						string.Format(new ACIServiceRes().GetString("TIDNotInProgress"), oTransferGUID));
				}

				try
				{
					KdoCommand oCommand = this.GetDatabase().GetNewCommand("#", CommandType.KdoCmdText);
					using (new KcCommand(ref oCommand))
					{
						string strTID = this.GetDatabase().FormatCommandValue("AcisCTransfer", "TID", oTransferGUID.ToString("B"), oCommand);
						string strSiteGUID = this.GetDatabase().FormatCommandValue("AcisCTransfer", "SiteGUID", oInfo.SiteGuidString, oCommand);

						oCommand.Command = string.Format("DELETE FROM AcisCTransfer WHERE TID={0} AND SiteGUID={1}", strTID, strSiteGUID);
						this.GetDatabase().ExecuteCommand(oCommand);
					}
					m_oInProgressLock.Relinquish();
				}
				finally
				{
					// In NT fault tolerance configuration, this code might be called
					// to abort a transfer even though the job was not running on that node.
					m_oInProgressLock = null;
				}
			}
		}

		/// <summary>
		/// This function is here so we can log the error description in a text file
		/// after we close a TID - this is a lot better than logging to the Application
		/// EventLog because an indefinite amount of information can be associated
		/// with the problem that caused the transfer to go into error.
		/// </summary>
		public string GetErrorDescription(System.Guid oTransferGUID, string strSiteGuid)
		{
			if (oTransferGUID.CompareTo (m_oErrorGUID) == 0)
			{
				return m_strErrorDescription;
			}

			// No reason to wrap all this code into a try statement because
			// there's no guarantee we can record the error in Application Event Log.
			// We can only record it in a text file.
			IKdoRecordset oRs = null;
			oRs = this.GetAcisCTransfer(oTransferGUID, strSiteGuid);

			using (new KcRecordset(ref oRs))
			{
				if (oRs.EOF)
				{
					ThrowNotFound(oTransferGUID);
				}

				return oRs.get_FieldValueString("ErrorDescription");
			}
		}

		public void UpdateDownloadStarted(IACIRemoteInfo oInfo)
		{
			using (KdbLog oLog = new KdbLog())
            {
				try
				{
					IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procAcisDownloadStarted", CommandType.KdoCmdProcedure);
					using (new KcCommand(ref oCommand))
					{
						IKdoParameter oSiteGUID = oCommand.AddParameter("strSiteGUID", oInfo.SiteGuid.ToString("B"), 38, ParameterType.KdoParameterInput);
						IKdoParameter oSiteName = oCommand.AddParameter("strSiteName", oInfo.SiteName, 32, ParameterType.KdoParameterInput);
						IKdoParameter oSiteID = oCommand.AddParameter("lSiteID", oInfo.SiteID, 0, ParameterType.KdoParameterInput);
						IKdoParameter oACVersion = oCommand.AddParameter("strACVersion", oInfo.ACVersion, 45, ParameterType.KdoParameterInput);
						IKdoParameter oDatabaseVersion = oCommand.AddParameter("lDatabaseVersion", oInfo.BatchSchemaVersion, 0, ParameterType.KdoParameterInput);
						using (new KcParameter(ref oSiteGUID))
						using (new KcParameter(ref oSiteName))
						using (new KcParameter(ref oSiteID))
						using (new KcParameter(ref oACVersion))
						using (new KcParameter(ref oDatabaseVersion))
						{
							oCommand.Execute();
						}
					}
				}
				catch (Exception oException)
				{
					oLog.Log(oException);
					throw;
				}
			}
		}

		/// <summary>
		/// This method either directly calls into the database if the transfer type is connected (no replication)
		/// or writes a TID in the AcisCTransfer table.  In the latter case, the message is replicated to
		/// the target site and then the target site at its leisure checks to see if it has a batch at that site
		/// that should be deleted.
		///
		/// When the replicated message is processed using No Replication transfer type,
		/// after the batch has been deleted from a site, an update of the record in the AcisCTransfer record
		/// will not work because the site is locked by the CTransferProcess in Dequeue.
		/// In this scenario, return false for the caller not to call CTransferProcess.SetStatus because
		/// a deadlock could occur; i.e., the import server could be waiting for the export server to respond
		/// with export and msi files while the export server is holding a lock for the database performing the
		/// SetStatus.
		/// </summary>
		public bool SetBatchRemotelyDeleted(IACIRemoteInfo oInfo, string strTID)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					int nActionOrder = DbAction (ACIActionEnum.ACIAction_RemoteDeletion);
					IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procAcisSetBatchRemotelyDelete", CommandType.KdoCmdProcedure);
					using (new KcCommand(ref oCommand))
					{
						IKdoParameter oTID = oCommand.AddParameter("strTID", strTID, 38, ParameterType.KdoParameterInput);
						IKdoParameter oSiteGUID = oCommand.AddParameter("strSiteGUID", oInfo.SiteGuid.ToString("B"), 38, ParameterType.KdoParameterInput);
						IKdoParameter oActionOrderNum = oCommand.AddParameter("nActionOrderNum", nActionOrder, 0, ParameterType.KdoParameterInput);
						using (new KcParameter(ref oTID))
						using (new KcParameter(ref oSiteGUID))
						using (new KcParameter(ref oActionOrderNum))
						{
							int rowAffected = oCommand.Execute(true);
							return rowAffected != 0;
						}
					}
				}
				catch (Exception oException)
				{
					oLog.Log(oException);
					throw;
				}
			}
		}
		#endregion Public functions

		private IKdoDatabase GetDatabase()
		{
			if (this.m_oDatabase == null)
			{
				this.m_oDatabase = new KdoDatabaseClass();
				m_oDatabase.ActivatePassword = "<KDB_PASSWORD>";
				m_oDatabase.Open();
			}
			return this.m_oDatabase;
		}
		private void RollbackTransaction() 
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					GetDatabase().RollbackTransaction();
				}
				catch (Exception oException)
				{
					ACIServerLog.LogError(oException, oLog, null);
				}
			}
		}

		/// <summary>
		/// Called from ACCT depending if the transfer type is connected or disconnected.
		/// Caller wants to commit the following:
		/// Status
		/// </summary>
		public void FinishTransfer(System.Guid oTransferGuid, string strSiteGuid,  ACITransferStatusEnum eStatus, string strErrorMessage)
		{
			using (KdbLog oLog = new KdbLog())
			{
				if (m_oInProgressLock == null)
				{
					throw new ACISInternalException(
						this,
						ACIServerExceptionsEnum.ACISIntExceptTIDNotFound,
						string.Format(new ACIServiceRes().GetString("TIDNotInProgress"), oTransferGuid));
				}
				try
				{
					for (int nTries=1;;nTries++)
					{
						try
						{
							FinishTransferInternal(oTransferGuid, strSiteGuid, eStatus, strErrorMessage);
							return;
						}
						catch (Exception oException)
						{
							HandleRetryException(oException, nTries);
						}
					}
				}
				catch (Exception oException)
				{
					oLog.Log(oException);
					throw;
				}
				finally
				{
					m_oInProgressLock = null;
				}
			}
		}

		public void ReleaseLock()
		{
			if (m_oInProgressLock != null)
			{
				try
				{
					if (m_oInProgressLock.IsSeized)
					{
						m_oInProgressLock.Relinquish();
					}
					if (Marshal.IsComObject(m_oInProgressLock)) Marshal.ReleaseComObject(m_oInProgressLock);
				}
				finally
				{
					m_oInProgressLock = null;
				}
			}
		}

		private void FinishTransferInternal(System.Guid oTransferGuid, string strSiteGuid,  ACITransferStatusEnum eStatus, string strErrorMessage)
		{
			this.GetDatabase().BeginTransactionWithoutRetries();
			try
			{
				UpdateStatus(oTransferGuid, strSiteGuid, eStatus, strErrorMessage, false);
				this.GetDatabase().CommitTransaction();
				m_oInProgressLock.Relinquish();
			}
			catch (Exception)
			{
				if (this.GetDatabase().IsInTransaction)
				{
					RollbackTransaction();
				}
				throw;
			}
		}

		private IKdoRecordset UpdateStatus(System.Guid oTransferGuid, string strSiteGuid,  ACITransferStatusEnum eStatus, string strErrorMessage, bool bWantReturn)
		{
			using (new KdbLog())
			{
				IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procSetAcisCTransferStatus", CommandType.KdoCmdProcedure);
				using (new KcCommand(ref oCommand))
				{
					// The transfer record does not disappear in replication-type transfer models, which is good.
					KdoParameter oTID = oCommand.AddParameter("strTID", oTransferGuid.ToString("B"), 38, ParameterType.KdoParameterInput);
					KdoParameter oStatus = oCommand.AddParameter("nTStatus", (int)eStatus, 0, ParameterType.KdoParameterInput);
					KdoParameter oError = oCommand.AddParameter("strError", strErrorMessage, 400, ParameterType.KdoParameterInput);
					KdoParameter oWantReturn = oCommand.AddParameter("bWantReturn", bWantReturn, 0, ParameterType.KdoParameterInput);
					KdoParameter oSiteGuid = oCommand.AddParameter("strSiteGUID", strSiteGuid, 38, ParameterType.KdoParameterInput);
					KdoParameter oCleanupTimer = oCommand.AddParameter("nDelayTime", (int)ACISData.ReplicationSetting.Delay.TotalMinutes, 0, ParameterType.KdoParameterInput);
					using (new KcParameter(ref oTID))
					using (new KcParameter(ref oStatus))
					using (new KcParameter(ref oError))
					using (new KcParameter(ref oWantReturn))
					using (new KcParameter(ref oSiteGuid))
					using (new KcParameter(ref oCleanupTimer))
					{
						IKdoRecordset oRs = oCommand.OpenRecordset();
						if (bWantReturn && oRs.EOF)
						{
							oRs.Close();
							if (Marshal.IsComObject(oRs)) Marshal.ReleaseComObject(oRs);
							oRs = null;
							ThrowNotFound(oTransferGuid);
						}

						return oRs;
					}
				}
			}
		}

		private static ACIActionEnum EnumAction(int nAction)
		{
			return (ACIActionEnum) sm_oEnumAction[nAction];
		}

		private static int DbAction(ACIActionEnum eAction)
		{
			return (int) sm_oDBAction[eAction];
		}

		/// <summary>
		/// Called before processing a TID to clean up after other transfer processes of which some might
		/// have terminated unexpectedly.
		/// </summary>
		private void ReleaseAbandonedSemaphores()
		{
			using (KdbLog oLog = new KdbLog())
            {
                // Get the collection of abandoned semaphores to release.
                // ArrayList instead of StringCollection because that's what the db call returns.
                ArrayList oAbandonedSemaphores = new ArrayList();
                
                int nCount = GetDatabase().AbandonedSemaphoreCount [SemaphoreType.KdoSemap_AcisCTransfer];
                for (int nIndex = 0; nIndex < nCount; nIndex++)
                {
					oAbandonedSemaphores.Add(GetDatabase().AbandonedSemaphore [nIndex]);
                }

				foreach (string strSemaphoreName in oAbandonedSemaphores)
                {
					TIDSemaphoreName oTIDSemaphoreName = new TIDSemaphoreName(strSemaphoreName);
					try
					{
						ReleaseAbandonedSemaphore(oTIDSemaphoreName);
					}
					catch (Exception oException)
					{
						oLog.Log(oException);
						ACIServerLog.LogError(oException, oLog, null, oTIDSemaphoreName.TID);
					}
				}
			}
		}

		private void ReleaseAbandonedSemaphore(TIDSemaphoreName oTIDSemaphoreName)
		{
			using (new KdbLog())
			{
				IACIRemoteInfo oInfo = null;

				try
				{
					IKdoRecordset oRs = null;
					// Try and lock the semaphore, which we do in order to guarantee
					// that no-one is currently performing actions on this transfer.  We get an
					// exception if the semaphore was not "abandoned" - which means if its
					// tracked process was killed.
					oRs = LockAbandonedSemaphore(oTIDSemaphoreName);

					// The semaphore is ours, now if the exception didn't occur then
					// the record might have been deleted (if user chose to clean up while
					// transfer was running) so we check the data received back to see if its valid.
					using (new KcRecordset(ref oRs))
					{
						if (oRs != null && ! oRs.EOF)
						{
							// The transfer is "locked" at this point - meaning the SiteGUID and TID
							// keys are both ours to use.

							// Only a transfer that was still running gets cleaned up.
							ACITransferStatusEnum eStatus = (ACITransferStatusEnum)oRs.get_FieldValueLong("TStatus");
							if (eStatus == ACITransferStatusEnum.ACITransferStatus_Running)
							{
								oInfo = BuildRemoteInfo(oRs);

								// Execute the cleanup action:
								CleanupFromAction(oInfo, oRs, oTIDSemaphoreName.TID);

								SetError(oInfo, oTIDSemaphoreName.TID, 
									string.Format(new ACIServiceRes().GetString((int)ACIServerExceptionsEnum.WarningServerCrashed), oTIDSemaphoreName.TID));
							}
						}
					}
				}
				finally
				{
					// We always release the semaphore so that the rest of the TIDs can process!
					try
					{
						if (m_oInProgressLock != null)
						{
							m_oInProgressLock.Relinquish();
						}
					}
					catch
					{
						// We don't care if this fails because all that would mean is that
						// it was already relinquished.  This allows us to call ReleaseAbandonedSemaphore
						// in a for loop safely (to relinquish all of them) without knowing whether
						// m_oInProgressLock was actually assigned or not.
					}
					m_oInProgressLock = null;
				}
			}
		}

		/// <summary>
		/// Acquires exclusive lock on sempaphore.  Any errors are resolved and thrown as an exception, and then
		/// we make sure to null out the KDB semaphore object we're using.
		/// </summary>
		private IKdoRecordset LockAbandonedSemaphore(TIDSemaphoreName oTIDSemaphoreName)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					if (m_oInProgressLock != null)
					{
						throw new ACISInternalException(
							this,
							ACIServerExceptionsEnum.ACISIntExceptTIDNotFound,
							"Call SetError or SetComplete before locking another transfer.");
					}

					for (int nTries=1;;nTries++)
					{
						try
						{
							return LockAbandonedSemaphoreInternal(oTIDSemaphoreName);
						}
						catch (Exception oException)
						{
							HandleRetryException(oException, nTries);
						}
					}
				}
				catch (Exception oException)
				{
					m_oInProgressLock = null;
					try
					{
						ACIServerLog.LogError(oException, oLog, null);
					}
					catch{}
					throw;
				}
			}
		}

		private IKdoRecordset LockAbandonedSemaphoreInternal(TIDSemaphoreName oTIDSemaphoreName)
		{
			try
			{
				m_oInProgressLock = this.GetDatabase().GetSemaphore(SemaphoreType.KdoSemap_AcisCTransfer, oTIDSemaphoreName.Name);
				m_oInProgressLock.Seize(true, 0, 0);

				IKdoRecordset oRs = GetAcisCTransfer(oTIDSemaphoreName.TID, oTIDSemaphoreName.SiteGUID.ToString("B"), false);
				return oRs;
			}
			catch (Exception)
			{
				if (m_oInProgressLock != null && m_oInProgressLock.IsSeized)
				{
					m_oInProgressLock.Relinquish();
				}
				throw;
			}
		}

		private IACIRemoteInfo BuildRemoteInfo(IKdoRecordset oRs)
		{
			string strSiteName = oRs.get_FieldValueString("SiteName");
			string strSiteGuid = oRs.get_FieldValueString("SiteGUID");
			string strStationID = oRs.get_FieldValueString("StationID");
			string strACVersion = oRs.get_FieldValueString("ACVersion");
			string strCultureInfo = oRs.get_FieldValueString("CultureName");

			return new ACIRemoteInfo(strSiteName, new Guid(strSiteGuid), oRs.get_FieldValueLong("SiteID"),
				strStationID, strACVersion, oRs.get_FieldValueLong("BatchDBVersion"), oRs.get_FieldValueLong("BatchCatDBVersion"),
				strCultureInfo);
		}

		/// <summary>
		/// Cleans up after the action of an abandoned transfer.
		/// </summary>
		private void CleanupFromAction(IACIRemoteInfo oInfo, IKdoRecordset oRs, System.Guid oAbandonedTID)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					ACIActionEnum eAction = EnumAction(oRs.get_FieldValueLong("ActionOrderNum"));
					if (eAction == ACIActionEnum.ACIAction_ACFile)
					{
						string strFileCache = oRs.get_FieldValueString("FileCache");
						string strPath = ACISBackgroundWorker.GetTransferFolder(oInfo, oAbandonedTID, strFileCache);

						Server oServer = new Server();
						try
						{
							string strACVersion = oRs.get_FieldValueString("ACVersion");
							oServer.CleanupAction(oAbandonedTID.ToString("B"), (int)EnumAction(oRs.get_FieldValueLong("ActionOrderNum")), strACVersion, strPath);
							// Don't let the event log logging here change the error message that will be
							// written to the database and which means something much more important.
							try
							{
								if (oServer.ErrorMsg.Length > 0)
								{
									ACIServerLog.LogError(new ACISInternalException(this, ACIServerExceptionsEnum.ACISIntExceptTIDNotFound, oServer.ErrorMsg),
										oLog,
										oInfo,
										oAbandonedTID);
								}
							}
							catch(Exception)
							{}
						}
						finally
						{
							oServer.Dispose();
						}
					}
				}
				catch (Exception oException)
				{
					try
					{
						ACIServerLog.LogError(oException, oLog, oInfo, oAbandonedTID);
					}
					catch (Exception)
					{
					}
				}
			}
		}

		private KdoRecordset GetAcisCTransfer(System.Guid oTransferGUID, string strSiteGUID)
		{
			return GetAcisCTransfer(oTransferGUID, strSiteGUID, true);
		}

		private KdoRecordset GetAcisCTransfer(System.Guid oTransferGUID, string strSiteGUID, bool bRequiredRecord)
		{
			KdoCommand oCommand = this.GetDatabase().GetNewCommand("procGetAcisCTransfer", CommandType.KdoCmdProcedure);
			using (new KcCommand(ref oCommand))
			{
				KdoParameter oTID = oCommand.AddParameter("strTID", oTransferGUID.ToString("B"), 38, ParameterType.KdoParameterInput);
				KdoParameter oSiteGUID = oCommand.AddParameter("strSiteGUID", strSiteGUID, 38, ParameterType.KdoParameterInput);
				using (new KcParameter(ref oTID))
				using (new KcParameter(ref oSiteGUID))
				{
					KdoRecordset oRs = oCommand.OpenRecordset();
					if (oRs.EOF)
					{
						oRs.Close();
						if (Marshal.IsComObject(oRs)) Marshal.ReleaseComObject(oRs);
						oRs = null;
						if (bRequiredRecord)
                        {
                            ThrowNotFound(oTransferGUID);
                        }
					}
					return oRs;
				}
			}
		}

		private void ThrowNotFound(System.Guid oTransferGUID)
		{
			// This gets thrown back to ITransferProcess.Watchdog, which in turn catches it for detecting
			// that its sleeping thread was screwed up.
			string strResource = new ACIServiceRes().GetString("TIDNotFound");
			string strErrorMessage = string.Format(strResource, oTransferGUID);
			throw new ACISInternalException(
				this, ACIServerExceptionsEnum.ACISIntExceptTIDNotFound, strErrorMessage);
		}

		private IACIRemoteInfo DequeueInternal(ref ACIActionEnum eAction, ref System.Guid oTransferGUID, ref string strFileCache)
		{
			try
			{
				IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procDequeueAcisTransferXLock2", CommandType.KdoCmdProcedure);
				using (new KcCommand(ref oCommand))
				{
					// Try to get the next TID in the queue.
					KdoParameter oComputer = oCommand.AddParameter("strComputerName", @"\\" + System.Environment.MachineName + @"\", 67, ParameterType.KdoParameterInput);
					KdoParameter oLock = oCommand.AddParameter("strLockID", System.Guid.NewGuid().ToString("B"), 38, ParameterType.KdoParameterInput);
					KdoParameter oTID = oCommand.AddParameter("strTID", string.Empty, 38, ParameterType.KdoParameterOutput);
					KdoParameter oSiteName = oCommand.AddParameter("strSiteName", string.Empty, 32, ParameterType.KdoParameterOutput);
					KdoParameter oSiteGUID = oCommand.AddParameter("strSiteGUID", string.Empty, 38, ParameterType.KdoParameterOutput);
					KdoParameter oSiteID = oCommand.AddParameter("lSiteID", 0, 0, ParameterType.KdoParameterOutput);
					KdoParameter oACVersion = oCommand.AddParameter("strACVersion", string.Empty, 45, ParameterType.KdoParameterOutput);
					KdoParameter oBatchDBVersion = oCommand.AddParameter("lBatchDBVersion", 0, 0, ParameterType.KdoParameterOutput);
					KdoParameter oBatchCatVersion = oCommand.AddParameter("lBatchCatDBVersion", 0, 0, ParameterType.KdoParameterOutput);
					KdoParameter oCultureInfo = oCommand.AddParameter("strCultureName", string.Empty, 254, ParameterType.KdoParameterOutput);
					KdoParameter oActionOrderNum = oCommand.AddParameter("lActionOrderNum", 0, 0, ParameterType.KdoParameterOutput);
					KdoParameter oFileCache = oCommand.AddParameter("strFileCache", string.Empty, 254, ParameterType.KdoParameterOutput);
					KdoParameter oStationID = oCommand.AddParameter("strStationID", string.Empty, 32, ParameterType.KdoParameterOutput);
					using (new KcParameter(ref oComputer))
					using (new KcParameter(ref oLock))
					using (new KcParameter(ref oTID))
					using (new KcParameter(ref oSiteName))
					using (new KcParameter(ref oSiteGUID))
					using (new KcParameter(ref oSiteID))
					using (new KcParameter(ref oACVersion))
					using (new KcParameter(ref oBatchDBVersion))
					using (new KcParameter(ref oBatchCatVersion))
					using (new KcParameter(ref oCultureInfo))
					using (new KcParameter(ref oActionOrderNum))
					using (new KcParameter(ref oFileCache))
					using (new KcParameter(ref oStationID))
					{
						GetDatabase().BeginTransactionWithoutPartialFlush(true);
						oCommand.Execute();
						GetDatabase().CommitTransaction();

						// Stop if there are no TIDs in the queue.
						if (string.IsNullOrEmpty(TransferManagerHelper.ToSafeString(oTID.Value)))
							return null;

						// Setup our output parameters in managed space.
						string strTID = TransferManagerHelper.ToSafeString(oTID.Value);

						oTransferGUID = new Guid(strTID);

						string strSiteGUID = TransferManagerHelper.ToSafeString ( oSiteGUID.Value );
						string strCTransferLockID = TransferManagerHelper.ToSafeString ( oLock.Value );

						// The transfer is "locked" at this point - meaning the SiteGUID and TID
						// keys are both ours to use.  The LockID associated with this transfer is
						// in strCTransferLockID.
						m_oInProgressLock = this.GetDatabase().GetSemaphore(SemaphoreType.KdoSemap_AcisCTransfer, strTID + strSiteGUID);
						m_oInProgressLock.Attach(strCTransferLockID);

						strFileCache = TransferManagerHelper.ToSafeString ( oFileCache.Value );

						string strSiteName = TransferManagerHelper.ToSafeString ( oSiteName.Value );
						int nSiteID = (int) (oSiteID.Value == null ? 0 : oSiteID.Value);
						string strACVersion = TransferManagerHelper.ToSafeString ( oACVersion.Value );
						int nBatchDBVersion = (int) (oBatchDBVersion.Value == null ? 0 : oBatchDBVersion.Value);
						int nBatchCatDBVersion = (int) (oBatchCatVersion.Value == null ? 0 : oBatchCatVersion.Value);
						string strCultureName = TransferManagerHelper.ToSafeString ( oCultureInfo.Value );
						string strStationID = TransferManagerHelper.ToSafeString ( oStationID.Value );

						IACIRemoteInfo oInfo = new ACIRemoteInfo(
							strSiteName, new Guid(strSiteGUID), nSiteID,
							strStationID, strACVersion, nBatchDBVersion, nBatchCatDBVersion,
							strCultureName);

						eAction = EnumAction((int) oActionOrderNum.Value);

						return oInfo;
					}
				}
			}
			catch (Exception oException)
			{
				try
				{
					if (this.GetDatabase().IsInTransaction)
					{
						this.GetDatabase().RollbackTransaction();
					}
					if (m_oInProgressLock.IsSeized)
					{
						m_oInProgressLock.Relinquish();
					}
				}
				catch {}

				using (KdbLog oLog = new KdbLog())
				{
					ACIServerLog.LogError(oException, oLog, null);
				}
				throw;
			}
		}

		/// <summary>
		/// Throws the exception if it cannot be retried.  Returns if it should be retried.
		/// </summary>
		private void HandleRetryException(Exception oException, int nTries)
		{
			// add because ACISTranslation or possibly the server are causing this, not
			// specifically that we need to retry.  If we bail, amtsrvr will be able to do the same thing
			// we're going to do, which is simply log an error in an orderly manner.
			DorvolinException oDorvolinException = oException is DorvolinException ? (DorvolinException) oException : new ACISInternalException(oException);
			int nError = oDorvolinException.Error & 0xffff;
			if (nError != 3566 || nTries >= 2)
			{
				throw oDorvolinException;
			}
		}

		private IKdoRecordset UpdateStatusIfReplicationCompleted(System.Guid oTransferGuid, string strSiteGUID)
		{
			IKdoCommand oCommand = this.GetDatabase().GetNewCommand("procUpdateStatusReplication", CommandType.KdoCmdProcedure);
			using (new KcCommand(ref oCommand))
			{
				KdoParameter oTID = oCommand.AddParameter("strTID", oTransferGuid.ToString("B"), 38, ParameterType.KdoParameterInput);
				KdoParameter oSiteGuid = oCommand.AddParameter("strSiteGUID", strSiteGUID, 38, ParameterType.KdoParameterInput);
				KdoParameter oExistingStatus = oCommand.AddParameter("nExistingStatus", ACITransferStatusEnum.ACITransferStatus_Cleanup, 0, ParameterType.KdoParameterInput);
				KdoParameter oNewStatus = oCommand.AddParameter("nNewStatus", ACITransferStatusEnum.ACITransferStatus_Complete, 0, ParameterType.KdoParameterInput);
				using (new KcParameter(ref oTID))
				using (new KcParameter(ref oSiteGuid))
				using (new KcParameter(ref oExistingStatus))
				using (new KcParameter(ref oNewStatus))
				{
					IKdoRecordset oRs = oCommand.OpenRecordset();
					if (oRs.EOF)
					{
						oRs.Close();
						if (Marshal.IsComObject(oRs)) Marshal.ReleaseComObject(oRs);
						oRs = null;
						ThrowNotFound(oTransferGuid);
					}

					return oRs;
				}
			}
		}

		private static object sm_oLock = new object();
		private static bool sm_bInitialized = false;
	}
}
