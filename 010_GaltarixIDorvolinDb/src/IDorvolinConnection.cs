/*
 * Dual COM contract for one database connection: lifecycle (Init, Open, Create, Close, Dispose),
 * transactions with a transaction cache, SQL and stored-procedure execution, readers, blobs and
 * maintenance. Stored procedures and functions take an IDorvolinParameterList. Queries return
 * IDorvolinDataReader, and GetBlobs returns IDorvolinBlobReader. FormatterHelper supplies the
 * IDorvolinSQLFormatterHelper that IDorvolinColumnValues.Format consumes. Name, Version, Edition
 * and ConnectionType are read-only descriptors that use the enums in this namespace.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("283B0CE2-D6E4-4341-BC69-9374EF62EC8A")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinConnection
	{
		string Name
		{
			get;
		}
		DorvolinVersionEnum Version
		{
			get;
		}
		DorvolinEditionEnum Edition
		{
			get;
		}
		DorvolinConnectionTypeEnum ConnectionType
		{
			get;
		}
		string ConnectionString
		{
			get;
		}
		bool TransactionCacheRetryEnabled
		{
			get;
			set;
		}
		bool SupportsJoins
		{
			get;
		}
		bool SupportsRepair
		{
			get;
		}
		void Init(string strDbPath, bool bExclusive, bool bReadOnly, string strPwd);
		void Open();
		void Create();
		void Close();
		bool IsOpen();
		void BeginTransaction();
		void CommitTransaction();
		void RollbackTransaction();
		bool IsInTransaction();
		void FlushTransactionCache();
		int Execute(string strSQL, bool bWantReturn);
		int ExecuteStoredProc(string strName, IDorvolinParameterList oParameterList, bool bWantReturn, bool bExplicitLocking);
		IDorvolinDataReader GetDataReader(string strSQL);
		IDorvolinDataReader GetDataReaderFromStoredPro(string strName, IDorvolinParameterList oParameterList, bool bExplicitLocking);
		IDorvolinDataReader GetDataReaderFromFunction(string strName, IDorvolinParameterList oParameterList);
		/// <summary>
		/// SupportsBlobs and SupportsExecuteImmediate are methods while SupportsJoins and
		/// SupportsRepair are properties, so COM callers must use the matching call syntax for
		/// each.
		/// </summary>
		bool SupportsBlobs();
		bool SupportsExecuteImmediate();
		IDorvolinBlobReader GetBlobs(string strTable, string strParentIDField, Int32 nParentID, string strIDField, Int32 nID, string strMiscField, string strBlobField);
		void PutBlob(string strFilename, string strTable, string strParentIDField, Int32 nParentID, string strIDField, Int32 nID, string strBlobField);
		string[] Check();
		void Repair();
		void Compact();
		string[] GetSchema();
		void ChangePassword(string strUserID, string strOld, string strNew);
		void DeleteDatabase();
		void SetConnection(object oConnection);
		void ResubmitTransactionCache();
		void InitTransactionCache();
		/// <summary>
		/// Declared directly on the interface rather than inherited from IDisposable, so COM
		/// clients can call it through this interface.
		/// </summary>
		void Dispose();
		IDorvolinSQLFormatterHelper FormatterHelper
		{
			get;
		}
		void VerifyDatabaseIsEmpty();
	}
}
