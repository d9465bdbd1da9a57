// Stand-in for Galtarix.IKdoLib, the product's outside database layer (KdoDatabase, KdoCommand, KdoRecordset,
// KdoParameter, KdoSemaphore), working over SQLite through Mono.Data.Sqlite.
//
// Where the data is: one system database file, <ServerPath>/Database/ACSystem.db, where ServerPath is the
// server folder the registry names (HKCU then HKLM "Software\Galtarix Image Products\Ascent Capture[\3.0]",
// value ServerPath, as AscentInfo.ServerPath reads it; scripts/run seeds it). Every Open() of a KdoDatabase
// (system, stats and batch database alike) opens that file; OpenXmlFile() instead loads an XML file into a
// private in-memory database (one table per element name, one column per attribute or simple child element).
//
// Where the SQL is: <program folder>/database/*.sql (the folder of this assembly; the project copies the
// checkout's database/*.sql there at build time). File names:
//   <part>.sql          schema of one part (tables, indexes); run on every first Open() of the file in a
//                       process, in file-name order, so each statement must be repeatable (IF NOT EXISTS).
//   <part>.<Name>.sql   the stored procedure or database function <Name> (CommandType KdoCmdProcedure,
//                       KdoCmdStoredProc, dbCmdStoredProc, stored, dbCmdDbFunction). Its statements run in
//                       order with the command's parameters bound by name (@strTID for AddParameter("strTID")).
//                       The last statement that returns columns is the result: OpenRecordset() returns it,
//                       and each output parameter takes the value of the column of the same name in its first
//                       row (converted to the type of the parameter's initial value).
// KdoDatabase.DeleteBatch(n) runs the procedure DeleteBatch with @ExternalBatchID.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Microsoft.Win32;
using Mono.Data.Sqlite;

namespace Galtarix.IKdoLib
{
    public class KdoDatabase : IKdoDatabase
    {
        private const string cm_strACKey = @"Software\Galtarix Image Products\Ascent Capture";
        private static readonly HashSet<string> sm_oSchemaDone = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        private SqliteConnection m_oConnection;
        private SqliteTransaction m_oTransaction;
        private int m_nTransactionDepth;
        private List<string> m_oAbandoned = new List<string>();
        private readonly object m_oSync = new object();

        public KdoDatabase()
        {
            ActivatePassword = "";
        }

        #region Locations

        /// <summary>The system database file: &lt;ServerPath&gt;/Database/ACSystem.db.</summary>
        public static string SystemDatabasePath
        {
            get
            {
                string strServer = ReadRegistry(Registry.CurrentUser, cm_strACKey);
                if (string.IsNullOrEmpty(strServer))
                    strServer = ReadRegistry(Registry.LocalMachine, cm_strACKey + @"\3.0");
                if (string.IsNullOrEmpty(strServer))
                    throw new COMException("The server folder (registry value ServerPath) is not set.", unchecked((int)0x80040E4D));
                return Path.Combine(Path.Combine(strServer, "Database"), "ACSystem.db");
            }
        }

        /// <summary>The folder of the product's SQL files: &lt;program folder&gt;/database.</summary>
        public static string ScriptFolder
        {
            get { return Path.Combine(Path.GetDirectoryName(typeof(KdoDatabase).Assembly.Location), "database"); }
        }

        private static string ReadRegistry(RegistryKey oHive, string strKey)
        {
            using (RegistryKey oKey = oHive.OpenSubKey(strKey))
                return oKey == null ? null : oKey.GetValue("ServerPath") as string;
        }

        /// <summary>The SQL text of a stored procedure or database function: the file database/&lt;part&gt;.&lt;name&gt;.sql.</summary>
        internal static string ProcedureText(string strName)
        {
            string[] astrFiles = Directory.Exists(ScriptFolder) ? Directory.GetFiles(ScriptFolder, "*." + strName + ".sql") : new string[0];
            List<string> oFound = new List<string>();
            foreach (string strFile in astrFiles)
            {
                string[] astrParts = Path.GetFileName(strFile).Split('.');
                if (astrParts.Length == 3 && string.Equals(astrParts[1], strName, StringComparison.OrdinalIgnoreCase))
                    oFound.Add(strFile);
            }
            if (oFound.Count != 1)
                throw new COMException(string.Format("Stored procedure or function '{0}': {1} files database/<part>.{0}.sql in {2}.",
                    strName, oFound.Count, ScriptFolder), unchecked((int)0x80040E14));
            return File.ReadAllText(oFound[0]);
        }

        private void ApplySchema(string strPath)
        {
            lock (sm_oSchemaDone)
            {
                if (sm_oSchemaDone.Contains(strPath))
                    return;
                List<string> oFiles = new List<string>();
                if (Directory.Exists(ScriptFolder))
                    foreach (string strFile in Directory.GetFiles(ScriptFolder, "*.sql"))
                        if (Path.GetFileName(strFile).Split('.').Length == 2)
                            oFiles.Add(strFile);
                oFiles.Sort(StringComparer.Ordinal);
                using (SqliteTransaction oTx = m_oConnection.BeginTransaction())
                {
                    foreach (string strFile in oFiles)
                    {
                        try
                        {
                            foreach (string strStatement in SplitStatements(File.ReadAllText(strFile)))
                                using (SqliteCommand oCmd = new SqliteCommand(strStatement, m_oConnection, oTx))
                                    oCmd.ExecuteNonQuery();
                        }
                        catch (SqliteException e)
                        {
                            throw new COMException(Path.GetFileName(strFile) + ": " + e.Message, unchecked((int)0x80040E14));
                        }
                    }
                    oTx.Commit();
                }
                sm_oSchemaDone.Add(strPath);
            }
        }

