/*
 * Collects batch notifications and sends them as SOAP requests from one background worker owned by
 * a process-wide singleton. ScheduleNotification keeps entries whose reason matches, groups them
 * by API key and service URL into queued NotificationConfig items, and signals the worker. DoWork
 * takes one item at a time, reloads settings from the ACConfig XML when they change, and sends
 * unless disabled or backing off. Each failed send appends a UTC tick count to notify.txt. Once
 * RetryCount lines exist, sends are skipped until RetryBackoffSeconds after the last one, and then
 * the file is deleted. Stop and the worker hand off through two auto-reset events under _syncLock.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.AccessControl;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.ServiceModel;
using System.Threading;
using System.Xml;
using Galtarix.ACConfiguration;
using Galtarix.AscentCapture.BatchNotification.KfsNotificationService;

namespace Galtarix.AscentCapture.BatchNotification
{
    public class KFSNotifier
    {
        /// <summary>
        /// Upper bound on queued items, enforced by ScheduleNotification dropping the oldest one.
        /// The value passed to the Queue constructor is only its initial capacity.
        /// </summary>
        private const int MaxQueueSize = 10;

        /// <summary>
        /// These defaults apply until the RetryCount, RetryBackoffSeconds and
        /// ConfigurationUpdateSeconds elements of the configuration override them.
        /// </summary>
        private const int DefaultRetryCount = 3;
        private const int DefaultRetryBackoffSeconds = 300;
        private const int DefaultConfigUpdateSeconds = 60;

        /// <summary>
        /// Cleared by an Enabled element whose text is false in any letter case. While it is false,
        /// ScheduleNotification queues nothing and DoWork sends nothing.
        /// </summary>
        private bool _enabled = true;

        /// <summary>
        /// One batch for a single API key and service URL. ScheduleNotification keeps appending
        /// matching notifications to it until the worker dequeues it.
        /// </summary>
        private class NotificationConfig
        {
            public NotificationConfig()
            {
                Notifications = new List<Galtarix.AscentCapture.BatchNotification.KfsNotificationService.Notification>();
            }

            public string APIKey { get; set; }
            public string ServiceUrl { get; set; }

            public List<Galtarix.AscentCapture.BatchNotification.KfsNotificationService.Notification> Notifications
            {
                get; private set;
            }
        }

        // Used to mark access as serialized
        private static readonly object _syncLock;

        // Singleton instance
        private static KFSNotifier _instance;

        // Event used to notify the handler thread that a notification is ready
        private static readonly AutoResetEvent _eventNotificationReady;

        // Event used to notify the handler thread that the notification queue is empty
        private static readonly AutoResetEvent _eventNotificationQueueProcessed;

        // Queue of notifications
        private Queue<NotificationConfig> _notificationQueue;

        private Thread _workerThread;

        /// <summary>
        /// Set by Stop and cleared again by every Instance access. While set, GetNextNotification
        /// discards everything behind the item it dequeues.
        /// </summary>
        private bool _stopInProgress;

        private bool _lastSendFail;

        // KFS configuration
        private IACConfig _oACConfig;
        private string _serviceHost;
        private string _serviceProtocol;
        private int _servicePort;
        private string _servicePath;
        private int _retryCount;
		private int _retryBackoffSeconds;
        private int _configUpdateSeconds;
        /// <summary>
        /// UTC ticks of the last configuration load, or of the last check that found no change.
        /// DoWork compares this against _configUpdateSeconds.
        /// </summary>
        private long _lastConfigCheckTicks;

        // Register shared event
        static KFSNotifier()
        {
            // Auto-reset: each Set releases one waiter, or stays signaled until the next WaitOne,
            // and then clears itself.
            _eventNotificationReady = new AutoResetEvent(false);
            _eventNotificationQueueProcessed = new AutoResetEvent(false);
            _syncLock = new object();
        }

        // Singleton constructor
        private KFSNotifier()
        {
            _enabled = true;
            _retryCount = DefaultRetryCount;
			_retryBackoffSeconds = DefaultRetryBackoffSeconds;
            _configUpdateSeconds = DefaultConfigUpdateSeconds;

            // Configuration is read before the queue and thread exist, so configuration text that
            // XmlDocument cannot parse makes the constructor, and therefore Instance, throw.
            InitializeConfiguration();

            GetDefaultConfiguration();
            // Replaces the process-wide certificate check for every HTTPS call made through
            // ServicePointManager, not only this notifier's calls.
            ServicePointManager.ServerCertificateValidationCallback = OnValidationCallback;
            _notificationQueue = new Queue<NotificationConfig>(MaxQueueSize);

            // Start up thread to handle the queue
            _workerThread = new Thread(DoWork);
            _workerThread.IsBackground = true;
            _workerThread.Name = "KFSNotification Thread";
            // Started last because DoWork immediately uses _notificationQueue and the settings
            // read above.
            _workerThread.Start();
        }

        private void InitializeConfiguration()
        {
            GetACPathFromRegistry(out var strServerPath, out var strLocalPath);
            _oACConfig = new ACConfig();
            _oACConfig.Initialize(strServerPath, strLocalPath);
        }

        private void GetDefaultConfiguration()
        {
            // Each call re-reads the whole configuration. Settings missing from the XML keep their
            // current values rather than going back to the defaults, and the check time is stamped
            // at the end.
            var strConfig = _oACConfig.Read();

            var xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(strConfig);

            var nodeList = xmlDoc.GetElementsByTagName("KFSNotification");
            // Only the first KFSNotification element is used; without one, every setting keeps its
            // value.
            if (nodeList[0] != null)
            {
                var childList = nodeList[0].ChildNodes;

                foreach (XmlNode node in childList)
                {
                    switch (node.Name)
                    {
                        case "KFSService":
                            if (node.Attributes["Host"] != null)
                                _serviceHost = node.Attributes["Host"].Value;

                            if (node.Attributes["Protocol"] != null)
                                _serviceProtocol = node.Attributes["Protocol"].Value;

                            if (node.Attributes["Port"] != null)
                                int.TryParse(node.Attributes["Port"].Value, out _servicePort);

                            if (node.Attributes["Path"] != null)
                                _servicePath = node.Attributes["Path"].Value;

                            break;

                        case "RetryCount":
                            // int.TryParse writes 0 on failure, and negative values are clamped to
                            // 0. A RetryCount of 0 behaves like 1: backoff starts after the first
                            // recorded failure.
                            int.TryParse(node.InnerText, out _retryCount);
                            if (_retryCount < 0)
                            {
                                _retryCount = 0;
                            }
                            break;

                        case "RetryBackoffSeconds":
                            int.TryParse(node.InnerText, out _retryBackoffSeconds);
                            if (_retryBackoffSeconds < 0)
                            {
                                _retryBackoffSeconds = 0;
                            }
                            break;

                        case "ConfigurationUpdateSeconds":
                            int.TryParse(node.InnerText, out _configUpdateSeconds);
                            if (_configUpdateSeconds < 0)
                            {
                                _configUpdateSeconds = 0;
                            }
                            break;

                        case "Enabled":
                            // Any text other than false enables sending, including an empty
                            // element.
                            _enabled = !node.InnerText.Equals("false", StringComparison.CurrentCultureIgnoreCase);
                            break;
                    }
                }
            }

            _lastConfigCheckTicks = DateTime.UtcNow.Ticks;
        }

        private static void GetACPathFromRegistry(out string strACServerPath, out string strACLocalPath)
        {
            strACServerPath = RENLETEC.Configuration.AscentInfo.ServerPath;
            strACLocalPath = RENLETEC.Configuration.AscentInfo.LocalPath;
        }

        /** Singleton accessor */
        public static KFSNotifier Instance
        {
            // Creates the singleton on first use under _syncLock. Every access also clears
            // _stopInProgress, so taking the instance after Stop resumes normal queue handling.
            get
            {
                lock (_syncLock)
                {
                    if (_instance == null)
                    {
                        Logit("Instance: Created KFSNotifier Instance");
                        _instance = new KFSNotifier();
                    }
                    else
                    {
                        Logit("Instance: Reusing existing instance");
                    }

                    _instance._stopInProgress = false;
                }

                return _instance;
            }
        }

        /// <summary>
        /// Filters by reason, then merges into an existing queue item or adds a new one, and wakes
        /// the worker. The merge only compares against the oldest queued item. With queue [A],
        /// scheduling B gives [A, B]; scheduling A then merges into the first item; scheduling B
        /// again adds a third item, giving [A, B, B].
        /// </summary>
        public void ScheduleNotification(KFSNotification notification, string reason)
        {
            Logit("Scheduling notification: " + reason);

            if (!_enabled)
            {
                Logit("Not scheduling a notification since currently disabled");
                return;
            }

            var notifications = FilterNotifications(notification, reason);

            Logit("Filtered to "+notifications.Count+" notifications");

            if (notifications.Count == 0)
            {
                Logit("No Notifications.  Not scheduling a notification.");
                return;
            }

            lock (_syncLock)
            {

                // Critical section
                var count = _notificationQueue.Count;

                NotificationConfig config = null;
                if (count > 0)
                {
                    Logit("Queue size in schedulenotification is " + count);
                    config = _notificationQueue.Peek();
                    // Keys and URLs are compared ignoring case. If the pair differs and the queue
                    // already holds 10 items, the oldest item, the one just peeked, is discarded
                    // with its notifications.
                    if (!string.Equals(config.APIKey, notification.APIKey, StringComparison.OrdinalIgnoreCase) ||
                        !string.Equals(config.ServiceUrl, notification.ServiceURL, StringComparison.OrdinalIgnoreCase))
                    {
                        // different api key or service url creates a new notification
                        config = null;

                        // remove oldest and create a new one
                        if(count == MaxQueueSize)
                            _notificationQueue.Dequeue();
                    }
                }

                if (config == null)
                {
                    Logit("Config not null in schedulenotification");
                    config = new NotificationConfig
                    {
                        APIKey = notification.APIKey,
                        ServiceUrl = notification.ServiceURL
                    };

                    Logit("Adding new notification");
                    _notificationQueue.Enqueue(config);
                }
                else
                {
                    Logit("Config was not null in schedulenotification");
                    Logit("Not adding new notification and NOT pulsing");
                }
                
                // Runs under the lock, so the worker cannot dequeue this item while it is being
                // extended.
                config.Notifications.AddRange(notifications);

                // Set even when merging. If the worker is busy, the event stays signaled and its
                // next wait returns at once, costing at most one extra pass over an empty queue.
                _eventNotificationReady.Set();
            }
                // End critical section
        }

        /// <summary>
        /// Keeps only entries whose Reason equals the given reason, ignoring case, and converts
        /// each to the service's Notification type. An empty result makes ScheduleNotification
        /// queue nothing.
        /// </summary>
        private List<Galtarix.AscentCapture.BatchNotification.KfsNotificationService.Notification> FilterNotifications(KFSNotification kfsNotification, string reason)
        {
            var filteredList = new List<Galtarix.AscentCapture.BatchNotification.KfsNotificationService.Notification>();
            foreach (var notification in kfsNotification.NotificationList)
            {
                if (!string.Equals(notification.Reason, reason, StringComparison.OrdinalIgnoreCase))
                {
                    Logit("Skipping notification - reason doesn't match " + reason + "!=" + notification.Reason);
                    continue;
                }

                var fields = new List<Galtarix.AscentCapture.BatchNotification.KfsNotificationService.NotificationField>();
                foreach (var exp in notification.MacroExpansionList)
                {
                    // Each macro becomes a name/value field, using the expanded value when present
                    // and the raw value when ExpandedValue is null.
                    var field = new NotificationField
                    {
                        name = exp.Key,
                        value = exp.ExpandedValue ?? exp.Value
                    };
                    Logit("Adding notification field,value " + field.name + "," + field.value);
                    fields.Add(field);
                }

                // notificationIDSpecified must be true, or XmlSerializer leaves the ID out of the
                // request.
                var filteredNotification = new Galtarix.AscentCapture.BatchNotification.KfsNotificationService.Notification
                {
                    notificationID = notification.ID,
                    notificationIDSpecified = true,
                    notificationReason = notification.Reason,
                    fields = fields.ToArray()
                };

                filteredList.Add(filteredNotification);
            }

            return filteredList;
        }

        /// <summary>
        /// Reads notify.txt, which holds one UTC tick count per failed send. Example with
        /// RetryCount 3 and RetryBackoffSeconds 300: three lines whose last is 100 seconds old mean
        /// backoff; at 400 seconds it returns false and deletes the file, so counting restarts. A
        /// missing or unreadable file means no backoff.
        /// </summary>
        private bool IsSendBackoffPeriod()
        {
            var isBackoffPeriod = false;
            var resetFailureCounters = false;

            try
            {
                // Check log for last failure
                using (var fs = File.Open(FailureLog, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (var read = new StreamReader(fs))
                {
                    var lastEntry = "";
                    var numEntries = 0;
                    while (read.Peek() >= 0)
                    {
                        lastEntry = read.ReadLine();
                        numEntries++;
                    }

                    long ticks;
                    // An unparsable last line, such as from an empty file, never starts a backoff.
                    if (numEntries >= _retryCount && long.TryParse(lastEntry, out ticks))
                    {
                        var notificationBackoff = new TimeSpan(0,0,_retryBackoffSeconds);

                        isBackoffPeriod = notificationBackoff > TimeSpan.FromTicks(DateTime.UtcNow.Ticks - ticks);
                        resetFailureCounters = !isBackoffPeriod;
                    }
                }
            }
            catch (Exception ex)
            {
                Logit("Either no last failure file or couldn't open/read the failure file: " + ex);
            }

            // The file is deleted only after the using blocks above have closed the reader.
            if (resetFailureCounters)
            {
                ResetErrorTracking();
            }

            Logit("isBackofPeriod is: " + isBackoffPeriod);
            return isBackoffPeriod;
        }

        /// <summary>
        /// Each pass handles exactly one dequeued item. An item taken while disabled or in backoff,
        /// or whose send throws, is not requeued. Send failures are recorded through TrackFailure.
        /// </summary>
        private void DoWork()
        {
            Logit("DoWork: Starting");
            while (true)
            {
                try
                {
                    var notification = GetNextNotification();

                    Logit("DoWork: Notification not null = " + (notification == null ? "false" : "true") + "  lastsendfail = "+_lastSendFail);

                    Logit("_lastSendFail is "+_lastSendFail);
                    var configCheckInterval = TimeSpan.FromSeconds(_configUpdateSeconds);
                    // Configuration is checked only after _configUpdateSeconds have passed. When
                    // it is unchanged only the timestamp moves; when it has changed,
                    // GetDefaultConfiguration reloads it and stamps the time itself.
                    if (configCheckInterval < TimeSpan.FromTicks(DateTime.UtcNow.Ticks - _lastConfigCheckTicks))
                    {
                        if (_oACConfig.IsChanged())
                        {
                            GetDefaultConfiguration();
                        }
                        else
                        {
                            _lastConfigCheckTicks = DateTime.UtcNow.Ticks;
                        }
                    }

                  // A successful send also deletes the failure file through TrackSuccess.
                  if (_enabled && !IsSendBackoffPeriod())
                    {
                        Logit("DoWork: Calling SendNotification");
                        SendNotification(notification);
                        TrackSuccess();
                    }
                }
                catch (ThreadAbortException)
                {
                    // Mono aborts background threads at process exit: that is no failed send
                    throw;
                }
                catch (Exception ex)
                {
                    Logit("Exception in dowork: " + ex);

                    TrackFailure();
                }
                // Release calling thread if that thread is Stop()ing the notifier
                lock (_syncLock)
                {
                    // Signaled after every pass, so a Stop that is waiting can return.
                    _eventNotificationQueueProcessed.Set();
                }
            }
        }

        /// <summary>
        /// Deletes notify.txt with up to five attempts, 50 ms apart, in case the file is briefly in
        /// use. If every attempt fails, the file stays and backoff counting continues from it.
        /// </summary>
        private void ResetErrorTracking()
        {
            var strFailureLog = FailureLog;

            if (File.Exists(strFailureLog))
            {
                for (var i = 0; i < 5; ++i)
                {
                    try { File.Delete(strFailureLog); }
                    catch (Exception ex)
                    {
                        Logit("Could not delete failure file: " + ex);
                        Thread.Sleep(50);
                        continue;
                    }

                    break;
                }
            }
        }

        private void TrackSuccess()
        {
            _lastSendFail = false;

            ResetErrorTracking();
        }

        /// <summary>
        /// Appends one line of UTC ticks per failure. If needed, it first creates the data folder
        /// with an ACL giving authenticated users full control. Errors here are only logged, so a
        /// failure that cannot be written does not count toward backoff.
        /// </summary>
        private void TrackFailure()
        {
            _lastSendFail = true;

            try
            {
                var sid = new SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, null);
                var allowAuthenticatedUsersRule =
                    new FileSystemAccessRule(sid,
                                             FileSystemRights.FullControl,
                                             AccessControlType.Allow);

                var dSecurity = new DirectorySecurity();
                dSecurity.AddAccessRule(allowAuthenticatedUsersRule);

                var fSecurity = new FileSecurity();
                fSecurity.AddAccessRule(allowAuthenticatedUsersRule);

                var strFolder = DataFolder;
                if (!Directory.Exists(strFolder))
                {
                    Directory.CreateDirectory(strFolder, dSecurity);
                }

                using (var fs = File.Open(FailureLog, FileMode.Append, FileAccess.Write))
                using (var write = new StreamWriter(fs))
                {
                    write.WriteLine(DateTime.UtcNow.Ticks);
                }
            }
            catch (Exception ex)
            {
                Logit("TrackFailure exception: " + ex);
            }
        }

        private string DataFolder
        {
            get
            {
                var programData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                // Off Windows (Mono) that folder is the read-only /usr/share: keep the data in the local folder
                if (System.Environment.OSVersion.Platform == PlatformID.Unix) programData = RENLETEC.Configuration.AscentInfo.LocalPath;
                return Path.Combine(programData, @"Galtarix\Front Office Server");
            }
        }

        /// <summary>
        /// Failure record read by IsSendBackoffPeriod and removed by ResetErrorTracking.
        /// </summary>
        private string FailureLog
        {
            get
            {
                return Path.Combine(DataFolder, "notify.txt");
            }
        }

        /// <summary>
        /// Blocks until an item is available. When the queue is empty, it signals
        /// _eventNotificationQueueProcessed first, so a waiting Stop returns when nothing is left.
        /// </summary>
        private NotificationConfig GetNextNotification()
        {
            NotificationConfig config = null;
            do
            {
                lock (_syncLock)
                {
                    if (_notificationQueue.Count > 0)
                    {
                        config = _notificationQueue.Dequeue();
                        Logit("GetNextNotification: returning a notification");

                        // If we must exit empty the queue
                        if (_stopInProgress)
                        {
                            // Once stopping, only the item just dequeued is processed; the rest
                            // are discarded.
                            _notificationQueue.Clear();
                        }
                    }
                    else
                    {
                        // Pulse the event in the case that the notification 
                        // service checks if the queue is empty
                        _eventNotificationQueueProcessed.Set();
                    }
                }

                // Waits outside the lock so ScheduleNotification can enqueue items and set the
                // ready event.
                if (config != null)
                    continue;

                // block the thread until there is more work to do
                _eventNotificationReady.WaitOne();

            } while (config == null);

            return config;
        }

        private static void Logit(string message, params string[] args)
        {
        }

        /// <summary>
        /// Throws on an invalid queued URL or on any service fault, which DoWork records as a
        /// failure.
        /// </summary>
        private void SendNotification(NotificationConfig notification)
        {
            Logit("Sending a notification");

            if (!_enabled)
            {
                Logit("Not sending this notification since currently disabled.");
                return;
            }

            // Build request
            Logit("SendNotification: BuildRequest");
            var request = BuildRequest(notification);

            // Determine URL to call
            Logit("SendNotification: Determine URL");
            var serviceUrl = notification.ServiceUrl;
            if (_serviceHost != null || (_serviceProtocol != null && _servicePort != 0))
            {
                var url = new Uri(serviceUrl);
                var host = _serviceHost ?? url.Host;
                var path = _servicePath ?? url.PathAndQuery;

                var protocol = url.Scheme;
                var portText = url.Port.ToString();
                if (_serviceProtocol != null && _servicePort != 0)
                {
                    protocol = _serviceProtocol;
                    portText = _servicePort.ToString();
                }

                var strUrl = protocol + "://" + host + ":" + portText + path;
                try
                {
                    // If the rebuilt string is not a valid URI, the queued URL is used unchanged.
                    new Uri(strUrl);
                    serviceUrl = strUrl;
                }
                catch
                {
                }
            }

            // Determine binding to use
            Logit("SendNotification: Determine binding");
            BasicHttpBinding binding;
            // An https prefix, in any letter case, turns on transport security; any other URL uses
            // plain HTTP.
            if (serviceUrl.StartsWith("https", StringComparison.OrdinalIgnoreCase))
                binding = new BasicHttpBinding(BasicHttpSecurityMode.Transport);
            else
                binding = new BasicHttpBinding();

            // Setup endpoint
            Logit("SendNotification: Setup endpoint");
            var endpointAddress = new EndpointAddress(serviceUrl);

            // Create service channel
            var client = new NotificationServicePortTypeClient(binding, endpointAddress);

            // Send the notification
            Logit("SendNotification: client.sendNotification here");
            // The returned response is not inspected; only an exception counts as a failure.
            client.sendNotification(request);

            Logit("Finished sending a notification");

        }

        private NotificationRequest BuildRequest(NotificationConfig config)
        {
            return new NotificationRequest
            {
                apiKey = config.APIKey,
                notifications = config.Notifications.ToArray()
            };
        }

        /// <summary>
        /// Accepts a server certificate only when the chain and name checks reported no errors.
        /// </summary>
        private static bool OnValidationCallback(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
        {
            return errors == SslPolicyErrors.None;
        }        

        /// <summary>
        /// Asks the worker to handle at most one more queued item, then waits for its next signal.
        /// The worker thread keeps running afterwards.
        /// </summary>
        public void Stop()
        {
            Logit("Stop: Process the notification queue");

            lock (_syncLock)
            {
                Logit("Stop: Process one more notification, if any");

                _stopInProgress = true;
                _eventNotificationReady.Set();
                // The Reset inside the lock clears any earlier signal, so the wait below returns
                // only on a signal the worker gives after this point. That signal may come from
                // finishing a pass that was already in progress.
                _eventNotificationQueueProcessed.Reset();
            }
            Logit("Stop: Waiting for one more notification");
            _eventNotificationQueueProcessed.WaitOne();
            Logit("Stop: Exiting stop");
        }
    }
}
