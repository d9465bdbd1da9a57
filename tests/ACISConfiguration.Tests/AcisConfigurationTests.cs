/*
 * Tests the profile configuration classes against the run database. A profile saved through one
 * AcisProfileManager is read back through a new one, so the assertions check what was stored. Db
 * opens a connection for each call and binds parameters from alternating name and value arguments.
 * Tests seed rows with Db.Exec and check them with Db.Count. Names and GUIDs built from
 * Guid.NewGuid keep a test from matching rows that an earlier run left behind. The licence test
 * runs against a server that the fixture starts on a free loopback port.
 */
using System;
using System.Collections;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACService;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.ACLicSrv;
using Microsoft.Win32;
using Xunit;

namespace ACISConfiguration.Tests
{
    // The system database of the run data (scripts/run), through the IKdoLib stand-in.
    static class Db
    {
        public static void Exec(string sql, params object[] nameValues)
        {
            var db = new KdoDatabaseClass();
            db.Open();
            try
            {
                var cmd = db.GetNewCommand(sql, CommandType.KdoCmdText);
                for (int i = 0; i < nameValues.Length; i += 2)
                    cmd.AddParameter((string)nameValues[i], nameValues[i + 1], 0, ParameterType.KdoParameterInput);
                cmd.Execute();
            }
            finally { db.Close(); }
        }

        /// <summary>
        /// Table and condition are pasted into the SQL text, so only values go through parameters.
        /// COUNT(*) is aliased N so that the result can be read by field name.
        /// </summary>
        public static int Count(string table, string where, params object[] nameValues)
        {
            var db = new KdoDatabaseClass();
            db.Open();
            try
            {
                var cmd = db.GetNewCommand("SELECT COUNT(*) AS N FROM " + table + " WHERE " + where, CommandType.KdoCmdText);
                for (int i = 0; i < nameValues.Length; i += 2)
                    cmd.AddParameter((string)nameValues[i], nameValues[i + 1], 0, ParameterType.KdoParameterInput);
                return cmd.OpenRecordset().get_FieldValueLong("N");
            }
            finally { db.Close(); }
        }
    }

    public class AcisConfigurationTests
    {
        /// <summary>
        /// Only the GUID and the name vary; every other argument is fixed.
        /// </summary>
        static ACIRemoteInfo Remote(Guid guid, string name) => new ACIRemoteInfo(name, guid, 7, "ST1", "10.0", 40, 41, "en-US");

        [Fact]
        public void Profile_SavedWithItsDetails_LoadsBackTheSame()
        {
            string name = "RoundTrip " + Guid.NewGuid();
            Guid site = Guid.NewGuid();
            var profile = new AcisSiteProfile { Name = name, AllBatchClasses = false, RetainImages = false, RescanLocation = ACIProcessLocationEnum.CentralSite };
            profile.PollingSetting.RSAPollingInterval = 3600;
            profile.PollingSetting.RSAPollingStart = new DateTime(2026, 3, 4, 5, 6, 7);
            profile.AddModule(new AcisProfileModule("scan.exe", ACIProcessLocationEnum.SpecifiedSite, site.ToString("B")));
            var batchClass = new AcisProfileBatchClass(12) { Overridden = true, RescanLocation = ACIProcessLocationEnum.SpecifiedSite };
            batchClass.AddOverriddenModule(new AcisProfileModule("qc.exe", ACIProcessLocationEnum.CentralSite, ""));
            profile.AddBatchClass(batchClass);
            profile.AddFeatureLicense(new AcisProfileFeatureLicense(5, "5", 2));
            profile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(9, (Galtarix.ACLicDefsLib.ACLicPeriodEnumTag)1, 100, 1000));
            profile.AddSitePriority(3, site);

            using (var manager = new AcisProfileManager(null))
                manager.AddProfile(profile);

            using (var manager = new AcisProfileManager(null))
            {
                var loaded = (AcisSiteProfile)manager.GetProfileByName(name);
                Assert.Equal(profile.ProfileID, loaded.ProfileID);
                Assert.False(loaded.RetainImages);
                Assert.Equal(ACIProcessLocationEnum.CentralSite, loaded.RescanLocation);
                // The copy with InteractivePollingInterval one higher must compare unequal, which
                // shows that CompareTo looks at that field.
                Assert.True(profile.PollingSetting.CompareTo(loaded.PollingSetting));
                var changed = new AcisPolling(loaded.PollingSetting) { InteractivePollingInterval = loaded.PollingSetting.InteractivePollingInterval + 1 };
                Assert.False(loaded.PollingSetting.CompareTo(changed));
                Assert.Equal(site.ToString("B"), loaded.GetModuleByID("scan.exe").SiteGUID);
                Assert.True(loaded.IsBatchRoutingOverridden(12));
                Assert.Equal(ACIProcessLocationEnum.CentralSite, loaded.GetBatchClass(12).GetOverriddenModuleByID("qc.exe").Location);
                Assert.Equal(2, loaded.GetLicenseCount(5));
                var limit = loaded.VolumeLicenseLimitList.Cast<AcisProfileVolLicenseLimit>().Single();
                Assert.Equal(new[] { 9, 1, 100, 1000 }, new[] { limit.LicenseID, (int)limit.Period, limit.PeriodicLimit, limit.AbsoluteLimit });
                Assert.Equal(3, loaded.SitePriorityList.Cast<ISitePriority>().Single(p => p.SiteGuid == site).Priority);
            }
        }

