-- A remote site starts a download: its site record notes the time and its version.
UPDATE AcisRemoteSite SET LastDownloadStart = datetime('now', 'localtime'), SiteName = @strSiteName, SiteID = @lSiteID,
    ACVersion = @strACVersion, DatabaseVersion = @lDatabaseVersion
WHERE SiteGUID = @strSiteGUID;
