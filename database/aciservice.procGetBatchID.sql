SELECT ExternalBatchID, BatchName, ImageDir, BatchDefID FROM BatchCatalog WHERE BatchGUID = @strBatchGUID;
