-- Takes the next queued transfer that no process holds: interactive ones first, then by priority (lower first),
-- queue position (ActionOrderNum) and queue time. The transfer becomes "server processing" under the lock
-- @strLockID (its semaphore row, to be attached by the caller); the outputs are the columns of the last select.
UPDATE AcisCTransfer SET TStatus = 2, LockID = @strLockID, Computer = @strComputerName
WHERE _ROWID_ = (SELECT t._ROWID_ FROM AcisCTransfer t
    WHERE t.TStatus = 6 AND NOT EXISTS (SELECT 1 FROM KdoSemaphore s WHERE s.SemType = 1 AND s.Name = t.TID || t.SiteGUID)
    ORDER BY t.Interactive DESC, t.Priority, t.ActionOrderNum, t.QueuedAt, t._ROWID_ LIMIT 1);
INSERT INTO KdoSemaphore (SemType, Name, LockID, Station, Holder, SeizedAt)
SELECT 1, TID || SiteGUID, LockID, StationID, '', CURRENT_TIMESTAMP FROM AcisCTransfer WHERE LockID = @strLockID AND TStatus = 2;
SELECT TID AS strTID, SiteName AS strSiteName, SiteGUID AS strSiteGUID, SiteID AS lSiteID, ACVersion AS strACVersion,
    BatchDBVersion AS lBatchDBVersion, BatchCatDBVersion AS lBatchCatDBVersion, CultureName AS strCultureName,
    ActionOrderNum AS lActionOrderNum, FileCache AS strFileCache, StationID AS strStationID
FROM AcisCTransfer WHERE LockID = @strLockID AND TStatus = 2;
