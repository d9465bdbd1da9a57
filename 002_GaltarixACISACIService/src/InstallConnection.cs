/*
 * Receives installation or upgrade data over .NET Remoting and writes it into the database through
 * one static connection that every instance shares. BeginTransaction opens or reuses that
 * connection, starts a transaction and resets the next-transfer-ID counter to 1. WriteAciData
 * sends each named data set to a writer, and WriteTransfer raises the counter past every TID it
 * stores. CommitTransaction saves the counter through a stored procedure, commits and drops the
 * connection. Polling times and remote modules go to the system profile instead, and need no
 * transaction in progress; TableRecordCount and CheckServiceForErrors use their own short-lived
 * checks.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;
using System.Security;
using System.Resources;
using System.Runtime.InteropServices;
using System.Collections.Specialized;
using System.IO;
using System.Security.Principal;

using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Xml;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACConfiguration;
using Galtarix.IKdoLib;
using Galtarix.DBCopy;

namespace Galtarix.ACIS.ACIService
{
    public class InstallConnection : MarshalByRefObject, ISponsor, IACIServerInstall, IDisposable
    {
		#region Private Variables

        /// <summary>
        /// Charater used to idenitfy days in a period.
        /// </summary>
        private const char cm_cPeriodDays = 'D';
        /// <summary>
        /// Character used to identify hours in a period.
        /// </summary>
        private const char cm_cPeriodHours = 'H';
        /// <summary>
        /// Character used to identify minutes in a period.
        /// </summary>
        private const char cm_cPeriodMinutes = 'M';

        /// <summary>
        /// Static connection shared by every instance and every remote call; null means no session.
        /// BeginTransaction sets it, and CommitTransaction, RollbackTransaction, Dispose and
        /// TableRecordCount set it back to null.
        /// </summary>
        private static IKdoDatabase sm_oDb = null;
        /// <summary>
        /// Lowest transfer ID the database may hand out next. It is reset to 1 by BeginTransaction,
        /// raised by WriteTransfer to one more than the largest TID written, and passed to the
        /// stored procedure in CommitTransaction.
        /// </summary>
        private static int sm_nNextTransferID;

		#endregion

		#region IDisposable Members

		/// <summary>
		/// Because the connection is static, disposing any instance rolls back and closes the
		/// session for all of them. Errors are logged and not rethrown.
		/// </summary>
		public void Dispose()
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
                    if (sm_oDb != null)
					{
						if (sm_oDb.IsInTransaction)
							sm_oDb.RollbackTransaction();
						if (sm_oDb.IsOpen)
							sm_oDb.Close();
						sm_oDb = null;
					}
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
				}
			}
		}

		#endregion

		#region ISponsor Members

		/// <summary>
		/// Only a lease still in its Initial state can be configured: 10 minutes initial and
		/// per-call renewal, 60 minutes for a sponsor to answer, with this object registered as its
		/// own sponsor.
		/// </summary>
		public override Object InitializeLifetimeService()
		{
			ILease oLease = (ILease)base.InitializeLifetimeService();
			if (oLease.CurrentState == LeaseState.Initial)
			{
				TimeSpan oSpan = TimeSpan.FromMinutes(10);

				oLease.InitialLeaseTime = oSpan;
				oLease.RenewOnCallTime = oSpan;
				oLease.SponsorshipTimeout = TimeSpan.FromMinutes(60);
				oLease.Register(this);
			}
			return oLease;
		}

		/// <summary>
		/// When the lease asks this sponsor for more time, the shared connection is disposed,
		/// rolling back any open transaction, and a zero span is returned, so the lease is not
		/// extended.
		/// </summary>
		public TimeSpan Renewal(ILease oLease)
		{
			Dispose();
			GC.SuppressFinalize(this);
			return TimeSpan.FromMinutes(0);
		}

		#endregion

		#region IACIServerInstall Members

		/// <summary>
		/// Any transaction still open is rolled back first, so calling this twice discards writes
		/// made since the first call. The counter is reset before the connection is opened or
		/// reopened.
		/// </summary>
		public void BeginTransaction()
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					if (sm_oDb != null && sm_oDb.IsInTransaction)
						sm_oDb.RollbackTransaction();
					sm_nNextTransferID = 1;
					if (sm_oDb == null)
						sm_oDb = ACISData.OpenNewKdoDatabase();
					else if (!sm_oDb.IsOpen)
							sm_oDb.Open();
					sm_oDb.BeginTransaction();
					sm_oDb.UpdateOnlyOnce();
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					// Errors are logged here, then rethrown as ACIServerException so the remote
					// caller gets a message built from resources.
					throw ExceptionForRemote(e);
				}
			}
		}

		/// <summary>
		/// Requires an open transaction. For example, if TIDs 3 and 7 were written, the procedure
		/// receives 8 as MinNextAcisCTransferID before the commit.
		/// </summary>
		public void CommitTransaction()
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					VerifyConnection(true);
					KdoCommand oCommand = sm_oDb.GetNewCommand("procUpdateNextAcisCTransferID", CommandType.stored);
					using (new KcCommand(ref oCommand))
					{
						IKdoParameter oParameter = oCommand.AddParameter("MinNextAcisCTransferID", sm_nNextTransferID, 0, ParameterType.input);
						using (new KcParameter(ref oParameter))
						{
							oCommand.Execute(false);
						}
					}
					sm_oDb.CommitTransaction();
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					throw ExceptionForRemote(e);
				}
				finally
				{
					// Runs after success and after failure, so each session ends here and the next
					// install must call BeginTransaction again.
					if (sm_oDb != null)
					{
						sm_oDb.Close();
						if (Marshal.IsComObject(sm_oDb)) Marshal.ReleaseComObject(sm_oDb);
						sm_oDb = null;
					}
				}
			}
		}

		/// <summary>
		/// Throws through VerifyConnection if no transaction is open. In that case the connection
		/// stays in the static field until Dispose or BeginTransaction deals with it.
		/// </summary>
		public void RollbackTransaction()
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					VerifyConnection(true);
					sm_oDb.RollbackTransaction();
					sm_oDb.Close();
					sm_oDb = null;
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					throw ExceptionForRemote(e);
				}
			}
		}

		/// <summary>
		/// "Version" is accepted and ignored. The three table writers need an open transaction.
		/// PollingTimes and RemoteModules need no transaction in progress, and the connection may
		/// be null for them. Any other name throws kC_UnknownTable.
		/// </summary>
		public void WriteAciData(String strSourceName, IACIProperties oData)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					oLog.Log("Source = " + strSourceName);
					switch (strSourceName)
					{
						case "Version":
							break;
						case "Transfer":
							VerifyConnection(true);
							WriteTransfer(oData);
							break;
						case "ModuleLaunch":
							VerifyConnection(true);
							WriteModuleLaunch(oData);
							break;
						case "Batch":
							VerifyConnection(true);
							WriteBatch(oData);
							break;
						case "PollingTimes":
							VerifyConnection(false);
							WritePollingTimes(oData);
							break;
						case "RemoteModules":
							VerifyConnection(false);
							WriteRemoteModules(oData);
							break;
						default:
							throw new ACISInternalException(this, ACIServerExceptionsEnum.kC_UnknownTable, "Unknown table '" + strSourceName + "'.");
					}
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					throw ExceptionForRemote(e);
				}
			}
		}

		/// <summary>
		/// Only three fixed names pass the switch, so the table name placed in the SQL text always
		/// comes from this list. A transaction in progress is rolled back and closed, which
		/// discards uncommitted install writes. The count is read on a separate connection that is
		/// closed before returning.
		/// </summary>
		public long TableRecordCount(String strTableName)
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					string strACBTableName;

					switch (strTableName)
					{
						case "Transfer":
							strACBTableName = "AcisCTransfer";
							break;
						case "Batch":
							strACBTableName = "AcisC5Batch";
							break;
						case "ModuleLaunch":
							strACBTableName = "AcisC5ModuleLaunch";
							break;
						default:
							throw new ACISInternalException(this, ACIServerExceptionsEnum.kC_UnknownTable, "Unknown table '" + strTableName + "'.");
					}
					if (sm_oDb != null && sm_oDb.IsInTransaction)
					{
						sm_oDb.RollbackTransaction();
						sm_oDb.Close();
						sm_oDb = null;
					}
					IKdoDatabase oDb = ACISData.OpenNewKdoDatabase();
					try
					{
						IKdoRecordset oRecordset = oDb.OpenRecordset("SELECT COUNT(*) AS RecordCount FROM " + strACBTableName);
						try
						{
							return oRecordset.get_FieldValueLong("RecordCount");
						}
						finally
						{
							oRecordset.Close();
						}
					}
					finally
					{
						oDb.Close();
					}
				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					throw ExceptionForRemote(e);
				}
			}
		}

		/// <summary>
		/// Returns one message per problem; an empty array means none were found. A config read
		/// failure, a missing or unreadable cache folder, or a remote-site setting each returns a
		/// single message at once, skipping the later checks.
		/// </summary>
		public string[] CheckServiceForErrors()
		{
			using (KdbLog oLog = new KdbLog())
			{
				try
				{
					DataElement oConfigDoc = new DataElement();
					DataElement oACIElement = new DataElement();
					int nRemoteSiteSetting;
					StringCollection sErrorList;
					string[] sReturnList;
					IACConfig oACConfig;

					// Read the configuration
                    try
					{
						oACConfig = new ACConfig();
                        oACConfig.Initialize(AscentInfo.ServerPath, AscentInfo.LocalPath);
						oConfigDoc.SetXmlString(oACConfig.Read());
					}
					catch (Exception e)
					{
						ACISInternalException oConfigFileExc = new ACISInternalException(this, ACIServerExceptionsEnum.kC_DocOpenFailed, AscentInfo.ServerPath, e.Message);
						string[] sConfigFileError = { oConfigFileExc.MessageWithNumber };
						return sConfigFileError;
					} // end catch

					// Check cache folder existance
					try
					{
                        DirectoryInfo oCacheDir = new DirectoryInfo(AscentInfo.LocalPath);
                        // Listing the subfolders throws if the local path is missing or
                        // unreadable, and the catch turns that into the one-message result.
                        DirectoryInfo[] oSubinfo = oCacheDir.GetDirectories();
					}
					catch (Exception e)
					{
						ACISInternalException oCacheFileExc = new ACISInternalException(this, ACIServerExceptionsEnum.kC_DocOpenFailed, AscentInfo.LocalPath, e.Message);
						string[] sCacheFileError = { oCacheFileExc.MessageWithNumber };
						return sCacheFileError;
					} // end catch

					// Check to see if this site is a remote site
					oACIElement = oConfigDoc.FindChildElementByName("ACIServer");
					// If the ACIServer element is missing, the setting stays 0 and the site is
					// treated as not remote.
					nRemoteSiteSetting = 0;
					if (oACIElement != null)
						nRemoteSiteSetting = oACIElement.GetIntAttribute("RemoteSite");
					if (1 == nRemoteSiteSetting)
					{
						ACISInternalException oSiteExc = new ACISInternalException(this, ACIServerExceptionsEnum.kC_RemoteSite);
						string[] sSiteError = { oSiteExc.MessageWithNumber };
						return sSiteError;
					} // end if
			
					sErrorList = new StringCollection();

					// Get errors from background broadcast
					if (ACIServiceImpl.BackgroundBroadcast != null)
						sErrorList = ACIServiceImpl.BackgroundBroadcast.CacheFolderErrors;

					// Check to see if temporary transfers folder exist
					try
					{
						using (TransferManager oNewTransfer = new TransferManager())
						{
							// Creating a new transfer tests the temporary transfers folder. A
							// failure here is added to the list instead of ending the check.
							oNewTransfer.GetNew();
						}
					}
					catch (Exception e)
					{
                        ACISInternalException oSiteExc = new ACISInternalException(this, ACIServerExceptionsEnum.kC_DocOpenFailed, AscentInfo.ServerPath, e.Message);
						sErrorList.Add(oSiteExc.MessageWithNumber);
					} // end catch

					// Create an array of the errors
					sReturnList = new string[sErrorList.Count];
					for (int i=0; i<sErrorList.Count; i++)
						sReturnList[i] = sErrorList[i];
					return sReturnList;

				}
				catch (Exception e)
				{
					ACIServerLog.LogError(e, oLog, null);
					throw ExceptionForRemote(e);
				}
			}
		}

		public string[] CheckServiceForWarnings()
		{
            // Always returns an empty array.
            return new string[]{};
		}

		#endregion

		/// <summary>
		/// For ACISInternalException, the text is looked up in resources by error code. Other
		/// DorvolinException types keep their unformatted message, and both keep their arguments.
		/// Any other exception uses Message with no arguments. The ContactCentralSite text is
		/// appended, and the original exception is passed along.
		/// </summary>
		internal static ACIServerException ExceptionForRemote(Exception oException)
		{
			String sMessage = null;
			Object[] oArguments = null;

			if (oException is ACISInternalException)
			{
				sMessage = new ACIServiceRes().GetString(((ACISInternalException)oException).Error);
				oArguments = ((DorvolinException)oException).MessageArguments;
			}
			else if (oException is DorvolinException)
			{
				sMessage = ((DorvolinException)oException).MessageUnformatted;
				oArguments = ((DorvolinException)oException).MessageArguments;
			}
			else
				sMessage = oException.Message;
			return new ACIServerException(oException, sMessage + new ACIServiceRes().ContactCentralSite, oArguments);
		}

		/// <summary>
		/// true requires an open connection inside a transaction. false only requires that no
		/// transaction is in progress, so a null or closed connection passes. Each failure has its
		/// own message text.
		/// </summary>
		private void VerifyConnection(bool bInTransaction)
		{
			using (new KdbLog())
			{
				if (bInTransaction)
				{
					if (sm_oDb == null || !sm_oDb.IsOpen)
						throw new ACISInternalException(this, ACIServerExceptionsEnum.kC_UnknownTable, "Connection not open.");
					if (!sm_oDb.IsInTransaction)
						throw new ACISInternalException(this, ACIServerExceptionsEnum.kC_UnknownTable, "Not in a transaction.");
				}
				else
				{
					if (sm_oDb != null && sm_oDb.IsInTransaction)
						throw new ACISInternalException(this, ACIServerExceptionsEnum.kC_UnknownTable, "Already in a transaction.");
				}
			}
		}

		/// <summary>
		/// oRecords maps each transfer GUID to that transfer's properties. "TID" must hold an int
		/// and "TStatus" an ACITransferStatusEnum, or the casts throw.
		/// </summary>
		private void WriteTransfer(IACIProperties oRecords)
		{
			using (new KdbLog())
			{
                IKdoRecordset kdoRecordset = sm_oDb.OpenTableForInsert("AcisCTransfer");
                try
                {
                    foreach (string strTransferGUID in oRecords.Keys)
                    {
                        IACIProperties
                            oTransfer = (IACIProperties)oRecords[strTransferGUID];
                        int
                            nTID = (int)oTransfer["TID"];

                        // With TIDs 4 then 2, the counter becomes 5 and then stays 5, because it
                        // is only ever raised.
                        if (nTID >= sm_nNextTransferID)
                            sm_nNextTransferID = nTID + 1;
                        ACITransferStatusEnum
                            eStatus = (ACITransferStatusEnum)oTransfer["TStatus"];
                        // Pending becomes New and Processed becomes Finished. Other statuses are
                        // written unchanged.
                        switch (eStatus)
                        {
                            case ACITransferStatusEnum.kC_Pending:
                                eStatus = ACITransferStatusEnum.kC_New;
                                break;
                            case ACITransferStatusEnum.kC_Processed:
                                eStatus = ACITransferStatusEnum.kC_Finished;
                                break;
                        }
                        kdoRecordset.AddNew();
                        // The integer TID becomes a GUID through TransferIDGUID and is stored in
                        // "B" format, which has braces and hyphens.
                        kdoRecordset.set_FieldValue("TID", ACIServerConnection.TransferIDGUID(nTID).ToString("B"));
                        kdoRecordset.set_FieldValue("TStatus", eStatus);
                        // Every row that ends up New, including converted Pending rows, gets the
                        // resource text UpgradeErrorDescription.
                        if (eStatus == ACITransferStatusEnum.kC_New)
                            kdoRecordset.set_FieldValue("ErrorDescription", new ACIServiceRes().GetString("UpgradeErrorDescription"));
                        kdoRecordset.set_FieldValue("Priority", 5);
                        kdoRecordset.set_FieldValue("Interactive", true);
                        kdoRecordset.set_FieldValue("SiteID", oTransfer["SiteID"]);
                        kdoRecordset.set_FieldValue("BatchDBVersion", oTransfer["BatchDBVersion"]);
                        kdoRecordset.set_FieldValue("BatchCatDBVersion", oTransfer["BatchCatDBVersion"]);
                        kdoRecordset.set_FieldValue("ActionOrderNum", 99999);
                        // SiteGUID is whatever TransferIDGUID returns for 0, so it is the same on
                        // every row written by the three table writers.
                        kdoRecordset.set_FieldValue("SiteGUID", ACIServerConnection.TransferIDGUID(0).ToString("B"));
                        kdoRecordset.Update();
                    }
                }
                finally
                {
                    kdoRecordset.Close();
                }
			}
		}

		/// <summary>
		/// Copies every key as a column of the same name. "tid" and "centralmodulelaunchid",
		/// matched in any letter case, must hold ints and are stored as "B"-format GUID strings.
		/// Keys with no matching column fail in set_FieldValue.
		/// </summary>
		private void WriteModuleLaunch(IACIProperties oRecords)
		{
            IKdoRecordset kdoRecordset = sm_oDb.OpenTableForInsert("AcisC5ModuleLaunch");
            try
            {

                foreach (string strLaunchGUID in oRecords.Keys)
                {
                    IACIProperties
                        oLaunch = (IACIProperties)oRecords[strLaunchGUID];

                    kdoRecordset.AddNew();
                    foreach (string strField in oLaunch.Keys)
                    {
                        object
                            valData = null;

                        switch (strField.ToLower())
                        {
                            case "tid":
                            case "centralmodulelaunchid":
                                valData = ACIServerConnection.TransferIDGUID((int)oLaunch[strField]).ToString("B");
                                break;
                            default:
                                valData = oLaunch[strField];
                                break;
                        } // end switch
                        kdoRecordset.set_FieldValue(strField, valData);
                    } // end foreach
                    kdoRecordset.set_FieldValue("SiteGUID", ACIServerConnection.TransferIDGUID(0).ToString("B"));
                    kdoRecordset.Update();
                } // end foreach
            }
            finally
            {
                kdoRecordset.Close();
            }
		}

		/// <summary>
		/// Only tid, sbatchid and sbatchname, in any letter case, are copied. Other keys are
		/// ignored, and tid is converted to a GUID string as in WriteTransfer.
		/// </summary>
		private void WriteBatch(IACIProperties oRecords)
		{
			using (new KdbLog())
			{
                IKdoRecordset kdoRecordset = sm_oDb.OpenTableForInsert("AcisC5Batch");
                try
                {
                    foreach (string strBatchGUID in oRecords.Keys)
                    {
                        IACIProperties
                            oBatch = (IACIProperties)oRecords[strBatchGUID];

                        kdoRecordset.AddNew();
                        foreach (string strField in oBatch.Keys)
                        {
                            switch (strField.ToLower())
                            {
                                case "tid":
                                    kdoRecordset.set_FieldValue(strField, ACIServerConnection.TransferIDGUID((int)oBatch[strField]).ToString("B"));
                                    break;
                                case "sbatchid":
                                case "sbatchname":
                                    kdoRecordset.set_FieldValue(strField, oBatch[strField]);
                                    break;
                            } // end switch
                        } // end foreach
                        kdoRecordset.set_FieldValue("SiteGUID", ACIServerConnection.TransferIDGUID(0).ToString("B"));
                        kdoRecordset.Update();
                    } // end foreach
                }
                finally
                {
                    kdoRecordset.Close();
                }
			}
		}

		private void WritePollingTimes(IACIProperties oData)
		{
			IAcisSiteProfile
				oSystem = ACISData.ACISProfileManager.GetSystemProfile(ProfileEnum.kC_System);
			AcisPolling
				oPolling = oSystem.PollingSetting;

			// Central control is on only when RescheduleDate is present. If it is absent, control
			// is switched off, the other polling values are left as they were, and the profile is
			// still saved.
			oPolling.CentralControl = oData.ContainsKey("RescheduleDate");
			if (oPolling.CentralControl)
			{
				oPolling.RSAPollingStart = (DateTime)oData["RescheduleDate"];

				// The first character is a sign and the rest is an interval. For "-2H",
				// ParseInterval("2H") gives 7200, which becomes -7200. Any first character other
				// than "-" is skipped and leaves the value positive.
				String strFrequency = ((string)oData["RescheduleFrequency"]).ToUpper();
				oPolling.RSAPollingInterval = ParseInterval(strFrequency.Substring(1));
				if (strFrequency.Substring(0, 1).CompareTo("-") == 0)
					oPolling.RSAPollingInterval *= -1;

				String strRetryTime = ((string)oData["RetryTime"]).ToUpper();
                // The first D, H or M ends the retry-up-to part. For "+3D30M" the index is 2, so
                // Substring(1, 2) is "3D" (259200 seconds) and Substring(3) is "30M" (1800
                // seconds).
                int nSepIndex = strRetryTime.IndexOfAny(new char[] { cm_cPeriodDays, cm_cPeriodHours, cm_cPeriodMinutes });
                oPolling.RSARetryUpto = ParseInterval(strRetryTime.Substring(1, nSepIndex));
                oPolling.RSARetryInterval = ParseInterval(strRetryTime.Substring(nSepIndex + 1));
				// The interval is capped at the up-to value before the sign is applied, so the two
				// positive values are compared.
				if (oPolling.RSARetryUpto < oPolling.RSARetryInterval)
					oPolling.RSARetryInterval = oPolling.RSARetryUpto;
				if (strRetryTime.Substring(0, 1).CompareTo("-") == 0)
					oPolling.RSARetryInterval *= -1;
			}
			ACISData.ACISProfileManager.UpdateProfile((AcisSiteProfile)oSystem, false);
		}

		/// <summary>
		/// Returns seconds. The last character is the unit, and the text before it is parsed with
		/// Int32.Parse, which throws on non-digits. For example "2D" gives 2*24*60*60 = 172800, and
		/// an unknown unit gives 0. An empty string throws, because Substring gets a length of -1.
		/// </summary>
		private int ParseInterval(String strInterval)
		{
			int nLength = strInterval.Length;
			int nValue = Int32.Parse(strInterval.Substring(0, nLength - 1));
			switch (strInterval.ToCharArray()[nLength-1])
			{
				case cm_cPeriodDays:
					return nValue * 24 * 60 * 60;
				case cm_cPeriodHours:
					return nValue * 60 * 60;
				case cm_cPeriodMinutes:
					return nValue * 60;
			}
			return 0;
		}

		/// <summary>
		/// Each value, not key, is a module ID. It is lowercased before lookup, and IDs with no
		/// matching module are skipped. Matching modules are marked as running locally, and the
		/// profile is saved once after the loop.
		/// </summary>
		private void WriteRemoteModules(IACIProperties oData)
		{
			using (new KdbLog())
			{
				String strModuleGUID;
				AcisSiteProfile
					oProfile = (AcisSiteProfile)ACISData.ACISProfileManager.GetSystemProfile(ProfileEnum.kC_System);
				AcisProfileModule
					oModule;

				for (int i=0; i < oData.Count; i++)
				{
					strModuleGUID = ((string)oData.GetValue(i)).ToLower();
					oModule = oProfile.GetModuleByID(strModuleGUID);
					if (oModule != null)
						oModule.Location = ACIProcessLocationEnum.kC_Local;
				}
				ACISData.ACISProfileManager.UpdateProfile(oProfile, false);
			}
		}

    }
}