        #endregion

        #region Open, close, transactions

        public string ActivatePassword { get; set; }

        public bool IsOpen
        {
            get { return m_oConnection != null; }
        }

        public bool IsInTransaction
        {
            get { return m_oTransaction != null; }
        }

        public void Open()
        {
            if (IsOpen)
                return;
            string strPath = SystemDatabasePath;
            Directory.CreateDirectory(Path.GetDirectoryName(strPath));
            if (!File.Exists(strPath))
                lock (sm_oSchemaDone) sm_oSchemaDone.Remove(strPath);
            m_oConnection = new SqliteConnection("Data Source=" + strPath + ";Default Timeout=30");
            m_oConnection.Open();
            ApplySchema(strPath);
        }

        /// <summary>Opens as administrator: the stand-in has one kind of access.</summary>
        public void OpenAdmin()
        {
            Open();
        }

        /// <summary>Creates the system database (its folder, the file and the tables of database/*.sql).</summary>
        public void Create()
        {
            Open();
            Close();
        }

        /// <summary>Brings an existing system database up to the tables of database/*.sql.</summary>
        public void InitializeExistingDatabase()
        {
            if (!File.Exists(SystemDatabasePath))
                throw new COMException("The database does not exist: " + SystemDatabasePath, unchecked((int)0x80040E4D));
            Create();
        }

        /// <summary>
        /// Opens the database a configuration file names. The SQLite system database has no server or logon to take
        /// from it: the file must exist, and the database opened is the system database.
        /// </summary>
        public void OpenWithConfig(string strConfigFile)
        {
            if (!File.Exists(strConfigFile))
                throw new COMException("The configuration file does not exist: " + strConfigFile, unchecked((int)0x80040E4D));
            Open();
        }

        /// <summary>The time in seconds the library's message dialogs stay up; the stand-in shows none.</summary>
        public void SetTimeout(int nSeconds)
        {
        }

        public void OpenXmlFile(string strXmlFile)
        {
            XmlDocument oDoc = new XmlDocument();
            oDoc.Load(strXmlFile);
            Close();
            m_oConnection = new SqliteConnection("Data Source=:memory:");
            m_oConnection.Open();
            LoadXml(oDoc.DocumentElement);
        }

        public void Close()
        {
            if (m_oConnection == null)
                return;
            if (m_oTransaction != null)
                RollbackTransaction();
            m_oConnection.Close();
            m_oConnection.Dispose();
            m_oConnection = null;
        }

        public void BeginTransaction()
        {
            CheckOpen();
            if (m_nTransactionDepth++ == 0)
                m_oTransaction = m_oConnection.BeginTransaction();
        }

        /// <summary>The stand-in never retries, so this is BeginTransaction.</summary>
        public void BeginTransactionWithoutRetries()
        {
            BeginTransaction();
        }

        /// <summary>The stand-in writes nothing before the commit, so this is BeginTransaction.</summary>
        public void BeginTransactionWithoutPartialFlush(bool bWait)
        {
            BeginTransaction();
        }

        public void CommitTransaction()
        {
            if (m_oTransaction == null)
                throw new COMException("No transaction is open.", unchecked((int)0x80040E20));
            if (--m_nTransactionDepth == 0)
            {
                m_oTransaction.Commit();
                m_oTransaction = null;
            }
        }

        public void RollbackTransaction()
        {
            if (m_oTransaction == null)
                throw new COMException("No transaction is open.", unchecked((int)0x80040E20));
            m_oTransaction.Rollback();
            m_oTransaction = null;
            m_nTransactionDepth = 0;
        }

        /// <summary>Each update is written once, when asked: the stand-in has no retry to switch off.</summary>
        public void UpdateOnlyOnce()
        {
            CheckOpen();
        }

        private void CheckOpen()
        {
            if (m_oConnection == null)
                throw new COMException("The database is not open.", unchecked((int)0x80040E4D));
        }

        #endregion

        #region Commands and recordsets

        public KdoCommand GetNewCommand(string strCommand, CommandType eType)
        {
            CheckOpen();
            return new KdoCommand(this, strCommand, eType);
        }

        public KdoRecordset OpenRecordset(string strSQL)
        {
            return GetNewCommand(strSQL, CommandType.KdoCmdText).OpenRecordset();
        }

