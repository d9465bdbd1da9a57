/*
 * Records usage statistics for the service in a stats database, but only while the system database
 * reports user tracking as enabled. A module launch row is inserted first, and its GUID is kept in
 * a static field. Batch module rows are inserted only while that GUID is set; each one's GUID goes
 * back to the caller, who later passes it in to close the row with a description, status and
 * priority. Closing a batch row also writes per-form-type document and page counts read from the
 * batch database. Closing the launch row stamps its end time and clears the GUID, and failures are
 * logged instead of thrown.
 */
using System;
using System.Diagnostics;
using System.Security;
using System.Security.Principal;
using System.Threading;
using Galtarix.IKdoLib;
using Galtarix.DBCopy;
using Galtarix.RENLETEC.Log;
using Galtarix.ACSBST;

namespace Galtarix.ACIS.ACIService
{
    /// <summary>
    /// Contains information used for building stats records prior to insertion in stats tables
    /// </summary>
    internal class Stats
    {
        /// <summary>
        /// Written as ModuleCloseUniqueID when a batch row is closed, and as the last token of the
        /// ModuleUniqueID of the launch row.
        /// </summary>
        private const string c_strModuleID = "ACIRSA.exe";
        /// <summary>
        /// GUID of the current StatsModuleLaunch row, shared by every method below. It is empty
        /// until AddStatsModuleLaunchRecord inserts a row, and it is emptied again by
        /// UpdateStatsModuleLaunchRecord. While it is empty, AddStatsBatchModuleRecord inserts
        /// nothing.
        /// </summary>
        private static string sm_strModuleLaunchID = string.Empty;
        /// <summary>
        /// Cached user identity, filled once by GetCurrentUserInfo and reused for every later
        /// launch row.
        /// </summary>
        private static string m_strCurrentUserID = string.Empty;
        private static string m_strUserCurrentName = string.Empty;

        /// <summary>
        /// StatsDB Table names
        /// </summary>
        private const string c_strEnableUserTracking = "EnableUserTracking";
        private const string c_strModuleLaunchID = "ModuleLaunchID";
        private const string c_strUserID = "UserID";
        private const string c_strUserName = "UserName";
        private const string c_strStationID = "StationID";
        private const string c_strSiteID = "SiteID";
        private const string c_strSiteName = "SiteName";
        private const string c_strModuleUniqueID = "ModuleUniqueID";
        private const string c_strModuleName = "ModuleName";
        private const string c_strStartDateTime = "StartDateTime";
        private const string c_strEndDateTime = "EndDateTime";
        private const string c_strDbTimeZone = "TimeZone";
        private const string c_strBatchModuleID = "BatchModuleID";
        private const string c_strExternalBatchID = "ExternalBatchID";
        private const string c_strBatchDescription = "BatchDescription";
        private const string c_strModuleCloseUniqueID = "ModuleCloseUniqueID";
        private const string c_strBatchStatus = "BatchStatus";
        private const string c_strPriority = "Priority";
        private const string c_strFormDefID = "FormDefID";

        private const string c_strDocDefName = "DocDefName";
        private const string c_strFormTypeName = "FormTypeName";
        private const string c_strDocClassName = "DocClassName";
        private const string c_strFormTypeEntryID = "FormTypeEntryID";
        private const string c_strDocuments = "Documents";
        private const string c_strDocCount = "DocCount";
        private const string c_strFormName = "FormName";
        private const string c_strPages = "Pages";
        private const string c_strPageCount = "PageCount";
        private const string c_strRejectedDocs = "RejectedDocs";
        private const string c_strRejDocCount = "RejDocCount";
        private const string c_strRejectedPages = "RejectedPages";
        private const string c_strRejPageCount = "RejPageCount";

