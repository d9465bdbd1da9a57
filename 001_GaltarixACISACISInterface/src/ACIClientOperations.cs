using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface
{
	/// <summary>
	/// ACI Remote Operation Enums sent with a "Send" method.
	/// </summary>
	[System.Runtime.InteropServices.Guid("44802E77-1344-3583-8D3F-626B712ECE41")]
	public enum ACIClientOperationsEnum: int {
		GetFile = 100,				// Old operation for old driver compatibility.  Use GetNewTID() instead going forward.
		GetAdminData = 101,
		GetTIDStatus = 102,			// Old operation for old driver compatibility.  Use GetNewTIDV5() & GetTIDStatusV5() instead going forward.
		Action = 103,				// Old operation for old driver compatibility.  Use ActionV5() instead going forward.
		UseVolumeActivations = 104,
		GetFeatureActivation = 105,
		ChangeUser = 106,
		GetCentralSiteInfo = 107,
		GetNewTIDV5 = 501,
		GetTIDStatusV5 = 502,
		ActionV5 = 503,
		Lookup = 701,                   // changed from V6FP4 to V7FP1
		GetBatchesToDownload = 702,     // V7FP1
		GetBatchProperties = 703,       // V7FP1
		UpdateBatchDownloadStatus = 704, // V7FP1
		NotifyBatchRemotelyDeleted = 705, // V7FP1
		GetFileFromPath = 706,          // V7FP1
		HasPublishedBatchDef = 801,		// V8
		GetScanProfileFiles = 802,		// V8b (also used by ACIS V8 driver)
		GetFilePart = 803,				// V8
		HasPublishedBatchDef2 = 804,	// V9
		UpdateLastDownloadComplete = 805 // V9SP2FP3
	}

	/// <summary>
	/// An enum to represent the different ACISAction actions available in ACIS.
	/// </summary>
	[System.Runtime.InteropServices.Guid("DA5F20A3-8358-35FD-8610-7864617DC7DF")]
      public enum ACIActionEnum : int
	{
		/// <summary>
		/// Used to inject a TIF file into the ACIS upload service.
		/// </summary>
		BatchInsert = 1,
		/// <summary>
		/// CLM validation.  Not currently used.
		/// </summary>
        BatchLicense = 2,
		/// <summary>
		/// Send AC admin catalog (now part of AC Admin database) to client server.
		/// </summary>
        CatalogUpdate = 3,
		/// <summary>
		/// Upload AC tracking log data from local system to central system.
		/// </summary>
        ImportTracking = 4,
		/// <summary>
		/// Do maintenance work on the download cache folders to remove old files.
		/// </summary>
        Cleanup = 5,
        ImportDeletedBatchStats = 6,
        ImportModuleLaunchStats = 7,
        BatchDownload = 8,
		RemotelyDeletedBatch = 9,
		BatchClassInsert = 10,	// V7FP2
		SharedProfileUpdate = 11,	// V8
		UploadRemoteLogs = 12,	// V9SP2FP3

		// The central site's names for the same actions (the background worker's and the transfer queue's
		// ActionOrderNum vocabulary); each action has one value.
		ACI_ACTION_NONE = 0,
		ACI_ACTION_INSERT = BatchInsert,
		ACI_ACTION_UPLOAD_VERSION_FILE = BatchLicense,
		ACI_ACTION_BATCHCLASS_UPDATE = CatalogUpdate,
		ACI_ACTION_UPDATE = ImportTracking,
		ACI_ACTION_DELETE = Cleanup,
		ACI_ACTION_EXPORT_UPDATE = ImportDeletedBatchStats,
		ACI_ACTION_COMPLETE = ImportModuleLaunchStats,
		ACI_ACTION_REMOTE_EXPORT_BATCH = BatchDownload,
		ACI_ACTION_REMOTE_DELETE_BATCH = RemotelyDeletedBatch,
		ACI_ACTION_BATCHCLASS_INSERT = BatchClassInsert,
		ACI_ACTION_USERPROFILE_UPDATE = SharedProfileUpdate,
		ACI_ACTION_UPDATE_REMOTE_LOG = UploadRemoteLogs,
		ACIAction_BatchSourceCat = BatchClassInsert,
		ACIAction_ACFile = BatchInsert,
		ACIAction_ADCfgSection = ImportTracking,
		ACIAction_RelStartup = CatalogUpdate,
		ACIAction_Macro = ImportModuleLaunchStats,
		ACIAction_Station = SharedProfileUpdate,
		ACIAction_StorageDevDef = ImportDeletedBatchStats,
		ACIAction_WorkFlow = BatchDownload,
		ACIAction_CustomDocFile = UploadRemoteLogs,
		ACIAction_RemoteDeletion = RemotelyDeletedBatch,
		ACIAction_RuntimeBatchCat = Cleanup,
		ACIAction_PDBFile = BatchLicense,
		ACIAction_FieldNavFile = 13	// queue position only: no action of the worker
	};

	/// <summary>
	/// Where to process the data uploaded to ACIS.
	/// </summary>
	[System.Runtime.InteropServices.Guid("E26D1D5F-540C-4faf-8C74-9E2425FB553F")]
	public enum ACIProcessLocationEnum : int
	{
		OriginalSite = 0,	//Process on the site that called the Action function.  (Do not use this value for V7FP1 or later)
		CentralSite = 1,	//Process on the Central Site.
		SpecifiedSite = 2,  //Process on site specified in the batch record or in the External Processing Profile

		// The central site's names for the same locations.
		ACIModuleOnSite = OriginalSite,
		ACI_PROC_LOCAL = OriginalSite,
		kC_Local = OriginalSite,
		ACIModuleOnCentralSite = CentralSite,
		ACI_PROC_CENTRAL = CentralSite,
		ACIModuleOnRemoteSite = SpecifiedSite,
		ACI_PROC_REMOTE = SpecifiedSite
	};

    /// <summary>
    /// Server Exception enums that can be sent from the server to the calling specific IACClient class.
    /// </summary>
    [System.Runtime.InteropServices.Guid("87985BE4-9194-3D77-B747-D8AF67FE9BCF")]
    public enum ACIServerExceptionsEnum : int
    {
        FileNotFound = 8001, 
        VersionMismatch = 8002, 
        UnsupportedAction = 8003, 
        InvalidPriority = 8004, 
        BackgroundServerError = 8005, 
        TIDAlreadyInProgress = 8006, 
        UnknownError = 8007, 
        CannotCreateChannel = 8008, 
        InvalidCacheIdentifier = 8009, 
        DuplicateCacheIdentifier = 8010, 
        MissingCacheIdentifier = 8011, 
        CacheFolderError = 8012, 
        CacheFolderTooLong = 8013, 
        UploadFolderNotFound = 8014, 
        UnableToAccessACFolder = 8015, 
        RemoteSiteFound = 8016,	//obsolete V8FP1
        DateTooFarOff = 8017,
        ActionInsertUploadFolderNotFound = 8018,	// V7FP2
        BatchClassNotFromThisSite = 8019,	// V7FP2
        InvalidCacheIndentifierDefined = 8020,
        AdditionalDlFileNonXml = 8021,
        AdditionalDlFileDoesNotExist = 8022,
        AdditionalDlFileBeingWritten = 8023,
        InvalidAssignedProfile = 8101,
        InvalidFileName = 8102,
        NoChildElements = 8103,
        RequiredLicenseMissing = 8104,
        XmlInvalidNodeName = 8200,

        // Server warning exceptions
        WarningCannotUpdateTid = 2005,
        WarningServerCrashed = 2006,
		WarningInvalidThreadPriority = 2007,

        // The central site's names for the same errors.
        ERR_8012_ACIS_PATH_ERROR = CacheFolderError,
        ERR_8013_DBCACHE_FOLDER_TOO_LONG = CacheFolderTooLong,
        WRN_2007_INVALID_WORKER_PRIORITY_VALUE = WarningInvalidThreadPriority,
        kC_RemoteSite = RemoteSiteFound,
        ACIERR_COMMAND_NOT_SUPPORTED = UnsupportedAction,
        ACIERR_UPLOAD_FOLDER_NOT_FOUND = ActionInsertUploadFolderNotFound,
        ACIERR_NATIVE_ACISERVER_ERROR = BackgroundServerError,
        ACISE_NoSuchProfile = InvalidAssignedProfile,
        ACISE_InvalidPubFile = InvalidFileName,
        XMLFILEINTRANSITIONE = NoChildElements,
        XMLFILENOTFOUNDE = FileNotFound,
        kC_DocOpenFailed = UnableToAccessACFolder,
        kC_UnknownTable = UnknownError,
        // Server internal: the transfer is not found or not in progress.
        ACISIntExceptTIDNotFound = 8024,
    }

	/// <summary>
	/// The in progress state of a file downloaded from remote ACC server.
	/// </summary>
	[System.Runtime.InteropServices.Guid("482CA471-ADE5-4943-BFF6-AAC7D722AA03")]
	public enum InProgressStateEnum : int
	{
		ReadyForDownload = 1,
		Downloading = 2,
		DownloadCompleted = 3,
		DownloadedError = -1,
        PinnedBatch = 4,
        Replicating = 5     // V9SP2FP3
	}
}
