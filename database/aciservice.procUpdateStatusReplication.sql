-- A transfer in @nExistingStatus whose replication delay is over goes to @nNewStatus; returns the transfer.
UPDATE AcisCTransfer SET TStatus = @nNewStatus
WHERE TID = @strTID AND SiteGUID = @strSiteGUID AND TStatus = @nExistingStatus AND (CleanupAt IS NULL OR CleanupAt <= datetime('now'));
SELECT * FROM AcisCTransfer WHERE TID = @strTID AND SiteGUID = @strSiteGUID;
