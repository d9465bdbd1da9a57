INSERT OR REPLACE INTO AcisCBatchDownload (ExternalBatchID, BatchGUID, DownloadState)
SELECT ExternalBatchID, BatchGUID, @nDownloadState FROM BatchCatalog WHERE ExternalBatchID = @lExternalBatchID;