        public KdoRecordset OpenTableForInsert(string strTable)
        {
            CheckOpen();
            List<string> oColumns = new List<string>();
            using (SqliteCommand oCmd = NewSqliteCommand("PRAGMA table_info(" + Quote(strTable) + ")"))
            using (SqliteDataReader oReader = oCmd.ExecuteReader())
                while (oReader.Read())
                    oColumns.Add(oReader.GetString(1));
            if (oColumns.Count == 0)
                throw new COMException("No such table: " + strTable, unchecked((int)0x80040E37));
            return new KdoRecordset(this, new ResultSet(strTable, oColumns.ToArray()));
        }

        public KdoRecordset OpenCommandRecordset(IKdoCommand oCommand)
        {
            return oCommand.OpenRecordset();
        }

        public void ExecuteCommand(IKdoCommand oCommand)
        {
            oCommand.Execute();
        }

        /// <summary>Adds the value to the command as a parameter and returns its marker, to put in the command text.</summary>
        public string FormatCommandValue(string strTable, string strField, object oValue, IKdoCommand oCommand)
        {
            KdoCommand oKdoCommand = (KdoCommand)oCommand;
            string strName = "kdoValue" + oKdoCommand.Parameters.Count.ToString(CultureInfo.InvariantCulture);
            oKdoCommand.AddParameter(strName, oValue, 0, ParameterType.KdoParameterInput);
            return "@" + strName;
        }

        /// <summary>Deletes a batch's rows: runs the procedure DeleteBatch (database/*.DeleteBatch.sql).</summary>
        public void DeleteBatch(int nExternalBatchID)
        {
            KdoCommand oCommand = GetNewCommand("DeleteBatch", CommandType.KdoCmdProcedure);
            oCommand.AddParameter("ExternalBatchID", nExternalBatchID, 0, ParameterType.KdoParameterInput);
            oCommand.Execute();
        }

        internal SqliteCommand NewSqliteCommand(string strSQL)
        {
            SqliteCommand oCmd = new SqliteCommand(strSQL, m_oConnection);
            if (m_oTransaction != null)
                oCmd.Transaction = m_oTransaction;
            return oCmd;
        }

        /// <summary>Runs SQL text statement by statement; returns the last result that has columns (or null).</summary>
        internal ResultSet Run(string strScript, IList<KdoParameter> oParameters, out int nAffected)
        {
            lock (m_oSync)
                return RunLocked(strScript, oParameters, out nAffected);
        }

        // One statement at a time per connection: the callers' threads may share a database object.
        private ResultSet RunLocked(string strScript, IList<KdoParameter> oParameters, out int nAffected)
        {
            CheckOpen();
            nAffected = 0;
            ResultSet oResult = null;
            try
            {
                foreach (string strStatement in SplitStatements(strScript))
                {
                    bool bSelect = Regex.IsMatch(strStatement, @"^\s*SELECT\s", RegexOptions.IgnoreCase)
                        && !Regex.IsMatch(strStatement, @"^\s*SELECT\s+DISTINCT\s", RegexOptions.IgnoreCase);
                    ResultSet oSet = null;
                    if (bSelect)
                    {
                        // With the row id the recordset can write its rows back; a query that can't have one runs as written.
                        string strWithRowID = Regex.Replace(strStatement, @"^\s*SELECT\s", "SELECT _ROWID_ AS " + ResultSet.RowIDColumn + ", ", RegexOptions.IgnoreCase);
                        try
                        {
                            oSet = Execute(strWithRowID, oParameters, ref nAffected);
                        }
                        catch (SqliteException)
                        {
                            oSet = null;
                            bSelect = false;
                        }
                    }
                    if (!bSelect)
                        oSet = Execute(strStatement, oParameters, ref nAffected);
                    if (oSet != null)
                    {
                        Match oFrom = Regex.Match(strStatement, @"\bFROM\s+(\[[^\]]+\]|""[^""]+""|[A-Za-z_]\w*)", RegexOptions.IgnoreCase);
                        oSet.Table = oFrom.Success ? oFrom.Groups[1].Value.Trim('[', ']', '"') : null;
                        oResult = oSet;
                    }
                }
            }
            catch (SqliteException e)
            {
                throw new COMException(e.Message, unchecked((int)0x80040E14));
            }
            return oResult;
        }

        private ResultSet Execute(string strStatement, IList<KdoParameter> oParameters, ref int nAffected)
        {
            using (SqliteCommand oCmd = NewSqliteCommand(strStatement))
            {
                if (oParameters != null)
                    foreach (KdoParameter oParameter in oParameters)
                        if (Regex.IsMatch(strStatement, "[@:$]" + Regex.Escape(oParameter.Name) + @"\b", RegexOptions.IgnoreCase))
                            oCmd.Parameters.Add(new SqliteParameter("@" + oParameter.Name, ToDbValue(oParameter.Value)));
                using (SqliteDataReader oReader = oCmd.ExecuteReader())
                {
                    if (oReader.FieldCount == 0)
                    {
                        nAffected += Math.Max(0, oReader.RecordsAffected);
                        return null;
                    }
                    string[] astrNames = new string[oReader.FieldCount];
                    for (int i = 0; i < astrNames.Length; i++)
                        astrNames[i] = oReader.GetName(i);
                    ResultSet oSet = new ResultSet(null, astrNames);
                    while (oReader.Read())
                    {
                        object[] aoRow = new object[astrNames.Length];
                        for (int i = 0; i < aoRow.Length; i++)
                            aoRow[i] = ReadValue(oReader, i);
                        oSet.AddRow(aoRow);
                    }
                    return oSet;
                }
            }
        }

