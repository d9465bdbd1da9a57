-- Sets a transfer's status and error text; the replication delay (@nDelayTime minutes) starts now.
UPDATE AcisCTransfer SET TStatus = @nTStatus, ErrorDescription = IFNULL(@strError, ''),
    CleanupAt = datetime('now', '+' || IFNULL(@nDelayTime, 0) || ' minutes')
WHERE TID = @strTID AND SiteGUID = @strSiteGUID;
SELECT * FROM AcisCTransfer WHERE TID = @strTID AND SiteGUID = @strSiteGUID AND @bWantReturn <> 0;
