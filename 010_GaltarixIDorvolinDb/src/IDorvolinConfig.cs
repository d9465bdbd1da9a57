/*
 * Dual COM contract for database configuration: the chosen DBMS, server, database and credential
 * settings for SQL Server, IBM DB2 and Oracle, and tuning flags such as CommandTimeout and
 * CacheMultipleStatements. The SetDbmsSqlServer, SetDbmsIbmDb2 and SetDbmsOracle methods take the
 * settings that the per-engine properties also declare. IsDBMSSqlServer, IsDBMSOracle and
 * IsDBMSIbmDb2 report the choice. With no Guid attribute, the interface ID is generated by the
 * runtime from its name, so renaming it changes that ID for COM clients.
 */
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinConfig
	{
		/// <summary>
		/// Write-only, so a caller cannot read this value back; SqlPassword, Db2Password and
		/// OraclePassword are separate, readable properties.
		/// </summary>
		string Password
		{
			set;
		}
		string DataArchitecture
		{
			get;
			set;
		}
		string DBMS
		{
			get;
			set;
		}
		/// <summary>
		/// These three flags are declared as int rather than bool, and this contract gives them no
		/// setter.
		/// </summary>
		int CheckBatchDB
		{
			get;
		}
		int CleanOnAutorecover
		{
			get;
		}
		int CachePublishedBatchClass
		{
			get;
		}
		void SetAcSystemInstance();
		void SetDbmsSqlServer(string strServer, string strDatabase, bool bSqlAuthentication, string strUserID, string strPassword);
		string SqlDatabase
		{
			get;
			set;
		}
		string SqlStandardInstance
		{
			get;
			set;
		}
		string SqlServerInstance
		{
			get;
			set;
		}
		string SqlEnterpriseInstance
		{
			get;
			set;
		}
		string SqlUserID
		{
			get;
			set;
		}
		string SqlPassword
		{
			get;
			set;
		}
		string SqlLocalDataDirectory
		{
			get;
			set;
		}
		string SqlPasswordError
		{
			get;
		}
		bool SqlAuthentication
		{
			get;
			set;
		}
		string SqlAuthenticationMode
		{
			get;
		}
		IDorvolinConfig CreateTempFile(string strPath);
		bool UseBatchCatMth
		{
			get;
			set;
		}
		string SqlServerBackupFile
		{
			get;
			set;
		}
		bool ThrowImmediatelyWhenCantRetry
		{
			get;
			set;
		}
		bool BatchStorageOption
		{
			get;
			set;
		}
		bool CacheMultipleStatements
		{
			get;
			set;
		}
		int CommandTimeout
		{
			get;
			set;
		}
		bool DeleteDBs
		{
			get;
		}
		bool CompactDatabase
		{
			get;
		}
		bool AllowMultiAdmin
		{
			get;
		}
		bool IsCreatedDatabase
		{
			get;
			set;
		}
		bool IsAscentCaptureInstance
		{
			get;
		}
		bool IsDBMSSqlServer
		{
			get;
		}
		bool IsDBMSOracle
		{
			get;
		}
		bool IsDBMSIbmDb2
		{
			get;
		}
		/// <summary>
		/// DatabaseServer, DatabaseName, UserID and UserPassword are read-only and are not tied to
		/// one engine, unlike the Sql, Db2 and Oracle properties.
		/// </summary>
		string DatabaseServer
		{
			get;
		}
		bool IsDatabaseInstalled
		{
			get;
			set;
		}
		string DatabaseName
		{
			get;
		}
		string UserID
		{
			get;
		}
		string UserPassword
		{
			get;
		}
		bool IsModuleTest
		{
			get;
			set;
		}

		void SetDbmsIbmDb2(string strServer, string strDatabase, string strUserID, string strPassword);
		string Db2Server
		{
			get;
			set;
		}
		string Db2Database
		{
			get;
			set;
		}
		string Db2UserID
		{
			get;
			set;
		}
		string Db2Password
		{
			get;
			set;
		}
		string Db2Alias
		{
			get;
		}
		/// <summary>
		/// HasDb2Assembly and HasOracleAssembly are read-only, so they can be checked before
		/// SetDbmsIbmDb2 or SetDbmsOracle is called.
		/// </summary>
		bool HasDb2Assembly
		{
			get;
		}

		void SetDbmsOracle(string strServiceName, string strUserID, string strPassword);

		string OracleServiceName
		{
			get;
			set;
		}
		string OracleUserID
		{
			get;
			set;
		}
		string OraclePassword
		{
			get;
			set;
		}
		bool HasOracleAssembly
		{
			get;
		}				

		bool DebugBackgroundThread
		{
			get;
		}
	}
}