        internal long Insert(string strTable, IDictionary<string, object> oValues)
        {
            lock (m_oSync)
                return InsertLocked(strTable, oValues);
        }

        private long InsertLocked(string strTable, IDictionary<string, object> oValues)
        {
            StringBuilder oCols = new StringBuilder(), oVals = new StringBuilder();
            using (SqliteCommand oCmd = NewSqliteCommand(""))
            {
                int i = 0;
                foreach (KeyValuePair<string, object> oPair in oValues)
                {
                    oCols.Append(i == 0 ? "" : ", ").Append(Quote(oPair.Key));
                    oVals.Append(i == 0 ? "" : ", ").Append("@v").Append(i);
                    oCmd.Parameters.Add(new SqliteParameter("@v" + i, ToDbValue(oPair.Value)));
                    i++;
                }
                oCmd.CommandText = string.Format("INSERT INTO {0} ({1}) VALUES ({2}); SELECT last_insert_rowid();", Quote(strTable), oCols, oVals);
                try
                {
                    return Convert.ToInt64(oCmd.ExecuteScalar());
                }
                catch (SqliteException e)
                {
                    throw new COMException(e.Message, unchecked((int)0x80040E14));
                }
            }
        }

        internal void UpdateRow(string strTable, long nRowID, IDictionary<string, object> oValues)
        {
            lock (m_oSync)
                UpdateRowLocked(strTable, nRowID, oValues);
        }

        private void UpdateRowLocked(string strTable, long nRowID, IDictionary<string, object> oValues)
        {
            StringBuilder oSet = new StringBuilder();
            using (SqliteCommand oCmd = NewSqliteCommand(""))
            {
                int i = 0;
                foreach (KeyValuePair<string, object> oPair in oValues)
                {
                    oSet.Append(i == 0 ? "" : ", ").Append(Quote(oPair.Key)).Append(" = @v").Append(i);
                    oCmd.Parameters.Add(new SqliteParameter("@v" + i, ToDbValue(oPair.Value)));
                    i++;
                }
                oCmd.Parameters.Add(new SqliteParameter("@rowid", nRowID));
                oCmd.CommandText = string.Format("UPDATE {0} SET {1} WHERE _ROWID_ = @rowid", Quote(strTable), oSet);
                try
                {
                    oCmd.ExecuteNonQuery();
                }
                catch (SqliteException e)
                {
                    throw new COMException(e.Message, unchecked((int)0x80040E14));
                }
            }
        }

        private static object ReadValue(SqliteDataReader oReader, int i)
        {
            try
            {
                return oReader.GetValue(i);
            }
            catch (Exception)
            {
                // A stored text the declared type can't parse (e.g. a bad DATETIME) comes back as text.
                try { return oReader.GetString(i); }
                catch (Exception) { return DBNull.Value; }
            }
        }

        internal static object ToDbValue(object oValue)
        {
            if (oValue == null)
                return DBNull.Value;
            if (oValue is Enum)
                return Convert.ToInt64(oValue, CultureInfo.InvariantCulture);
            if (oValue is bool)
                return (bool)oValue ? 1 : 0;
            if (oValue is Guid)
                return ((Guid)oValue).ToString("B");
            if (oValue is char)
                return oValue.ToString();
            return oValue;
        }

