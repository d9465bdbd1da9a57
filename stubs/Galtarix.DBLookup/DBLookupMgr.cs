// Stand-in for Galtarix.DBLookup.DBLookupMgr, the capture product's database lookup manager (an outside
// library): it reads a database validation profile, queries the profile's data source for the match
// column's value, and returns the rows as result XML. Connections stay open until the host asks
// "ClearConnectionCache". The profile's encrypted credentials need the product's secret, which this
// stand-in does not have: it uses the plain UserName/Password attributes when they are given.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Text;
using System.Xml;

namespace Galtarix.DBLookup
{
    public class DBLookupMgr
    {
        private const string ClearConnectionCache = "ClearConnectionCache";
        private static readonly Dictionary<string, DbConnection> s_oConnections = new Dictionary<string, DbConnection>();
        private bool m_bServiceMode;

        public void Init(bool bServiceMode)
        {
            m_bServiceMode = bServiceMode;
        }

        /// <summary>
        /// Looks strValue up in the profile's match column and returns
        /// &lt;Result&gt;&lt;Rows&gt;&lt;Row&gt;&lt;Columns&gt;&lt;Column Name=".." DBDataType="System.Int32"&gt;text... ;
        /// the command "ClearConnectionCache" closes the open connections and returns "".
        /// </summary>
        public string Lookup(string strProfile, string strValue)
        {
            if (strProfile == ClearConnectionCache)
            {
                lock (s_oConnections)
                {
                    foreach (DbConnection oConnection in s_oConnections.Values) oConnection.Dispose();
                    s_oConnections.Clear();
                }
                return string.Empty;
            }

            XmlDocument oProfile = new XmlDocument();
            oProfile.LoadXml(strProfile);
            XmlElement oDatabase = (XmlElement)oProfile.DocumentElement.SelectSingleNode("Database");
            XmlElement oTable = (XmlElement)oDatabase.SelectSingleNode("Table");
            string strQuote = oDatabase.GetAttribute("IdentifierQuoteChar");

            List<string> oColumns = new List<string>();
            XmlElement oMatch = null;
            foreach (XmlElement oColumn in oTable.SelectNodes("Columns/Column"))
            {
                oColumns.Add(Quote(oColumn.GetAttribute("Name"), strQuote));
                if (IsTrue(oColumn.GetAttribute("Match"))) oMatch = oColumn;
            }
            if (oMatch == null) throw new InvalidOperationException("The profile has no match column.");

            string strTable = Quote(oTable.GetAttribute("Name"), strQuote);
            if (oTable.GetAttribute("Owner").Length > 0) strTable = Quote(oTable.GetAttribute("Owner"), strQuote) + "." + strTable;

            DbConnection oDb = GetConnection(oDatabase);
            using (DbCommand oCommand = oDb.CreateCommand())
            {
                oCommand.CommandText = "SELECT " + string.Join(", ", oColumns) + " FROM " + strTable +
                    " WHERE " + Quote(oMatch.GetAttribute("Name"), strQuote) + " = ?";
                DbParameter oParameter = oCommand.CreateParameter();
                if (IsTrue(oMatch.GetAttribute("IsNumeric")))
                {
                    // A whole number goes as a 64-bit integer, any other as a double: drivers differ in
                    // their support of the ODBC numeric structure.
                    decimal nValue = decimal.Parse(strValue, NumberStyles.Number, CultureInfo.CurrentCulture);
                    oParameter.Value = nValue == decimal.Truncate(nValue) ? (object)decimal.ToInt64(nValue) : (double)nValue;
                }
                else if (IsTrue(oMatch.GetAttribute("IsDate")))
                    oParameter.Value = DateTime.Parse(strValue, CultureInfo.CurrentCulture);
                else
                    oParameter.Value = strValue;
                oCommand.Parameters.Add(oParameter);

                XmlDocument oResult = new XmlDocument();
                XmlElement oRows = (XmlElement)oResult.AppendChild(oResult.CreateElement("Result")).AppendChild(oResult.CreateElement("Rows"));
                using (DbDataReader oReader = oCommand.ExecuteReader())
                {
                    while (oReader.Read())
                    {
                        XmlElement oRowColumns = (XmlElement)oRows.AppendChild(oResult.CreateElement("Row")).AppendChild(oResult.CreateElement("Columns"));
                        for (int i = 0; i < oReader.FieldCount; i++)
                        {
                            XmlElement oColumn = (XmlElement)oRowColumns.AppendChild(oResult.CreateElement("Column"));
                            oColumn.SetAttribute("Name", oReader.GetName(i));
                            oColumn.SetAttribute("DBDataType", oReader.GetFieldType(i).FullName);
                            object oValue = oReader.GetValue(i);
                            if (oValue is DateTime)
                                oColumn.InnerText = ((DateTime)oValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                            else if (!(oValue is DBNull))
                                oColumn.InnerText = Convert.ToString(oValue, CultureInfo.InvariantCulture);
                        }
                    }
                }
                return oResult.OuterXml;
            }
        }

        /// <summary>A hash of the XML with the named attribute of the root element left out.</summary>
        public int GenerateChecksum(string strXml, string strAttribute)
        {
            XmlDocument oDoc = new XmlDocument();
            oDoc.LoadXml(strXml);
            oDoc.DocumentElement.RemoveAttribute(strAttribute);
            uint nHash = 2166136261;
            foreach (byte b in Encoding.UTF8.GetBytes(oDoc.OuterXml))
                nHash = unchecked((nHash ^ b) * 16777619);
            return unchecked((int)nHash);
        }

        /// <summary>Type 1 is an Access file through Jet, type 2 an ODBC data source name.</summary>
        private static DbConnection GetConnection(XmlElement oDatabase)
        {
            string strConnection;
            DbProviderFactory oFactory;
            string strUser = oDatabase.GetAttribute("UserName"), strPassword = oDatabase.GetAttribute("Password");
            if (oDatabase.GetAttribute("Type") == "1")
            {
                oFactory = System.Data.OleDb.OleDbFactory.Instance;
                if (oFactory == null) throw new NotSupportedException("There is no OLE DB (Jet) provider on this platform.");
                strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + oDatabase.GetAttribute("Connection") + ";Mode=Read";
                if (strUser.Length > 0) strConnection += ";User ID=" + strUser;
                if (strPassword.Length > 0) strConnection += ";Jet OLEDB:Database Password=" + strPassword;
            }
            else
            {
                oFactory = System.Data.Odbc.OdbcFactory.Instance;
                strConnection = "DSN=" + oDatabase.GetAttribute("Connection");
                if (strUser.Length > 0) strConnection += ";uid=" + strUser;
                if (strPassword.Length > 0) strConnection += ";pwd=" + strPassword;
            }
            lock (s_oConnections)
            {
                DbConnection oConnection;
                if (!s_oConnections.TryGetValue(strConnection, out oConnection))
                {
                    oConnection = oFactory.CreateConnection();
                    oConnection.ConnectionString = strConnection;
                    oConnection.Open();
                    s_oConnections.Add(strConnection, oConnection);
                }
                return oConnection;
            }
        }

        private static string Quote(string strName, string strQuote)
        {
            if (strQuote.Length == 0) return strName;
            return strQuote + strName.Replace(strQuote, strQuote + strQuote) + strQuote;
        }

        private static bool IsTrue(string strValue)
        {
            return strValue == "1" || string.Equals(strValue, "true", StringComparison.OrdinalIgnoreCase);
        }
    }
}
