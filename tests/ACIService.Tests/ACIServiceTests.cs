/*
 * Integration tests for the ACI service running inside the service host. The class fixture writes
 * registry values under HKLM first: a free HTTP port, only the ACI service enabled, its worker
 * thread off, and the cache and replication folders. It also writes a config file if none exists,
 * turns user tracking on in the database and starts the host; Dispose stops the host and worker
 * and restores each saved value. Tests reach the service over HTTP remoting, queue transfers with
 * TransferManager, put upload files where the worker reads them, run one worker pass with Pass,
 * then check database rows, files and the recorded log. All tests of the class share one fixture,
 * so registry values, database rows and the cached worker carry over between tests, and several
 * tests delete their own transfer rows so later dequeues don't see them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Galtarix.ACIS.ACIService;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;
using Galtarix.ACService;
using Galtarix.IKdoLib;
using Galtarix.RENLETEC.Configuration;
using Microsoft.Win32;
using Xunit;

namespace ACIService.Tests
{
    /// <summary>
    /// Turns each log call into one string with a prefix ("Capture:", "Error:", "Info:",
    /// "Warning:") so tests can search what the service wrote; a capture entry keeps only its first
    /// message text.
    /// </summary>
    public class RecordingServiceUtil : IServiceUtil
    {
        public readonly List<string> Entries = new List<string>();
        /// <summary>
        /// Adds and searches lock the list, so an entry written from a service thread can't change
        /// it during a search.
        /// </summary>
        void Add(string s) { lock (Entries) Entries.Add(s); }
        /// <summary>
        /// True when some entry starts with the prefix and contains the text anywhere; for example
        /// Has("Info:", "ACI Service started") matches an entry "Info:ACI Service started.".
        /// </summary>
        public bool Has(string prefix, string text) { lock (Entries) return Entries.Any(e => e.StartsWith(prefix) && e.Contains(text)); }
        public void WriteCaptureLogEntry(string src, int line, int pkg, int e1, int e2, int e3, string m1, string m2, string m3) { Add("Capture:" + m1); }
        public void WriteEventLogEntryError(string m) { Add("Error:" + m); }
        public void WriteEventLogEntryInfo(string m) { Add("Info:" + m); }
        public void WriteEventLogEntryWarning(string m) { Add("Warning:" + m); }
    }

    // Starts the host (004) with the licence server and the ACI service only, on a free port. The service runs
    // without its worker thread (RunWorker 0): the tests run the worker's passes themselves, one at a time.
    public class AciFixture : IDisposable
    {
        public const string ServiceKey = @"Software\Galtarix Image Products\Ascent Capture Service";
        /// <summary>
        /// The ACI service's own entry under the host key; Enabled, RunWorker and the folder values
        /// below are written here.
        /// </summary>
        public const string AciKey = ServiceKey + @"\ACIS\ACI Service";
        public readonly int Port;
        public readonly RecordingServiceUtil Util = new RecordingServiceUtil();
        public readonly ACServiceImp Host;
        public readonly string Server = AscentInfo.ServerPath;
        public string Cache => Path.Combine(Server, "ACIS", "Cache");
        public string Replication => Path.Combine(Server, "ACIS", "Replication");
        /// <summary>
        /// The first value found for each "key|name" pair, or null when the value didn't exist, so
        /// Dispose can put it back or delete it.
        /// </summary>
        readonly Dictionary<string, object> m_saved = new Dictionary<string, object>();
        /// <summary>
        /// Path of the config file this fixture wrote, or null when one already existed, so Dispose
        /// deletes only a file it made.
        /// </summary>
        readonly string m_config;
        /// <summary>
        /// Worker made on the first Pass and kept, so later passes run on the same instance and
        /// only the first does the startup work.
        /// </summary>
        object m_worker;

        public AciFixture()
        {
            // Port 0 lets the system pick a free port; the listener is stopped at once so the host
            // can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Save(ServiceKey, "HttpPort", Port.ToString());
            // Disables every plug-in entry in the groups other than Licensing and ACIS, saving
            // each old Enabled value through Save so Dispose restores it.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ServiceKey))
                foreach (string group in key.GetSubKeyNames().Where(g => g != "Licensing" && g != "ACIS"))
                    using (RegistryKey g = key.OpenSubKey(group))
                        foreach (string name in g.GetSubKeyNames())
                            Save(ServiceKey + "\\" + group + "\\" + name, "Enabled", 0);
            Save(AciKey, "Enabled", 1);
            Save(AciKey, "RunWorker", 0);
            // CacheFolders is a ';'-separated list, as the validation test shows when it adds a
            // second folder.
            Save(AciKey, "CacheFolders", Cache);
            Save(AciKey, "ReplicationPath", Replication);
            // The insert test creates a batch definition named Invoices, so that batch is the one
            // expected to get a CAB in the replication folder.
            Save(AciKey, "ReplicationBatchClasses", "Invoices");
            m_config = Path.Combine(Server, "Config", "ACConfig.xml");
            // An existing config file is left as it is; otherwise a minimal one is written and
            // later deleted.
            if (File.Exists(m_config))
                m_config = null;
            else
                File.WriteAllText(m_config, "<ACConfig><ACIServer RemoteSite=\"0\"/></ACConfig>");
            // With user tracking on, the first worker pass writes a StatsModuleLaunch record,
            // which the insert test checks; this setting is not changed back.
            Exec("UPDATE StatsSettings SET EnableUserTracking = 1");
            Host = new ACServiceImp(Util);
            Host.Start();
        }

        /// <summary>
        /// Records the old value only the first time a key and name pair is saved, so repeated
        /// saves in tests (RunWorker 1 then 0, CacheFolders several times) still restore the value
        /// from before the fixture.
        /// </summary>
        public void Save(string key, string name, object value)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(key))
            {
                if (!m_saved.ContainsKey(key + "|" + name))
                    m_saved[key + "|" + name] = k.GetValue(name);
                k.SetValue(name, value);
            }
        }

        // One pass of the service's background worker (its DoWork); true when it had work.
        public bool Pass()
        {
            // The worker is built by reflection with a 20-second interval and normal priority, and
            // its non-public DoWork is invoked directly instead of on the worker's own thread.
            Type type = typeof(ACISData).Assembly.GetType("Galtarix.ACIS.ACIService.ACISBackgroundWorker");
            if (m_worker == null)
                m_worker = Activator.CreateInstance(type, TimeSpan.FromSeconds(20), ThreadPriority.Normal);
            return (bool)type.GetMethod("DoWork", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_worker, null);
        }

        /// <summary>
        /// Opens a database, binds args as alternating name and value pairs, opens the recordset
        /// and closes the database before returning it. For ("t", x) the loop runs once with i = 0;
        /// for ("a", x, "b", y) it runs with i = 0 and 2; an odd last argument is skipped because
        /// the loop needs i + 1 &lt; Length.
        /// </summary>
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

        /// <summary>
        /// Returns the first column of the first row, or -1 when there is no row, which the tests
        /// read as "the row was removed".
        /// </summary>
        public static int Int(string sql, params object[] args)
        {
            KdoRecordset rs = Query(sql, args);
            return rs.EOF ? -1 : rs.get_FieldValueLong(0);
        }

        /// <summary>
        /// Runs a statement through Query and discards the recordset.
        /// </summary>
        public static void Exec(string sql, params object[] args) => Query(sql, args);

        /// <summary>
        /// Stops the host first, then the worker if a pass created one, then restores the registry.
        /// Values that didn't exist before are deleted, and DeleteValue with false doesn't throw
        /// when a value is already gone. The config file is removed only when this fixture wrote
        /// it.
        /// </summary>
        public void Dispose()
        {
            Host.Stop();
            if (m_worker != null)
                m_worker.GetType().GetMethod("DoStop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_worker, null);
            foreach (var saved in m_saved)
            {
                string[] parts = saved.Key.Split('|');
                using (RegistryKey k = Registry.LocalMachine.CreateSubKey(parts[0]))
                    if (saved.Value != null) k.SetValue(parts[1], saved.Value); else k.DeleteValue(parts[1], false);
            }
            if (m_config != null)
                File.Delete(m_config);
        }
    }

    public class ACIServiceTests : IClassFixture<AciFixture>
    {
        readonly AciFixture F;
        public ACIServiceTests(AciFixture fixture) { F = fixture; }

        /// <summary>
        /// A remote site named "Branch" at station "SCAN7". The version string decides the upload
        /// folder layout: 5.x sites use the transfer number, 6.0 sites use site and transfer (see
        /// the upload folder test).
        /// </summary>
        static ACIRemoteInfo Site(Guid site, string version) => new ACIRemoteInfo("Branch", site, 4, "SCAN7", version, 1, 1, "en-US");

        /// <summary>
        /// Queues one transfer through a new TransferManager that is disposed after the call;
        /// priority defaults to 5, and the cache defaults to the same folder as the fixture's
        /// Cache.
        /// </summary>
        static void Queue(IACIRemoteInfo info, ACIActionEnum action, Guid tid, int priority = 5, string cache = null)
        {
            using (var tm = new TransferManager())
                tm.Queue(info, action, tid, priority, false, cache ?? Path.Combine(AscentInfo.ServerPath, "ACIS", "Cache"), null);
        }

        /// <summary>
        /// TStatus of the transfer row matched by the braced GUID string, or -1 when the transfer
        /// has been removed.
        /// </summary>
        static int Status(Guid tid) => AciFixture.Int("SELECT TStatus FROM AcisCTransfer WHERE TID = @t", "t", tid.ToString("B"));

        /// <summary>
        /// Writes a file into the folder the worker reads for this transfer under the default
        /// cache, creating subfolders such as Images, and returns that folder so a test can check
        /// the worker removed it.
        /// </summary>
        static string Upload(IACIRemoteInfo info, Guid tid, string file, string text)
        {
            string folder = ACISBackgroundWorker.GetTransferFolder(info, tid, Path.Combine(AscentInfo.ServerPath, "ACIS", "Cache"));
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(folder, file)));
            File.WriteAllText(Path.Combine(folder, file), text);
            return folder;
        }

        [Fact]
        public void Host_StartTouchesFlagFiles_StopRemovesThem_RestartRunsANewWorker()
        {
            // The flag file is named machine.port in the Services folder of the cache; the failure
            // message lists the folder's files.
            string flag = Path.Combine(F.Cache, "Services", Environment.MachineName + "." + F.Port);
            Assert.True(File.Exists(flag), string.Join(", ", Directory.GetFiles(Path.GetDirectoryName(flag))));
            Assert.True(F.Util.Has("Info:", "ACI Service started"), string.Join("\n", F.Util.Entries));

            // a version file queued while the worker is off is taken by the worker of a restart
            var info = Site(Guid.NewGuid(), "10.0");
            Guid tid = Guid.NewGuid();
            Upload(info, tid, "versions.txt", "10.0.0.1");
            Queue(info, ACIActionEnum.ACI_ACTION_UPLOAD_VERSION_FILE, tid);
            // Stop removes the flag file; RunWorker 1 is set before Start so this instance runs
            // its own worker thread, which takes the queued version file.
            var service = new ACIServiceImpl();
            service.Stop();
            Assert.False(File.Exists(flag));
            F.Save(AciFixture.AciKey, "RunWorker", 1);
            service.Start();
            string copied = Path.Combine(F.Server, "CustomDeployment", "Logs", "Versions", "versions.txt");
            // Polls up to 100 × 200 ms, about 20 seconds, until the worker has removed the
            // transfer row.
            for (int i = 0; i < 100 && Status(tid) != -1; i++)
                Thread.Sleep(200);
            // RunWorker goes back to 0 and the service restarts, so later tests again drive the
            // worker with Pass.
            F.Save(AciFixture.AciKey, "RunWorker", 0);
            service.Stop();
            service.Start();
            Assert.Equal(-1, Status(tid));
            Assert.Equal("10.0.0.1", File.ReadAllText(copied));
            for (int i = 0; i < 50 && !File.Exists(flag); i++)
                Thread.Sleep(100);   // the broadcast thread touches it as it starts
            Assert.True(File.Exists(flag));
        }

        [Fact]
        public void Install_TransactionWritesCountsAndRollsBack()
        {
            // Remote proxy on the fixture's port; each call below goes over HTTP remoting.
            var install = (IACIServerInstall)Activator.GetObject(typeof(IACIServerInstall), "http://localhost:" + F.Port + "/IACIServerInstall");
            long transfers = install.TableRecordCount("Transfer");
            // The transfer number is random so repeated runs don't write the same TID.
            int old = new Random().Next(1000, 100000);   // a transfer number of the old site
            install.BeginTransaction();
            var transfer = new ACIProperties();
            transfer.Add("TID", old);
            transfer.Add("TStatus", (int)ACITransferStatusEnum.kC_Pending);
            transfer.Add("SiteID", 3);
            transfer.Add("BatchDBVersion", 1);
            transfer.Add("BatchCatDBVersion", 1);
            // Each entry of data is one row's properties, here a single transfer row under the key
            // "t".
            var data = new ACIProperties();
            data.Add("t", transfer);
            install.WriteAciData("Transfer", data);
            install.CommitTransaction();
            Assert.Equal(transfers + 1, install.TableRecordCount("Transfer"));
            // a pending transfer of the old site is written as not started, and later transfer IDs come after it
            Assert.Equal((int)ACITransferStatusEnum.NotStarted, Status(ACIServerConnection.TransferIDGUID(old)));
            Assert.True(AciFixture.Int("SELECT NextAcisCTransferID FROM AcisCTransferVars") > old);

            long batches = install.TableRecordCount("Batch");
            install.BeginTransaction();
            var batch = new ACIProperties();
            batch.Add("tid", old);
            batch.Add("sbatchname", "Old batch");
            data = new ACIProperties();
            data.Add("b1", batch);
            install.WriteAciData("Batch", data);
            // The batch row is written inside a transaction and rolled back, so the Batch count is
            // unchanged.
            install.RollbackTransaction();
            Assert.Equal(batches, install.TableRecordCount("Batch"));
            // An unknown table name is answered with an ACIServerException carrying
            // kC_UnknownTable.
            var error = Assert.Throws<ACIServerException>(() => install.TableRecordCount("Nothing"));
            Assert.Equal((int)ACIServerExceptionsEnum.kC_UnknownTable, error.Error);
        }

        [Fact]
        public void Install_PollingTimesSetTheSystemProfile()
        {
            var install = (IACIServerInstall)Activator.GetObject(typeof(IACIServerInstall), "http://localhost:" + F.Port + "/IACIServerInstall");
            var poll = new ACIProperties();
            poll.Add("RescheduleDate", new DateTime(2026, 1, 2, 3, 0, 0));
            poll.Add("RescheduleFrequency", "+1D");
            poll.Add("RetryTime", "+2H30M");
            install.WriteAciData("PollingTimes", poll);
            AcisPolling polling = ACISData.ACISProfileManager.GetSystemProfile(ProfileEnum.kC_System).PollingSetting;
            Assert.True(polling.CentralControl);
            // The test expects "+1D" as 86400 seconds, and "+2H30M" split into 7200 for the hours
            // and 1800 for the minutes.
            Assert.Equal(new[] { 86400, 7200, 1800 }, new[] { polling.RSAPollingInterval, polling.RSARetryUpto, polling.RSARetryInterval });
        }

        [Fact]
        public void Validation_ReportsFailingCacheFoldersAndRetriesThem()
        {
            var validate = (IValidate)Activator.GetObject(typeof(IValidate), "http://localhost:" + F.Port + "/ACService");
            Assert.Empty(validate.ValidateErrors());
            // A folder name of 140 characters makes the path long enough for validation to return
            // an error starting "8013:".
            F.Save(AciFixture.AciKey, "CacheFolders", F.Cache + ";" + Path.Combine(F.Server, new string('x', 140)));
            Assert.Contains(validate.ValidateErrors(), e => e.StartsWith("8013:"));
            F.Save(AciFixture.AciKey, "CacheFolders", F.Cache);
            Assert.Empty(validate.ValidateErrors());

            // a cache folder that can't be used (it is a file) is reported, and flagged once it can be used
            string blocked = Path.Combine(F.Server, "ACIS", "Blocked");
            File.WriteAllText(blocked, "");
            F.Save(AciFixture.AciKey, "CacheFolders", F.Cache + ";" + blocked);
            Assert.Contains(validate.ValidateErrors(), e => e.StartsWith("8012:") && e.Contains(blocked));
            File.Delete(blocked);
            Assert.Empty(validate.ValidateErrors());
            // Once the blocked path is free, validation creates it as a folder and writes the
            // Services flag file for this machine and port inside it.
            Assert.True(File.Exists(Path.Combine(blocked, "Services", Environment.MachineName + "." + F.Port)));
            // CacheFolders is set back so later tests see the single cache folder.
            F.Save(AciFixture.AciKey, "CacheFolders", F.Cache);
        }

        [Fact]
        public void Worker_InsertsAndReplicatesABatch_RemoteDeleteRemovesIt()
        {
            Guid site = Guid.NewGuid(), tid = Guid.NewGuid();
            var info = Site(site, "10.0");
            string defGuid = Guid.NewGuid().ToString("B");
            // Adds a batch definition named Invoices with the next free BatchDefID, so the batch's
            // class is in ReplicationBatchClasses.
            AciFixture.Exec("INSERT INTO BatchDef (BatchDefID, Name, BatchDefGUID) SELECT IFNULL(MAX(BatchDefID), 0) + 1, 'Invoices', @g FROM BatchDef", "g", defGuid);
            Upload(info, tid, "BatchProperties.xml", "<BatchProperties><BatchName>B1</BatchName><BatchDefGUID>" + defGuid + "</BatchDefGUID></BatchProperties>");
            string upload = Upload(info, tid, Path.Combine("Images", "00000001.tif"), "page 1");
            Queue(info, ACIActionEnum.ACI_ACTION_INSERT, tid);
            Assert.True(F.Pass());

            // The catalog row's BatchGUID is the transfer's TID; its ExternalBatchID names the
            // image folder in 8 hex digits, for example 255 gives "000000ff".
            int id = AciFixture.Int("SELECT ExternalBatchID FROM BatchCatalog WHERE BatchGUID = @t", "t", tid.ToString("B"));
            string images = Path.Combine(F.Server, "Images", id.ToString("x8"));
            string cab = Path.Combine(F.Replication, "Batches", tid.ToString("B") + ".CAB");
            Assert.Equal("page 1", File.ReadAllText(Path.Combine(images, "00000001.tif")));
            Assert.True(File.Exists(cab));
            Assert.Equal((int)ACITransferStatusEnum.Complete, Status(tid));
            Assert.False(Directory.Exists(upload));
            // startup work of the first pass: the launch record (user tracking is on)
            Assert.True(AciFixture.Int("SELECT COUNT(*) FROM StatsModuleLaunch WHERE ModuleName = 'ACI Service'") > 0);

            // Queues a remote delete for the same TID, the batch inserted above.
            Queue(info, ACIActionEnum.ACI_ACTION_REMOTE_DELETE_BATCH, tid);
            Assert.True(F.Pass());
            Assert.Equal(-1, AciFixture.Int("SELECT ExternalBatchID FROM BatchCatalog WHERE BatchGUID = @t", "t", tid.ToString("B")));
            Assert.False(Directory.Exists(images));
            Assert.False(File.Exists(cab));
            Assert.True(F.Util.Has("Info:", "The batch 'B1' was deleted at the remote site 'Branch'."));
            // The delete pass leaves the transfer queued again, and the next pass completes it and
            // removes the row.
            Assert.Equal((int)ACITransferStatusEnum.ServerQueued, Status(tid));
            Assert.True(F.Pass());   // the queued delete
            Assert.Equal(-1, Status(tid));
        }

        [Fact]
        public void Worker_ImportsABatchClassFromARemoteSite()
        {
            Guid site = Guid.NewGuid(), tid = Guid.NewGuid();
            var info = Site(site, "10.0");
            string upload = Upload(info, tid, "BatchClass.xml", "<BatchClass><BatchDef BatchDefID=\"77\" SiteGUID=\"" + site.ToString("B") +
                "\"><Name>Remote Class</Name></BatchDef><DatabaseVars VersionNumber=\"40\"/></BatchClass>");
            Queue(info, ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT, tid);
            Assert.True(F.Pass());
            // The imported class is stored with BatchDefGUID equal to the TID and SiteGUID taken
            // from the uploaded XML.
            KdoRecordset def = AciFixture.Query("SELECT Name, SiteGUID FROM BatchDef WHERE BatchDefGUID = @g", "g", tid.ToString("B"));
            Assert.Equal("Remote Class", def.get_FieldValueString("Name"));
            Assert.Equal(site.ToString("B"), def.get_FieldValueString("SiteGUID"));
            Assert.Equal(-1, Status(tid));
            // Neither the upload folder nor its ".working" form is left after a successful import.
            Assert.False(Directory.Exists(upload) || Directory.Exists(upload + ".working"));

            // a batch class whose semaphore a live process (this one) holds: the import fails and says so
            Guid held = Guid.NewGuid();
            Upload(info, held, "BatchClass.xml", "<BatchClass><BatchDef BatchDefID=\"78\"><Name>Held Class</Name></BatchDef></BatchClass>");
            // A semaphore row named by the TID, whose holder is this machine and process, so the
            // holder is a live process.
            AciFixture.Exec("INSERT INTO KdoSemaphore (SemType, Name, LockID, Holder) VALUES (2, @n, @l, @h)", "n", held.ToString("B"),
                "l", Guid.NewGuid().ToString("B"), "h", Environment.MachineName + ":" + System.Diagnostics.Process.GetCurrentProcess().Id);
            Queue(info, ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT, held);
            Assert.True(F.Pass());
            // The row is removed right after the pass so it doesn't hold the name for later runs.
            AciFixture.Exec("DELETE FROM KdoSemaphore WHERE Name = @n", "n", held.ToString("B"));
            Assert.True(F.Util.Has("Capture:", "held by another process"));
        }

        [Fact]
        public void Worker_PreparesABatchWaitingForARemoteSite()
        {
            Guid batch = Guid.NewGuid();
            // A random ExternalBatchID from 700000 to 799998; its image folder is the ID in 8 hex
            // digits, for example 700000 gives "000aae60".
            int id = 700000 + new Random().Next(99999);
            string images = Path.Combine(F.Server, "Images");
            Directory.CreateDirectory(Path.Combine(images, id.ToString("x8")));
            File.WriteAllText(Path.Combine(images, id.ToString("x8"), "p1.tif"), "page");
            AciFixture.Exec("INSERT INTO BatchCatalog (ExternalBatchID, BatchGUID, BatchName, ProcessID, ImageDir) VALUES (@id, @g, 'Out', 15000, @dir)",
                "id", id, "g", batch.ToString("B"), "dir", images);
            Assert.True(F.Pass());
            string folder = Path.Combine(F.Server, "BatchDB", batch.ToString("B"));
            // The pass copies the images into BatchDB\{batch}\Images and lists each page by name
            // in BatchProperties.xml.
            Assert.Equal("page", File.ReadAllText(Path.Combine(folder, "Images", "p1.tif")));
            Assert.Contains("Name=\"p1.tif\"", File.ReadAllText(Path.Combine(folder, "BatchProperties.xml")));
            Assert.Equal((int)InProgressStateEnum.ReadyForDownload, AciFixture.Int("SELECT DownloadState FROM AcisCBatchDownload WHERE ExternalBatchID = @id", "id", id));
            // A second pass finds no work, so the batch is not prepared again.
            Assert.False(F.Pass());
        }

        [Fact]
        public void Worker_MissingUploadFolderFailsTheTransfer()
        {
            Guid tid = Guid.NewGuid();
            // No files are uploaded for this TID, so its upload folder doesn't exist.
            Queue(Site(Guid.NewGuid(), "10.0"), ACIActionEnum.ACI_ACTION_INSERT, tid);
            Assert.True(F.Pass());
            Assert.Equal((int)ACITransferStatusEnum.Error, Status(tid));
            // The transfer is marked Error and its error text names the TID; the row is then
            // deleted so later dequeues don't take it.
            Assert.Contains(tid.ToString("B"), AciFixture.Query("SELECT ErrorDescription FROM AcisCTransfer WHERE TID = @t", "t", tid.ToString("B")).get_FieldValueString(0));
            AciFixture.Exec("DELETE FROM AcisCTransfer WHERE TID = @t", "t", tid.ToString("B"));
        }

        [Fact]
        public void Worker_RequeuesADeleteThatFails()
        {
            // a transfer of an old site (numbered 1) whose upload folder can't be removed: /proc/1
            Guid tid = ACIServerConnection.TransferIDGUID(1);
            // Version 5.0 puts the upload folder under the transfer number, so with cache "/proc"
            // the folder is /proc/1.
            Queue(Site(Guid.NewGuid(), "5.0"), ACIActionEnum.ACI_ACTION_DELETE, tid, 5, "/proc");
            Assert.True(F.Pass());
            // The delete that can't finish puts the transfer back as ServerQueued instead of
            // failing it.
            Assert.Equal((int)ACITransferStatusEnum.ServerQueued, Status(tid));
            AciFixture.Exec("DELETE FROM AcisCTransfer WHERE TID = @t", "t", tid.ToString("B"));
        }

        [Fact]
        public void Queue_DequeuesByPriorityThenActionOrder_AndRecordsStatuses()
        {
            var info = Site(Guid.NewGuid(), "10.0");
            Guid batch = Guid.NewGuid(), batchClass = Guid.NewGuid(), urgent = Guid.NewGuid();
            Queue(info, ACIActionEnum.ACI_ACTION_INSERT, batch);
            Queue(info, ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT, batchClass);
            // Queued last but with priority 1, it is dequeued first, so a lower number comes out
            // earlier.
            Queue(info, ACIActionEnum.ACI_ACTION_DELETE, urgent, 1);
            using (var tm = new TransferManager())
            {
                ACIActionEnum action = ACIActionEnum.ACI_ACTION_NONE;
                Guid tid = Guid.Empty;
                string cache = "";
                IACIRemoteInfo got = tm.Dequeue(ref action, ref tid, ref cache);
                // Dequeue returns the site info and sets the transfer to ServerProcessing.
                Assert.Equal(new object[] { urgent, ACIActionEnum.ACI_ACTION_DELETE, "SCAN7", (int)ACITransferStatusEnum.ServerProcessing },
                    new object[] { tid, action, got.StationID, Status(tid) });
                tm.SetError(got, tid, "disk full");
                Assert.Equal((int)ACITransferStatusEnum.Error, Status(urgent));
                // At equal priority the batch class insert comes before the batch insert, in the
                // action order checked by the next test.
                got = tm.Dequeue(ref action, ref tid, ref cache);
                Assert.Equal(batchClass, tid);
                tm.SetComplete(got, tid);
                Assert.Equal(ACITransferStatusEnum.Complete, tm.GetStatus(batchClass, info.SiteGuidString));
                got = tm.Dequeue(ref action, ref tid, ref cache);
                Assert.Equal(batch, tid);
                tm.Delete(got, tid);
                // With the three rows handled and no other pending row, Dequeue returns null.
                Assert.Null(tm.Dequeue(ref action, ref tid, ref cache));
            }
            // Delete already removed the batch row; the Error and Complete rows stay until deleted
            // here.
            AciFixture.Exec("DELETE FROM AcisCTransfer WHERE TID IN (@a, @b)", "a", urgent.ToString("B"), "b", batchClass.ToString("B"));
        }

        [Fact]
        public void Queue_MapsEveryActionToItsQueuePosition()
        {
            var info = Site(Guid.NewGuid(), "10.0");
            var queued = new Dictionary<Guid, ACIActionEnum>();
            // All twelve actions are queued at the same priority in reverse numeric order, so the
            // dequeue order can only come from each action's queue position.
            for (int action = 12; action >= 1; action--)
            {
                Guid tid = Guid.NewGuid();
                queued[tid] = (ACIActionEnum)action;
                Queue(info, (ACIActionEnum)action, tid);
            }
            var order = new List<ACIActionEnum>();
            using (var tm = new TransferManager())
                for (int i = 0; i < 12; i++)
                {
                    ACIActionEnum action = ACIActionEnum.ACI_ACTION_NONE;
                    Guid tid = Guid.Empty;
                    string cache = "";
                    IACIRemoteInfo got = tm.Dequeue(ref action, ref tid, ref cache);
                    // Each dequeued action must be the one queued with that TID.
                    Assert.Equal(queued[tid], action);
                    order.Add(action);
                    tm.Delete(got, tid);
                }
            Assert.Equal(new[] { ACIActionEnum.ACI_ACTION_BATCHCLASS_INSERT, ACIActionEnum.ACI_ACTION_INSERT, ACIActionEnum.ACI_ACTION_UPDATE,
                ACIActionEnum.ACI_ACTION_BATCHCLASS_UPDATE, ACIActionEnum.ACI_ACTION_COMPLETE, ACIActionEnum.ACI_ACTION_USERPROFILE_UPDATE,
                ACIActionEnum.ACI_ACTION_EXPORT_UPDATE, ACIActionEnum.ACI_ACTION_REMOTE_EXPORT_BATCH, ACIActionEnum.ACI_ACTION_UPDATE_REMOTE_LOG,
                ACIActionEnum.ACI_ACTION_REMOTE_DELETE_BATCH, ACIActionEnum.ACI_ACTION_DELETE, ACIActionEnum.ACI_ACTION_UPLOAD_VERSION_FILE }, order.ToArray());
        }

        [Fact]
        public void UploadFolder_OldSitesByNumber_NewSitesBySiteAndTransfer()
        {
            Guid site = Guid.NewGuid();
            Guid old = ACIServerConnection.TransferIDGUID(42);
            // Version 5.2 with transfer number 42 gives cache\42.
            Assert.Equal(Path.Combine("/c", "42"), ACISBackgroundWorker.GetTransferFolder(Site(site, "5.2"), old, "/c"));
            Guid tid = Guid.NewGuid();
            // Version 6.0 gives cache\{site}\{transfer}, both braced GUID strings.
            Assert.Equal(Path.Combine("/c", site.ToString("B"), tid.ToString("B")), ACISBackgroundWorker.GetTransferFolder(Site(site, "6.0"), tid, "/c"));
        }
    }
}
