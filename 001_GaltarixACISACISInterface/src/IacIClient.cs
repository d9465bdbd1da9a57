using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace Galtarix.ACIS.ACISInterface {
	/// <remarks>
	/// Interface available only locally for resave batch operations for New TID acquisition for V5 ACIS odrivers.
	/// </remarks>
	[ComVisible(false)]
	public interface IACIClientV5 {
        /// <summary>
        /// Requests a new TID from ACC server.   Available in ACC V5 and later.
        /// Replaced by IACIClientV6::GetFile().
        /// </summary>
        /// <returns>The Client's new TID.</returns>
        int GetNewTID(IACIRemoteInfo oInfo);

        /// <summary>
        /// Gets the TID status for a File Transfer. Available in ACC V5 and later.
        /// Replaced by IACIClientV6::GetTIDStatus().
        /// </summary>
        /// <param name="nTid">The TransferID for which to return the status.</param>
        /// <returns>The Server's TID status code.  (future log codes also include the server error message)</returns>
        ACITransferStatusEnum GetTIDStatus(IACIRemoteInfo oInfo, int nTid);

        /// <summary>
        /// Queue an ACIAction task.  Available in ACC V5.
        /// Replaced by IACIClientV6::Action().
        /// </summary>
        /// <param name="eAction">The ACIS Action to execute.  Calls the AcisActionInterface.Run() method.</param>
        /// <param name="nTid">TID associated with the AcisActionInterface.Run(out pTid) method.</param>
        /// <param name="nPriority">The ACIS thread priority to execute this task with.</param>
        /// <param name="bInteractive">Was this task submitted with an interactive button (true) or from an Ascent call (false)</param>
        /// <param name="nFileCache">Cache folder logfile containging additional information needed by this ACIS Action.</param>
        /// <returns>The transfer status of the queued task.</returns>
        ACITransferStatusEnum Action(IACIRemoteInfo oInfo, ACIActionEnum eAction, int nTid, int nPriority, bool bInteractive, int nFileCache);
    }

    /// <summary>
    /// Interface available only locally for normal operations
    /// </summary>
	[ComVisible(false)]
	public interface IACIClientV6 {
        /// <summary>
        /// A client gets a file from the download folder on the server.
        /// Available in ACC V6. Replaces IACIClientV5::GetFile().
        /// </summary>
        /// <param name="strRelativeFile">Relative path of file requested by client.</param>
        /// <param name="oModified">Modified date of the cached file on the client.  The returned value is User local time of the file.  The file is not returned if the modified date matches passed in value.</param>
        /// <returns>The requested file.</returns>
        IACIFile GetFile(IACIRemoteInfo oInfo, string strRelativeFile, DateTime oModified);

        /// <summary>
        /// Gets the ACIS Admin database as XML.  Available in V6.
        /// </summary>
        /// <param name="nACISAdminRevision">The revision the client has.  The file is not returned if the revision number matches passed in number.</param>
        /// <returns>The ACIS Admin database as XML.</returns>
        IACIProperties GetAdminData(IACIRemoteInfo oInfo, int nACISAdminRevision, DateTime dtmCurrentUTC);

		/// <summary>
		/// Gets the TID status for a File Transfer. Available in ACC V6 and later.
		/// </summary>
		/// <param name="oTid">The TransferID for which to return the status.</param>
		/// <returns>The Server's TID status code.  (future log codes also include the server error message)</returns>
		ACITransferStatusEnum GetTIDStatus(IACIRemoteInfo oInfo, Guid oTid);

        /// <summary>
        /// Queue an ACIAction task.  Available in ACC V6 and later.
        /// </summary>
        /// <param name="eAction">The ACIS Action to execute.  Calls the AcisActionInterface.Run() method.</param>
        /// <param name="oTid">TID associated with the AcisActionInterface.Run(out pTid) method.</param>
        /// <param name="nPriority">The ACIS thread priority to execute this task with.</param>
        /// <param name="bInteractive">Was this task submitted with an interactive button (true) or from an Ascent call (false)</param>
        /// <param name="nFileCache">Cache folder logfile containging additional information needed by this ACIS Action.</param>
        /// <returns>The transfer status of the queued task.</returns>
		ACITransferStatusEnum Action(IACIRemoteInfo oInfo, DateTime dtmCurrentUTC, ACIActionEnum eAction, Guid oTid, int nPriority, bool bInteractive, int nFileCache, IACIBatchRecord oBatchRec);

        /// <summary>
        /// Adds different volume activations to an existing target activation.
        /// </summary>
        /// <param name="strOldActivation">Must be blank string if called in V7FP1 or later</param>
        /// <param name="strNewActivation">New activation string</param>
        /// <param name="nChallenge">new challenge number, with strValidationCode it's used to determine if target activation string is valid</param>
        /// <returns>target activation string for new activation string</returns>
        /// <remarks>if target activation isn't returned, the old activation will be invalid from now on.</remarks>
		string UseVolumeActivations(IACIRemoteInfo oInfo, string strOldActivation, string strNewActivation, ref int nChallenge);
		/// <summary>
		/// Gets target activation for the current feature activation selections.
		/// </summary>
		/// <param name="nChallenge">new challenge number, with strValidationCode it's used to determine if target activation string is valid;</param>
		/// <returns>target activation string for feature activation selections.</returns>
		string GetFeatureActivation(IACIRemoteInfo oInfo, ref int nChallenge);
        /// <summary>
        /// Change the password for the admin user on V6 srv. (No effect on V7 srv!)
        /// </summary>
        /// <param name="strUserID">User ID.</param>
        /// <param name="strOldPwd">Old password.</param>
        /// <param name="strNewPwd">New password.</param>
        /// <returns>Success returns true; otherwise false;</returns>
        bool ChangeUser(IACIRemoteInfo oInfo, string strUserID, string strOldPwd, string strNewPwd);

		/// <summary>
		/// Gets the central(primary) site info from a V8 Central Server's ACConfig - [ACIS]PrimarySite.
		/// </summary>
		IACIRemoteInfo GetCentralSiteInfo();
    }

    /// <summary>
    /// Interface available only locally for normal operations
    /// </summary>
    [ComVisible(false)]
    public interface IACIClientV7 {
		/// <summary>
		/// Gets the External Processing information for a custom storage folder name and index value.
		/// </summary>
		/// <param name="strCustomStorage">Custom storage folder name.</param>
		/// <param name="strIndexValue">Index Value.</param>
		/// <returns>An XML object in a string of the batch's External Processing information.</returns>
		string Lookup(string strCustomStorage, string strIndexValue);

		/// <summary>
		/// Gets a list of batches to download
		/// </summary>
		IACIProperties GetBatchesToDownload(IACIRemoteInfo oInfo);

		/// <summary>
		/// Gets the props of the specified batch as well as the metadata (index) values
		/// the clientGUID is the batchclassGUID, while the siteGUID is the GUID of the site where the batchclass was defined
		/// </summary>
		/// <param name="strBatchGUID">Batch GUID to get properties.</param>
		/// <param name="bWantSetupData">Whether to include batch setup data or not</param>
		IACIProperties GetBatchProperties(IACIRemoteInfo oInfo, string strBatchGUID, bool bWantSetupData);

		/// <summary>
		/// Updates batch status for the given batchStatus for batchguid
		/// </summary>
		/// <param name="strBatchGUID">Batch GUID to update status for.</param>
		/// <param name="eStatus">Batch status to update to.</param>
		void UpdateBatchDownloadStatus(IACIRemoteInfo oInfo, string strBatchGUID, InProgressStateEnum eStatus);

		/// <summary>
		/// Notify that the batch was remotely deleted.
		/// </summary>
		/// <param name="strBatchGUID">The batch to notify about.</param>
		void NotifyBatchRemotelyDeleted(IACIRemoteInfo oInfo, string strBatchGUID);

		/// <summary>
		/// A client gets a file from the passed in file path.
		/// </summary>
		IACIFile GetFileFromPath(IACIRemoteInfo oInfo, string strPath, string strRelativeFilePath, DateTime dtModified);
    }

    /// <summary>
    /// Interface available only locally for normal operations
    /// </summary>
    [ComVisible(false)]
    public interface IACIClientV8 {
		/// <summary>
		/// Returns whether the specified batch definition is published
		/// </summary>
		/// <param name="strBatchDefGUID">Batch Definition GUID in string format.</param>
		bool HasPublishedBatchDef(string strBatchDefGUID);

		/// <summary>
		/// Returns a list of files that the Capture Pro server has for the given 
		/// scan profile's scanning folder name
		/// </summary>
		/// <param name="strScanSourceFolderName">The scanning profile's folder name.</param>
		IACIProperties GetScanProfileFiles(string strScanSourceFolderName);
    }

	/// <summary>
	/// Interface available only locally for normal operations
	/// </summary>
	[ComVisible(false)]
	public interface IACIClientV8b {
		/// <summary>
		/// Reads a file from the passed in file path in the specified parts.
		/// </summary>
		IACIFilePart GetFilePart(IACIRemoteInfo oInfo, string strRelativeFile, DateTime oModified, long lStart);
	}

    /// <summary>
    /// Interface available only locally for normal operations
    /// </summary>
    [ComVisible(false)]
    public interface IACIClientV9 {
		/// <summary>
		/// Returns whether the specified batch definition is published
		/// </summary>
		/// <param name="strBatchDefGUID">Batch Definition GUID in string format.</param>
		bool HasPublishedBatchDef2(IACIRemoteInfo oInfo, string strBatchDefGUID);
    }

    /// <summary>
	/// Interface available only locally for normal operations
	/// </summary>
	[ComVisible(false)]
    public interface IACIClientV9SP2FP3 {
        /// <summary>
        /// Updates the SP2FP3 remote site's download date time stamp
        /// </summary>
        /// <param name="strStatus">The SP2FP3 remote site's download status</param>
		void UpdateLastDownloadComplete(IACIRemoteInfo oInfo, string strStatus);
	}
}
