INSERT OR REPLACE INTO AcisCBatchClassRep (BatchDefGUID, BatchDefName) VALUES (@strBatchDefGUID, @strBatchDefName);
