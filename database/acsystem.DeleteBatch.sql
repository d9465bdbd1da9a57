-- KdoDatabase.DeleteBatch(@ExternalBatchID): removes the batch from the batch catalog.
DELETE FROM BatchCatalog WHERE ExternalBatchID = @ExternalBatchID;