        internal static string Quote(string strName)
        {
            return "\"" + strName.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>Splits SQL text into statements at semicolons outside strings and comments; drops comments.</summary>
        internal static List<string> SplitStatements(string strScript)
        {
            List<string> oStatements = new List<string>();
            StringBuilder oCurrent = new StringBuilder();
            int n = strScript.Length;
            for (int i = 0; i < n; i++)
            {
                char c = strScript[i];
                if (c == '-' && i + 1 < n && strScript[i + 1] == '-')
                {
                    while (i < n && strScript[i] != '\n') i++;
                    oCurrent.Append('\n');
                    continue;
                }
                if (c == '/' && i + 1 < n && strScript[i + 1] == '*')
                {
                    int nEnd = strScript.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = nEnd < 0 ? n : nEnd + 1;
                    oCurrent.Append(' ');
                    continue;
                }
                if (c == '\'' || c == '"' || c == '`' || c == '[')
                {
                    char cEnd = c == '[' ? ']' : c;
                    int nEnd = strScript.IndexOf(cEnd, i + 1);
                    nEnd = nEnd < 0 ? n - 1 : nEnd;
                    oCurrent.Append(strScript, i, nEnd - i + 1);
                    i = nEnd;
                    continue;
                }
                if (c == ';')
                {
                    string strText = oCurrent.ToString();
                    if (strText.Trim().Length > 0)
                        oStatements.Add(strText.Trim());
                    oCurrent.Length = 0;
                    continue;
                }
                oCurrent.Append(c);
            }
            if (oCurrent.ToString().Trim().Length > 0)
                oStatements.Add(oCurrent.ToString().Trim());
            return oStatements;
        }

        private void LoadXml(XmlElement oRoot)
        {
            // Rows: every element with attributes or simple child elements; columns: those attributes and children.
            Dictionary<string, List<Dictionary<string, string>>> oTables = new Dictionary<string, List<Dictionary<string, string>>>(StringComparer.OrdinalIgnoreCase);
            Dictionary<string, List<string>> oColumns = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            CollectXml(oRoot, oTables, oColumns);
            foreach (KeyValuePair<string, List<Dictionary<string, string>>> oTable in oTables)
            {
                List<string> oCols = oColumns[oTable.Key];
                List<string> oDefs = oCols.ConvertAll(s => Quote(s));
                using (SqliteCommand oCmd = NewSqliteCommand(string.Format("CREATE TABLE {0} ({1})", Quote(oTable.Key), string.Join(", ", oDefs.ToArray()))))
                    oCmd.ExecuteNonQuery();
                foreach (Dictionary<string, string> oRow in oTable.Value)
                {
                    Dictionary<string, object> oValues = new Dictionary<string, object>();
                    foreach (KeyValuePair<string, string> oPair in oRow)
                    {
                        // Whole numbers are kept as numbers, so that they compare as numbers.
                        long nValue;
                        bool bNumber = long.TryParse(oPair.Value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out nValue)
                            && nValue.ToString(CultureInfo.InvariantCulture) == oPair.Value;
                        oValues[oPair.Key] = bNumber ? (object)nValue : oPair.Value;
                    }
                    if (oValues.Count > 0)
                        Insert(oTable.Key, oValues);
                }
            }
        }

        private static bool IsSimple(XmlElement oElement)
        {
            if (oElement.Attributes.Count > 0)
                return false;
            foreach (XmlNode oChild in oElement.ChildNodes)
                if (oChild is XmlElement)
                    return false;
            return true;
        }

        private static void CollectXml(XmlElement oElement, Dictionary<string, List<Dictionary<string, string>>> oTables, Dictionary<string, List<string>> oColumns)
        {
            Dictionary<string, string> oRow = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (XmlAttribute oAttribute in oElement.Attributes)
                oRow[oAttribute.LocalName] = oAttribute.Value;
            foreach (XmlNode oChild in oElement.ChildNodes)
            {
                XmlElement oChildElement = oChild as XmlElement;
                if (oChildElement == null)
                    continue;
                if (IsSimple(oChildElement))
                    oRow[oChildElement.LocalName] = oChildElement.InnerText;
                else
                    CollectXml(oChildElement, oTables, oColumns);
            }
            if (oRow.Count == 0)
                return;
            if (!oTables.ContainsKey(oElement.LocalName))
            {
                oTables[oElement.LocalName] = new List<Dictionary<string, string>>();
                oColumns[oElement.LocalName] = new List<string>();
            }
            oTables[oElement.LocalName].Add(oRow);
            foreach (string strKey in oRow.Keys)
                if (!oColumns[oElement.LocalName].Exists(s => string.Equals(s, strKey, StringComparison.OrdinalIgnoreCase)))
                    oColumns[oElement.LocalName].Add(strKey);
        }

        #endregion

        #region Semaphores

        public KdoSemaphore GetSemaphore(SemaphoreType eType, string strName)
        {
            CheckOpen();
            KdoSemaphore oSemaphore = new KdoSemaphore();
            oSemaphore.Create(this, eType, strName, "");
            return oSemaphore;
        }

        /// <summary>[type]: how many semaphores of the type are held by processes of this machine that have ended.</summary>
        public KdoIndexer<SemaphoreType, int> AbandonedSemaphoreCount
        {
            get
            {
                return new KdoIndexer<SemaphoreType, int>(eType =>
                {
                    m_oAbandoned = new List<string>();
                    KdoCommand oCommand = GetNewCommand("SELECT Name, Holder FROM KdoSemaphore WHERE SemType = @nType ORDER BY Name", CommandType.KdoCmdText);
                    oCommand.AddParameter("nType", (int)eType, 0, ParameterType.KdoParameterInput);
                    KdoRecordset oRs = oCommand.OpenRecordset();
                    for (; !oRs.EOF; oRs.MoveNext())
                        if (KdoSemaphore.IsAbandoned(oRs.get_FieldValueString("Holder")))
                            m_oAbandoned.Add(oRs.get_FieldValueString("Name"));
                    oRs.Close();
                    return m_oAbandoned.Count;
                });
            }
        }

        /// <summary>[i]: the name of the i-th semaphore the last AbandonedSemaphoreCount found.</summary>
        public KdoIndexer<int, string> AbandonedSemaphore
        {
            get { return new KdoIndexer<int, string>(i => m_oAbandoned[i]); }
        }

        #endregion
    }

    /// <summary>The coclass of KdoDatabase (new KdoDatabaseClass()).</summary>
    public class KdoDatabaseClass : KdoDatabase
    {
    }

    /// <summary>Rows read into memory, with the row ids that let a recordset write them back.</summary>
    internal class ResultSet
    {
        internal const string RowIDColumn = "__kdo_rowid";

