/*
 * Caches data from the batch catalog COM database and an admin database, and answers lookups over
 * that cache. Init opens the batch catalog database and loads every process into a table of
 * modules keyed by unique ID, plus a map from process ID to unique ID. InitAdminExtensions must
 * follow it, because it loads users and then batch classes, whose queue rows are resolved through
 * that map. Single-item lookups return new objects built from cached ones, and per-user lookups
 * merge a profile's own rights with its groups' rights. Dispose closes and releases the database,
 * and ComDisposer releases one COM object when it is disposed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// Wraps one object so a using block can release it; Dispose calls Marshal.ReleaseComObject
    /// only when the object is non-null and is a COM wrapper, so plain .NET objects are left alone.
    /// </summary>
    internal class ComDisposer : IDisposable
    {
        private object comObject;

        public ComDisposer(object comObject)
        {
            this.comObject = comObject;
        }

        public void Dispose()
        {
            if (comObject != null && Marshal.IsComObject(comObject))
            {
                Marshal.ReleaseComObject(comObject);
            }
        }
    }

    internal class ACDataReader : IDisposable
    {
        /// <summary>
        /// Holds all processes, deleted ones included, keyed by unique ID; GetModuleByID reads from
        /// here, so queue and rights rows that point at deleted processes still resolve.
        /// </summary>
        private Hashtable m_oModuleHash = new Hashtable();

        /// <summary>
        /// Holds only the processes whose row is not flagged deleted, keyed by unique ID.
        /// </summary>
        private Hashtable m_oLiveModuleHash = new Hashtable();

        /// <summary>
        /// Holds batch classes keyed by name; Hashtable.Add throws if two definitions share a name.
        /// </summary>
        private Hashtable m_oBatchClassHash = new Hashtable();

        /// <summary>
        /// Holds the users filled by LoadUsers; GetUsers hands out this list itself.
        /// </summary>
        private ArrayList m_oUserList = new ArrayList();

        /// <summary>
        /// Maps process ID to unique ID for every process, which lets queue rows and rights rows
        /// that carry process IDs reach the m_oModuleHash entries.
        /// </summary>
        private Hashtable m_oModuleIDHash = new Hashtable();

        /// <summary>
        /// Holds the live modules in the order the database returned them; GetModuleList copies
        /// from it.
        /// </summary>
        private ArrayList m_oLiveModuleList = new ArrayList();

        /// <summary>
        /// Guards the module tables and the batch class table during reloads and most reads; C#
        /// lock is reentrant, so nested GetModuleByID calls on the same thread do not deadlock.
        /// </summary>
        private object m_oAdminDataLock = new object();

        private BCDBCom.BatchCatDBClient m_oACDatabase;

        public ACDataReader()
        {
        }

        /// <summary>
        /// Must run before any other member that touches m_oACDatabase. Opens only when needed,
        /// then checks again, so a failed open surfaces here as CantOpenBatchDatabase. Calling Init
        /// again creates a new client and reloads the processes.
        /// </summary>
        public void Init()
        {
            m_oACDatabase = new BCDBCom.BatchCatDBClientClass();

            if (!m_oACDatabase.IsDatabaseOpen())
            {
                m_oACDatabase.OpenDatabase();
            }

            if (!m_oACDatabase.IsDatabaseOpen())
            {
                throw new AcisConfigException(this, AcisConfigExceptionEnum.CantOpenBatchDatabase);
            }

            LoadProcesses();
        }

        /// <summary>
        /// Requires Init to have run, since LoadUsers uses m_oACDatabase and LoadBatchClasses
        /// resolves queues through m_oModuleIDHash.
        /// </summary>
        public void InitAdminExtensions(IKdoLib.IKdoDatabase oAdminDatabase)
        {
            LoadUsers();
            LoadBatchClasses(oAdminDatabase);
        }

        private void LoadProcesses()
        {
            lock (m_oAdminDataLock)
            {
                // All four tables are cleared together so a reload never mixes old and new
                // entries.
                m_oModuleHash.Clear();
                m_oModuleIDHash.Clear();
                m_oLiveModuleHash.Clear();
                m_oLiveModuleList.Clear();

                Array aoModuleList = m_oACDatabase.GetFunctionProcessesArr();
                
                foreach (BCDBCom.ProcessRow oRow in aoModuleList)
                {
                    ACModule oModule = new ACModule(oRow.UniqueID, oRow.ProcessID, oRow.Name, oRow.Description);

                    // Hashtable.Add throws on a repeated UniqueID or ProcessID, which ends the
                    // load with the tables partly filled.
                    m_oModuleHash.Add(oRow.UniqueID, oModule);
                    m_oModuleIDHash.Add(oRow.ProcessID, oRow.UniqueID);

                    if (!oRow.Deleted)
                    {
                        m_oLiveModuleHash.Add(oRow.UniqueID, oModule);
                        m_oLiveModuleList.Add(oModule);
                    }
                }
            }
        }

        private void LoadUsers()
        {
            m_oUserList.Clear();

            Array aoUsers = m_oACDatabase.GetUsersArr();

            // A null array leaves the user list empty.
            if (aoUsers != null)
            {
                foreach (BCDBCom.UserRow oRow in aoUsers)
                {
                    AcisUser oUser = new AcisUser(oRow.ProfilePrimaryKey, oRow.UserID, oRow.Name, oRow.Description, oRow.Linked);

                    m_oUserList.Add(oUser);
                }
            }
        }

        private void LoadBatchClasses(IKdoLib.IKdoDatabase oAdminDatabase)
        {
            lock (m_oAdminDataLock)
            {
                m_oBatchClassHash.Clear();

                IKdoLib.IKdoRecordset oDefRds = null;
                IKdoLib.IKdoRecordset oQueueRds = null;
                string strSQL;

                try
                {
                    // Both queries sort by BatchDefID, so the two recordsets can be walked
                    // together in one pass. BatchDefID 0 and published definitions are excluded.
                    strSQL = "SELECT * FROM BatchDef WHERE (BatchDefID <> 0) AND (BatchDef.PublishedBatchDefID = 0) ORDER BY BatchDefID";
                    oDefRds = oAdminDatabase.OpenRecordset(strSQL);

                    strSQL = "SELECT * FROM Queue WHERE PublishedBatchDefID=0 ORDER BY BatchDefID, QueueID";
                    oQueueRds = oAdminDatabase.OpenRecordset(strSQL);

                    while (!oDefRds.EOF)
                    {
                        int nBatchClassID = oDefRds.get_FieldValueLong("BatchDefID");
                        string strBatchClassName = oDefRds.get_FieldValueString("Name");
                        string strBatchClassDescription = oDefRds.get_FieldValueString("Description");

                        ACBatchClass oBatchClass = new ACBatchClass(nBatchClassID, strBatchClassName, strBatchClassDescription);

                        // Consumes the queue rows of the current definition. On the first row with
                        // another BatchDefID it breaks without MoveNext, so that row stays current
                        // for the next definition. For example, queue rows for definitions 1, 1, 2
                        // give definition 1 the first two rows and leave definition 2 starting at
                        // the third.
                        while (!oQueueRds.EOF)
                        {
                            int nReadBatchClassID = oQueueRds.get_FieldValueLong("BatchDefID");

                            if (nBatchClassID != nReadBatchClassID)
                            {
                                break;
                            }
                            int nModuleID = oQueueRds.get_FieldValueLong("ProcessID");

                            string strModuleUniqueID = string.Empty;
                            try
                            {
                                // Hashtable's indexer returns null for a missing key, so ToString
                                // throws NullReferenceException and control lands in the catch.
                                strModuleUniqueID = m_oModuleIDHash[nModuleID].ToString();
                            }
                            catch (Exception e)
                            {
                                // Logs the whole process map, the expected and actual counts, and
                                // the ID that was sought, then passes the exception to
                                // ThrowAcisConfigException.
                                CaptureLog oErrorLog = new CaptureLog();
                                StringBuilder sb = new StringBuilder();
                                foreach (System.Collections.DictionaryEntry de in m_oModuleIDHash)
                                {
                                    sb.AppendFormat("{0}: {1}\n", de.Key, de.Value);
                                }
                                sb.AppendFormat("\nExpected m_oModuleIDHash count = {0}", m_oACDatabase.GetFunctionProcessesArr().Length);
                                sb.AppendFormat("\nActual m_oModuleIDHash count = {0}", m_oModuleIDHash.Count);
                                sb.AppendFormat("\nLooking for nModuleID = {0}", nModuleID);
                                oErrorLog.LogError("ACDataReader.LoadBatchClasses()", 244, 0, 0, 0, 0, sb.ToString(), "", e.StackTrace);
                                AcisConfigException.ThrowAcisConfigException(this, e);
                            }

                            // Yields a new module object, so each batch class holds its own module
                            // instances.
                            ACModule oModule = GetModuleByID(strModuleUniqueID);

                            oBatchClass.AddModule(oModule);

                            oQueueRds.MoveNext();
                        }

                        m_oBatchClassHash.Add(oBatchClass.BatchClassName, oBatchClass);

                        oDefRds.MoveNext();
                    }
                }
                finally
                {
                    // Closes and releases both recordsets on success or failure; each one is
                    // checked for null because the second query may never have been opened.
                    if (oDefRds != null)
                    {
                        oDefRds.Close();
                        if (Marshal.IsComObject(oDefRds)) Marshal.ReleaseComObject(oDefRds);
                        oDefRds = null;
                    }

                    if (oQueueRds != null)
                    {
                        oQueueRds.Close();
                        if (Marshal.IsComObject(oQueueRds)) Marshal.ReleaseComObject(oQueueRds);
                        oQueueRds = null;
                    }
                }
            }
        }

        /// <summary>
        /// Returns a new list so callers cannot change the cached one, though its items are the
        /// cached module instances.
        /// </summary>
        public ICollection GetModuleList()
        {
            lock (m_oAdminDataLock)
            {
                ArrayList oReturn = new ArrayList();

                foreach (object oObject in m_oLiveModuleList)
                {
                    oReturn.Add(oObject);
                }

                return oReturn;
            }
        }

        /// <summary>
        /// Order follows Hashtable enumeration, not BatchDefID or insertion order.
        /// </summary>
        public ICollection GetBatchClassList()
        {
            lock (m_oAdminDataLock)
            {
                ArrayList oReturn = new ArrayList();

                foreach (ACBatchClass oClass in m_oBatchClassHash.Values)
                {
                    oReturn.Add(oClass);
                }

                return oReturn;
            }
        }

        /// <summary>
        /// Returns the cached list without locking or copying, so later DeleteUser calls are
        /// visible through it.
        /// </summary>
        public ICollection GetUsers()
        {
            return m_oUserList;
        }

        /// <summary>
        /// Returns a new ACModule built from the cached one, or null for an unknown ID; a null ID
        /// makes ContainsKey throw ArgumentNullException.
        /// </summary>
        public ACModule GetModuleByID(string strUniqueID)
        {
            lock (m_oAdminDataLock)
            {
                if (m_oModuleHash.ContainsKey(strUniqueID))
                {
                    return new ACModule((ACModule)m_oModuleHash[strUniqueID]);
                }

                return null;
            }
        }

        /// <summary>
        /// Scans by ID in linear time, then returns a copy through the name lookup; returns null
        /// when no class has that ID.
        /// </summary>
        public ACBatchClass GetBatchClassByID(int nBatchClassID)
        {
            foreach (ACBatchClass oBatchClass in m_oBatchClassHash.Values)
            {
                if (oBatchClass.BatchClassID == nBatchClassID)
                {
                    return GetBatchClassByName(oBatchClass.BatchClassName);
                }
            }

            return null;
        }

        public ACBatchClass GetBatchClassByName(string strBatchClassName)
        {
            if (m_oBatchClassHash.ContainsKey(strBatchClassName))
            {
                return new ACBatchClass((ACBatchClass)m_oBatchClassHash[strBatchClassName]);
            }

            return null;
        }

        /// <summary>
        /// Gathers the modules granted to a profile and to every group it belongs to. For rights
        /// fetched with argument 2, RightID is parsed as a process ID, so a non-numeric value makes
        /// Int32.Parse throw FormatException. Deleted rows and IDs missing from m_oModuleIDHash are
        /// skipped. Results are keyed by unique ID, so each module appears once.
        /// </summary>
        public ICollection GetModulesByUser(int nProfilePrimaryKey)
        {
            lock (m_oAdminDataLock)
            {
                //list to hold return values, to prevent duplicates
                Hashtable oReturn = new Hashtable();

                if (!m_oACDatabase.IsDatabaseOpen())
                {
                    throw new AcisConfigException(this, AcisConfigExceptionEnum.CantOpenBatchDatabase);
                }

                Array aoRights = m_oACDatabase.GetAssignedRightsArr(nProfilePrimaryKey, 2);
                if (aoRights != null)
                {
                    foreach (BCDBCom.RightsRow oRow in aoRights)
                    {
                        //we migrated things here. don't bother if it's deleted
                        if (!oRow.Deleted)
                        {
                            //only add this if it's found
                            int nProcessID = Int32.Parse(oRow.RightID);
                            if (m_oModuleIDHash.Contains(nProcessID))
                            {
                                string strModuleUniqueID = m_oModuleIDHash[nProcessID].ToString();

                                ACModule oModule = GetModuleByID(strModuleUniqueID);
                                if (oModule != null)
                                {
                                    // Indexer assignment overwrites a repeated key instead of
                                    // throwing as Add would.
                                    oReturn[oModule.UniqueID] = oModule;
                                }
                            }
                        }
                    }
                }

                //if they are a member of groups, find additional rights
                Array aoGroups = m_oACDatabase.GetMemberGroupsArr(nProfilePrimaryKey);
                if (aoGroups != null)
                {
                    foreach (BCDBCom.GroupRow oGroup in aoGroups)
                    {
                        int nGroupKey = oGroup.ProfilePrimaryKey;

                        Array aoGroupRights = m_oACDatabase.GetAssignedRightsArr(nGroupKey, 2);
                        if (aoGroupRights != null)
                        {
                            foreach (BCDBCom.RightsRow oRow in aoGroupRights)
                            {
                                //we migrated things here. don't bother if it's deleted
                                if (!oRow.Deleted)
                                {
                                    //only add this if it's found
                                    int nProcessID = Int32.Parse(oRow.RightID);
                                    if (m_oModuleIDHash.Contains(nProcessID))
                                    {
                                        string strModuleUniqueID = m_oModuleIDHash[nProcessID].ToString();
                                        ACModule oModule = GetModuleByID(strModuleUniqueID);
                                        // The ContainsKey check keeps a module granted both
                                        // directly and through a group, or by two groups, from
                                        // being added twice.
                                        if (oModule != null && !oReturn.ContainsKey(oModule.UniqueID))
                                        {
                                            oReturn.Add(oModule.UniqueID, oModule);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // Values of a local table, so the caller shares no state with the cache; order is
                // unspecified.
                return oReturn.Values;
            }
        }

        /// <summary>
        /// Same merge as GetModulesByUser, but rights fetched with argument 3 use RightID directly
        /// as a batch class name. Names with no cached class are dropped. This method takes no
        /// lock.
        /// </summary>
        public ICollection GetBatchClassesByUser(int nProfilePrimaryKey)
        {
            //list to hold return values, to prevent duplicates
            Hashtable oReturn = new Hashtable();

            if (!m_oACDatabase.IsDatabaseOpen())
            {
                throw new AcisConfigException(this, AcisConfigExceptionEnum.CantOpenBatchDatabase);
            }

            Array aoRights = m_oACDatabase.GetAssignedRightsArr(nProfilePrimaryKey, 3);
            if (aoRights != null)
            {
                foreach (BCDBCom.RightsRow oRow in aoRights)
                {
                    //we migrated things here. don't bother if it's deleted
                    if (!oRow.Deleted)
                    {
                        //available, add it
                        ACBatchClass oBatchClass = GetBatchClassByName(oRow.RightID);
                        if (oBatchClass != null)
                        {
                            oReturn[oRow.RightID] = oBatchClass;
                        }
                    }
                }
            }

            //if they are a member of groups, find additional rights
            Array aoGroups = m_oACDatabase.GetMemberGroupsArr(nProfilePrimaryKey);
            if (aoGroups != null)
            {
                foreach (BCDBCom.GroupRow oGroup in aoGroups)
                {
                    int nGroupKey = oGroup.ProfilePrimaryKey;

                    Array aoGroupRights = m_oACDatabase.GetAssignedRightsArr(nGroupKey, 3);
                    if (aoGroupRights != null)
                    {
                        foreach (BCDBCom.RightsRow oRow in aoGroupRights)
                        {
                            //we migrated things here. don't bother if it's deleted
                            if (!oRow.Deleted && !oReturn.ContainsKey(oRow.RightID))
                            {
                                ACBatchClass oBatchClass = GetBatchClassByName(oRow.RightID);
                                if (oBatchClass != null)
                                {
                                    oReturn.Add(oRow.RightID, oBatchClass);
                                }
                            }
                        }
                    }
                }
            }

            return oReturn.Values;
        }

        /// <summary>
        /// Deletes from the database first, so if that call throws the cache is left unchanged.
        /// Then it removes only the first cached user with that key and stops.
        /// </summary>
        public void DeleteUser(int nProfilePrimaryKey)
        {
            if (!m_oACDatabase.IsDatabaseOpen())
            {
                throw new AcisConfigException(this, AcisConfigExceptionEnum.CantOpenBatchDatabase);
            }

            m_oACDatabase.DeleteUser(nProfilePrimaryKey);

            for (int i = 0; i < m_oUserList.Count; i++)
            {
                if (((AcisUser)m_oUserList[i]).PrimaryKey == nProfilePrimaryKey)
                {
                    m_oUserList.RemoveAt(i);
                    return;
                }
            }
        }

        /// <summary>
        /// Nulls the client, so a second Dispose does nothing; members that use m_oACDatabase
        /// afterwards throw NullReferenceException until Init runs again.
        /// </summary>
        public void Dispose()
        {
            if (m_oACDatabase != null)
            {
                m_oACDatabase.CloseDatabase();

                if (Marshal.IsComObject(m_oACDatabase)) Marshal.ReleaseComObject(m_oACDatabase);
                m_oACDatabase = null;
            }
        }
    }
}
