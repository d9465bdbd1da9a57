-- The next batch waiting at the ACI service (process @lProcessID) that is not yet prepared for download.
SELECT b.ExternalBatchID AS ExternalBatchID, b.BatchGUID AS BatchGUID, b.BatchName AS BatchName, b.ImageDir AS ImageDir,
    IFNULL(d.BatchDefGUID, '') AS BatchDefGUID
FROM BatchCatalog b LEFT JOIN BatchDef d ON d.BatchDefID = b.BatchDefID
WHERE b.ProcessID = @lProcessID AND NOT EXISTS (SELECT 1 FROM AcisCBatchDownload x WHERE x.ExternalBatchID = b.ExternalBatchID)
ORDER BY b.Priority, b.ExternalBatchID LIMIT 1;