        internal string Table;
        internal readonly List<string> Names = new List<string>();
        internal readonly List<object[]> Rows = new List<object[]>();
        internal readonly List<long?> RowIDs = new List<long?>();
        private readonly int m_nRowIDIndex;

        internal ResultSet(string strTable, string[] astrNames)
        {
            Table = strTable;
            m_nRowIDIndex = Array.IndexOf(astrNames, RowIDColumn);
            for (int i = 0; i < astrNames.Length; i++)
                if (i != m_nRowIDIndex)
                    Names.Add(astrNames[i]);
        }

        internal void AddRow(object[] aoValues)
        {
            if (m_nRowIDIndex < 0)
            {
                Rows.Add(aoValues);
                RowIDs.Add(null);
                return;
            }
            List<object> oRow = new List<object>(aoValues);
            object oRowID = oRow[m_nRowIDIndex];
            oRow.RemoveAt(m_nRowIDIndex);
            Rows.Add(oRow.ToArray());
            RowIDs.Add(oRowID is DBNull || oRowID == null ? (long?)null : Convert.ToInt64(oRowID));
        }

        internal int IndexOf(string strName)
        {
            return Names.FindIndex(s => string.Equals(s, strName, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class KdoParameter : IKdoParameter
    {
        internal KdoParameter(string strName, object oValue, int nSize, ParameterType eType)
        {
            Name = strName;
            Value = oValue;
            Size = nSize;
            Type = eType;
        }

        public string Name { get; private set; }
        public object Value { get; set; }
        public int Size { get; private set; }
        public ParameterType Type { get; private set; }
    }

    public class KdoCommand : IKdoCommand
    {
        private readonly KdoDatabase m_oDatabase;
        private readonly CommandType m_eType;
        internal readonly List<KdoParameter> Parameters = new List<KdoParameter>();

        internal KdoCommand(KdoDatabase oDatabase, string strCommand, CommandType eType)
        {
            m_oDatabase = oDatabase;
            Command = strCommand;
            m_eType = eType;
        }

        /// <summary>The SQL text, or the name of the stored procedure or function.</summary>
        public string Command { get; set; }

        public KdoParameter AddParameter(string strName, object oValue, int nSize, ParameterType eType)
        {
            KdoParameter oParameter = new KdoParameter(strName.TrimStart('@'), oValue, nSize, eType);
            Parameters.Add(oParameter);
            return oParameter;
        }

        public object get_ParameterValue(int nIndex)
        {
            return Parameters[nIndex].Value;
        }

        public void Execute()
        {
            Execute(false);
        }

        /// <summary>Runs the command; returns the number of rows its statements changed.</summary>
        public int Execute(bool bRowCount)
        {
            int nAffected;
            Run(out nAffected);
            return nAffected;
        }

        public KdoRecordset OpenRecordset()
        {
            int nAffected;
            ResultSet oSet = Run(out nAffected);
            return new KdoRecordset(m_oDatabase, oSet ?? new ResultSet(null, new string[0]));
        }

        private ResultSet Run(out int nAffected)
        {
            string strScript = m_eType == CommandType.KdoCmdText || m_eType == CommandType.KdoCmdSQLSelect
                ? Command : KdoDatabase.ProcedureText(Command);
            ResultSet oSet = m_oDatabase.Run(strScript, Parameters, out nAffected);
            foreach (KdoParameter oParameter in Parameters)
            {
                if (oParameter.Type != ParameterType.KdoParameterOutput || oSet == null || oSet.Rows.Count == 0)
                    continue;
                int nIndex = oSet.IndexOf(oParameter.Name);
                if (nIndex >= 0)
                    oParameter.Value = KdoRecordset.Coerce(oSet.Rows[0][nIndex], oParameter.Value);
            }
            return oSet;
        }
    }

    public class KdoRecordset : IKdoRecordset
    {
        private readonly KdoDatabase m_oDatabase;
        private readonly ResultSet m_oSet;
        private int m_nPosition;
        private Dictionary<string, object> m_oPending;
        private bool m_bAdding;
        private bool m_bClosed;

        internal KdoRecordset(KdoDatabase oDatabase, ResultSet oSet)
        {
            m_oDatabase = oDatabase;
            m_oSet = oSet;
        }

        public bool EOF
        {
            get { CheckOpen(); return m_nPosition >= m_oSet.Rows.Count; }
        }

        public int RowCount
        {
            get { CheckOpen(); return m_oSet.Rows.Count; }
        }

        public void MoveFirst()
        {
            CheckOpen();
            m_nPosition = 0;
            m_oPending = null;
        }

        public void MoveNext()
        {
            CheckOpen();
            if (m_nPosition < m_oSet.Rows.Count)
                m_nPosition++;
            m_oPending = null;
        }

        public void AddNew()
        {
            CheckOpen();
            if (m_oSet.Table == null)
                throw new COMException("The recordset is not updatable.", unchecked((int)0x80040E21));
            m_oPending = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            m_bAdding = true;
        }

        public void set_FieldValue(string strField, object oValue)
        {
            CheckOpen();
            if (m_oPending == null)
            {
                if (EOF)
                    throw new COMException("No current row.", unchecked((int)0x80040E21));
                m_oPending = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                m_bAdding = false;
            }
            m_oPending[strField] = oValue;
        }

        /// <summary>Writes the new row (after AddNew) or the changed fields of the current row.</summary>
        public void Update()
        {
            CheckOpen();
            if (m_oPending == null)
                return;
            long? nRowID;
            if (m_bAdding)
            {
                nRowID = m_oDatabase.Insert(m_oSet.Table, m_oPending);
                m_oSet.Rows.Add(new object[m_oSet.Names.Count]);
                m_oSet.RowIDs.Add(nRowID);
                m_nPosition = m_oSet.Rows.Count - 1;
            }
            else
            {
                nRowID = m_oSet.RowIDs[m_nPosition];
                if (nRowID == null || m_oSet.Table == null)
                    throw new COMException("The recordset is not updatable.", unchecked((int)0x80040E21));
                m_oDatabase.UpdateRow(m_oSet.Table, nRowID.Value, m_oPending);
            }
            foreach (KeyValuePair<string, object> oPair in m_oPending)
            {
                int nIndex = m_oSet.IndexOf(oPair.Key);
                if (nIndex >= 0)
                    m_oSet.Rows[m_nPosition][nIndex] = KdoDatabase.ToDbValue(oPair.Value);
            }
            m_oPending = null;
            m_bAdding = false;
        }

        public void Close()
        {
            m_bClosed = true;
        }

        public object get_FieldValue(string strField)
        {
            int nIndex = m_oSet.IndexOf(strField);
            if (nIndex < 0)
                throw new COMException("No such field: " + strField, unchecked((int)0x800A0CC1));
            return get_FieldValue(nIndex);
        }

        public object get_FieldValue(int nField)
        {
            if (EOF)
                throw new COMException("No current row.", unchecked((int)0x800A0BCD));
            object oValue = m_oSet.Rows[m_nPosition][nField];
            return oValue is DBNull ? null : oValue;
        }

        public int get_FieldValueLong(string strField)
        {
            return (int)Coerce(get_FieldValue(strField), 0);
        }

        public int get_FieldValueLong(int nField)
        {
            return (int)Coerce(get_FieldValue(nField), 0);
        }

        public short get_FieldValueShort(string strField)
        {
            return (short)Coerce(get_FieldValue(strField), (short)0);
        }

        public short get_FieldValueShort(int nField)
        {
            return (short)Coerce(get_FieldValue(nField), (short)0);
        }

        /// <summary>The field as text; "" for NULL.</summary>
        public string get_FieldValueString(string strField)
        {
            return (string)Coerce(get_FieldValue(strField), "");
        }

        public string get_FieldValueString(int nField)
        {
            return (string)Coerce(get_FieldValue(nField), "");
        }

        private void CheckOpen()
        {
            if (m_bClosed)
                throw new COMException("The recordset is closed.", unchecked((int)0x800A0E78));
        }

        /// <summary>Converts a database value to the type of oTemplate (NULL gives the type's empty value).</summary>
        internal static object Coerce(object oValue, object oTemplate)
        {
            if (oTemplate == null)
                return oValue is DBNull ? null : oValue;
            Type oType = oTemplate.GetType();
            if (oValue == null || oValue is DBNull)
                return oType == typeof(string) ? "" : (oType.IsValueType ? Activator.CreateInstance(oType) : null);
            if (oType.IsInstanceOfType(oValue))
                return oValue;
            if (oType == typeof(string))
                return oValue is DateTime ? ((DateTime)oValue).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                    : Convert.ToString(oValue, CultureInfo.InvariantCulture);
            if (oType == typeof(DateTime))
                return Convert.ToDateTime(oValue, CultureInfo.InvariantCulture);
            if (oType.IsEnum)
                return Enum.ToObject(oType, Convert.ToInt64(oValue, CultureInfo.InvariantCulture));
            if (oValue is string && (oType == typeof(int) || oType == typeof(short) || oType == typeof(long)))
                return Convert.ChangeType(decimal.Parse((string)oValue, CultureInfo.InvariantCulture), oType, CultureInfo.InvariantCulture);
            return Convert.ChangeType(oValue, oType, CultureInfo.InvariantCulture);
        }
    }

    /// <summary>
    /// A named lock kept in the table KdoSemaphore (SemType, Name, LockID, Station, Holder): a row is a seized
    /// semaphore; Holder is "machine:process id" of its holder. A row whose holder process on this machine has
    /// ended is abandoned and may be seized again. A procedure may insert a row itself (with its LockID and an
    /// empty Holder); Attach(LockID) then makes this process its holder.
    /// </summary>
    public class KdoSemaphore : IKdoSemaphore
    {
        private KdoDatabase m_oDatabase;
        private SemaphoreType m_eType;
        private string m_strName;
        private string m_strStation;
        private string m_strLockID;

        public bool IsSeized
        {
            get { return m_strLockID != null; }
        }

        public string Name
        {
            get { return m_strName; }
        }

        public void Create(KdoDatabase oDatabase, SemaphoreType eType, string strName, string strStationID)
        {
            m_oDatabase = oDatabase;
            m_eType = eType;
            m_strName = strName;
            m_strStation = strStationID ?? "";
            m_strLockID = null;
        }

        internal static string CurrentHolder
        {
            get { return Environment.MachineName + ":" + Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture); }
        }

        internal static bool IsAbandoned(string strHolder)
        {
            string[] astrParts = (strHolder ?? "").Split(':');
            int nProcessID;
            if (astrParts.Length != 2 || !string.Equals(astrParts[0], Environment.MachineName, StringComparison.OrdinalIgnoreCase)
                || !int.TryParse(astrParts[1], out nProcessID))
                return false;
            try
            {
                using (Process oProcess = Process.GetProcessById(nProcessID))
                    return oProcess.HasExited;
            }
            catch (ArgumentException)
            {
                return true;
            }
        }

        /// <summary>
        /// Takes the semaphore when it is free or abandoned, waiting up to nTimeoutSeconds (retrying every
        /// nRetryMilliseconds) while a live process holds it; then throws (bRaiseError) or returns unseized.
        /// </summary>
        public void Seize(bool bRaiseError, int nTimeoutSeconds, int nRetryMilliseconds)
        {
            if (IsSeized)
                return;
            DateTime dtmUntil = DateTime.UtcNow.AddSeconds(nTimeoutSeconds);
            for (;;)
            {
                string strLockID = Guid.NewGuid().ToString("B");
                KdoCommand oInsert = m_oDatabase.GetNewCommand(
                    "INSERT OR IGNORE INTO KdoSemaphore (SemType, Name, LockID, Station, Holder, SeizedAt) VALUES (@nType, @strName, @strLockID, @strStation, @strHolder, @dtmNow)",
                    CommandType.KdoCmdText);
                AddKeys(oInsert, strLockID);
                if (oInsert.Execute(true) == 1)
                {
                    m_strLockID = strLockID;
                    return;
                }
                KdoCommand oRead = m_oDatabase.GetNewCommand("SELECT LockID, Holder FROM KdoSemaphore WHERE SemType = @nType AND Name = @strName", CommandType.KdoCmdText);
                AddKeys(oRead, strLockID);
                KdoRecordset oRs = oRead.OpenRecordset();
                if (!oRs.EOF && IsAbandoned(oRs.get_FieldValueString("Holder")))
                {
                    KdoCommand oTake = m_oDatabase.GetNewCommand(
                        "UPDATE KdoSemaphore SET LockID = @strLockID, Station = @strStation, Holder = @strHolder, SeizedAt = @dtmNow WHERE SemType = @nType AND Name = @strName AND LockID = @strOldLockID",
                        CommandType.KdoCmdText);
                    AddKeys(oTake, strLockID);
                    oTake.AddParameter("strOldLockID", oRs.get_FieldValueString("LockID"), 38, ParameterType.KdoParameterInput);
                    if (oTake.Execute(true) == 1)
                    {
                        m_strLockID = strLockID;
                        return;
                    }
                }
                if (DateTime.UtcNow >= dtmUntil)
                    break;
                System.Threading.Thread.Sleep(Math.Max(nRetryMilliseconds, 100));
            }
            if (bRaiseError)
                throw new COMException("The semaphore '" + m_strName + "' is held by another process.", unchecked((int)0x80040DEE));
        }

        public void Relinquish()
        {
            if (!IsSeized)
                throw new COMException("The semaphore '" + m_strName + "' is not seized.", unchecked((int)0x80040DEF));
            KdoCommand oDelete = m_oDatabase.GetNewCommand("DELETE FROM KdoSemaphore WHERE SemType = @nType AND Name = @strName AND LockID = @strLockID", CommandType.KdoCmdText);
            AddKeys(oDelete, m_strLockID);
            oDelete.Execute();
            m_strLockID = null;
        }

        /// <summary>Becomes the holder of the semaphore row that was seized under strLockID (e.g. by a procedure).</summary>
        public void Attach(string strLockID)
        {
            KdoCommand oAttach = m_oDatabase.GetNewCommand("UPDATE KdoSemaphore SET Holder = @strHolder WHERE SemType = @nType AND Name = @strName AND LockID = @strLockID", CommandType.KdoCmdText);
            AddKeys(oAttach, strLockID);
            if (oAttach.Execute(true) != 1)
                throw new COMException("No semaphore '" + m_strName + "' with lock " + strLockID + ".", unchecked((int)0x80040DEF));
            m_strLockID = strLockID;
        }

        private void AddKeys(KdoCommand oCommand, string strLockID)
        {
            oCommand.AddParameter("nType", (int)m_eType, 0, ParameterType.KdoParameterInput);
            oCommand.AddParameter("strName", m_strName, 0, ParameterType.KdoParameterInput);
            oCommand.AddParameter("strLockID", strLockID, 38, ParameterType.KdoParameterInput);
            oCommand.AddParameter("strStation", m_strStation, 0, ParameterType.KdoParameterInput);
            oCommand.AddParameter("strHolder", CurrentHolder, 0, ParameterType.KdoParameterInput);
            oCommand.AddParameter("dtmNow", DateTime.Now, 0, ParameterType.KdoParameterInput);
        }
    }
}
