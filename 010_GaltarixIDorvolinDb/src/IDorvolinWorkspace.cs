/*
 * Dual COM factory for IDorvolinConnection objects. It creates, opens and deletes system, batch,
 * published-types and empty databases, opens MDB, ADO, XML and config-file connections, and wraps
 * an existing connection object. ExportXml and ImportXml move data between a connection and a
 * file, using IDorvolinExportTables, IDorvolinColumnValues and IDorvolinTableConstraints.
 * Exclusive is readable and writable, while Password is write-only.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[ComVisible(true)]
	[Guid("06450F78-EAB7-4b85-BEBE-DD823A660B6A")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IDorvolinWorkspace
	{
		bool Exclusive
		{
			get;
			set;
		}
		string Password
		{
			set;
		}
		IDorvolinConnection GetACSystemConnection();
		IDorvolinConnection CreateACSystemDb();
		void DeleteACSystemDb();
		IDorvolinConnection GetBatchConnection(string strDbPath);
		IDorvolinConnection GetAdoBatchConnection(string strDbPath);
		IDorvolinConnection CreateBatchDb(string strBatchDbPath, string strPubTypeDb);
		void DeleteBatchDb(int nExternalBatchID, string strBatchDbPath);
		IDorvolinConnection CreatePubTypesTemplateDb();
		IDorvolinConnection CreatePubTypesDb(string strFilename);
		IDorvolinConnection GetAdoPubTypesConnection(string strFilename);
		void DeletePubTypesDb(Int32 nExternalBatchID, string strFilename);
		IDorvolinConnection GetMdbConnection(string strDatabaseFile, bool bExclusive, bool bReadOnly);
		/// <summary>
		/// The Old… MDB methods take an ACVersionsEnum, so the caller states which version the file
		/// belongs to.
		/// </summary>
		IDorvolinConnection GetOldMdbConnection(string strDatabaseFile, ACVersionsEnum eVersion);
		IDorvolinConnection GetOldBatchCatMdbConnection(string strDatabaseFile, ACVersionsEnum eVersion);
		IDorvolinConnection GetOldBatchCatConnection(string strPath);
		IDorvolinConnection CreateWithConfig(string strConfigFile);
		IDorvolinConnection GetConnectionWithConfig(string strConfigFile);
		/// <summary>
		/// Takes the live connection as an untyped object together with its
		/// DorvolinConnectionTypeEnum, the same kinds of value that
		/// IDorvolinConnection.SetConnection and ConnectionType use.
		/// </summary>
		IDorvolinConnection GetExistingConnection(DorvolinConnectionTypeEnum eConnectionType, object oConnection);
		IDorvolinConnection CreateEmptyDb();
		IDorvolinConnection OpenEmptyDb(bool bExclusive, bool bReadonly);
		/// <summary>
		/// Takes a source, a line, a package, three error numbers and three messages, each passed
		/// as a separate scalar argument.
		/// </summary>
		void LogError(string strSource, Int32 lLine, Int32 lPkg, Int32 lErr1, Int32 lErr2, Int32 lErr3, string strMsg1, string strMsg2, string strMsg3);
		IDorvolinConnection CreateAdoAccessConnection(IDorvolinConnection oDaoConnection);
		IDorvolinConnection GetXmlConnection(string strXmlFilePath, string strXmlFilePath2);
		IDorvolinConnection GetAdoMdbConnection(string strDatabaseFile, bool bExclusive, bool bReadOnly);
		void ExportXml(IDorvolinConnection oExportConnection, string strFileName, string strRootElementName, IDorvolinExportTables oExportTables, IDorvolinColumnValues oColumnValues);
		void ImportXml(IDorvolinConnection oImportConnection, string strFileName, bool bOverwrite, IDorvolinColumnValues oColumnValues, IDorvolinTableConstraints oTableConstraints);
		DorvolinEditionEnum GetServerEdition(string strConfigFile);
		IDorvolinConnection OpenWithConfig(string strConfigFile);
		void BackupExistingDatabase();
		IDorvolinConnection OpenForUpgrade();
	}

}
