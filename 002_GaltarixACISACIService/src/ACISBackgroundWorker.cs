/*
 * Runs the back office service's polling work on one STA background thread. Each DoWork pass
 * finishes one-time startup if it has not succeeded yet: databases, stats record, license check
 * and the optional system-monitor registration. It then dequeues one transfer from the
 * TransferManager and prepares the next outgoing remote batch, in an order set by the RunWorker
 * registry value. A dequeued transfer is routed by its action to one of several handlers: batch
 * insert, batch class insert, remote delete or export cleanup, profile, log or version-file
 * handling, or the native ACI server's DoAction. Its queue entry is then finished, marked in
 * error, deleted or requeued. The database connection, native server object and monitor handle
 * live in fields created at startup or on first use and released in DoStop.
 */
using System;
using Galtarix.RENLETEC.Log;
using System.Globalization;
using Galtarix.IKdoLib;
using Galtarix.Capture.WmiProvider;
using Galtarix.RENLETEC.Configuration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACIServer;
using System.Threading;
using System.Collections;
using Galtarix.ACConfiguration;
using System.Xml;
using Galtarix.RENLETEC.Interop;
using System.Collections.Generic;

namespace Galtarix.ACIS.ACIService
{
    /// <summary>
    /// Passes its polling interval and thread priority to the base worker and overrides its hooks
    /// for the thread name, apartment, work pass, error handling and stop.
    /// </summary>
    class ACISBackgroundWorker : Galtarix.RENLETEC.Threading.BackgroundWorker
    {
        /// <summary>
        /// Lock for sm_oSharedProfileUpdateActionQueue; any code that reads or changes that
        /// dictionary from another thread must take this same lock, as DoQueueWork does when it
        /// removes a site's entry.
        /// </summary>
        internal static readonly object sm_oSyncRoot = new object();
        /// <summary>
        /// Static, so shared by every worker instance; keyed by the site GUID in braced "B" form,
        /// which is the key DoQueueWork removes when that site's profile update transfer is
        /// handled.
        /// </summary>
        internal static Dictionary<string, string> sm_oSharedProfileUpdateActionQueue = new Dictionary<string, string>();

        #region class members
        const int cm_nComError = -2146828288;
        const int cm_nErrorInvalidTIDState = -2146823283;
        /// <summary>
        /// Set only after every step of DoStartupWork succeeds, so a failed startup is retried in
        /// full on the next DoWork pass.
        /// </summary>
        bool m_bStartupDone = false;
        /// <summary>
        /// Main database connection opened in DoStartupWork and closed and released in DoStop; the
        /// queue delete, remote cleanup and batch class paths all query it, so it must be open
        /// before they run.
        /// </summary>
        IKdoDatabase m_oDatabase = null;
        /// <summary>
        /// Opened together with m_oDatabase and passed with it to the stats launch record and to
        /// ACIBatch.ExportBatchData.
        /// </summary>
        IKdoDatabase m_oStatsDatabase;
        /// <summary>
        /// Created on first use in ActionInsert and reused for every later transfer until DoStop
        /// disposes it, so properties set on it stay set across transfers.
        /// </summary>
        private Galtarix.ACIServer.Server m_oACIServer;
        /// <summary>
        /// Stays null unless CreateApplicationMonitor publishes the application, which is why every
        /// use checks for null first.
        /// </summary>
        private IApplication m_oApplicationMonitor = null;
        // if True log an info message to the backoffice logs when a batch from a remote site is deleted.  This is the default behavior
        // if False don't log
        bool m_bIsLogRemoteSiteBatchDelete = true;      
     
        #endregion

        #region class constructor

        public ACISBackgroundWorker(TimeSpan oPollingInterval, ThreadPriority ePriority)
            : base(oPollingInterval, ePriority)
        {
            // The logging flag is read from the configuration only here, so a changed setting
            // takes effect only when a new worker is constructed.
            m_bIsLogRemoteSiteBatchDelete = IsLogRemoteSiteBatchDelete();
        }

        #endregion

        #region implementation

        protected override string GetBackgroundThreadName()
        {
            // The {ProductAbbreviation} token is replaced before the name is used for the thread.
            return Galtarix.RENLETEC.Error.DorvolinResourceManager.ReplaceProductTokens("{ProductAbbreviation}N Server Background Worker");
        }

        protected override ApartmentState GetBackgroundApartmentState()
        {
            // The background thread runs in a single-threaded apartment; the database, filesystem
            // and native server COM objects this class creates directly are created and used on
            // that thread.
            return ApartmentState.STA;
        }

        /// <summary>
        /// Runs one polling pass in three guarded stages: startup, then a first and a second unit
        /// of work whose order depends on RunWorker. Each stage has its own catch, so a failure in
        /// one is logged through HandleException and the later stages still run.
        /// </summary>
        protected override bool DoWork()
        {
            using (KdbLog log = new KdbLog()) // log is implicitly returned so it is unused except for logging the function call.
            {
                bool bHaveWork = false;
                try
                {
                    // Returns at once after the first success; if startup throws, m_oDatabase may
                    // be unset and the work stages below fail and are logged instead of stopping
                    // the pass.
                    DoStartupWork();
                }
                catch (Exception oException)
                {
                    HandleException(oException);
                }
                // RunWorker sets the order of the two work stages and is read again on every pass.
                // 1: queue work first, remote batch only if the queue gave nothing. 2: remote
                // batch first, queue work only if no batch was prepared. 3: both every pass, queue
                // first.
                int nRunWorkerValue = 1;
                try
                {
                    nRunWorkerValue = int.Parse(ACISData.GetACISRegistryValue("RunWorker", 1).ToString());
                    // Values outside 1 to 3 fall back to 1, and a value that fails to parse leaves
                    // the initial 1 because the empty catch swallows the error. Example: 4 becomes
                    // 1, "abc" stays 1.
                    if (nRunWorkerValue < 1 || nRunWorkerValue > 3)
                    {
                        nRunWorkerValue = 1;
                    }
                }
                catch { }
            
                try
                {
                    if (nRunWorkerValue == 1 || nRunWorkerValue == 3)
                    {
                        bHaveWork = DoQueueWork();
                    }
                    else
                    {
                        bHaveWork = PrepareNextRemoteBatch();
                    }
                }
                catch (Exception oException)
                {
                    HandleException(oException);
                }

                try
                {
                    if (nRunWorkerValue == 1)
                    {
                        // The short-circuit || skips the remote batch when the queue already had
                        // work; if DoQueueWork threw, bHaveWork is still false, so the remote
                        // batch runs.
                        bHaveWork = bHaveWork || PrepareNextRemoteBatch();
                    }
                    else if (nRunWorkerValue == 2)
                    {
                        // Mode 2 mirrors mode 1: queue work runs only when no remote batch was
                        // prepared.
                        bHaveWork = bHaveWork || DoQueueWork();
                    }
                    else if (nRunWorkerValue == 3)
                    {
                        // The non-short-circuit | calls PrepareNextRemoteBatch in mode 3 even when
                        // queue work was found, then ORs its result in.
                        bHaveWork = bHaveWork | PrepareNextRemoteBatch();
                    }
                }
                catch (Exception oException)
                {
                    HandleException(oException);
                }


                // True when either stage found work; a stage that threw counts as no work.
                return bHaveWork;
            }
        }

        /// <summary>
        /// Logs through the ACI server log with a fresh KdbLog; each guarded stage of DoWork also
        /// routes its exceptions here.
        /// </summary>
        protected override void HandleException(Exception oException)
        {
            using (KdbLog oLog = new KdbLog())
            {
                ACIServerLog.LogError(oException, oLog);
            }
        }

