// Stand-in for Galtarix.DorvolinDb's configuration store (the class behind IDorvolinConfig): which database back
// end the capture system uses and how it logs on. The settings are one XML file, by default
// <ServerPath>/Config/DorvolinConfig.xml (<DorvolinConfig><DBMS>SQL Server</DBMS>...</DorvolinConfig>), read on every
// get and written on every set, so every object over the same file sees the same values. With no file the system
// uses the built-in instance: SQL Server "<machine>\AscentCapture", database ACSystem, Windows authentication.
using System;
using System.Globalization;
using System.IO;
using System.Xml;
using Galtarix.IDorvolinDb;
using Galtarix.RENLETEC.Configuration;

namespace Galtarix.DorvolinDb
{
	public class DorvolinConfig : IDorvolinConfig
	{
		public const string DbmsSqlServer = "SQL Server";
		public const string DbmsOracle = "Oracle";
		public const string DbmsIbmDb2 = "IBM DB2";
		private const string cm_strStandardInstanceName = "AscentCapture";
		private const string cm_strStandardDatabase = "ACSystem";

		private readonly string m_strFile;

		/// <summary>The system's configuration: &lt;ServerPath&gt;/Config/DorvolinConfig.xml.</summary>
		public DorvolinConfig() : this(DefaultFile)
		{
		}

		public DorvolinConfig(string strFile)
		{
			m_strFile = strFile;
		}

		public static string DefaultFile
		{
			get { return Path.Combine(Path.Combine(AscentInfo.ServerPath, "Config"), "DorvolinConfig.xml"); }
		}

		#region Storage

		private XmlDocument Load()
		{
			XmlDocument oDoc = new XmlDocument();
			if (File.Exists(m_strFile))
				oDoc.Load(m_strFile);
			else
				oDoc.AppendChild(oDoc.CreateElement("DorvolinConfig"));
			return oDoc;
		}

		private string Get(string strName, string strDefault)
		{
			XmlNode oNode = Load().DocumentElement.SelectSingleNode(strName);
			return oNode == null ? strDefault : oNode.InnerText;
		}

		private bool GetBool(string strName, bool bDefault)
		{
			return bool.Parse(Get(strName, bDefault.ToString()));
		}

		private int GetInt(string strName, int nDefault)
		{
			return int.Parse(Get(strName, nDefault.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture);
		}

		private void Set(params object[] aoNameValues)
		{
			XmlDocument oDoc = Load();
			for (int i = 0; i + 1 < aoNameValues.Length; i += 2)
			{
				string strName = (string)aoNameValues[i];
				XmlNode oNode = oDoc.DocumentElement.SelectSingleNode(strName);
				if (oNode == null)
					oNode = oDoc.DocumentElement.AppendChild(oDoc.CreateElement(strName));
				object oValue = aoNameValues[i + 1];
				oNode.InnerText = oValue is IFormattable ? ((IFormattable)oValue).ToString(null, CultureInfo.InvariantCulture) : Convert.ToString(oValue);
			}
			Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(m_strFile)));
			oDoc.Save(m_strFile);
		}

		#endregion

		#region Back end

		public string DBMS
		{
			get { return Get("DBMS", DbmsSqlServer); }
			set { Set("DBMS", value); }
		}

		public string DataArchitecture
		{
			get { return Get("DataArchitecture", "Standard"); }
			set { Set("DataArchitecture", value); }
		}

		public bool IsDBMSSqlServer
		{
			get { return DBMS == DbmsSqlServer; }
		}

		public bool IsDBMSOracle
		{
			get { return DBMS == DbmsOracle; }
		}

		public bool IsDBMSIbmDb2
		{
			get { return DBMS == DbmsIbmDb2; }
		}

		/// <summary>The built-in instance: SQL Server on the standard instance.</summary>
		public bool IsAscentCaptureInstance
		{
			get { return IsDBMSSqlServer && string.Equals(SqlServerInstance, SqlStandardInstance, StringComparison.OrdinalIgnoreCase); }
		}

