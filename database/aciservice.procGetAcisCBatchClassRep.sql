SELECT BatchDefGUID, BatchDefName FROM AcisCBatchClassRep WHERE BatchDefGUID = @strBatchDefGUID;