        /// <summary>
        /// Releases the long-lived resources in order: native server, main database, then the
        /// monitor registration. Each field is set to null afterwards, so a repeated call skips
        /// what was already released.
        /// </summary>
        protected override void DoStop()
        { 
            if (null != m_oACIServer)
            {
                m_oACIServer.Dispose();
                m_oACIServer = null;
            }

            if (null != m_oDatabase)
            {
                m_oDatabase.Close();
                // Releasing the COM wrapper explicitly drops its reference now instead of waiting
                // for garbage collection.
                if (System.Runtime.InteropServices.Marshal.IsComObject(m_oDatabase)) System.Runtime.InteropServices.Marshal.ReleaseComObject(m_oDatabase);
                m_oDatabase = null;
            }
            
            if (m_oApplicationMonitor != null)
            {
                m_oApplicationMonitor.Revoke();
                
                m_oApplicationMonitor = null;
            }            
        }

        /// <summary>
        /// Builds the upload folder for a transfer under the cache root, with a layout chosen by
        /// the remote site's major version. Below 6 the folder name is a decimal number taken from
        /// the transfer GUID; from 6 on the path is cache\{site GUID}\{transfer GUID}, both braced.
        /// </summary>
        public static string GetTransferFolder(IACIRemoteInfo oInfo, Guid oTransferID, string strCache)
        {
            Galtarix.RENLETEC.DorvolinVersion version = new Galtarix.RENLETEC.DorvolinVersion(oInfo.ACVersion);
            if (version.Major < 6)
            {
                // Takes the first 8 hex digits of the undashed GUID and parses them as a 32-bit
                // int. Example: a GUID starting 0000012a gives 298, so the folder is cache\298.
                // Hex parsing into Int32 wraps values of 80000000 and above to negative numbers,
                // so ffffffff gives -1.
                int nTransferID = Int32.Parse(oTransferID.ToString("N").Substring(0, 8), System.Globalization.NumberStyles.HexNumber);
                return System.IO.Path.Combine(strCache, nTransferID.ToString());
            }
            else
            {
                // Each transfer gets its own folder inside a per-site folder, so transfers from
                // different sites never share a path.
                return System.IO.Path.Combine(System.IO.Path.Combine(strCache, oInfo.SiteGuid.ToString("B")), oTransferID.ToString("B"));
            }

        }

        /// <summary>
        /// Handles one upload-based transfer. It checks that the upload folder exists, then hands
        /// the transfer to the matching insert path or to the native server's DoAction. It logs any
        /// warning, info or error text the native server left and always deletes the upload folder
        /// afterwards. Returns the batch insert status for ACI_ACTION_INSERT and TRANSFER_COMPLETED
        /// for every other action.
        /// </summary>
        private ACITransferStatusEnum ActionInsert(Guid oTransferID, IACIRemoteInfo oInfo, ACIActionEnum eAction, string strTIDUploadFolder)
        {
            ACITransferStatusEnum eStatus = ACITransferStatusEnum.TRANSFER_COMPLETED;
    
            using (KdbLog oLog = new KdbLog())
            {
                oLog.LogVariable("strTIDUploadFolder", strTIDUploadFolder);
                string strTransferID = oTransferID.ToString("B");

                bool bUploadFolderExists = false;

                Galtarix.DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
                bool filesystemNeedsRestart = false;

                using (new ComDisposer(fileSystem))
                {
                    fileSystem.OperationStart(strTIDUploadFolder, null);

                    // The existence check is repeated as long as OperationNeedsRetry returns true
                    // after an exception; when it returns false the loop ends with
                    // bUploadFolderExists still false, so a check that keeps failing is treated as
                    // a missing folder.
                    do
                    {
                        try
                        {
                            bUploadFolderExists = fileSystem.DirectoryExists(strTIDUploadFolder, true);
                            filesystemNeedsRestart = false;
                        }
                        catch (Exception)
                        {
                            filesystemNeedsRestart = fileSystem.OperationNeedsRetry(true);
                        }
                    } while (filesystemNeedsRestart);
                }

                // A missing folder is fatal only for ACI_ACTION_INSERT; every other action carries
                // on and leaves the missing folder to the later handling.
                if (!bUploadFolderExists)
                {
                    if (eAction == ACIActionEnum.ACI_ACTION_INSERT)
                    {
                        throw new ACISInternalException(this, ACIServerExceptionsEnum.ACIERR_UPLOAD_FOLDER_NOT_FOUND, strTIDUploadFolder, oTransferID, eAction);
                    }
                }

                try
                {
                    if (m_oACIServer == null)
                        m_oACIServer = new Galtarix.ACIServer.Server();
                    if (eAction == ACIActionEnum.ACI_ACTION_INSERT)
                    {
                        // BatchStorageOption 1 turns SQL Server batch storage on; any other value
                        // leaves the property as it already was on the reused server object, since
                        // this code only ever assigns true.
                        bool bStoreBatchesInSqlServer = (ACISData.BatchStorageOption == 1);
                        if (bStoreBatchesInSqlServer)
                        {
                            m_oACIServer.BatchesInSqlServer = bStoreBatchesInSqlServer;
                        }
                        eStatus = InsertBatch(strTransferID, oInfo, strTIDUploadFolder);
                    }
                    else if (eAction == ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT)
                    {
                        // Messages are cleared before the batch class insert, so the logging below
                        // reports only text produced by this insert.
                        m_oACIServer.ClearErrorMsg();
                        m_oACIServer.ClearInfoMsg();
                        m_oACIServer.ClearWarningMsg();
                        Galtarix.RENLETEC.DorvolinVersion remoteversion = new Galtarix.RENLETEC.DorvolinVersion(oInfo.ACVersion);
                        // Caches the XML only when the remote site is older than this server by
                        // major, or by minor within the same major. Example: with server 8.2,
                        // remote 7.9 or 8.1 is cached, while remote 8.2 is not.
                        if (remoteversion.Major < ACISData.ServerVersion.FileMajorPart || (remoteversion.Major == ACISData.ServerVersion.FileMajorPart && remoteversion.Minor < ACISData.ServerVersion.FileMinorPart))
                        {
                            //cache BatchClass.xml to improve performance of SyncBatchClassConfig check-in/check-out
                            //Only do this for INSERT ACTIONs from SyncBatchClassCfg.exe
                            CacheBatchClassXML(strTIDUploadFolder, strTransferID);
                        }
                        // The transfer ID is passed where InsertBatchClass and its helpers expect
                        // the batch class GUID.
                        InsertBatchClass(strTransferID, strTIDUploadFolder);
                    }
                    else // other actions are processed by the ACI Server
                    {
                        m_oACIServer.DoAction(oInfo.SiteName, oInfo.SiteGuid.ToString("B"), oInfo.SiteID, oInfo.ACVersion, oInfo.StationID, strTransferID, (int)eAction, strTIDUploadFolder);
                    }

                    if ((null != m_oACIServer.WarningMsg) && (0 != m_oACIServer.WarningMsg.Length))
                    {
                        // Warning and info text are logged against the site and transfer; the null
                        // and length checks skip logging when the server produced none.
                        ACIServerLog.LogWarning((int) ACIRemoteMessages.ACIS_BatchWarning, m_oACIServer.WarningMsg, m_oACIServer.GetType().Name, oInfo, oTransferID);
                    }
                    
                    if ((null != m_oACIServer.InfoMsg) && (0 != m_oACIServer.InfoMsg.Length))
                    {
                        ACIServerLog.LogInfo((int) ACIRemoteMessages.ACIS_EmailSent, m_oACIServer.InfoMsg, oInfo, oTransferID);
                    }

                }
                finally
                {
                    // Both cleanup steps swallow their own errors, so a logging or delete failure
                    // never replaces an exception already leaving the try block.
                    try
                    {
                        if ((null != m_oACIServer) && (0 != m_oACIServer.ErrorMsg.Length))
                        {
                            ACIServerLog.LogError(new ACISInternalException(this, ACIServerExceptionsEnum.ACIERR_NATIVE_ACISERVER_ERROR, m_oACIServer.ErrorMsg), oLog, oInfo, oTransferID);
                        }
                    }
                    catch (Exception) { }

                    try
                    {
                        // The upload folder is removed on success and failure alike; when
                        // InsertBatchClass has already moved it to a .working folder, this call
                        // finds nothing and does nothing.
                        DeleteDirectory(strTIDUploadFolder, 0);
                       }
                    catch (Exception) { }
                }
                return eStatus;
            }
        }

