SELECT BatchDefID, Name FROM BatchDef WHERE BatchDefGUID = @strBatchDefGUID;