		public void SetAcSystemInstance()
		{
			Set("DBMS", DbmsSqlServer, "SqlServerInstance", SqlStandardInstance, "SqlDatabase", cm_strStandardDatabase,
				"SqlAuthentication", false, "SqlUserID", "", "SqlPassword", "");
		}

		public void SetDbmsSqlServer(string strServer, string strDatabase, bool bSqlAuthentication, string strUserID, string strPassword)
		{
			Set("DBMS", DbmsSqlServer, "SqlServerInstance", strServer, "SqlDatabase", strDatabase,
				"SqlAuthentication", bSqlAuthentication, "SqlUserID", strUserID, "SqlPassword", strPassword);
		}

		public void SetDbmsOracle(string strServiceName, string strUserID, string strPassword)
		{
			Set("DBMS", DbmsOracle, "OracleServiceName", strServiceName, "OracleUserID", strUserID, "OraclePassword", strPassword);
		}

		public void SetDbmsIbmDb2(string strServer, string strDatabase, string strUserID, string strPassword)
		{
			Set("DBMS", DbmsIbmDb2, "Db2Server", strServer, "Db2Database", strDatabase, "Db2UserID", strUserID, "Db2Password", strPassword);
		}

		/// <summary>The server (SQL Server instance, Oracle service or DB2 server) of the configured back end.</summary>
		public string DatabaseServer
		{
			get { return IsDBMSOracle ? OracleServiceName : IsDBMSIbmDb2 ? Db2Server : SqlServerInstance; }
		}

		/// <summary>The database of the configured back end (Oracle has none).</summary>
		public string DatabaseName
		{
			get { return IsDBMSOracle ? "" : IsDBMSIbmDb2 ? Db2Database : SqlDatabase; }
		}

		public string UserID
		{
			get { return IsDBMSOracle ? OracleUserID : IsDBMSIbmDb2 ? Db2UserID : SqlUserID; }
		}

		public string UserPassword
		{
			get { return IsDBMSOracle ? OraclePassword : IsDBMSIbmDb2 ? Db2Password : SqlPassword; }
		}

		/// <summary>Writes a copy of this configuration to the file and returns the configuration over the copy.</summary>
		public IDorvolinConfig CreateTempFile(string strPath)
		{
			Load().Save(strPath);
			return new DorvolinConfig(strPath);
		}

		#endregion

		#region SQL Server

		public string SqlStandardInstance
		{
			get { return Get("SqlStandardInstance", Environment.MachineName + "\\" + cm_strStandardInstanceName); }
			set { Set("SqlStandardInstance", value); }
		}

		public string SqlServerInstance
		{
			get { return Get("SqlServerInstance", SqlStandardInstance); }
			set { Set("SqlServerInstance", value); }
		}

		public string SqlEnterpriseInstance
		{
			get { return Get("SqlEnterpriseInstance", ""); }
			set { Set("SqlEnterpriseInstance", value); }
		}

		public string SqlDatabase
		{
			get { return Get("SqlDatabase", cm_strStandardDatabase); }
			set { Set("SqlDatabase", value); }
		}

		public string SqlUserID
		{
			get { return Get("SqlUserID", ""); }
			set { Set("SqlUserID", value); }
		}

		public string SqlPassword
		{
			get { return Get("SqlPassword", ""); }
			set { Set("SqlPassword", value); }
		}

		public bool SqlAuthentication
		{
			get { return GetBool("SqlAuthentication", false); }
			set { Set("SqlAuthentication", value); }
		}

		/// <summary>"SqlServer" with SQL Server authentication, else "Windows".</summary>
		public string SqlAuthenticationMode
		{
			get { return SqlAuthentication ? "SqlServer" : "Windows"; }
		}

		public string SqlPasswordError
		{
			get { return Get("SqlPasswordError", ""); }
		}