        /// <summary>
        /// Stored Procedure Names
        /// </summary>
        private const string c_strProcIsUserTrackingEnabled = "procIsUserTrackingEnabled";
        private const string c_strProcOrphanStatsModuleLaunch = "procOrphanStatsModuleLaunch";
        private const string c_strProcOrphanStatsBatchModule = "procOrphanStatsBatchModule";
        private const string c_strProcUpdateStatsModuleLaunch = "procUpdateStatsModuleLaunch";
        private const string c_strProcUpdateStatsBatchModule= "procUpdateStatsBatchModule";
        private const string c_strProcUpdateOrphanStatsTable = "procUpdateOrphanStatsTable";

        /// <summary>
        /// Batch Db Function Names
        /// </summary>
        private const string c_strFuncDocumentStats = "funcDocumentStats";
        private const string c_strFuncDocumentPageStats = "funcDocumentPageStats";
        private const string c_strFuncFormAndDocNames = "funcFormAndDocNames";
        private const string c_strFuncLoosePageStats = "funcLoosePageStats";

#pragma warning disable 414
        private const string c_str_Parameter_ModuleUniqueID = "strModuleUniqueID";
#pragma warning restore 414

        #region private functions and methods

        /// <summary>
        /// Gets the User Id and Name from BST.
        /// </summary>
        private static void GetCurrentUserInfo()
        {
#pragma warning disable 219
            // The lookup runs only while no user ID is cached, so the BST object is created at
            // most until one call succeeds in producing an ID.
            if (String.IsNullOrEmpty(m_strCurrentUserID))
            {
                CBst bst = new CBst();
                try
                {
                    string p = "BST_INIT_KEY_PLACEHOLDER";
                    // Init takes the key by reference and must run before any name query on the
                    // object.
                    bst.Init(ref p);
                    m_strCurrentUserID = bst.GetSamCompatibleName();
                    m_strUserCurrentName = bst.GetNameDisplay();

                    // When the display name comes back empty, the interactive user name is used in
                    // its place.
                    if (String.IsNullOrEmpty(m_strUserCurrentName))
                    {
                        m_strUserCurrentName = bst.GetInteractiveUser();
                    }
                }
                catch (Exception ex)
                {
                }
                finally
                {
                    // Runs whether or not the queries succeeded, so the object is cleaned up and,
                    // if it is a COM object, its references are released on every path.
                    bst.Cleanup();
                    if (System.Runtime.InteropServices.Marshal.IsComObject(bst)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(bst);
                }

                // Any exception from the BST calls is ignored, which lands here with no ID. The
                // Windows account name of the process then serves as both the ID and the display
                // name.
                if (String.IsNullOrEmpty(m_strCurrentUserID))
                {
                    m_strCurrentUserID = System.Security.Principal.WindowsIdentity.GetCurrent().Name;
                    m_strUserCurrentName = m_strCurrentUserID;
                }
            }
#pragma warning restore 219
        }

        #endregion // private fucntions and methods

        #region internal functions and methods

        /// <summary>
        /// Generates a new GUID string
        /// </summary>
        /// <returns>String GUID</returns>
        internal static string NewGuid()
        {
            // Format "B" yields 38 characters, for example
            // "{00000000-0000-0000-0000-000000000000}". That length matches the 38 passed as the
            // size of the strGuidID stored-procedure parameter and the split point used by
            // TIDSemaphoreName.
            return Guid.NewGuid().ToString("B");
        }

        /// <summary> Adds an StatsBatchModule record
        /// </summary>
        internal static string AddStatsBatchModuleRecord(IKdoDatabase oSystemDatabase, IKdoDatabase oStatsDatabase,
            int nBatchID)
        {
            string strBatchModuleID = "";
            // No launch row means no parent to link to, so the method returns an empty string.
            // That empty string later makes UpdateStatsBatchModuleRecord do nothing.
            if (sm_strModuleLaunchID.Length > 0)
            {
                using (KdbLog oLog = new KdbLog())
                {
                    try
                    {
                        if (IsUserTrackingEnabled(oSystemDatabase))
                        {
                            // The GUID is only generated when tracking is on, so a disabled flag
                            // also returns an empty string.
                            strBatchModuleID = NewGuid();

                            IKdoRecordset oRs = oStatsDatabase.OpenTableForInsert("StatsBatchModule");
                            using (new KcRecordset(ref oRs))
                            {
                                oRs.AddNew();
                                oRs.set_FieldValue(c_strBatchModuleID, strBatchModuleID);
                                // The batch ID passed in is stored as ExternalBatchID, and the row
                                // is linked to the current launch through ModuleLaunchID.
                                oRs.set_FieldValue(c_strExternalBatchID, nBatchID);
                                oRs.set_FieldValue(c_strModuleLaunchID, sm_strModuleLaunchID);
                                oRs.set_FieldValue(c_strStartDateTime, DateTime.Now);
                                // Stores minus the local UTC offset in minutes. For UTC-05:00 the
                                // offset is -300, so 300 is stored; for UTC+01:00 the value stored
                                // is -60.
                                oRs.set_FieldValue(c_strDbTimeZone, -(int)TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow).TotalMinutes);
                                oRs.Update();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ACIServerLog.LogError(ex, oLog);
                    }
                }
            }
            // Returns the GUID of the inserted row, or an empty string if nothing was inserted. If
            // an exception is thrown after the GUID is generated, that GUID is still returned.
            return (strBatchModuleID);
        }

        /// <summary> Update an StatsBatchModule record
        /// </summary>
        internal static void UpdateStatsBatchModuleRecord(IKdoDatabase oKdoDbACSystem, IKdoDatabase oBatchDb,
            IKdoDatabase oStatsDatabase, string strBatchModuleID, string strBatchDescription,
            int nPriority)
        {
            // An empty ID, as returned when no batch row was added, skips the update entirely.
            if (strBatchModuleID.Length > 0)
            {
                using (KdbLog oLog = new KdbLog())
                {
                    try
                    {
                        // Tracking is read from the system database passed in here, not from the
                        // stats database that holds the row.
                        if (IsUserTrackingEnabled(oKdoDbACSystem))
                        {
                            bool bUpdated = false;

                            KdoCommand oCommand = oStatsDatabase.GetNewCommand(c_strProcUpdateStatsBatchModule,
                                CommandType.dbCmdStoredProc);

                            using (new KcCommand(ref oCommand))
                            {
                                // The stored procedure is given the batch module GUID, and the
                                // returned recordset is treated as the editable row for that GUID.
                                IKdoParameter oIKdoParameter = oCommand.AddParameter("strGuidID", strBatchModuleID,
                                    38, ParameterType.dbParamInput);
                                using (new KcParameter(ref oIKdoParameter))
                                {
                                    KdoRecordset oRs = oCommand.OpenRecordset();
                                    using (new KcRecordset(ref oRs))
                                    {
                                        // When no row matches the GUID, nothing is written and no
                                        // form type stats follow.
                                        if (oRs.EOF == false)
                                        {
                                            oRs.set_FieldValue(c_strBatchDescription, strBatchDescription);
                                            oRs.set_FieldValue(c_strModuleCloseUniqueID, c_strModuleID);
                                            oRs.set_FieldValue(c_strModuleName, new ACIServiceRes().ServiceName);
                                            oRs.set_FieldValue(c_strEndDateTime, DateTime.Now);
                                            oRs.set_FieldValue(c_strDbTimeZone, -(int)TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow).TotalMinutes);
                                            // The status is always written as absBS_INPROGRESS2,
                                            // 0x200, whatever the batch state is.
                                            oRs.set_FieldValue(c_strBatchStatus,
                                                Stats.BatchStatusEnum.absBS_INPROGRESS2);
                                            oRs.set_FieldValue(c_strPriority, nPriority);
                                            oRs.Update();
                                            bUpdated = true;
                                        }
                                    }
                                }
                            }

                            // Form type rows are added only after the parent batch row was found
                            // and updated, so each one references an existing BatchModuleID.
                            if (bUpdated)
                            {
                                Stats.StatsFormType oSfrmType = new Stats.StatsFormType(oStatsDatabase, oBatchDb,
                                    strBatchModuleID);

                                oSfrmType.AddFormTypes();

                                oSfrmType = null;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ACIServerLog.LogError(ex, oLog);
                    }
                }
            }
        }

        /// <summary>
        /// Adds a StatsModuleLaunch record
        /// </summary>
        internal static void AddStatsModuleLaunchRecord(IKdoDatabase oKdoSystemDatabase,
            IKdoDatabase oKdoStatsDatabase)
        {
            // Cleared first, so that disabled tracking or an early failure leaves no launch ID.
            // Batch rows are then skipped.
            sm_strModuleLaunchID = string.Empty;

            using (KdbLog oLog = new KdbLog())
            {
                try
                {
                    if (IsUserTrackingEnabled(oKdoSystemDatabase))
                    {
                        string strStationID = ACISData.CentralSiteInfo.StationID;
                        Int32 nSiteID = ACISData.CentralSiteInfo.SiteID;
                        string strSiteName = ACISData.CentralSiteInfo.SiteName;
                        // Fills the static user fields before they are written below.
                        GetCurrentUserInfo();

                        KdoRecordset oRs = oKdoStatsDatabase.OpenTableForInsert("StatsModuleLaunch");
                        using (new KcRecordset(ref oRs))
                        {
                            oRs.AddNew();
                            // The GUID is stored in the shared field here, before the insert
                            // finishes, so later batch rows can reference it.
                            sm_strModuleLaunchID = NewGuid();

                            int lPID = 0;
                            string strCurrentProcessName = string.Empty;

                            EventWaitHandle oWaitHandle = new EventWaitHandle(false, EventResetMode.ManualReset);

                            // The process ID and name are read on a thread-pool thread, and the
                            // lambda assigns them to the two locals above.
                            ThreadPool.QueueUserWorkItem(_ =>
                            {
                                Process currentProcess = Process.GetCurrentProcess();

                                lPID = currentProcess.Id;
                                strCurrentProcessName = currentProcess.ProcessName;
                                oWaitHandle.Set();
                            });

                            // Blocks until the worker has set the event, so lPID and
                            // strCurrentProcessName hold the real values and not 0 and an empty
                            // string when they are written below.
                            oWaitHandle.WaitOne();

                            oRs.set_FieldValue(c_strModuleLaunchID, sm_strModuleLaunchID);

                            oRs.set_FieldValue(c_strStartDateTime, DateTime.Now);

                            oRs.set_FieldValue(c_strDbTimeZone, -(int)TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow).TotalMinutes);

                            // Yields the form "process ID, process name, module ID"; for a process
                            // with ID 4120 named svc, the value is "4120 svc ACIRSA.exe".
                            oRs.set_FieldValue(c_strModuleUniqueID,
                                string.Format("{0} {1} {2}", lPID, strCurrentProcessName, c_strModuleID));
                            oRs.set_FieldValue(c_strModuleName, new ACIServiceRes().ServiceName);
                            oRs.set_FieldValue(c_strUserID, m_strCurrentUserID);
                            oRs.set_FieldValue(c_strUserName, m_strUserCurrentName);
                            oRs.set_FieldValue(c_strStationID, strStationID);
                            oRs.set_FieldValue(c_strSiteID, nSiteID);
                            oRs.set_FieldValue(c_strSiteName, strSiteName);

                            oRs.Update();
                        }
                    }
                }
                catch (Exception ex)
                {
                    ACIServerLog.LogError(ex, oLog);
                }
            }
        }

        /// <summary>
        /// Updates a StatsModuleLaunch record
        /// </summary>
        internal static void UpdateStatsModuleLaunchRecord()
        {
            // Without a launch row there is nothing to close, so no database is opened.
            if (sm_strModuleLaunchID != null && sm_strModuleLaunchID.Length > 0)
            {
                using (KdbLog oLog = new KdbLog())
                {
                    try
                    {
                        IKdoDatabase oKdoDbACSystem = null;
                        IKdoDatabase oKdoDbStats = null;

                        // Opens its own system and stats connections, which the KcDatabase
                        // wrappers below dispose of in the reverse order.
                        oKdoDbACSystem = ACISData.OpenNewKdoDatabase();
                        oKdoDbStats = ACISData.OpenNewStatsDatabase();

                        using (new KcDatabase(ref oKdoDbACSystem))
                        using (new KcDatabase(ref oKdoDbStats))
                        {
                            if (IsUserTrackingEnabled(oKdoDbACSystem))
                            {
                                IKdoCommand oCommand = oKdoDbStats.GetNewCommand(c_strProcUpdateStatsModuleLaunch,
                                    CommandType.dbCmdStoredProc);
                                using (new KcCommand(ref oCommand))
                                {
                                    KdoParameter oIKdoParameter = oCommand.AddParameter("strGuidID",
                                        sm_strModuleLaunchID, 38,
                                        ParameterType.dbParamInput);
                                    using (new KcParameter(ref oIKdoParameter))
                                    {
                                        IKdoRecordset oRs = oCommand.OpenRecordset();
                                        using (new KcRecordset(ref oRs))
                                        {
                                            if (oRs.EOF == false)
                                            {
                                                // Only the end time and time zone are written, and
                                                // only when the stored procedure returns a row for
                                                // the launch GUID.
                                                oRs.set_FieldValue(c_strEndDateTime, DateTime.Now);
                                                oRs.set_FieldValue(c_strDbTimeZone, -(int)TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow).TotalMinutes);
                                                oRs.Update();
                                            }
                                        }
                                    }
                                }

                                // Cleared even when no row was found, as long as tracking is on.
                                // Later batch rows are then skipped until a new launch row is
                                // added. When tracking is off, the ID is kept.
                                sm_strModuleLaunchID = string.Empty;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ACIServerLog.LogError(ex, oLog);
                    }
                }
            }
        }


        /// <summary>
        /// Determines if user tracking is enabled
        /// </summary>
        /// <param name="oKdoDatabase">KdoDatabase object that contains the tracking status.</param>
        /// <returns>bool</returns>
        private static bool IsUserTrackingEnabled(IKdoDatabase oKdoDatabase)
        {
            using (KdbLog oLog = new KdbLog())
            {
                bool bEnableUserTracking = false;

                try
                {
                    IKdoCommand oCommand = oKdoDatabase.GetNewCommand(c_strProcIsUserTrackingEnabled,
                        CommandType.dbCmdStoredProc);
                    using (new KcCommand(ref oCommand))
                    {
                        IKdoRecordset oRs = oCommand.OpenRecordset();
                        using (new KcRecordset(ref oRs))
                        {
                            // Reads the flag from the first row of the stored procedure result;
                            // any non-zero short value counts as enabled.
                            bEnableUserTracking = oRs.get_FieldValueShort(c_strEnableUserTracking) != 0;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failed query is logged and reported as disabled, so the callers skip their
                    // stats writes and do not throw.
                    ACIServerLog.LogError(ex, oLog);
                }

                return bEnableUserTracking;
            }
        }

        #endregion // internal fucntions and methods

        #region statusEnums

        /// <summary>
        /// Batch status enum (copied from ACSVCommon.dll)
        /// </summary>
        internal enum BatchStatusEnum
        {
            /// <summary>
            /// Bit flag values; absBS_INPROGRESS2 is the only value written in this file.
            /// </summary>
            absBS_READY = 0x00000002,
            absBS_INPROGRESS = 0x00000004,
            absBS_SUSPENDED = 0x00000008,
            absBS_ERROR = 0x00000020,
            absBS_COMPLETED = 0x00000040,
            absBS_RESERVED = 0x00000080,
            absBS_INPROGRESS2 = 0x00000200, // Edited and Complete
        }

        #endregion // statusEnums

        /// <summary>
        /// Class that handles FormType stats
        /// </summary>
        internal class StatsFormType
        {
            #region internal structures

            /// <summary>
            /// Target database for the StatsFormType rows.
            /// </summary>
            private IKdoDatabase m_oStatsDb;
            /// <summary>
            /// Source database whose functions supply the document counts, page counts and form
            /// names.
            /// </summary>
            private IKdoDatabase m_oBatchDb;
            /// <summary>
            /// Parent batch row GUID stamped on every StatsFormType row this instance writes.
            /// </summary>
            private string m_strBatchModuleID;

            #endregion

            #region internal functions and methods

            /// <summary>
            /// Holds the two connections and the parent GUID for AddFormTypes. Nothing is read
            /// until that method runs.
            /// </summary>
            internal StatsFormType(IKdoDatabase oStatsDb, IKdoDatabase oBatchDb, string strBatchModuleID)
            {
                m_oStatsDb = oStatsDb;
                m_oBatchDb = oBatchDb;
                m_strBatchModuleID = strBatchModuleID;
            }

            /// <summary>
            /// Opens the document and page stats recordsets once, then writes one StatsFormType row
            /// for each row of the form and document names result. It adds one row for form type 0
            /// with no name row and one loose pages row. For example, three named forms produce
            /// five rows.
            /// </summary>
            internal void AddFormTypes()
            {
                IKdoCommand oDocumentStatsCommand = m_oBatchDb.GetNewCommand(c_strFuncDocumentStats,
                    CommandType.dbCmdDbFunction);

                using (new KcCommand(ref oDocumentStatsCommand))
                {
                    // Kept open for the whole loop, because FindStatsRecord rewinds and scans it
                    // again for every form type.
                    IKdoRecordset oRsDocumentStats = oDocumentStatsCommand.OpenRecordset();
                    using (new KcRecordset(ref oRsDocumentStats))
                    {
                        IKdoCommand oPageStatsCommand = m_oBatchDb.GetNewCommand(c_strFuncDocumentPageStats,
                            CommandType.dbCmdDbFunction);

                        using (new KcCommand(ref oPageStatsCommand))
                        {
                            IKdoRecordset oRsDocumentPageStats = oPageStatsCommand.OpenRecordset();

                            IKdoCommand oFormAndDocNamesCommand =
m_oBatchDb.GetNewCommand(c_strFuncFormAndDocNames, CommandType.dbCmdDbFunction);

                            using (new KcCommand(ref oFormAndDocNamesCommand))
                            {
                                IKdoRecordset oRsFormAndDocNames = oFormAndDocNamesCommand.OpenRecordset();

                                using (new KcRecordset(ref oRsFormAndDocNames))
                                {
                                    while (oRsFormAndDocNames.EOF == false)
                                    {
                                        // This form definition ID is the key used to find the
                                        // matching row in the document stats and page stats
                                        // recordsets.
                                        int nFormTypeID = oRsFormAndDocNames.get_FieldValueLong(c_strFormDefID);

                                        // The names recordset is passed positioned on the current
                                        // row, which supplies the form and document class names.
                                        AddFormTypeRecord(nFormTypeID, oRsDocumentStats, oRsDocumentPageStats,
                                            oRsFormAndDocNames);
                                        oRsFormAndDocNames.MoveNext();
                                    }
                                }
                            }

                            // To catch Unregistered Form Types
                            AddFormTypeRecord(0, oRsDocumentStats, oRsDocumentPageStats, null);
                        }
                    }
                }

                // Runs after all form type recordsets are disposed and adds one more row with the
                // loose page totals.
                AddLoosePageRecord();
            }

            #endregion // internal functions and methods

            #region private functions and methods

            private void AddFormTypeRecord(int nFormTypeID, IKdoRecordset rsDocs, IKdoRecordset rsPages,
                IKdoRecordset rsNames)
            {
                IKdoRecordset oRs = m_oStatsDb.OpenTableForInsert("StatsFormType");
                using (new KcRecordset(ref oRs))
                {
                    oRs.AddNew();

                    // A null or exhausted names recordset, as in the form type 0 call, gets the
                    // localized FormTypeNone text and no document class name.
                    if (rsNames != null && rsNames.EOF == false)
                    {
                        string name = rsNames.get_FieldValueString(c_strFormName);
                        string docName = rsNames.get_FieldValueString(c_strDocDefName);

                        oRs.set_FieldValue(c_strFormTypeName, name);
                        oRs.set_FieldValue(c_strDocClassName, docName);
                    }
                    else
                    {
                        oRs.set_FieldValue(c_strFormTypeName,
                            new ACIServiceRes().GetString("FormTypeNone"));
                    }

                    oRs.set_FieldValue(c_strFormTypeEntryID, NewGuid());
                    oRs.set_FieldValue(c_strBatchModuleID, m_strBatchModuleID);

                    // FindStatsRecord leaves rsDocs on the matching row, which is why the counts
                    // are read right after it. For ID 0, or when no row matches, Documents and
                    // RejectedDocs are left unset.
                    if (nFormTypeID != 0 && FindStatsRecord(nFormTypeID, rsDocs))
                    {
                        oRs.set_FieldValue(c_strDocuments, rsDocs.get_FieldValue(c_strDocCount));
                        oRs.set_FieldValue(c_strRejectedDocs, rsDocs.get_FieldValue(c_strRejDocCount));
                    }

                    // Same lookup against the page stats; a match supplies PageCount and
                    // RejectedPages for this form type.
                    if (nFormTypeID != 0 && FindStatsRecord(nFormTypeID, rsPages))
                    {
                        oRs.set_FieldValue(c_strPages, rsPages.get_FieldValue(c_strPageCount));
                        oRs.set_FieldValue(c_strRejectedPages, rsPages.get_FieldValue(c_strRejPageCount));
                    }

                    oRs.Update();
                    oRs.Close();
                }
            }

            /// <summary>
            /// Reads the loose page totals from the first row of the batch database function and
            /// inserts them as one StatsFormType row under the localized LoosePages name.
            /// </summary>
            private void AddLoosePageRecord()
            {
                IKdoCommand oCommand = m_oBatchDb.GetNewCommand(c_strFuncLoosePageStats,
                    CommandType.dbCmdDbFunction);

                using (new KcCommand(ref oCommand))
                {
                    int nRejectedPages = 0;
                    int nPageCount = 0;

                    IKdoRecordset oDbRecordSet = oCommand.OpenRecordset();
                    using (new KcRecordset(ref oDbRecordSet))
                    {
                        // Both counts default to 0 in the locals, and they are read from the
                        // current row of the function result.
                        nRejectedPages = oDbRecordSet.get_FieldValueLong(c_strRejPageCount);
                        nPageCount = oDbRecordSet.get_FieldValueLong(c_strPageCount);
                        oDbRecordSet.Close();
                    }

                    IKdoRecordset oIKdoRecordset = m_oStatsDb.OpenTableForInsert("StatsFormType");
                    using (new KcRecordset(ref oIKdoRecordset))
                    {
                        oIKdoRecordset.AddNew();

                        oIKdoRecordset.set_FieldValue(c_strFormTypeEntryID, NewGuid());
                        oIKdoRecordset.set_FieldValue(c_strBatchModuleID, m_strBatchModuleID);
                        oIKdoRecordset.set_FieldValue(c_strFormTypeName,
                            new ACIServiceRes().GetString("LoosePages"));
                        // No document counts are written for this row; only the pages and rejected
                        // pages are set.
                        oIKdoRecordset.set_FieldValue(c_strPages, nPageCount);
                        oIKdoRecordset.set_FieldValue(c_strRejectedPages, nRejectedPages);
                        oIKdoRecordset.Update();
                        oIKdoRecordset.Close();
                    }
                }
            }

            /// <summary>
            /// Linear scan that always starts from the first row. On a match it returns true with
            /// the cursor left on that row. Otherwise it returns false with the cursor at EOF, so
            /// each call costs up to the full length of the recordset.
            /// </summary>
            private Boolean FindStatsRecord(int nFormTypeID, IKdoRecordset oRecordset)
            {
                oRecordset.MoveFirst();

                while (oRecordset.EOF == false)
                {
                    if (nFormTypeID == oRecordset.get_FieldValueLong(c_strFormDefID))
                        return true;

                    oRecordset.MoveNext();
                }

                return false;
            }

            #endregion // private functions and methods
        }
    }

    /// <summary>
    /// A convenience class for converting the composite semaphore name back into the TID and SiteGUID
    /// </summary>
    internal class TIDSemaphoreName
    {
        #region Member variables

        /// <summary>
        /// First 38 characters of the semaphore name, parsed as a GUID.
        /// </summary>
        private Guid m_oTID;
        /// <summary>
        /// Everything after the first 38 characters, parsed as a GUID.
        /// </summary>
        private Guid m_oSiteGUID;
        /// <summary>
        /// The full composite name, kept unchanged and returned by Name.
        /// </summary>
        private string m_strSemaphoreName = string.Empty;

        #endregion // Member variables

        /// <summary>
        /// TIDSemaphoreName constructor based on the composite TID-SiteGUID semaphore name generated by the ACIServer
        /// </summary>
        /// <param name="strSemaphoreName"></param>
        public TIDSemaphoreName(string strSemaphoreName)
        {
            // The name must hold a 38-character braced GUID followed directly by a second GUID. A
            // shorter name makes Substring throw, and text that does not parse makes the Guid
            // constructor throw.
            m_strSemaphoreName = strSemaphoreName;
            // 38 is the length of a GUID in "B" format, 32 hex digits plus four hyphens and two
            // braces, so the split falls right after the first closing brace.
            string strTID = strSemaphoreName.Substring(0, 38);
            string strSiteGUID = strSemaphoreName.Substring(38);
            m_oTID = new Guid(strTID);
            m_oSiteGUID = new Guid(strSiteGUID);
        } // End of TIDSemaphoreName constructor

        /// <summary>
        /// Gets the semaphore name
        /// </summary>
        public string Name
        {
            // Returns the name exactly as passed to the constructor.
            get { return m_strSemaphoreName; }
        }

        /// <summary>
        /// Gets the extracted TID portion of the semaphore
        /// </summary>
        public Guid TID
        {
            // Holds the GUID parsed from the first 38 characters.
            get { return m_oTID; }
        }

        /// <summary>
        /// Gets the extracted SiteGUID portioin of the semaphore
        /// </summary>
        public Guid SiteGUID
        {
            // Holds the GUID parsed from the rest of the name.
            get { return m_oSiteGUID; }
        }
    } // End of class TIDSemaphoreName

    /// <summary>
    /// Summary description for TransferManager Helper.
    /// </summary>
    public static class TransferManagerHelper
    {
        /// <summary>
        /// Extension method usable on any object.
        /// </summary>
        public static string ToSafeString ( this object obj )
        {
            // Null becomes an empty string; any other object returns its own ToString result. For
            // example, a null field value gives "" and the integer 5 gives "5".
            return ( obj ?? string.Empty ).ToString();
        }
    }
}
