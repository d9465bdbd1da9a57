// Stand-in for Galtarix.IKdoLib, for DBUtil (005): the stores of the database back ends that the system database
// can be moved to (Galtarix.DBCopy's clsDatabaseMove fills them). The built-in instance is the system database
// file itself; any other back end (SQL Server server and database, Oracle service, DB2 server and database) is a
// SQLite file <ServerPath>/Database/<Kind>/<server>/<database>.db holding the moved tables and, where the back end
// logs on with a user ID, the table KdoLogon with the user and password it accepts.
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Galtarix.IKdoLib
{
    public static class KdoStore
    {
        /// <summary>Login failed (low word 4148).</summary>
        public const int KdoErrLoginFailed = unchecked((int)0x80041034);
        /// <summary>Database error (low word 0xFDA).</summary>
        public const int KdoErrDatabase = unchecked((int)0x80040FDA);

        /// <summary>The file of a back end's store.</summary>
        public static string GetPath(string strKind, string strServer, string strDatabase)
        {
            if (strKind == "ACSystem")
                return KdoDatabase.SystemDatabasePath;
            string strFolder = Path.Combine(Path.Combine(Path.GetDirectoryName(KdoDatabase.SystemDatabasePath), strKind), SafeName(strServer));
            return Path.Combine(strFolder, SafeName(string.IsNullOrEmpty(strDatabase) ? strKind : strDatabase) + ".db");
        }

        /// <summary>Records the user and password a store accepts (none: any logon).</summary>
        public static void SetLogon(string strStore, string strUserID, string strPassword)
        {
            using (SqliteConnection oConnection = Connect(strStore))
            {
                Run(oConnection, "CREATE TABLE IF NOT EXISTS KdoLogon (UserID TEXT, Password TEXT)");
                Run(oConnection, "DELETE FROM KdoLogon");
                if (!string.IsNullOrEmpty(strUserID))
                    Run(oConnection, "INSERT INTO KdoLogon (UserID, Password) VALUES (@strUser, @strPassword)", strUserID, strPassword ?? "");
            }
        }

        /// <summary>
        /// Logs on to a store: a missing store is a database error; a store with a recorded logon takes only that user
        /// (any case) with that password, else the login fails.
        /// </summary>
        public static void CheckLogon(string strStore, string strUserID, string strPassword)
        {
            if (!File.Exists(strStore))
                throw new COMException("The database does not exist: " + strStore, KdoErrDatabase);
            using (SqliteConnection oConnection = Connect(strStore))
            {
                using (SqliteCommand oCmd = new SqliteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = 'KdoLogon'", oConnection))
                    if (System.Convert.ToInt32(oCmd.ExecuteScalar()) == 0)
                        return;
                using (SqliteCommand oCmd = new SqliteCommand("SELECT COUNT(*) FROM KdoLogon", oConnection))
                    if (System.Convert.ToInt32(oCmd.ExecuteScalar()) == 0)
                        return;
                using (SqliteCommand oCmd = new SqliteCommand("SELECT COUNT(*) FROM KdoLogon WHERE UserID = @strUser COLLATE NOCASE AND Password = @strPassword", oConnection))
                {
                    oCmd.Parameters.AddWithValue("@strUser", strUserID ?? "");
                    oCmd.Parameters.AddWithValue("@strPassword", strPassword ?? "");
                    if (System.Convert.ToInt32(oCmd.ExecuteScalar()) == 0)
                        throw new COMException("Login failed for user '" + strUserID + "'.", KdoErrLoginFailed);
                }
            }
        }

        private static SqliteConnection Connect(string strStore)
        {
            SqliteConnection oConnection = new SqliteConnection("Data Source=" + strStore + ";Default Timeout=30");
            oConnection.Open();
            return oConnection;
        }

        private static void Run(SqliteConnection oConnection, string strSQL, params string[] astrValues)
        {
            using (SqliteCommand oCmd = new SqliteCommand(strSQL, oConnection))
            {
                if (astrValues.Length > 0)
                {
                    oCmd.Parameters.AddWithValue("@strUser", astrValues[0]);
                    oCmd.Parameters.AddWithValue("@strPassword", astrValues[1]);
                }
                oCmd.ExecuteNonQuery();
            }
        }

        private static string SafeName(string strName)
        {
            return Regex.Replace(string.IsNullOrEmpty(strName) ? "default" : strName, @"[^A-Za-z0-9_.\-]", "_");
        }
    }
}