		public string SqlLocalDataDirectory
		{
			get { return Get("SqlLocalDataDirectory", Path.Combine(AscentInfo.ServerPath, "Database")); }
			set { Set("SqlLocalDataDirectory", value); }
		}

		public string SqlServerBackupFile
		{
			get { return Get("SqlServerBackupFile", ""); }
			set { Set("SqlServerBackupFile", value); }
		}

		public bool UseBatchCatMth
		{
			get { return GetBool("UseBatchCatMth", false); }
			set { Set("UseBatchCatMth", value); }
		}

		#endregion

		#region Oracle and DB2

		public string OracleServiceName
		{
			get { return Get("OracleServiceName", ""); }
			set { Set("OracleServiceName", value); }
		}

		public string OracleUserID
		{
			get { return Get("OracleUserID", ""); }
			set { Set("OracleUserID", value); }
		}

		public string OraclePassword
		{
			get { return Get("OraclePassword", ""); }
			set { Set("OraclePassword", value); }
		}

		/// <summary>Whether Oracle's client assembly is installed: it is not here.</summary>
		public bool HasOracleAssembly
		{
			get { return false; }
		}

		public string Db2Server
		{
			get { return Get("Db2Server", ""); }
			set { Set("Db2Server", value); }
		}

		public string Db2Database
		{
			get { return Get("Db2Database", ""); }
			set { Set("Db2Database", value); }
		}

		public string Db2UserID
		{
			get { return Get("Db2UserID", ""); }
			set { Set("Db2UserID", value); }
		}

		public string Db2Password
		{
			get { return Get("Db2Password", ""); }
			set { Set("Db2Password", value); }
		}

		public string Db2Alias
		{
			get { return Db2Database; }
		}

		/// <summary>Whether DB2's client assembly is installed: it is not here.</summary>
		public bool HasDb2Assembly
		{
			get { return false; }
		}

		#endregion

		#region Other settings

		/// <summary>The configuration file's password (the store keeps the file plain).</summary>
		public string Password
		{
			set { }
		}

		public bool BatchStorageOption
		{
			get { return GetBool("BatchStorageOption", false); }
			set { Set("BatchStorageOption", value); }
		}

		public bool IsCreatedDatabase
		{
			get { return GetBool("IsCreatedDatabase", true); }
			set { Set("IsCreatedDatabase", value); }
		}

		public bool IsDatabaseInstalled
		{
			get { return GetBool("IsDatabaseInstalled", false); }
			set { Set("IsDatabaseInstalled", value); }
		}

		public bool IsModuleTest
		{
			get { return GetBool("IsModuleTest", false); }
			set { Set("IsModuleTest", value); }
		}

		public bool ThrowImmediatelyWhenCantRetry
		{
			get { return GetBool("ThrowImmediatelyWhenCantRetry", false); }
			set { Set("ThrowImmediatelyWhenCantRetry", value); }
		}

		public bool CacheMultipleStatements
		{
			get { return GetBool("CacheMultipleStatements", false); }
			set { Set("CacheMultipleStatements", value); }
		}

		public int CommandTimeout
		{
			get { return GetInt("CommandTimeout", 30); }
			set { Set("CommandTimeout", value); }
		}

		public int CheckBatchDB
		{
			get { return GetInt("CheckBatchDB", 0); }
		}

		public int CleanOnAutorecover
		{
			get { return GetInt("CleanOnAutorecover", 0); }
		}

		public int CachePublishedBatchClass
		{
			get { return GetInt("CachePublishedBatchClass", 0); }
		}

		public bool DeleteDBs
		{
			get { return GetBool("DeleteDBs", false); }
		}

		public bool CompactDatabase
		{
			get { return GetBool("CompactDatabase", false); }
		}

		public bool AllowMultiAdmin
		{
			get { return GetBool("AllowMultiAdmin", false); }
		}

		public bool DebugBackgroundThread
		{
			get { return GetBool("DebugBackgroundThread", false); }
		}

		#endregion
	}
}
