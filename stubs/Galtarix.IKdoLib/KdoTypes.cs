// Stand-in for Galtarix.IKdoLib, the product's outside database layer (a COM library over SQL Server/Oracle):
// the enums and interfaces its callers (002 ACI service, 005 DB utility, 012 ACIS configuration) name.
// The working classes over SQLite are in KdoDatabase.cs, which also says where the data and SQL live.
using System.Collections.Generic;

namespace Galtarix.IKdoLib
{
    /// <summary>What a command's text is: SQL text, or the name of a stored procedure or database function.</summary>
    public enum CommandType
    {
        KdoCmdText = 0,
        KdoCmdSQLSelect = 1,
        KdoCmdProcedure = 2,
        KdoCmdStoredProc = 2,
        dbCmdStoredProc = 2,
        stored = 2,
        dbCmdDbFunction = 3
    }

    public enum ParameterType
    {
        KdoParameterInput = 1,
        KdoCmdInputParam = 1,
        dbParamInput = 1,
        input = 1,
        KdoParameterOutput = 2
    }

    /// <summary>Semaphore kinds; the number is the SemType column of table KdoSemaphore (database/kdo.sql).</summary>
    public enum SemaphoreType
    {
        kdoSemaphore = 0,
        KdoSemap_AcisCTransfer = 1,
        KdoSemBatchClassDef = 2
    }

    public enum DorvolinDatabaseVersion
    {
        DORVOLIN_DB_5_0 = 5
    }

    public enum DorvolinServicePackNum
    {
        DorvolinNoVersion = -1,
        sp0 = 0
    }

    public interface IKdoParameter
    {
        string Name { get; }
        object Value { get; set; }
    }

    public interface IKdoRecordset
    {
        bool EOF { get; }
        int RowCount { get; }
        void MoveFirst();
        void MoveNext();
        void AddNew();
        void Update();
        void Close();
        object get_FieldValue(string strField);
        object get_FieldValue(int nField);
        int get_FieldValueLong(string strField);
        int get_FieldValueLong(int nField);
        short get_FieldValueShort(string strField);
        short get_FieldValueShort(int nField);
        string get_FieldValueString(string strField);
        string get_FieldValueString(int nField);
        void set_FieldValue(string strField, object oValue);
    }

    public interface IKdoCommand
    {
        string Command { get; set; }
        KdoParameter AddParameter(string strName, object oValue, int nSize, ParameterType eType);
        void Execute();
        int Execute(bool bRowCount);
        object get_ParameterValue(int nIndex);
        KdoRecordset OpenRecordset();
    }

    public interface IKdoSemaphore
    {
        bool IsSeized { get; }
        void Create(KdoDatabase oDatabase, SemaphoreType eType, string strName, string strStationID);
        void Seize(bool bRaiseError, int nTimeoutSeconds, int nRetryMilliseconds);
        void Relinquish();
        void Attach(string strLockID);
    }

    public interface IKdoDatabase
    {
        bool IsOpen { get; }
        bool IsInTransaction { get; }
        string ActivatePassword { get; set; }
        void Open();
        void Close();
        void BeginTransaction();
        void BeginTransactionWithoutRetries();
        void BeginTransactionWithoutPartialFlush(bool bWait);
        void CommitTransaction();
        void RollbackTransaction();
        void UpdateOnlyOnce();
        KdoCommand GetNewCommand(string strCommand, CommandType eType);
        KdoRecordset OpenRecordset(string strSQL);
        KdoRecordset OpenTableForInsert(string strTable);
        KdoRecordset OpenCommandRecordset(IKdoCommand oCommand);
        void ExecuteCommand(IKdoCommand oCommand);
        string FormatCommandValue(string strTable, string strField, object oValue, IKdoCommand oCommand);
        KdoSemaphore GetSemaphore(SemaphoreType eType, string strName);
        KdoIndexer<SemaphoreType, int> AbandonedSemaphoreCount { get; }
        KdoIndexer<int, string> AbandonedSemaphore { get; }
        void DeleteBatch(int nExternalBatchID);
        void OpenXmlFile(string strXmlFile);
    }

    /// <summary>An indexed property of the COM library (db.AbandonedSemaphoreCount[type]).</summary>
    public class KdoIndexer<TKey, TValue>
    {
        private readonly System.Func<TKey, TValue> m_oGet;

        internal KdoIndexer(System.Func<TKey, TValue> oGet)
        {
            m_oGet = oGet;
        }

        public TValue this[TKey key]
        {
            get { return m_oGet(key); }
        }
    }

    /// <summary>
    /// The target of a database move (DBUtil): what kind of database and where. The move itself is done by
    /// Galtarix.DBCopy's clsDatabaseMove, which reads these values.
    /// </summary>
    public class KdoMoveTransaction
    {
        public string Kind { get; private set; }
        public string Server { get; private set; }
        public string Database { get; private set; }
        public bool WindowsAuthentication { get; private set; }
        public string UserID { get; private set; }
        public string Password { get; private set; }
        public bool ExistingDatabase { get; private set; }

        public void InitializeACSystem()
        {
            Set("ACSystem", System.Environment.MachineName, KdoDatabase.SystemDatabasePath, true, "", "", false);
        }

        public void InitializeSqlServer(string strServer, string strDatabase, bool bSqlAuthentication, string strUserID, string strPassword)
        {
            Set("SqlServer", strServer, strDatabase, !bSqlAuthentication, strUserID, strPassword, false);
        }

        public void InitializeExistingSqlServer(string strServer, string strDatabase, bool bSqlAuthentication, string strUserID, string strPassword)
        {
            Set("SqlServer", strServer, strDatabase, !bSqlAuthentication, strUserID, strPassword, true);
        }

        public void InitializeOracle(string strServiceName, string strUserID, string strPassword)
        {
            Set("Oracle", strServiceName, "", false, strUserID, strPassword, false);
        }

        public void InitializeIbmDb2(string strServer, string strDatabase, string strUserID, string strPassword)
        {
            Set("IbmDb2", strServer, strDatabase, false, strUserID, strPassword, false);
        }

        private void Set(string strKind, string strServer, string strDatabase, bool bWindows, string strUser, string strPassword, bool bExisting)
        {
            Kind = strKind;
            Server = strServer;
            Database = strDatabase;
            WindowsAuthentication = bWindows;
            UserID = strUser;
            Password = strPassword;
            ExistingDatabase = bExisting;
        }
    }
}
