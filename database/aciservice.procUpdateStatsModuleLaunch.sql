-- The module launch record to complete (the caller writes its end time).
SELECT * FROM StatsModuleLaunch WHERE ModuleLaunchID = @strGuidID;
