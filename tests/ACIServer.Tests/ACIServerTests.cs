/*
 * Runs the service host inside the test process, with the licence server and the ACI service on a
 * free loopback port, and calls it through a remoting proxy to IACIServer as a remote site would.
 * ServerFixture writes the port and the service switches into the registry and writes
 * ACConfig.xml. It then starts the host and gives its site a profile that allows batch class 1
 * only. Execute returns a failure instead of throwing it: Call rethrows the failure or returns the
 * result, and Error reads the code of the DorvolinException it expects. One fixture serves every
 * test of the class, so each test adds its own sites, rows and files instead of resetting state.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting;
using System.Text;
using System.Threading;
using Galtarix.ACIS.ACIService;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACService;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;
using Microsoft.Win32;
using Xunit;

namespace ACIServer.Tests
{
    /// <summary>
    /// Drops every log and event entry, so the host writes no logs.
    /// </summary>
    public class NullServiceUtil : IServiceUtil
    {
        public void WriteCaptureLogEntry(string src, int line, int pkg, int e1, int e2, int e3, string m1, string m2, string m3) { }
        public void WriteEventLogEntryError(string m) { }
        public void WriteEventLogEntryInfo(string m) { }
        public void WriteEventLogEntryWarning(string m) { }
    }

    // The host (004) with the licence server and the ACI service on a free port (worker off), and one remote site
    // whose profile allows batch class 1 only. ACConfig.xml lists this server for the change broadcast.
    public class ServerFixture : IDisposable
    {
        public const string ServiceKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        public readonly int Port;
        public readonly ACServiceImp Host;
        public readonly IACIServer Server;
        public readonly ACIRemoteInfo Site = new ACIRemoteInfo("Branch", Guid.NewGuid(), 4, "SCAN7", "10.0", 1, 1, "en-US");
        public readonly string Root = AscentInfo.ServerPath;

        public ServerFixture()
        {
            // By default the framework allows two concurrent HTTP connections per host. Raising
            // the limit keeps concurrent calls to localhost from queueing behind one another.
            ServicePointManager.DefaultConnectionLimit = 100;
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
            {
                key.SetValue("HttpPort", Port.ToString());
                using (RegistryKey n = key.CreateSubKey(@"BatchNotification\Batch Notification Service"))
                    n.SetValue("Enabled", 0);
                using (RegistryKey a = key.CreateSubKey(@"ACIS\ACI Service"))
                    a.SetValue("RunWorker", 0);
            }
            Directory.CreateDirectory(Path.Combine(Root, "Config"));
            // The file sets RemoteSite="0" and lists one ACIS server at this same Port, so the
            // change broadcast comes back to this host.
            File.WriteAllText(Path.Combine(Root, "Config", "ACConfig.xml"), "<ACConfig><ACIServer RemoteSite=\"0\"/><Services><ACIS>" +
                "<Server Host=\"localhost\" Protocol=\"http\" Port=\"" + Port + "\"/></ACIS></Services></ACConfig>");
            Host = new ACServiceImp(new NullServiceUtil());
            Host.Start();
            // Connect only builds a proxy for the IACIServer object URI; nothing is sent until the
            // first call.
            Server = (IACIServer)RemotingServices.Connect(typeof(IACIServer), "http://localhost:" + Port + "/IACIServer");

            // This static manager is the one the running service uses. The later tests show this:
            // profiles added or changed through it appear in the service's replies.
            var manager = (AcisProfileManager)ACISData.ACISProfileManager;
            var profile = new AcisSiteProfile { Name = "Branches" };
            profile.AddBatchClass(new AcisProfileBatchClass(1));
            profile.PollingSetting.RSAPollingInterval = 3600;
            profile.PollingSetting.InteractivePollingInterval = 15;
            manager.AddProfile(profile);
            manager.AssignProfileToSites(profile, new ArrayList { manager.GetACISRemoteSiteInfo(Site, true) });
        }

        public object Call(ACIClientOperationsEnum op, params object[] args)
        {
            object ret = null;
            object[] refs = null;
            Exception e = Server.Execute(op, args, ref ret, ref refs);
            if (e != null)
                throw e;
            return ret;
        }

        public int Error(ACIClientOperationsEnum op, params object[] args)
        {
            object ret = null;
            object[] refs = null;
            return ((DorvolinException)Server.Execute(op, args, ref ret, ref refs)).Error;
        }

        public static KdoRecordset Query(string sql, params object[] args)
        {
            var db = new KdoDatabaseClass();
            db.Open();
            KdoCommand cmd = db.GetNewCommand(sql, CommandType.KdoCmdText);
            for (int i = 0; i + 1 < args.Length; i += 2)
                cmd.AddParameter((string)args[i], args[i + 1], 0, ParameterType.KdoParameterInput);
            KdoRecordset rs = cmd.OpenRecordset();
            db.Close();
            return rs;
        }

        public void Write(string relative, string text)
        {
            string file = Path.Combine(Root, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllText(file, text);
        }

        public void Dispose() => Host.Stop();
    }

    public class ACIServerTests : IClassFixture<ServerFixture>
    {
        readonly ServerFixture F;
        public ACIServerTests(ServerFixture fixture) { F = fixture; }

        [Fact]
        public void AdminData_GivesPollingSettingsOnceARevision_UnknownSiteHasNoProfile()
        {
            var data = (IACIProperties)F.Call(ACIClientOperationsEnum.GetAdminData, F.Site, -1, DateTime.UtcNow);
            var polling = (IACIProperties)data["Polling Settings"];
            Assert.Equal(3600, polling["RSA Polling Interval"]);
            Assert.Equal(15, polling["Interactive Polling Interval"]);
            Assert.Equal("Branches", data["Profile"]);
            Assert.Equal(new[] { "1" }, ((IACIProperties)data["Batch Classes"]).Keys.Cast<string>());
            Assert.Null(F.Call(ACIClientOperationsEnum.GetAdminData, F.Site, (int)data["Revision"], DateTime.UtcNow));

            var stranger = new ACIRemoteInfo("Stranger", Guid.NewGuid(), 9, "X", "10.0", 1, 1, "en-US");
            Assert.Equal((int)ACIServerExceptionsEnum.InvalidAssignedProfile, F.Error(ACIClientOperationsEnum.GetAdminData, stranger, -1, DateTime.UtcNow));
            Assert.Equal((int)ACIServerExceptionsEnum.InvalidAssignedProfile, F.Error(ACIClientOperationsEnum.GetFile, stranger, @"PubTypes\classes.xml", DateTime.MinValue));
        }

        [Fact]
        public void AdminData_GivenAgainAfterTheProfileChangesOrIsReassigned()
        {
            var manager = (AcisProfileManager)ACISData.ACISProfileManager;
            var site = new ACIRemoteInfo("Moved", Guid.NewGuid(), 6, "SCAN8", "10.0", 1, 1, "en-US");
            var profile = new AcisSiteProfile { Name = "Polled " + Guid.NewGuid() };
            profile.PollingSetting.RSAPollingInterval = 1800;
            manager.AddProfile(profile);
            manager.AssignProfileToSites(profile, new ArrayList { manager.GetACISRemoteSiteInfo(site, true) });
            var data = (IACIProperties)F.Call(ACIClientOperationsEnum.GetAdminData, site, -1, DateTime.UtcNow);

            profile.PollingSetting.RSAPollingInterval = 900;
            manager.UpdateProfile(profile, false);
            data = (IACIProperties)F.Call(ACIClientOperationsEnum.GetAdminData, site, (int)data["Revision"], DateTime.UtcNow);
            Assert.Equal(900, ((IACIProperties)data["Polling Settings"])["RSA Polling Interval"]);

            manager.AssignProfileToSites(manager.GetProfileByName("Branches"), new ArrayList { site.SiteGuidString });
            data = (IACIProperties)F.Call(ACIClientOperationsEnum.GetAdminData, site, (int)data["Revision"], DateTime.UtcNow);
            Assert.Equal("Branches", data["Profile"]);
        }

        [Fact]
        public void Files_PublishedClassAndCatalogAreFilteredForTheSite_PlainFilesOnlyWhenChanged()
        {
            ServerFixture.Query("INSERT OR REPLACE INTO BatchDef (BatchDefID, Name, PublishedBatchDefID, BatchDefGUID) VALUES (1, 'Invoices', 0, '{11111111-0000-0000-0000-000000000001}'), (2, 'Orders', 0, '{11111111-0000-0000-0000-000000000002}')");
            F.Write(@"PubTypes/00000001.pub/00000001.unv", "<Setup><DatabaseVars SiteGUID=\"\" SiteName=\"\" SiteID=\"0\"/><BatchClass OriginalBatchDefID=\"1\" RescanLocation=\"1\" RetainImages=\"0\"/></Setup>");
            F.Write(@"PubTypes/00000002.pub/form.tif", "II*");
            F.Write(@"BatchDB/Catalog/batchcat.xml", "<BatchCat><BatchClassIDs><BatchClassID BatchDefID=\"1\" Name=\"Invoices\"/><BatchClassID BatchDefID=\"2\" Name=\"Orders\"/></BatchClassIDs></BatchCat>");

            var unv = (IACIFile)F.Call(ACIClientOperationsEnum.GetFile, F.Site, @"PubTypes\00000001.pub\00000001.unv", DateTime.MinValue);
            string xml = Encoding.UTF8.GetString(unv.Contents);
            // The .unv file is written with empty site fields. The served copy has this site's
            // GUID (compared ignoring case) and its name filled in.
            Assert.Contains(F.Site.SiteGuidString, xml, StringComparison.OrdinalIgnoreCase);
            Assert.Contains("SiteName=\"Branch\"", xml);

            string cat = Encoding.UTF8.GetString(((IACIFile)F.Call(ACIClientOperationsEnum.GetFile, F.Site, @"BatchDB\Catalog\batchcat.xml", DateTime.MinValue)).Contents);
            Assert.Contains("Invoices", cat);
            // Orders is class 2, which the site's profile does not allow, so the served catalog
            // drops it.
            Assert.DoesNotContain("Orders", cat);

            // The test does not write classes.xml. Its listing names the .unv file of class 1 but
            // not the file in class 2's folder.
            string classes = Encoding.UTF8.GetString(((IACIFile)F.Call(ACIClientOperationsEnum.GetFile, F.Site, @"PubTypes\classes.xml", DateTime.MinValue)).Contents);
            Assert.Contains("00000001.unv", classes);
            Assert.DoesNotContain("form.tif", classes);

            var tif = (IACIFile)F.Call(ACIClientOperationsEnum.GetFile, F.Site, @"PubTypes\00000002.pub\form.tif", DateTime.MinValue);
            Assert.Equal("II*", Encoding.ASCII.GetString(tif.Contents));
            // Passing the Modified time received gives null, because the file has not changed
            // since then.
            Assert.Null(F.Call(ACIClientOperationsEnum.GetFile, F.Site, @"PubTypes\00000002.pub\form.tif", tif.Modified));
            // 1L is the start offset. From byte 1 of the 3-byte "II*" the part holds "I*", while
            // Size reports the length of the whole file.
            var part = (IACIFilePart)F.Call(ACIClientOperationsEnum.GetFilePart, F.Site, @"PubTypes\00000002.pub\form.tif", DateTime.MinValue, 1L);
            Assert.Equal(3, part.Size);
            Assert.Equal("I*", Encoding.ASCII.GetString(part.Contents));
            Assert.Equal((int)ACIServerExceptionsEnum.FileNotFound, F.Error(ACIClientOperationsEnum.GetFile, F.Site, @"PubTypes\none.tif", DateTime.MinValue));
        }

        [Fact]
        public void TransferIDs_AreNewEachTime_AndUnknownTransfersAreNotFound()
        {
            int first = (int)F.Call(ACIClientOperationsEnum.GetNewTIDV5, F.Site);
            Assert.Equal(first + 1, (int)F.Call(ACIClientOperationsEnum.GetNewTIDV5, F.Site));
            Assert.Equal(ACITransferStatusEnum.ACITransferStatus_NotFound, F.Call(ACIClientOperationsEnum.GetTIDStatusV5, F.Site, first));
            Assert.Equal(ACITransferStatusEnum.ACITransferStatus_NotFound, F.Call(ACIClientOperationsEnum.GetTIDStatus, F.Site, Guid.NewGuid()));
        }

        [Fact]
        public void Actions_AreQueuedWithTheirCacheFolder_ABadCacheIndexIsRefused()
        {
            Guid tid = Guid.NewGuid();
            var status = F.Call(ACIClientOperationsEnum.Action, F.Site, DateTime.UtcNow, ACIActionEnum.BatchInsert, tid, 5, true, 0, null);
            Assert.Equal(ACITransferStatusEnum.ServerQueued, status);
            Assert.Equal(ACITransferStatusEnum.ServerQueued, F.Call(ACIClientOperationsEnum.GetTIDStatus, F.Site, tid));
            KdoRecordset rs = ServerFixture.Query("SELECT ActionOrderNum, FileCache, SiteName FROM AcisCTransfer WHERE TID = @t", "t", tid.ToString("B"));
            Assert.Equal(100, rs.get_FieldValueLong("ActionOrderNum"));
            Assert.Equal(new ACISData().CacheFolders[0], rs.get_FieldValueString("FileCache"));

            int v5 = (int)F.Call(ACIClientOperationsEnum.GetNewTIDV5, F.Site);
            F.Call(ACIClientOperationsEnum.ActionV5, F.Site, ACIActionEnum.SharedProfileUpdate, v5, 5, false, 0);
            Assert.Equal(ACITransferStatusEnum.ServerQueued, F.Call(ACIClientOperationsEnum.GetTIDStatusV5, F.Site, v5));
            Assert.Equal((int)ACIServerExceptionsEnum.InvalidCacheIdentifier,
                F.Error(ACIClientOperationsEnum.Action, F.Site, DateTime.UtcNow, ACIActionEnum.BatchInsert, Guid.NewGuid(), 5, true, 3, null));
        }

        [Fact]
        public void BatchesForDownload_ListedForTheirSiteUntilDownloaded_DeletionIsQueued()
        {
            string guid = Guid.NewGuid().ToString("B");
            ServerFixture.Query("INSERT INTO BatchCatalog (ExternalBatchID, BatchGUID, BatchName, ClassName, ProcessID) VALUES (77, @g, 'Batch 77', 'Invoices', 15000)", "g", guid);
            ServerFixture.Query("INSERT INTO AcisCBatchDownload (ExternalBatchID, BatchGUID, DownloadState) VALUES (77, @g, 1)", "g", guid);
            ServerFixture.Query("INSERT INTO AcisBatchRouting (ExternalBatchID, QueueID, SiteGUID) VALUES (77, 1, @s)", "s", F.Site.SiteGuidString);

            var batches = (IACIProperties)F.Call(ACIClientOperationsEnum.GetBatchesToDownload, F.Site);
            Assert.Equal("Batch 77", batches[guid]);
            var props = (IACIProperties)F.Call(ACIClientOperationsEnum.GetBatchProperties, F.Site, guid, false);
            Assert.Equal(77, props["ExternalBatchID"]);
            Assert.Equal(Path.Combine("BatchDB", guid), props["Folder"]);

            F.Call(ACIClientOperationsEnum.UpdateBatchDownloadStatus, F.Site, guid, InProgressStateEnum.DownloadCompleted);
            Assert.False(((IACIProperties)F.Call(ACIClientOperationsEnum.GetBatchesToDownload, F.Site)).ContainsKey(guid));
            F.Call(ACIClientOperationsEnum.NotifyBatchRemotelyDeleted, F.Site, guid);
            Assert.Equal(800, ServerFixture.Query("SELECT ActionOrderNum FROM AcisCTransfer WHERE TID = @t", "t", guid).get_FieldValueLong(0));
        }

        [Fact]
        public void ScanProfileFiles_AreTheSharedProfileFolderFiles()
        {
            F.Write(@"SharedScannerProfiles/Fujitsu/settings.dmp", "dmp");
            var files = (IACIProperties)F.Call(ACIClientOperationsEnum.GetScanProfileFiles, "Fujitsu");
            var file = (IACIProperties)files["0"];
            Assert.Equal("settings.dmp", file["Name"]);
            Assert.Equal("dmp", Encoding.ASCII.GetString((byte[])file["Contents"]));
            Assert.True(files.ContainsKey("SharedProfileXML"));
        }

        [Fact]
        public void Broadcast_ReachesTheServersOfACConfig_WhichReadTheSitesAgain()
        {
            var late = new ACIRemoteInfo("Late", Guid.NewGuid(), 5, "L", "10.0", 1, 1, "en-US");
            var profile = ACISData.ACISProfileManager.GetProfileByName("Branches");
            ServerFixture.Query("INSERT INTO AcisRemoteSite (SiteGUID, SiteName, SiteID, ProfileID, LastACISAdminRevision) VALUES (@g, 'Late', 5, @p, 0)",
                "g", late.SiteGuidString, "p", profile.ProfileID);
            Assert.Equal((int)ACIServerExceptionsEnum.InvalidAssignedProfile, F.Error(ACIClientOperationsEnum.GetAdminData, late, -1, DateTime.UtcNow));
            ACIAdmin.BroadcastChangeNotification();
            object data = null;
            for (int i = 0; i < 50 && data == null; i++)
            {
                Thread.Sleep(100);
                try { data = F.Call(ACIClientOperationsEnum.GetAdminData, late, -1, DateTime.UtcNow); } catch (DorvolinException) { }
            }
            Assert.Equal("Late", ((IACIProperties)data)["Site Name"]);
        }
    }
}
