// The ACIS administration's part (an outside program): it creates a site profile with modules, batch classes
// and a volume limit, saves it, assigns a remote site to it, reads the site's polling settings, removes a
// batch's routing to sites, and reloads everything to show what was saved.
// Run: scripts/run mono bin/AcisAdmin.exe
using System;
using System.Collections;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACLicDefsLib;
using Galtarix.IKdoLib;

class Program
{
    static int Main()
    {
        // The time suffix makes each run's name distinct unless two runs fall in the same second:
        // 14:05:09 gives "Branch offices 140509". The reload later finds this run's profile by
        // that name.
        string strProfileName = "Branch offices " + DateTime.Now.ToString("HHmmss");
        // A fresh GUID per run identifies the site in ACIRemoteInfo, in the routing rows and in
        // the GetSiteByID lookup, so all three must use this one value.
        Guid oSiteGuid = Guid.NewGuid();
        ACIRemoteInfo oRemote = new ACIRemoteInfo("Branch 1", oSiteGuid, 11, "BR1", "10.0", 40, 41, "en-US");
        // The same batch ID is used to insert the routing rows, to look them up and to remove
        // them.
        const int nBatchID = 4711;

        // Each of the three managers is disposed at the end of its own block. The last block makes
        // a new manager, so what it prints is read back from the saved state.
        using (AcisProfileManager oManager = new AcisProfileManager(null))
        {
            AcisSiteProfile oProfile = new AcisSiteProfile();
            oProfile.Name = strProfileName;
            oProfile.AddModule(new AcisProfileModule("scan.exe", ACIProcessLocationEnum.OriginalSite, ""));
            oProfile.AddModule(new AcisProfileModule("qc.exe", ACIProcessLocationEnum.CentralSite, ""));
            oProfile.AddBatchClass(new AcisProfileBatchClass(1));
            oProfile.AddBatchClass(new AcisProfileBatchClass(2));
            // The period is passed as the enum value cast from 1 and is printed back as an integer
            // on reload, so the output can be compared with this number.
            oProfile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(30, (ACLicPeriodEnumTag)1, 500, 5000));
            // The interval is in seconds, matching the "polling every ... s" output: 3600 is one
            // hour.
            oProfile.PollingSetting.RSAPollingInterval = 3600;
            oManager.AddProfile(oProfile);
            Console.WriteLine("Saved profile '{0}' {1}", oProfile.Name, oProfile.ProfileID);

            IAcisRemoteSiteInfo oSite = oManager.GetACISRemoteSiteInfo(oRemote, true);
            // This print comes before the assignment, so it shows the profile the site had when it
            // connected.
            Console.WriteLine("Site '{0}' connected with profile '{1}'", oSite.SiteName, oSite.ProfileName);
            // AssignProfileToSites takes an ArrayList, here holding just this one site. The print
            // that follows shows the profile name after the assignment.
            oManager.AssignProfileToSites(oProfile, new ArrayList { oSite });
            Console.WriteLine("Assigned site '{0}' to profile '{1}'", oSite.SiteName, oSite.ProfileName);

            IACIProperties oPolling = oSite.GetPollingSettings();
            // IACIProperties is read by index from 0 to Count-1, pairing GetKey(i) with
            // GetValue(i).
            for (int i = 0; i < oPolling.Count; i++)
                Console.WriteLine("  polling {0} = {1}", oPolling.GetKey(i), oPolling.GetValue(i));
        }

        // A batch routed to the site on two of its queues, then its routing removed (as a capture host does).
        KdoDatabase oBatchDatabase = new KdoDatabaseClass();
        // The database stays open through both lookups and the removal and is closed only after
        // the last manager block.
        oBatchDatabase.Open();
        // One INSERT with two value tuples reuses both parameters, routing the batch to the site
        // on queues 1 and 2.
        KdoCommand oCommand = oBatchDatabase.GetNewCommand("INSERT INTO AcisBatchRouting (ExternalBatchID, QueueID, SiteGUID) VALUES (@lBatchID, 1, @strSite), (@lBatchID, 2, @strSite)", CommandType.KdoCmdText);
        oCommand.AddParameter("lBatchID", nBatchID, 0, ParameterType.KdoParameterInput);
        // The "B" format puts the GUID in braces, 32 hex digits plus 4 hyphens plus 2 braces,
        // which is 38 characters and matches the declared size. GetSiteByID later receives the
        // same format.
        oCommand.AddParameter("strSite", oSiteGuid.ToString("B"), 38, ParameterType.KdoParameterInput);
        oCommand.Execute();
        using (AcisProfileManager oManager = new AcisProfileManager(null))
            Console.WriteLine("Batch {0} queue 2 is routed to '{1}'", nBatchID, oManager.GetDefaultSiteForQueue(nBatchID, 2, oBatchDatabase));
        using (AcisBatchRouting oRouting = new AcisBatchRouting())
            oRouting.RemoveSiteRouting(nBatchID, oBatchDatabase);

        using (AcisProfileManager oManager = new AcisProfileManager(null))
        {
            Console.WriteLine("Reloaded:");
            IAcisSiteProfile oProfile = oManager.GetProfileByName(strProfileName);
            Console.WriteLine("  profile '{0}' revision {1}: {2} modules, {3} batch classes, {4} volume limits, polling every {5} s",
                oProfile.Name, oProfile.Revision, oProfile.ModuleList.Count, oProfile.BatchClassList.Count,
                oProfile.VolumeLicenseLimitList.Count, oProfile.PollingSetting.RSAPollingInterval);
            // Each list element is cast to AcisProfileVolLicenseLimit by the foreach.
            foreach (AcisProfileVolLicenseLimit oLimit in oProfile.VolumeLicenseLimitList)
                Console.WriteLine("  volume limit: licence {0}, period {1}, {2} per period, {3} in all", oLimit.LicenseID, (int)oLimit.Period, oLimit.PeriodicLimit, oLimit.AbsoluteLimit);
            IAcisRemoteSiteInfo oSite = oManager.GetSiteByID(oSiteGuid.ToString("B"));
            Console.WriteLine("  site '{0}' has profile '{1}'", oSite.SiteName, oSite.ProfileName);
            string strSite = oManager.GetDefaultSiteForQueue(nBatchID, 2, oBatchDatabase);
            // An empty result, shown as "(no site)", indicates the routing was removed.
            Console.WriteLine("  batch {0} queue 2 is routed to '{1}'", nBatchID, strSite.Length == 0 ? "(no site)" : strSite);
        }
        oBatchDatabase.Close();
        // The exit code is 0 whenever the run reaches this line.
        return 0;
    }
}
