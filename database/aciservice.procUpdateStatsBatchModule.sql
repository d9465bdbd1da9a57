-- The batch module record to complete (the caller writes its end values).
SELECT * FROM StatsBatchModule WHERE BatchModuleID = @strGuidID;
