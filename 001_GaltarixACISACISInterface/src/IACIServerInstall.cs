using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface {
    /// <summary>
    /// Used for patch installer and first run testing to verify that both ACIS updating and the database schema changes went through
    /// without error.
    /// </summary>
	[ComVisible(false)]
	public interface IACIServerInstall
	{
	    /// <summary>
	    /// Starts a SQL transaction.
	    /// </summary>
	    void BeginTransaction();

        /// <summary>
        /// Commits the current open SQL transaction.
        /// </summary>
        void CommitTransaction();

        /// <summary>
        /// Rolls back the currently open SQL transaction.
        /// </summary>
        void RollbackTransaction();

        /// <summary>
        /// Writes and updates data using SQL upserts.
        /// </summary>
        /// <param name="strSourceName">Caller info useful for error tracking</param>
        /// <param name="oData">ACIProperties with Key being optional, add a "Key" element (empty or otherwise) to use.</param>
        void WriteAciData(string strSourceName, IACIProperties oData);

		/// <summary>
		/// Gets the number of records in the table.
		/// </summary>
		/// <param name="strTableName"></param>
		/// <returns>Int64 value of table record count.</returns>
		long TableRecordCount(string strTableName);

        /// <summary>
        /// Gets errors, if any, from the Upload Service, Download Service, ACIS, or MSMQ. Used for first run acceptance testing.
        /// </summary>
		string[] CheckServiceForErrors();

        /// <summary>
        /// Gets warnings, if any, from the Upload Service, Download Service, ACIS, or MSMQ. Used for first run acceptance testing.
        /// </summary>
		string[] CheckServiceForWarnings();
	}
}