        [Fact]
        public void UpdateProfile_WithLicenceChange_LogsRemovedLimitsOnce()
        {
            string name = "Limits " + Guid.NewGuid();
            var profile = new AcisSiteProfile { Name = name };
            profile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(21, (Galtarix.ACLicDefsLib.ACLicPeriodEnumTag)0, 1, 2));
            profile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(22, (Galtarix.ACLicDefsLib.ACLicPeriodEnumTag)0, 1, 2));
            using (var manager = new AcisProfileManager(null))
            {
                manager.AddProfile(profile);
                profile.ClearVolumeLicenseLimits();
                profile.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(22, (Galtarix.ACLicDefsLib.ACLicPeriodEnumTag)0, 5, 6));
                manager.UpdateProfile(profile, true);
                Assert.Equal(1, Db.Count("AcisDeletedLicenseLimit", "ProfileName = @n AND LicenseID = 21", "n", name));
                Assert.Equal(0, Db.Count("AcisDeletedLicenseLimit", "ProfileName = @n AND LicenseID = 22", "n", name));
                manager.LogDeletedLicenseLimits();
                Assert.Equal(0, Db.Count("AcisDeletedLicenseLimit", "ProfileName = @n", "n", name));
            }
        }

        [Fact]
        public void CopiedProfile_ChangesDoNotReachTheOriginal()
        {
            Guid site = Guid.NewGuid();
            var original = new AcisSiteProfile { Name = "A" };
            original.AddFeatureLicense(new AcisProfileFeatureLicense(5, "L", 2));
            original.AddVolumeLicenseLimit(new AcisProfileVolLicenseLimit(9, (Galtarix.ACLicDefsLib.ACLicPeriodEnumTag)1, 10, 20));
            original.AddSitePriority(1, site);

            var copy = new AcisSiteProfile(original);
            copy.AddFeatureLicense(new AcisProfileFeatureLicense(5, "L", 3));
            copy.VolumeLicenseLimitList.Cast<AcisProfileVolLicenseLimit>().Single().PeriodicLimit = 99;
            copy.AddSitePriority(8, site);

            Assert.Equal(2, original.GetLicenseCount(5));
            Assert.Equal(10, original.VolumeLicenseLimitList.Cast<AcisProfileVolLicenseLimit>().Single().PeriodicLimit);
            Assert.Equal(1, original.SitePriorityList.Cast<ISitePriority>().Single().Priority);
            Assert.Equal(new Guid(copy.ProfileID), copy.SitePriorityList.Cast<ISitePriority>().Single().ProfileID);
        }

        [Fact]
        public void NewProfile_HasEachPollingDefault()
        {
            // The expected values come from each field constant's DefaultValue, so the test
            // follows those constants instead of fixed numbers.
            AcisPolling polling = new AcisSiteProfile().PollingSetting;
            Assert.Equal(Convert.ToInt32(AcisConstant.Profile_Fld_RSAPollingInterval.DefaultValue), polling.RSAPollingInterval);
            Assert.Equal(Convert.ToInt32(AcisConstant.Profile_Fld_RSARetryInterval.DefaultValue), polling.RSARetryInterval);
            Assert.Equal(Convert.ToInt32(AcisConstant.Profile_Fld_RSAStatusPollingInterval.DefaultValue), polling.RSAStatusPollingInterval);
            Assert.Equal(Convert.ToInt32(AcisConstant.Profile_Fld_InteractivePollingInterval.DefaultValue), polling.InteractivePollingInterval);
        }

        [Fact]
        public void Site_FoundByRemoteInfoAndID_WithTheDefaultProfile()
        {
            Guid guid = Guid.NewGuid();
            using (var manager = new AcisProfileManager(null))
            {
                Assert.Null(manager.GetACISRemoteSiteInfo(Remote(guid, "Unknown")));
                manager.GetACISRemoteSiteInfo(Remote(guid, "Branch"), true);
            }
            using (var manager = new AcisProfileManager(null))
            {
                IAcisRemoteSiteInfo site = manager.GetACISRemoteSiteInfo(Remote(guid, "Branch"));
                Assert.Equal("Branch", site.SiteName);
                Assert.Same(manager.GetSystemProfile(ProfileEnum.Default), site.Profile);
                Assert.Same(site, manager.GetSiteByID(guid.ToString("D")));
                Assert.Equal(300, site.GetPollingSettings()["RSA Status Polling Interval"]);
            }
        }

        [Fact]
        public void Site_WhoseProfileIsGone_GetsTheDefaultProfileSaved()
        {
            string guid = Guid.NewGuid().ToString("B");
            Db.Exec("INSERT INTO AcisRemoteSite (SiteGUID, SiteName, ProfileID) VALUES (@g, 'Orphan', '{00000000-0000-0000-0000-00000000DEAD}')", "g", guid);
            using (var manager = new AcisProfileManager(null))
            {
                string defaultID = manager.GetSystemProfile(ProfileEnum.kC_System).ProfileID;
                Assert.Equal(defaultID, manager.GetSiteByID(guid).ProfileID);
                Assert.Equal(1, Db.Count("AcisRemoteSite", "SiteGUID = @g AND ProfileID = @p", "g", guid, "p", defaultID));
            }
        }

        [Fact]
        public void RemoveSiteRouting_DeletesOnlyThatBatchsRoutings()
        {
            Db.Exec("INSERT INTO AcisBatchRouting (ExternalBatchID, QueueID, SiteGUID) VALUES (701, 1, '{A}'), (701, 2, '{B}'), (702, 1, '{A}')");
            var db = new KdoDatabaseClass();
            db.Open();
            using (var routing = new AcisBatchRouting())
                routing.RemoveSiteRouting(701, db);
            db.Close();
            Assert.Equal(0, Db.Count("AcisBatchRouting", "ExternalBatchID = 701"));
            Assert.Equal(1, Db.Count("AcisBatchRouting", "ExternalBatchID = 702"));
        }

        [Fact]
        public void RemoveSiteRouting_OnAClosedDatabase_ThrowsAnAcisConfigException()
        {
            using (var routing = new AcisBatchRouting())
                Assert.Throws<AcisConfigException>(() => routing.RemoveSiteRouting(1, new KdoDatabaseClass()));
        }

        [Fact]
        public void ModulesByUser_ARightHeldTwice_GivesTheModuleOnce()
        {
            Db.Exec("INSERT OR IGNORE INTO Process (UniqueID, ProcessID, Name) VALUES ('scan.exe', 9001, 'Scan')");
            Db.Exec("INSERT INTO UserProfile (ProfilePrimaryKey, UserID, Name) VALUES (9101, 'u', 'User')");
            Db.Exec("INSERT INTO UserRight (ProfilePrimaryKey, RightType, RightID) VALUES (9101, 2, '9001'), (9101, 2, '9001')");
            using (var manager = new AcisProfileManager(null))
            {
                var modules = manager.GetACModulesByUser(9101).Cast<ACModule>().ToArray();
                Assert.Equal("scan.exe", Assert.Single(modules).UniqueID);
            }
        }
    }

    // The licence server (003) on a free port, as the service host runs it.
    public class LicenceServerFixture : IDisposable
    {
        const string ServiceKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        readonly HttpChannel m_channel;
        readonly LicServer m_server = new LicServer();
        readonly object m_oldPort;

        class Util : IServiceUtil
        {
            public void WriteCaptureLogEntry(string s, int l, int p, int e1, int e2, int e3, string m1, string m2, string m3) { }
            public void WriteEventLogEntryError(string m) { }
            public void WriteEventLogEntryInfo(string m) { }
            public void WriteEventLogEntryWarning(string m) { }
        }

        public LicenceServerFixture()
        {
            // Port 0 lets the OS pick a free port. The listener is stopped at once so the
            // HttpChannel below can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                // GetValue gives null when HttpPort did not exist, and Dispose then deletes the
                // value instead of restoring it.
                m_oldPort = key.GetValue("HttpPort");
                key.SetValue("HttpPort", port.ToString());
            }
            m_channel = new HttpChannel(port);
            ChannelServices.RegisterChannel(m_channel, false);
            m_server.Init(new Util());
            m_server.Start();
        }

        public void Dispose()
        {
            m_server.Stop();
            // Remoting refuses to register a second channel under a name that is already
            // registered, so the channel is unregistered for later fixtures in the same process.
            ChannelServices.UnregisterChannel(m_channel);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
                if (m_oldPort != null) key.SetValue("HttpPort", m_oldPort); else key.DeleteValue("HttpPort", false);
        }
    }

    /// <summary>
    /// One licence server serves every test of this class.
    /// </summary>
    public class AcisLicenceTests : IClassFixture<LicenceServerFixture>
    {
        [Fact]
        public void LicenceQuestions_TheLicenceServerRefusesEveryLicence()
        {
            var profile = new AcisSiteProfile { Name = "Licensed " + Guid.NewGuid() };
            profile.AddFeatureLicense(new AcisProfileFeatureLicense(5, "5", 1));
            using (var manager = new AcisProfileManager(null))
            {
                manager.AddProfile(profile);
                Assert.False(manager.HasEnterpriseLicense());
                Assert.Equal(0, manager.GetLicenseRemainingCountByID(5));
                Assert.Empty(manager.GetAvailableFeatureLicenses());
                Assert.Equal(5, manager.CheckForSufficientLicensing(new ArrayList { "site" }, profile));
                var e = Assert.Throws<AcisConfigException>(() => manager.LoadLicenseFromServer());
                Assert.Equal((int)AcisConfigExceptionEnum.LoadLicenseError, e.Error);
            }
        }
    }
}
