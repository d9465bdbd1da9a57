// Stand-in for Galtarix.DBCopy, part two: clsDatabaseMove, which moves the capture system's database to another
// back end (the target a Galtarix.IKdoLib.KdoMoveTransaction names). It copies every table of the system
// database into the target's store (Galtarix.IKdoLib.KdoStore), reporting each step through Status (whose
// ByRef flag, like Cancel, stops the move), records the target's logon, and then points the data layer's
// configuration (Galtarix.DorvolinDb) at the new back end. Oracle and DB2 need the enterprise licence.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Galtarix.DorvolinDb;
using Galtarix.IKdoLib;
using Mono.Data.Sqlite;

namespace Galtarix.DBCopy
{
	public delegate void StatusEventHandler(string strMsg, ref bool bCancel);
	public delegate void WarningEventHandler(string strWarning);

	public class clsDatabaseMove
	{
		/// <summary>The user cancelled the move (low word 122).</summary>
		public const int ErrUserCanceled = unchecked((int)0x8004007A);
		/// <summary>The target already holds a batch catalog (low word 0xFAF).</summary>
		public const int ErrBatchCatExists = unchecked((int)0x80040FAF);
		/// <summary>The enterprise licence is needed for this back end.</summary>
		public const int ErrEnterpriseLicenseRequired = unchecked((int)0x80042F20);

		public event StatusEventHandler Status;
		public event WarningEventHandler Warning;

		public bool Cancel { get; set; }
		public bool HasEnterpriseLicense { get; set; }

		public void Move(KdoMoveTransaction oTransaction)
		{
			if ((oTransaction.Kind == "Oracle" || oTransaction.Kind == "IbmDb2") && !HasEnterpriseLicense)
				throw new COMException("The enterprise licence is required to use " + oTransaction.Kind + ".", ErrEnterpriseLicenseRequired);
			string strSource = KdoDatabase.SystemDatabasePath;
			string strTarget = KdoStore.GetPath(oTransaction.Kind, oTransaction.Server, oTransaction.Database);
			Report(string.Format("Moving the database to {0} {1} {2}", oTransaction.Kind, oTransaction.Server, oTransaction.Database));
			if (string.Equals(Path.GetFullPath(strSource), Path.GetFullPath(strTarget), StringComparison.OrdinalIgnoreCase))
			{
				if (Warning != null)
					Warning("The data is already in the system database; nothing is copied.");
			}
			else
			{
				if (oTransaction.ExistingDatabase && !File.Exists(strTarget))
					throw new COMException("The database " + oTransaction.Database + " does not exist on " + oTransaction.Server + ".", KdoStore.KdoErrDatabase);
				if (!oTransaction.ExistingDatabase && File.Exists(strTarget) && HasBatchCatalog(strTarget))
					throw new COMException("The batch catalog already exists in the target database.", ErrBatchCatExists);
				Copy(strSource, strTarget);
				KdoStore.SetLogon(strTarget, oTransaction.WindowsAuthentication ? null : oTransaction.UserID, oTransaction.Password);
			}
			DorvolinConfig oConfig = new DorvolinConfig();
			switch (oTransaction.Kind)
			{
				case "ACSystem":
					oConfig.SetAcSystemInstance();
					break;
				case "SqlServer":
					oConfig.SetDbmsSqlServer(oTransaction.Server, oTransaction.Database, !oTransaction.WindowsAuthentication, oTransaction.UserID, oTransaction.Password);
					oConfig.IsCreatedDatabase = !oTransaction.ExistingDatabase;
					break;
				case "Oracle":
					oConfig.SetDbmsOracle(oTransaction.Server, oTransaction.UserID, oTransaction.Password);
					break;
				case "IbmDb2":
					oConfig.SetDbmsIbmDb2(oTransaction.Server, oTransaction.Database, oTransaction.UserID, oTransaction.Password);
					break;
			}
			Report("The database move is complete.");
		}

		private void Copy(string strSource, string strTarget)
		{
			Directory.CreateDirectory(Path.GetDirectoryName(strTarget));
			string strTemp = strTarget + ".moving";
			File.Delete(strTemp);
			try
			{
				using (SqliteConnection oConnection = new SqliteConnection("Data Source=" + strSource + ";Default Timeout=30"))
				{
					oConnection.Open();
					List<KeyValuePair<string, string>> oTables = new List<KeyValuePair<string, string>>();
					using (SqliteCommand oCmd = new SqliteCommand("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%' ORDER BY name", oConnection))
					using (SqliteDataReader oReader = oCmd.ExecuteReader())
						while (oReader.Read())
							oTables.Add(new KeyValuePair<string, string>(oReader.GetString(0), oReader.GetString(1)));
					Execute(oConnection, "ATTACH DATABASE @strFile AS target", strTemp);
					try
					{
						foreach (KeyValuePair<string, string> oTable in oTables)
						{
							Report("Copying table " + oTable.Key);
							string strCreate = oTable.Value.Substring(oTable.Value.IndexOf(oTable.Key, StringComparison.OrdinalIgnoreCase) + oTable.Key.Length);
							Execute(oConnection, "CREATE TABLE target.\"" + oTable.Key + "\"" + strCreate, null);
							Execute(oConnection, "INSERT INTO target.\"" + oTable.Key + "\" SELECT * FROM main.\"" + oTable.Key + "\"", null);
						}
					}
					finally
					{
						Execute(oConnection, "DETACH DATABASE target", null);
					}
				}
				SqliteConnection.ClearAllPools();
				File.Delete(strTarget);
				File.Move(strTemp, strTarget);
			}
			finally
			{
				SqliteConnection.ClearAllPools();
				File.Delete(strTemp);
			}
		}

		// Passes a step to the caller; a cancel from the caller or through Cancel stops the move.
		private void Report(string strMsg)
		{
			bool bCancel = Cancel;
			if (Status != null)
				Status(strMsg, ref bCancel);
			if (bCancel || Cancel)
				throw new COMException("The database move was cancelled by the user.", ErrUserCanceled);
		}

		private static bool HasBatchCatalog(string strFile)
		{
			using (SqliteConnection oConnection = new SqliteConnection("Data Source=" + strFile))
			{
				oConnection.Open();
				using (SqliteCommand oCmd = new SqliteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = 'BatchCatalog'", oConnection))
					return Convert.ToInt32(oCmd.ExecuteScalar()) > 0;
			}
		}

		private static void Execute(SqliteConnection oConnection, string strSQL, string strFile)
		{
			using (SqliteCommand oCmd = new SqliteCommand(strSQL, oConnection))
			{
				if (strFile != null)
					oCmd.Parameters.AddWithValue("@strFile", strFile);
				oCmd.ExecuteNonQuery();
			}
		}
	}
}
