-- The batch of the transfer was deleted (or exported) at the remote site: the transfer takes the queue position
-- @nActionOrderNum of a remote deletion. Changes one row when the transfer is known.
UPDATE AcisCTransfer SET ActionOrderNum = @nActionOrderNum WHERE TID = @strTID AND SiteGUID = @strSiteGUID;
