-- The ACI service's own rows of a deleted batch.
DELETE FROM AcisCBatchDownload WHERE ExternalBatchID = @lExternalBatchID;
