SELECT * FROM AcisCTransfer WHERE TID = @strTID AND SiteGUID = @strSiteGUID;
