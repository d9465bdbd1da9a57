namespace Galtarix.AscentCapture.BatchNotification
{
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;
    using Microsoft.Win32;

    /// <summary>
    /// COM class a capture module creates to wait for batches and to send the KFS notifications.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(IBatchNotificationEvents))]
    [Guid("d109122e-96d6-42ec-b9fa-f385a3a5b444")]
    [ProgId("Galtarix.AscentCapture.BatchNotification.BatchNotifier")]
    public class BatchNotifier : IBatchNotifier
    {
        /// <summary>
        /// Raised when a batch is available for the AC process given to EnableBatchNotificationEvents.
        /// </summary>
        public event BatchAvailableEventDelegate BatchAvailableEventHandler;

        private readonly object m_oLockObject = new object();
        private Thread m_EventThread;
        private ManualResetEvent m_StopEvent;
        private Notification m_Notification;

        /// <summary>
        /// Registers the AC process with the local Batch Notification Service and waits on its event.
        /// </summary>
        /// <param name="lACProcessID">AC process</param>
        /// <param name="nWaitInterval">Calling interval in seconds</param>
        public void EnableBatchNotificationEvents(int lACProcessID, int nWaitInterval)
        {
            DisableBatchNotificationEvents();

            GetLocalService().RegisterProcessIdLocally(lACProcessID);

            EventWaitHandle batchEvent = Utility.CreateEvent(lACProcessID);
            ManualResetEvent stopEvent = new ManualResetEvent(false);
            int nTimeout = nWaitInterval > 0 ? nWaitInterval * 1000 : Timeout.Infinite;

            Thread thread = new Thread(() =>
            {
                WaitHandle[] handles = new WaitHandle[] { stopEvent, batchEvent };
                while (WaitHandle.WaitAny(handles, nTimeout) != 0)
                {
                    if (batchEvent.WaitOne(0))
                    {
                        batchEvent.Reset();
                        BatchAvailableEventDelegate handler = BatchAvailableEventHandler;
                        if (handler != null)
                            handler();
                    }
                }
                batchEvent.Close();
            });
            thread.Name = "BatchNotifier " + lACProcessID;
            thread.IsBackground = true;

            lock (m_oLockObject)
            {
                m_StopEvent = stopEvent;
                m_EventThread = thread;
            }
            thread.Start();
        }

        /// <summary>
        /// Stops waiting for batches.
        /// </summary>
        public void DisableBatchNotificationEvents()
        {
            Thread thread;
            lock (m_oLockObject)
            {
                thread = m_EventThread;
                if (thread == null)
                    return;
                m_StopEvent.Set();
                m_EventThread = null;
                m_StopEvent = null;
            }
            if (thread != Thread.CurrentThread)
                thread.Join();
        }

        /// <summary>
        /// Tells the Batch Notification Service that a batch is available for the AC process.
        /// </summary>
        /// <param name="lACProcessID">AC process</param>
        public void RaiseBatchAvailableEvent(int lACProcessID)
        {
            GetLocalService().ServiceBatchAvailableEventHandler(lACProcessID);
        }

        /// <summary>
        /// Sets the notification XML from the notification profile.
        /// </summary>
        /// <param name="strNotificationXML">Notification XML</param>
        public void KFSSetNotificationXML(string strNotificationXML)
        {
            m_Notification = new Notification(strNotificationXML);
        }

        /// <summary>
        /// Sends the notifications for the reason.
        /// </summary>
        /// <param name="reason">Notification reason</param>
        public void KFSBatchNotify(string reason)
        {
            if (m_Notification != null)
                m_Notification.NotifyKFS(reason);
        }

        /// <summary>
        /// Lists the fields whose value is a macro.
        /// </summary>
        public void KFSGetMacros(out string[] keys, out string[] values)
        {
            if (m_Notification != null)
                m_Notification.GetMacros(out keys, out values);
            else
            {
                keys = new string[0];
                values = new string[0];
            }
        }

        /// <summary>
        /// Sets the resolved macro values and returns the notification XML.
        /// </summary>
        public string KFSSetMacroValues(string[] keys, string[] values, string[] expandedValues)
        {
            return m_Notification != null ? m_Notification.SetMacros(keys, values, expandedValues) : null;
        }

        /// <summary>
        /// Sends what is queued and stops the notifier.
        /// </summary>
        public void KFSShutdown()
        {
            KFSNotifier.Instance.Stop();
        }

        /// <summary>
        /// KFSSetMacroValues for VB callers.
        /// </summary>
        public string KFSSetMacroValuesVB(ref string[] keys, ref string[] values, ref string[] expandedValues)
        {
            return KFSSetMacroValues(keys, values, expandedValues);
        }

        private static IBatchNotificationService GetLocalService()
        {
            string strHttpPort;
            using (RegistryKey serviceKey = Registry.LocalMachine.OpenSubKey(
                @"Software\Galtarix Image Products\Ascent Capture Service"))
            {
                strHttpPort = serviceKey == null ? "2424" : serviceKey.GetValue("HttpPort", 2424).ToString();
            }

            return (IBatchNotificationService)Activator.GetObject(typeof(BatchNotificationService),
                "http://localhost:" + strHttpPort + "/BatchNotificationService");
        }
    }
}
