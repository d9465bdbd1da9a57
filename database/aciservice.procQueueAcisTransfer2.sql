-- Queues an action of a transfer (status 6, server queued); a transfer already known gets the new action.
INSERT OR REPLACE INTO AcisCTransfer (TID, SiteGUID, TStatus, ErrorDescription, Priority, Interactive, SiteID, SiteName,
    StationID, ACVersion, BatchDBVersion, BatchCatDBVersion, CultureName, ActionOrderNum, FileCache, QueuedAt)
VALUES (@strTID, @strSiteGUID, 6, '', @lPriority, @bInteractive, @lSiteID, @strSiteName,
    @strStationID, @strACVersion, @lBatchDBVersion, @lBatchCatDBVersion, @strCultureName, @lActionOrder, @strFileCache,
    strftime('%Y-%m-%d %H:%M:%f', 'now'));
