-- Deletes a batch class that came from another site (SiteGUID set) when no batch uses it any more; returns
-- (BatchDefID, BatchDefGUID) of the deleted class, or no row.
CREATE TEMP TABLE IF NOT EXISTS AcisOrphanBatchDef (BatchDefID INTEGER, BatchDefGUID TEXT);
DELETE FROM temp.AcisOrphanBatchDef;
INSERT INTO temp.AcisOrphanBatchDef (BatchDefID, BatchDefGUID)
SELECT BatchDefID, BatchDefGUID FROM BatchDef
WHERE BatchDefID = @lBatchDefID AND IFNULL(SiteGUID, '') <> ''
    AND NOT EXISTS (SELECT 1 FROM BatchCatalog WHERE BatchDefID = @lBatchDefID);
DELETE FROM AcisCBatchClassRep WHERE BatchDefGUID IN (SELECT BatchDefGUID FROM temp.AcisOrphanBatchDef);
DELETE FROM BatchDef WHERE BatchDefID IN (SELECT BatchDefID FROM temp.AcisOrphanBatchDef);
SELECT BatchDefID, BatchDefGUID FROM temp.AcisOrphanBatchDef;