        /// <summary>
        /// Returns what ACIBatch.ExportBatchData reports, using both databases opened at startup;
        /// an exception is logged here and rethrown, so DoWork's handler logs it a second time.
        /// </summary>
        private bool PrepareNextRemoteBatch()
        {
            using (KdbLog oLog = new KdbLog())
            {
                try
                {
                    return ACIBatch.ExportBatchData(this.m_oDatabase, this.m_oStatsDatabase);
                }
                catch (Exception e)
                {
                    oLog.Log(e);
                    throw;
                }
            }
        }
        
        /// <summary>
        /// Takes one transfer off the queue and processes it. Returns false only when the queue had
        /// nothing; once a transfer was dequeued it returns true even if processing failed, since
        /// every error is caught and logged inside. bSetError marks actions whose queue entry is
        /// settled at the end: finished or lock released on success, SetError on failure.
        /// </summary>
        private bool DoQueueWork()
        {
            using (TransferManager oManager = new TransferManager())
            {
                ACIActionEnum eAction = ACIActionEnum.ACI_ACTION_NONE;
                Guid oTransferID = new Guid();
                string strCache = "";
                // Dequeue fills the action, transfer ID and cache root through the ref arguments
                // and returns null when nothing is waiting.
                IACIRemoteInfo oInfo = oManager.Dequeue(ref eAction, ref oTransferID, ref strCache);

                ACITransferStatusEnum eStatus = ACITransferStatusEnum.TRANSFER_COMPLETED;

                if (null == oInfo)
                {
                    //return because no outstanding transfers
                    return false;
                }
                using (KdbLog oLog = new KdbLog())
                {
                    bool bSetError = true;
                    try
                    {
                        oLog.Log("Doing work on Action " + eAction.ToString() + " TID: " + oTransferID.ToString());
                        string strTIDUploadFolder = "";
                        // An empty cache root leaves the upload folder as the empty string, which
                        // DeleteDirectory ignores.
                        if (strCache.Length != 0)
                        {
                            strTIDUploadFolder = GetTransferFolder(oInfo, oTransferID, strCache);
                        }
                        switch (eAction)
                        {
                            case ACIActionEnum.ACI_ACTION_DELETE:
                                // DELETE removes its own queue entry first and never goes through
                                // SetError or FinishTransfer.
                                bSetError = false;
                                oManager.Delete(oInfo, oTransferID);
                                // Delete the batch folder when the last transfer is deleted
                                // for the batch
                                try
                                {
                                    DeleteDirectory(strTIDUploadFolder, 0);

                                    //Delete only of there is no associated remote sites.
                                    KdoCommand oCommand = m_oDatabase.GetNewCommand("#", CommandType.KdoCmdSQLSelect);
                                    // FormatCommandValue turns the braced transfer ID into the
                                    // value text used for BatchGUID in the query below.
                                    string strBatchID = m_oDatabase.FormatCommandValue("AcisCTransfer", "TID", oTransferID.ToString("B"), oCommand);
                                    bool bOnlyActiveTID = true;
                                    oCommand.Command = string.Format("SELECT BatchGUID FROM" +
                                                                    "\tBatchCatalog WHERE" +
                                                                    "\tBatchGUID={0} AND " +
                                                                    "\t\tProcessID=15000"
                                                                   , strBatchID);
                                    using (new DBCopy.KcCommand(ref oCommand))
                                    {
                                        KdoRecordset oRecordset = m_oDatabase.OpenCommandRecordset(oCommand);
                                        using (new DBCopy.KcRecordset(ref oRecordset))
                                        {
                                            // No matching row (EOF) means the batch folder is
                                            // deleted; a BatchCatalog row for this batch with
                                            // ProcessID 15000 keeps it.
                                            bOnlyActiveTID = oRecordset.EOF;
                                            oRecordset.Close();
                                        }
                                    }

                                    // The batch folder is named by the braced transfer ID under
                                    // AscentBatchDBFolder, with a trailing separator.
                                    string strBatchFolder = System.IO.Path.Combine(ACISData.AscentBatchDBFolder, oTransferID.ToString("B") + "\\");
                                    if (bOnlyActiveTID)
                                    {
                                        DeleteDirectory(strBatchFolder, 0);
                                    }
                                }
                                catch (Exception)
                                {
                                    // On any cleanup failure the DELETE is queued again and the
                                    // error rethrown to the outer catch, which only logs it
                                    // because bSetError is false.
                                    oManager.Queue(oInfo, eAction, oTransferID, 5, false, strCache, null);
                                    throw;
                                }
                                break;

                            // The queue entry is deleted whether the batch class insert succeeds
                            // or throws; a thrown error still reaches the outer catch and is
                            // logged, without SetError.
                            case ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT:
                                try
                                {
                                    bSetError = false;
                                    ActionInsert(oTransferID, oInfo, eAction, strTIDUploadFolder);
                                }
                                finally
                                {
                                    oManager.Delete(oInfo, oTransferID);
                                }
                                break;

                            // These actions keep bSetError true: on success the status from
                            // ActionInsert goes to FinishTransfer below, except that for INSERT
                            // only the queue lock is released; an exception marks the transfer
                            // with SetError.
                            case ACIActionEnum.ACI_ACTION_INSERT:
                            case ACIActionEnum.ACI_ACTION_UPDATE:
                            case ACIActionEnum.ACI_ACTION_BATCHCLASS_UPDATE:
                            case ACIActionEnum.ACI_ACTION_COMPLETE:
                            case ACIActionEnum.ACI_ACTION_EXPORT_UPDATE:
                                eStatus = ActionInsert(oTransferID, oInfo, eAction, strTIDUploadFolder);
                                break;

                            case ACIActionEnum.ACI_ACTION_REMOTE_DELETE_BATCH:

                                // Cleanup runs only when SetBatchRemotelyDeleted returns true;
                                // either way bSetError stays set, so the transfer is finished and
                                // a follow-up DELETE is queued below when nothing throws.
                                if (oManager.SetBatchRemotelyDeleted(oInfo, oTransferID.ToString("B")))
                                {
                                    try
                                    {
                                        ActionRemotelyDeletedBatch(oTransferID, oInfo);
                                    }
                                    catch (Exception)
                                    {
                                        // A failed cleanup queues the same remote action again and
                                        // rethrows, so the outer catch also records the error with
                                        // SetError.
                                        oManager.Queue(oInfo, eAction, oTransferID, 5, false, strCache, null);
                                        throw;
                                    }
                                }
                                break;

                            case ACIActionEnum.ACI_ACTION_REMOTE_EXPORT_BATCH:

                                if (oManager.SetBatchRemotelyDeleted(oInfo, oTransferID.ToString("B")))
                                {
                                    try
                                    {
                                        // Passing true marks the batch as exported, which makes
                                        // the deletion log entry depend on
                                        // m_bIsLogRemoteSiteBatchDelete.
                                        ActionRemotelyExportedBatch(oTransferID, oInfo, true);
                                    }
                                    catch (Exception)
                                    {
                                        oManager.Queue(oInfo, eAction, oTransferID, 5, false, strCache, null);
                                        throw;
                                    }
                                }
                                break;

                            case ACIActionEnum.ACI_ACTION_USERPROFILE_UPDATE:
                                try
                                {
                                    // The site's entry is removed under the same lock that guards
                                    // the shared dictionary, before the new settings are applied;
                                    // Dictionary.Remove on a missing key simply returns false.
                                    lock (sm_oSyncRoot)
                                    {
                                        sm_oSharedProfileUpdateActionQueue.Remove(oInfo.SiteGuid.ToString("B"));
                                    }

                                    bSetError = false;
                                    // Look for the actual scan source and update settings 
                                    ACIScanSource oScanSource = ACIScanSource.Instance();
                                    // With no scan source instance the transfer is neither
                                    // completed nor marked in error; only the upload folder is
                                    // deleted.
                                    if (oScanSource != null)
                                    {
                                        oScanSource.UpdateFromRemote(strTIDUploadFolder);
                                        oManager.SetComplete(oInfo, oTransferID);
                                    }
                                }
                                catch (System.Reflection.TargetInvocationException e)
                                {
                                    // For a TargetInvocationException the innermost exception's
                                    // message is stored instead of the wrapper's. Errors here go
                                    // straight to SetError and are not rethrown, so the outer
                                    // catch never sees them.
                                    oManager.SetError(oInfo, oTransferID, e.GetBaseException().Message);
                                }
                                catch (System.Exception e)
                                {
                                    oManager.SetError(oInfo, oTransferID, e.Message);
                                }
                                finally
                                {
                                    DeleteDirectory(strTIDUploadFolder, 0);
                                }
                                break;

                            case ACIActionEnum.ACI_ACTION_UPDATE_REMOTE_LOG:
                                try
                                {
                                    bSetError = false;
                                    UpdateRemoteLogs(oInfo, strTIDUploadFolder);
                                }
                                finally
                                {
                                    // The queue entry and upload folder are removed whether the
                                    // copy succeeds or not; a copy error still reaches the outer
                                    // catch for logging.
                                    oManager.Delete(oInfo, oTransferID);
                                    DeleteDirectory(strTIDUploadFolder, 0);
                                }
                                break;

                            case ACIActionEnum.ACI_ACTION_UPLOAD_VERSION_FILE:
                                try
                                {
                                    bSetError = false;

                                    // Log the version file that we got from back office client
                                    string strSitesFolder = System.IO.Path.Combine(ACISData.CustomDeploymentFolder, "Logs\\Versions");

                                    DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new DorvolinFileSys.DorvolinRobustFilesystemClass();
                                    using (new ComDisposer(fileSystem))
                                    {
                                        fileSystem.CopyDirectory(strTIDUploadFolder, strSitesFolder);
                                    }
                                }
                                finally
                                {
                                    oManager.Delete(oInfo, oTransferID);
                                    DeleteDirectory(strTIDUploadFolder, 0);
                                }
                                break;

                            default:
                                // An unknown action keeps bSetError true, so this throw ends with
                                // SetError on the transfer plus an error log entry.
                                throw new ACISInternalException(this, ACIServerExceptionsEnum.ACIERR_COMMAND_NOT_SUPPORTED, eAction);
                        }
                        if (bSetError)
                        {
                            try
                            {
                                // A successful INSERT only releases the queue lock here;
                                // FinishTransfer is not called for it in this method.
                                if (eAction == ACIActionEnum.ACI_ACTION_INSERT)
                                {
                                    oManager.ReleaseLock();
                                }
                                else
                                {
                                    // Other actions report the status from ActionInsert, or
                                    // TRANSFER_COMPLETED for the remote delete and export actions,
                                    // with an empty message.
                                    oManager.FinishTransfer(oTransferID, oInfo.SiteGuidString, eStatus, "");
                                    if (eAction == ACIActionEnum.ACI_ACTION_REMOTE_DELETE_BATCH ||
                                        eAction == ACIActionEnum.ACI_ACTION_REMOTE_EXPORT_BATCH)
                                    {
                                        // After a remote delete or export is finished, a DELETE
                                        // for the same transfer is queued, which later removes the
                                        // queue entry and the batch folder through the DELETE case
                                        // above.
                                        oManager.Queue(oInfo, ACIActionEnum.ACI_ACTION_DELETE, oTransferID, 5, false, strCache, null);
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                // Bookkeeping errors after the work itself succeeded are only
                                // logged, so the transfer is not also marked in error.
                                ACIServerLog.LogError(e, oLog, oInfo, oTransferID);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        if (bSetError)
                        {
                            try
                            {
                                // SetError stores only the exception message; if that call fails
                                // too, both errors are logged.
                                oManager.SetError(oInfo, oTransferID, e.Message);
                            }
                            catch (Exception e2)
                            {
                                ACIServerLog.LogError(e2, oLog, oInfo, oTransferID);
                            }
                        }
                        ACIServerLog.LogError(e, oLog, oInfo, oTransferID);
                    }
                    oLog.Return = true;
                }

                return true;
            }
        }

        /// <summary>
        /// Copies the uploaded log files into a per-site folder,
        /// CustomDeploymentFolder\Logs\{SiteName}-{SiteGuidString}. Example: a site named Branch1
        /// gets Logs\Branch1- followed by its GUID string, so two sites with the same name still
        /// get separate folders.
        /// </summary>
        private void UpdateRemoteLogs(IACIRemoteInfo oInfo, string strTIDUploadFolder)
        {
            string strSitesFolder = string.Format(@"Logs\{0}-{1}", oInfo.SiteName, oInfo.SiteGuidString);
            string strTargetLogDir = System.IO.Path.Combine(ACISData.CustomDeploymentFolder, strSitesFolder);

            // _UploadTarget folder is just an indirection, copy the actual contents of the uploaded file here
            DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new DorvolinFileSys.DorvolinRobustFilesystemClass();
            using (new ComDisposer(fileSystem))
            {
                fileSystem.CopyDirectory(strTIDUploadFolder, strTargetLogDir);
            }
        }

        /// <summary>
        /// Delete all traces of the remote batch from the data file system.
        /// </summary>
        /// <param name="oTransferID"></param>
        /// <param name="oInfo"></param>
        private void ActionRemotelyDeletedBatch(Guid oTransferID, IACIRemoteInfo oInfo)
        {
            // A remote delete is the export cleanup with bExported false, which always writes the
            // deletion log entry.
            ActionRemotelyExportedBatch(oTransferID, oInfo, false);
        }

       /// <summary>
       /// Delete all RTDBS2 data from the server side related to a Galtarix Export batch.
       /// </summary>
       /// <param name="oTransferID"></param>
        private void ActionRemotelyExportedBatch(Guid oTransferID, IACIRemoteInfo oInfo, bool bExported)
        {
            using (KdbLog oLog = new KdbLog())
            {
                try
                {
                    // These keep their defaults when procGetBatchID returns no row;
                    // nExternalBatchID 0 then skips every deletion and the log entry.
                    int nExternalBatchID = 0;
                    string strBatchName = "";
                    string strBaseFolder = "";
                    string strOCR = "";
                    string strPDF = "";
                    int nBatchDefID = 0;

                    // Get batch information
                    KdoCommand oCommand = m_oDatabase.GetNewCommand("procGetBatchID", CommandType.KdoCmdStoredProc);
                    using (new DBCopy.KcCommand(ref oCommand))
                    {
                        IKdoParameter oParameter = oCommand.AddParameter("strBatchGUID", oTransferID.ToString("B"), 38, ParameterType.KdoCmdInputParam);
                        using (new DBCopy.KcParameter(ref oParameter))
                        {
                            KdoRecordset oRecordset = oCommand.OpenRecordset();
                            using (new DBCopy.KcRecordset(ref oRecordset))
                            {
                                if (!oRecordset.EOF)
                                {
                                    nExternalBatchID = oRecordset.get_FieldValueLong("ExternalBatchID");
                                    strBatchName = oRecordset.get_FieldValueString("BatchName");
                                    strBaseFolder = oRecordset.get_FieldValueString("ImageDir");
                                    if (strBaseFolder.Length != 0)
                                    {
                                        // The image folder is ImageDir plus the external batch ID
                                        // as 8 lowercase hex digits, with .OCR and .PDF siblings.
                                        // Example: ID 300 gives ImageDir\0000012c,
                                        // ImageDir\0000012c.OCR and ImageDir\0000012c.PDF. With an
                                        // empty ImageDir all three stay empty and DeleteDirectory
                                        // skips them.
                                        strBaseFolder = System.IO.Path.Combine(strBaseFolder, nExternalBatchID.ToString("x8"));
                                        strOCR = strBaseFolder + ".OCR";
                                        strPDF = strBaseFolder + ".PDF";
                                    }
                                    nBatchDefID = oRecordset.get_FieldValueLong("BatchDefID");
                                }
                            }
                        }
                    }

                    if (nExternalBatchID > 0)
                    {
                        // Delete batch
                        m_oDatabase.DeleteBatch(nExternalBatchID);
                        // Removal runs in two steps: DeleteBatch on the database object, then the
                        // procDeleteBatch stored procedure for the same external batch ID.
                        oCommand = m_oDatabase.GetNewCommand("procDeleteBatch", CommandType.KdoCmdStoredProc);
                        using (new DBCopy.KcCommand(ref oCommand))
                        {
                            IKdoParameter oParameter = oCommand.AddParameter("lExternalBatchID", nExternalBatchID, 0, ParameterType.KdoCmdInputParam);
                            using (new DBCopy.KcParameter(ref oParameter))
                            {
                                oCommand.Execute(false);
                            }
                        }

                        // The .OCR and .PDF paths are removed as directories; DeleteDirectory does
                        // nothing when a path is not an existing directory.
                        DeleteDirectory(strBaseFolder, 0);
                        DeleteDirectory(strOCR, 0);
                        DeleteDirectory(strPDF, 0);

                        // Delete replicated data
                        string strReplicatedData = string.Format("{0}\\Batches\\{1}.CAB", ACISData.ReplicationSetting.ReplicationPath, oTransferID.ToString("B"));
                        DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new DorvolinFileSys.DorvolinRobustFilesystemClass();
                        using (new ComDisposer(fileSystem))
                        {
                            if (fileSystem.FileExists(strReplicatedData, false))
                            {
                                try
                                {
                                    // A failed CAB delete is logged and the cleanup goes on,
                                    // whereas errors in the surrounding steps propagate to the
                                    // caller.
                                    fileSystem.DeleteFile(strReplicatedData, false);
                                }
                                catch (Exception ex)
                                {
                                    ACIServerLog.LogError(ex, oLog, oInfo);
                                }
                            }
                        }

                        // Delete batch folder
                        string strFolder = System.IO.Path.Combine(ACISData.AscentBatchDBFolder, oTransferID.ToString("B"));
                        // Here the batch folder is removed without the BatchCatalog check that the
                        // DELETE case in DoQueueWork makes.
                        DeleteDirectory(strFolder, 0);

                       
                            // log an application event indicating that a batch from the remote site has been deleted
                            if ((false == bExported) || (true == m_bIsLogRemoteSiteBatchDelete))
                            {
                                // Written for every remote delete, and for an export only when the
                                // configuration left LogRemoteSiteBatchDelete on; the resource
                                // template is filled with the batch name and the site name.
                                string strMessage = string.Format(new ACIServiceRes().GetString((int) ACIRemoteMessages.ACIS_BatchDeletedRemoteSite), strBatchName, oInfo.SiteName);
                                ACIServerLog.LogInfo((int) ACIRemoteMessages.ACIS_BatchDeletedRemoteSite, strMessage, oInfo, oTransferID);
                            }
                         

                        // Delete orphaned batch class
                        oCommand = m_oDatabase.GetNewCommand("procCleanupOrphanedBatchClass2", CommandType.KdoCmdStoredProc);
                        using (new DBCopy.KcCommand(ref oCommand))
                        {
                            // Uses the BatchDefID read at the start; if the procedure returns a
                            // row, the GUID read from field index 1 names a folder under
                            // AscentPubTypesFolder\Custom that is removed with a 1 second retry
                            // setting, and any error there is ignored.
                            IKdoParameter oParameter = oCommand.AddParameter("lBatchDefID", nBatchDefID, 0, ParameterType.KdoCmdInputParam);
                            using (new DBCopy.KcParameter(ref oParameter))
                            {
                                KdoRecordset oRecordset = oCommand.OpenRecordset();
                                using (new DBCopy.KcRecordset(ref oRecordset))
                                {
                                    if (!oRecordset.EOF)
                                    {
                                        string strGUID = oRecordset.get_FieldValueString(1);
                                        string strCustomFolder = ACISData.AscentPubTypesFolder + @"\Custom\";
                                        try
                                        {
                                            DeleteDirectory(strCustomFolder + strGUID, 1);
                                        }
                                        catch { }
                                    }

                                }
                            }
                        }

                    }
                }
                catch (Exception e)
                {
                    // Logged with the site info and rethrown, so DoQueueWork can requeue the
                    // action and record the error.
                    ACIServerLog.LogError(e, oLog, oInfo);
                    throw;
                }
            }
        }

        /// <summary>
        /// Reads the configuration text through ACConfig and looks for the first
        /// LogRemoteSiteBatchDelete element anywhere in it. Only an integer value of 0 returns
        /// false; a missing element, any other number, or any failure to read or parse returns
        /// true. Example: 0 gives false, 1 or 2 give true, and "no" fails Int32.Parse and gives
        /// true.
        /// </summary>
        private bool IsLogRemoteSiteBatchDelete()
        {
            string path = AscentInfo.ServerPath;
            string localPath = AscentInfo.LocalPath;
            try
            {
                ACConfig config = new ACConfig();

                config.Initialize(path, localPath);

                string contents = config.Read();

                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(contents);

                XmlNode configElement = xmlDocument.SelectSingleNode("//LogRemoteSiteBatchDelete");
                if (configElement != null)
                {
                    // An empty element has no FirstChild, so reading Value throws and the catch
                    // falls through to the true default.
                    int nVal = Int32.Parse(configElement.FirstChild.Value);
                    if (0 == nVal)
                        return false;  // config.xml specifically indicates NOT to log.
                }        
            }
            catch (Exception)
            { }

            // default = true - meaning log the site batch delete event.
            return true;  
        }

        /// <summary>
        /// One-time setup run at the start of each DoWork pass until it completes: opens both
        /// databases, writes the stats launch record, logs license limits and creates the monitor.
        /// The flag is set last, so if any step throws, the next pass repeats every step, opening
        /// the databases again.
        /// </summary>
        private void DoStartupWork()
        {
            // if startup work is already done, it doesn't need to be done twice.
            if (m_bStartupDone)
            {
                return;
            }
            //INIT datbase
            m_oDatabase = ACISData.OpenNewKdoDatabase();
            m_oStatsDatabase = ACISData.OpenNewStatsDatabase();
            Stats.AddStatsModuleLaunchRecord(m_oDatabase, m_oStatsDatabase);

            // check license profile limits
            ACISData.ACISProfileManager.LogDeletedLicenseLimits();

            // Establish this back office process as a running application
            // of type ACIS_SERVER_APPLICATION.  This will be picked 
            // up by the System Monitor.
            CreateApplicationMonitor(); 
            m_bStartupDone = true;
        }

        /// <summary>
        /// Inserts one batch through the native server in three phases: BeginInsertBatch, then the
        /// native InsertBatch running alongside worker threads, then EndInsertBatch on success or
        /// CancelInsertBatch on failure. Returns TRANSFER_COMPLETED or the replication worker's
        /// initial status.
        /// </summary>
        private ACITransferStatusEnum InsertBatch(string strTransferID, IACIRemoteInfo oRemoteInfo, string strTIDUploadFolder)
        {
            DateTime oStartTime = DateTime.Now;
            ACITransferStatusEnum eBatchInsertStatus = ACITransferStatusEnum.TRANSFER_COMPLETED;
            int nExternalBatchID = m_oACIServer.BeginInsertBatch(strTransferID, oRemoteInfo.StationID, strTIDUploadFolder);

            // When BeginInsertBatch returns 0 or less the whole insert is skipped, yet the timing
            // is still logged, BatchesCompleted is still counted and TRANSFER_COMPLETED is
            // returned.
            if (nExternalBatchID > 0)
            {
                if (m_oApplicationMonitor != null)
                {
                    m_oApplicationMonitor.ActiveBatchName = m_oACIServer.BatchName;
                }
                InvokeHelper oThreads = new InvokeHelper();

                //Copy the properties for the Files Copy Thread from the Aci Server property set
                FilesCopyThread oFilesCopyThread = new FilesCopyThread(m_oACIServer.ExternalBatchID, m_oACIServer.RetainImages, m_oACIServer.BatchImageDir, strTIDUploadFolder);
                oThreads.AddWorker(oFilesCopyThread);

                // Check if we need to replicate the batch class
                Galtarix.RENLETEC.DorvolinVersion version = new Galtarix.RENLETEC.DorvolinVersion(oRemoteInfo.ACVersion);
                ACITransferStatusEnum eReplicationInitialStatus = default(ACITransferStatusEnum);
                ReplicationThread oReplicationThread = null;
                // Remote sites below major version 8 get no replication worker and report
                // TRANSFER_COMPLETED; from 8 on, the status starts as what GetReplicationWorker
                // returns through its ref argument, and a null worker is ignored by AddWorker.
                if (version.Major < 8)
                {  // A replication is done only in 8.0 and greater.
                    eBatchInsertStatus = ACITransferStatusEnum.TRANSFER_COMPLETED;
                }
                else
                {
                    oReplicationThread = ReplicationThread.GetReplicationWorker(m_oACIServer.BatchClassName,
                                                                                strTransferID, strTIDUploadFolder, ref eReplicationInitialStatus);
                    eBatchInsertStatus = eReplicationInitialStatus;
                }

                //Initialize Event wait handle for inter thread communication
                using (EventWaitHandle ReplicationWaitHandle = new EventWaitHandle(false, EventResetMode.ManualReset, strTransferID))
                {
                    //Make required modifications if replication is done
                    if (null != oReplicationThread)
                    {
                        //Add the replication thread to invoke queue
                        oThreads.AddWorker(oReplicationThread);

                        //Update thread variables to point to the same wait handle
                        oReplicationThread.ReplicationWaitHandle = ReplicationWaitHandle;
                        // Both workers hold the same manual-reset event, created unsignaled and
                        // named after the transfer ID, which makes it an operating-system-wide
                        // named event; the file copy worker gets it only when a replication worker
                        // exists.
                        oFilesCopyThread.ReplicationWaitHandle = ReplicationWaitHandle;
                    }

                    // Worker threads start first, then the native InsertBatch runs on this thread
                    // at the same time as them.
                    try
                    {
                        //Invoke the required threads
                        oThreads.Invoke();

                        try
                        {
                            DateTime oStart = DateTime.Now;
                            m_oACIServer.InsertBatch();
                            ACIServerLog.DebugLogMillisecondsFrom("ACIServer.InsertBatch", oStart);
                        }
                        catch
                        {
                            // If the native insert fails, the workers are interrupted and joined
                            // before rethrowing, so none is still running when the outer catch
                            // cancels the insert and deletes replicated data. Thread.Interrupt
                            // only takes effect when a thread blocks in a wait, sleep or join.
                            oThreads.Interrupt();
                            oThreads.Join();
                            throw;
                        }

                        // Join other threads.
                        oThreads.Join(); // Wait till they are done properly.  Note: it is ok to join even if the thread has already ended
                        // A worker error found after the join becomes an exception here, which
                        // reaches the outer catch and cancels the insert.
                        if (!oThreads.HasInvokeError())
                        {
                            // The replication delay is passed in whole minutes; the int cast
                            // truncates, so a 90 second delay becomes 1.
                            m_oACIServer.EndInsertBatch((int)eBatchInsertStatus, oRemoteInfo.SiteGuidString, (int)ACISData.ReplicationSetting.Delay.TotalMinutes);
                        }
                        else
                        {
                            //Rethrow the error
                            oThreads.ThrowInvokeError();
                        }
                    }
                    catch (Exception)
                    {
                        // Any failure after BeginInsertBatch cancels the native insert and removes
                        // data the replication worker wrote, then rethrows to ActionInsert.
                        m_oACIServer.CancelInsertBatch();
                        //Destroy any replicated data
                        if (null != oReplicationThread)
                        {
                            oReplicationThread.DeleteReplicatedData();
                        }
                        throw;
                    }
                    finally
                    {
                        if (m_oApplicationMonitor != null)
                        {
                            // The monitor's active batch name is cleared whatever the outcome,
                            // undoing the assignment made before the threads started.
                            m_oApplicationMonitor.ActiveBatchName = null;
                        }
                    }
                }
            }
            ACIServerLog.DebugLogMillisecondsFrom("InsertBatch", oStartTime);
            if (m_oApplicationMonitor != null)
            {
                // Counts every call that reaches this point, including ones where BeginInsertBatch
                // returned no batch; a failed insert throws before it.
                m_oApplicationMonitor.BatchesCompleted++;
            }

            return eBatchInsertStatus;
        }

        /// <summary>
        /// Runs a set of IWorkerThread objects on their own threads and collects their errors. Call
        /// order: AddWorker for each worker, Invoke once, then Join before HasInvokeError or
        /// ThrowInvokeError, so that every worker has finished when its Error is read.
        /// </summary>
        private class InvokeHelper
        {
            /// <summary>
            /// Filled by Invoke in the same order as m_WorkersList.
            /// </summary>
            List<Thread> m_ThreadsList = new List<Thread>();
            List<IWorkerThread> m_WorkersList = new List<IWorkerThread>();

            #region Constructor
            /// <summary>
            /// Initializes a new instance of the InvokeHelper class.
            /// </summary>
            public InvokeHelper()
            {
            }
            #endregion

            internal void AddWorker(IWorkerThread oWorker)
            {
                // Null workers are skipped and never get a thread.
                if (oWorker != null)
                {
                    m_WorkersList.Add(oWorker);
                }
            }

            internal void Invoke()
            {
                foreach (IWorkerThread oWorker in m_WorkersList)
                {
                    // Each worker gets a new thread running its DoWork; new threads are foreground
                    // threads by default, so they keep the process alive until they end.
                    Thread oThread = new Thread(new ThreadStart(oWorker.DoWork));
                    oThread.Start();
                    Thread.Sleep(0); // yield one time slice
                    m_ThreadsList.Add(oThread);
                }
            }
            internal void Join()
            {
                foreach (Thread oThread in m_ThreadsList)
                {
                    // Blocks until each thread ends; joining a thread that already finished
                    // returns at once.
                    oThread.Join();
                }
            }
            internal void Interrupt()
            {
                foreach (Thread oThread in m_ThreadsList)
                {
                    // Interrupts every started thread; a thread that never blocks again runs on to
                    // completion regardless.
                    oThread.Interrupt();
                }
            }
            internal bool HasInvokeError()
            {
                foreach (IWorkerThread oWorker in m_WorkersList)
                {
                    // True as soon as any worker has recorded an error.
                    if (oWorker.Error != null)
                        return true;
                }
                return false;
            }
            internal void ThrowInvokeError()
            {
                foreach (IWorkerThread oWorker in m_WorkersList)
                {
                    // Throws for the first worker in add order that has an error, so a file copy
                    // error is reported ahead of a replication error and later errors are not
                    // reported.
                    if (oWorker.Error != null)
                        throw new ACISInternalException(oWorker.Error);
                }
            }
        }

        /// <summary>
        /// Imports or replicates a batch class from its upload folder. Before replication and
        /// import read from it, the upload folder is moved to a sibling .working folder while a
        /// batch class semaphore is held, and the .working folder is always deleted at the end.
        /// Nothing happens when the class already exists and needs no replication.
        /// </summary>
        private void InsertBatchClass(string strTransferID, string strTIDUploadFolder)
        {
            using (KdbLog oLog = new KdbLog())
            {
                IKdoSemaphore oSeizedSemaphore = null;

                bool bRestoreBatchDefFolder = false;
                // Example: upload folder C:\cache\{site}\{tid} gives
                // C:\cache\{site}\{tid}.working.
                string strBatchDefFolder = strTIDUploadFolder + ".working";

                try
                {
                    string strBatchDefName = GetBatchDefName(strTransferID);

                    // An empty name from GetBatchDefName means no batch class with this GUID
                    // exists yet, so the name is read from BatchDef/Name in the uploaded
                    // BatchClass.xml instead.
                    bool bNewBatchDef = (strBatchDefName.Length == 0);

                    // Check if we need to replicate the batch class
                    if (bNewBatchDef)
                    {
                        string strBatchClassXml = string.Format(@"{0}\BatchClass.xml", strTIDUploadFolder);
                        Galtarix.RENLETEC.Xml.DataElement batchClassXml = new Galtarix.RENLETEC.Xml.DataElement();
                        batchClassXml.LoadFromFile(strBatchClassXml, System.Xml.ValidationType.None);
                        Galtarix.RENLETEC.Xml.DataElement oBatchDef = batchClassXml.FindChildElementByName("BatchDef", true);
                        strBatchDefName = oBatchDef.FindChildElementByName("Name", true).ElementText;
                    }

                    // Replication is needed only when the replication settings allow this class
                    // name and no replication record exists yet for its GUID; InsertBatchClass
                    // writes that record only after replication succeeds.
                    bool bBatchDefReplication = ACISData.ReplicationSetting.CanReplicate(strBatchDefName) && 
                                                !HasBatchDefReplication(strTransferID);

                    if (bNewBatchDef || bBatchDefReplication)
                    {
                        // SeizeBatchDefSemaphore returns a semaphore or throws; it does not return
                        // null.
                        oSeizedSemaphore = SeizeBatchDefSemaphore(strTransferID);
                        if (oSeizedSemaphore != null)
                        {
                            // Files are made read-only before the move, and bRestoreBatchDefFolder
                            // tells the finally block to reset them if the move does not happen.
                            SetDirectoryAttribute(strTIDUploadFolder, System.IO.FileAttributes.ReadOnly);
                            bRestoreBatchDefFolder = true;

                            // A .working folder left from an earlier attempt is removed first,
                            // since Directory.Move throws when the destination already exists.
                            DeleteDirectory(strBatchDefFolder, 0);
                            System.IO.Directory.Move(strTIDUploadFolder, strBatchDefFolder);

                            // After the move the files are set back to Normal in their new
                            // location and the restore flag is cleared.
                            SetDirectoryAttribute(strBatchDefFolder, System.IO.FileAttributes.Normal);
                            bRestoreBatchDefFolder = false; // Directory already moved so dont need to restore it

                            if (bBatchDefReplication)
                            {
                                // Create a thread for data replication
                                BatchClassReplication oReplication = new BatchClassReplication(strTransferID, strBatchDefFolder);
                                // DoWork runs synchronously on this thread, so its Error property
                                // can be checked as soon as it returns.
                                oReplication.DoWork();

                                if (null == oReplication.Error)
                                {
                                    AddBatchDefReplication(strTransferID, strBatchDefName);
                                }
                                else
                                {                                   
                                    // Destroy any replicated data
                                    oReplication.DeleteReplicatedData();

                                    //Rethrow the error
                                    throw new ACISInternalException(oReplication.Error);
                                }
                            }

                            if (bNewBatchDef)
                            {
                                string strBatchClassXml = string.Format(@"{0}\BatchClass.xml", strBatchDefFolder);
                                bool bCentralSite = false;

                                int nBatchDefID = 0;
                                string strSiteGUID = "";

                                IKdoDatabase oDatabase = ACISData.NewKdoDatabase();

                                using (new DBCopy.KcDatabase(ref oDatabase))
                                {
                                    oDatabase.OpenXmlFile(strBatchClassXml);

                                    // The BatchClass.xml is opened as a database, and only the
                                    // first BatchDef row's BatchDefID and SiteGUID are read.
                                    KdoRecordset oRecordset = oDatabase.OpenRecordset("SELECT BatchDefID, SiteGUID FROM BatchDef");
                                    using (new DBCopy.KcRecordset(ref oRecordset))
                                    {
                                        strSiteGUID = oRecordset.get_FieldValueString("SiteGUID");
                                        nBatchDefID = oRecordset.get_FieldValueLong("BatchDefID");

                                        oRecordset.Close();
                                    }

                                    // The class counts as coming from this central site when its
                                    // SiteGUID is non-empty and equals CentralSiteGUID; a SiteGUID
                                    // that is not a valid GUID makes new Guid throw, which is
                                    // logged and rethrown.
                                    bCentralSite = (strSiteGUID.Length > 0 &&
                                                    ACISData.CentralSiteGUID == new Guid(strSiteGUID));
                                    if (bCentralSite)
                                    {
                                        DorvolinDatabaseVersion eBatchClassDbVersion;

                                        oRecordset = oDatabase.OpenRecordset("SELECT VersionNumber FROM DatabaseVars");
                                        using (new DBCopy.KcRecordset(ref oRecordset))
                                        {
                                            eBatchClassDbVersion = (DorvolinDatabaseVersion)oRecordset.get_FieldValueLong("VersionNumber");
                                            oRecordset.Close();
                                        }
                                        // The XML database is closed before the central-site
                                        // import, which is given the XML file by path.
                                        if ((oDatabase != null) && oDatabase.IsOpen)
                                        {
                                            oDatabase.Close();
                                        }
                                        // Batch class XML whose DatabaseVars version is below 35
                                        // goes through the old-format import with DORVOLIN_DB_5_0
                                        // as the version; 35 and above import by BatchDefID.
                                        if ((int)eBatchClassDbVersion < 35)
                                        {                                         
                                            m_oACIServer.ImportOldBatchClassXmlToOriginalSite(strBatchClassXml,
                                                                                              (short)DorvolinDatabaseVersion.DORVOLIN_DB_5_0, (short)0);
                                        }
                                        else
                                        {
                                            m_oACIServer.ImportBatchClassXmlToOriginalSite(strBatchClassXml, nBatchDefID);
                                        }
                                    }
                                    else
                                    {
                                        // Classes from other sites are imported with the
                                        // still-open XML database, which is closed afterwards; the
                                        // as cast passes null if the object is not a KdoDatabase.
                                        m_oACIServer.ImportBatchClassXml(strBatchClassXml, strTransferID, oDatabase as KdoDatabase);

                                        if ((oDatabase != null) && oDatabase.IsOpen)
                                        {
                                            oDatabase.Close();
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    oLog.Log(e);
                    throw;
                }
                finally
                {
                    // Runs on every path: the .working folder is removed whether the import
                    // succeeded, failed or never moved anything.
                    DeleteDirectory(strBatchDefFolder, 0);

                    if (bRestoreBatchDefFolder)
                    {
                        // Reached only when the files were made read-only but the move did not
                        // complete, so the upload folder is not left read-only.
                        SetDirectoryAttribute(strTIDUploadFolder, System.IO.FileAttributes.Normal);
                    }

                    if (oSeizedSemaphore != null)
                    {
                        // The semaphore is relinquished only if it is still held, and its COM
                        // reference is released in every case.
                        if (oSeizedSemaphore.IsSeized)
                        {
                            oSeizedSemaphore.Relinquish();
                        }
                        if (System.Runtime.InteropServices.Marshal.IsComObject(oSeizedSemaphore)) System.Runtime.InteropServices.Marshal.ReleaseComObject(oSeizedSemaphore);
                    }
                }
            }
        }

        //
        // Get all subdirs and files and set them to the specified attribute.  
        // This cannot be done by using a wildcard with the attrib call since 
        // there is a condition when the working folder is the actual attribute
        // being set.
        //
        private void SetDirectoryAttribute(string strDirectory, System.IO.FileAttributes eAttribute)
        {
            // A missing directory is skipped silently. Only files get the attribute; the
            // directories themselves keep theirs while subdirectories are walked recursively.
            if (System.IO.Directory.Exists(strDirectory))
            {
                System.IO.DirectoryInfo oDirectory = new System.IO.DirectoryInfo(strDirectory);
                foreach (System.IO.FileInfo oFile in oDirectory.GetFiles())
                {
                    System.IO.File.SetAttributes(oFile.FullName, eAttribute);
                    
                }

                foreach (System.IO.DirectoryInfo oDir in oDirectory.GetDirectories())
                {
                    SetDirectoryAttribute(oDir.FullName, eAttribute);
                }
            }
        }

        /// <summary>
        /// Creates a batch class semaphore keyed by the given GUID for the central site's station
        /// and seizes it. On failure the exception propagates and no semaphore is returned to the
        /// caller.
        /// </summary>
        private IKdoSemaphore SeizeBatchDefSemaphore(string strBatchDefGuid)
        {
            IKdoSemaphore oSeizedSemaphore = null;
            try
            {
                oSeizedSemaphore = new KdoSemaphore(); ;
                oSeizedSemaphore.Create((Galtarix.IKdoLib.KdoDatabase)m_oDatabase, SemaphoreType.KdoSemBatchClassDef, strBatchDefGuid, ACISData.CentralSiteInfo.StationID);
                oSeizedSemaphore.Seize(true, 0, 0);
            }
            catch (Exception)
            {
                oSeizedSemaphore = null;
                throw;
            }
            return oSeizedSemaphore;

        }

        /// <summary>
        /// Looks up the batch class by its braced GUID and returns an empty string when no row is
        /// found, which InsertBatchClass reads as a new class.
        /// </summary>
        private string GetBatchDefName(string strBatchDefGuid)
        {
            string strBatchDefName = "";
            KdoCommand oCommand = m_oDatabase.GetNewCommand("procGetBatchDefByGuid", CommandType.KdoCmdStoredProc);

            using (new DBCopy.KcCommand(ref oCommand))
            {
                // 38 is the length of a braced GUID string: 32 hex digits, 4 hyphens and 2 braces.
                IKdoParameter oParameter = oCommand.AddParameter("strBatchDefGUID", strBatchDefGuid, 38, ParameterType.KdoCmdInputParam);

                using (new DBCopy.KcParameter(ref oParameter))
                {
                    KdoRecordset oRecordset = oCommand.OpenRecordset();
                    using (new DBCopy.KcRecordset(ref oRecordset))
                    {
                        if (!oRecordset.EOF)
                        {
                            strBatchDefName = oRecordset.get_FieldValueString("Name");
                        }
                        oRecordset.Close();
                    }
                }
            }

            return strBatchDefName;
        }

        /// <summary>
        /// True when procGetAcisCBatchClassRep returns at least one row for the GUID.
        /// </summary>
        private bool HasBatchDefReplication(string strBatchDefGuid)
        {
            bool bHasReplication = false;
            KdoCommand oCommand = m_oDatabase.GetNewCommand("procGetAcisCBatchClassRep", CommandType.KdoCmdStoredProc);

            using (new DBCopy.KcCommand(ref oCommand))
            {
                IKdoParameter oParameter = oCommand.AddParameter("strBatchDefGUID", strBatchDefGuid, 38, ParameterType.KdoCmdInputParam);

                using (new DBCopy.KcParameter(ref oParameter))
                {
                    KdoRecordset oRecordset = oCommand.OpenRecordset();
                    using (new DBCopy.KcRecordset(ref oRecordset))
                    {
                        bHasReplication = (oRecordset.RowCount > 0);
                        oRecordset.Close();
                    }
                }
            }
            return bHasReplication;
        }

        /// <summary>
        /// Runs procAddAcisCBatchClassRep with the batch class GUID and name; InsertBatchClass
        /// calls it only after replication has succeeded.
        /// </summary>
        private void AddBatchDefReplication(string strBatchDefGuid, string strBatchDefName)
        {
            KdoCommand oCommand = m_oDatabase.GetNewCommand("procAddAcisCBatchClassRep", CommandType.KdoCmdStoredProc);

            using (new DBCopy.KcCommand(ref oCommand))
            {
                IKdoParameter oParameter1 = oCommand.AddParameter("strBatchDefGUID", strBatchDefGuid, 38, ParameterType.KdoCmdInputParam);
                IKdoParameter oParameter2 = oCommand.AddParameter("strBatchDefName", strBatchDefName, 32, ParameterType.KdoCmdInputParam);

                using (new DBCopy.KcParameter(ref oParameter1))
                {
                    using (new DBCopy.KcParameter(ref oParameter2))
                    {
                        oCommand.Execute(false);
                    }
                }
            }
        }



        private void CreateApplicationMonitor()
        {
            string strEngPath = AscentInfo.GetRegistrySetting("Pathname");
            // The monitor is published only when the Pathname registry setting is non-empty and
            // the profile manager reports an enterprise license; otherwise m_oApplicationMonitor
            // stays null and every monitor update in this class is skipped.
            if (strEngPath != null && strEngPath.Length > 0 && ACISData.ACISProfileManager.HasEnterpriseLicense())
            {
                m_oApplicationMonitor = InstrumentationProvider.PublishApplication(15000);
            
                ACIServerLog.InitMonitorLog();
            }
        }

        /// <summary>
        /// Removes a directory tree through the robust filesystem. An empty path, or one that is
        /// not an existing directory, does nothing, while a null path throws on the Length check. A
        /// retry time is set only when positive, so 0 keeps whatever retry setting the new
        /// filesystem object has.
        /// </summary>
        public void DeleteDirectory(string strDir, int nRetrySeconds = 0)
        {
            if (strDir.Length > 0)
            {
                DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new DorvolinFileSys.DorvolinRobustFilesystemClass();
                using (new ComDisposer(fileSystem))
                {
                    if (fileSystem.DirectoryExists(strDir, false))
                    {
                        if (nRetrySeconds > 0)
                        {
                            fileSystem.SetRetrySeconds(nRetrySeconds);
                        }
                        fileSystem.RemoveDirectory(strDir, true);
                    }
                }
            }
        }

        /// <summary>
        /// Copies the uploaded BatchClass.xml to BatchClassXmlCacheFolder\{GUID}\BatchClass.xml,
        /// creating the folder when it is missing; ActionInsert passes the transfer ID as the GUID.
        /// </summary>
        void CacheBatchClassXML(string strUploadFolder, string BatchDefGuid)
        {
            string strSrcXml = System.IO.Path.Combine(strUploadFolder, "BatchClass.xml");
            string strCacheFolder = System.IO.Path.Combine(ACISData.BatchClassXmlCacheFolder, BatchDefGuid);
            string strDestXml = System.IO.Path.Combine(strCacheFolder, "BatchClass.xml");

            DorvolinFileSys.DorvolinRobustFilesystem fileSystem = new DorvolinFileSys.DorvolinRobustFilesystemClass();
            using (new ComDisposer(fileSystem))
            {
                if (!fileSystem.DirectoryExists(strCacheFolder, false))
                {
                    fileSystem.CreateDirectory(strCacheFolder);
                }
                fileSystem.CopyFile(strSrcXml, strDestXml);
            }
        }
        #endregion
    }
}
