/*
 * Exercises a BatchNotifier from the command line in one of two modes. "events" enables batch
 * events for a process ID, asks for a batch, counts the BatchAvailable events received in five
 * seconds, then disables them; with --in-process it first registers an HTTP channel and starts a
 * BatchNotificationService in this process. "kfs" loads a notification XML, fills its macros from
 * KEY=VALUE arguments, sends a notification for the given reason and shuts the notifier down. It
 * reports failure by whether a notify.txt log exists under the local path.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Threading;
using Galtarix.ACService;
using Galtarix.AscentCapture.BatchNotification;
using Galtarix.RENLETEC.Configuration;
using Microsoft.Win32;

namespace BatchNotificationHost
{
    // Plays the capture module that creates the COM class BatchNotifier (IBatchNotifier).
    //   events PID [--in-process]   enable batch events for process PID, ask the service for a batch
    //                               (RaiseBatchAvailableEvent) and print the events for 5 seconds.
    //                               --in-process also plays the service host in this process.
    //   kfs FILE REASON [KEY=VALUE ...]   set the notification XML, list its macros, set their values,
    //                               notify for REASON and shut down the notifier.
    class Program
    {
        static int Main(string[] args)
        {
            // Only the exact third argument "--in-process" enables the in-process service; any
            // other third argument is ignored. A non-numeric PID makes int.Parse throw.
            if (args.Length >= 2 && args[0] == "events")
                return Events(int.Parse(args[1]), args.Length > 2 && args[2] == "--in-process");
            // Arguments from index 3 on are the KEY=VALUE pairs, so the whole array is passed
            // along.
            if (args.Length >= 3 && args[0] == "kfs")
                return Kfs(args[1], args[2], args);
            Console.Error.WriteLine("usage: BatchNotificationHost.exe events PID [--in-process] | kfs FILE REASON [KEY=VALUE ...]");
            // Exit code 2 marks a usage error; both modes return 0.
            return 2;
        }

        static int Events(int pid, bool inProcess)
        {
            if (inProcess)
                StartService();

            int count = 0;
            BatchNotifier notifier = new BatchNotifier();
            // The count is incremented atomically, as events may arrive on threads other than the
            // one running this method.
            notifier.BatchAvailableEventHandler += () => Console.WriteLine("BatchAvailable event " + Interlocked.Increment(ref count));
            notifier.EnableBatchNotificationEvents(pid, 1);
            // Events are enabled, then after a one-second pause the batch request is sent, and
            // events are collected for five more seconds before they are disabled and the count is
            // printed.
            Thread.Sleep(1000);
            Console.WriteLine("RaiseBatchAvailableEvent(" + pid + ")");
            notifier.RaiseBatchAvailableEvent(pid);
            Thread.Sleep(5000);
            notifier.DisableBatchNotificationEvents();
            Console.WriteLine(count + " event(s)");
            return 0;
        }

        static int Kfs(string file, string reason, string[] args)
        {
            BatchNotifier notifier = new BatchNotifier();
            notifier.KFSSetNotificationXML(File.ReadAllText(file));

            string[] keys, values;
            notifier.KFSGetMacros(out keys, out values);
            Dictionary<string, string> given = new Dictionary<string, string>();
            // Parsing starts at index 3, after "kfs", FILE and REASON.
            for (int i = 3; i < args.Length; i++)
            {
                int eq = args[i].IndexOf('=');
                // The split is at the first '=', so "A=b=c" sets A to "b=c". Arguments with no '='
                // or beginning with '=' are skipped, and a repeated key keeps its last value.
                if (eq > 0)
                    given[args[i].Substring(0, eq)] = args[i].Substring(eq + 1);
            }
            string[] expanded = new string[keys.Length];
            for (int i = 0; i < keys.Length; i++)
            {
                // A macro not named on the command line keeps the value KFSGetMacros reported.
                expanded[i] = given.ContainsKey(keys[i]) ? given[keys[i]] : values[i];
                Console.WriteLine("macro " + keys[i] + " " + values[i] + " -> " + expanded[i]);
            }
            // The original values and the expanded values are passed side by side, indexed like
            // keys.
            notifier.KFSSetMacroValues(keys, values, expanded);

            Console.WriteLine("KFSBatchNotify(" + reason + ")");
            notifier.KFSBatchNotify(reason);
            // Shutdown comes after the notify call and before the log check.
            notifier.KFSShutdown();

            string failureLog = Path.Combine(AscentInfo.LocalPath, "Galtarix", "Front Office Server", "notify.txt");
            // The presence of notify.txt is taken as a failed send, and its line count is printed.
            if (File.Exists(failureLog))
                Console.WriteLine("send failed; " + failureLog + " has " + File.ReadAllLines(failureLog).Length + " line(s)");
            else
                Console.WriteLine("sent");
            return 0;
        }

        // The service host's part, for --in-process: HTTP channel on HttpPort, then Init and Start.
        static void StartService()
        {
            string port;
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Galtarix Image Products\Ascent Capture Service"))
                port = key.GetValue("HttpPort", 2424).ToString();
            ChannelServices.RegisterChannel(new HttpChannel(int.Parse(port)), false);
            BatchNotificationService service = new BatchNotificationService();
            // Init receives the console logger and must run before Start.
            service.Init(new ConsoleServiceUtil());
            service.Start();
            Console.WriteLine(service.DisplayName + " started in this process on port " + port);
        }

        /// <summary>
        /// Routes the service's log calls to the console. Only the first message of a capture log
        /// entry is printed; the source, line and error numbers are dropped.
        /// </summary>
        class ConsoleServiceUtil : IServiceUtil
        {
            public void WriteCaptureLogEntry(string strSource, int nLine, int nPkg, int nErr1, int nErr2, int nErr3, string strMsg1, string strMsg2, string strMsg3) { Console.WriteLine("capture log: " + strMsg1); }
            public void WriteEventLogEntryError(string strMessage) { Console.WriteLine("error: " + strMessage); }
            public void WriteEventLogEntryInfo(string strMessage) { Console.WriteLine(strMessage); }
            public void WriteEventLogEntryWarning(string strMessage) { Console.WriteLine("warning: " + strMessage); }
        }
    }
}
