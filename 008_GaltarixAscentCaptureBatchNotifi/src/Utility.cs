/*
 * Creates, or opens if it already exists, the machine-wide event signaled for one process ID; ID
 * 42 gives a Global name ending in _42. Everyone gets full control, and a newly created event
 * starts signaled in manual-reset mode, so it stays set until reset.
 */
namespace Galtarix.AscentCapture.BatchNotification
{
    using System.Security.AccessControl;
    using System.Security.Principal;
    using System.Threading;

    internal static class Utility
    {
        public static EventWaitHandle CreateEvent(int processId)
        {
            var eventName = @"Global\GaltarixBatchNotificationEvent_" + processId;
            bool created;

            var eventSecurity = new EventWaitHandleSecurity();
            var rule = new EventWaitHandleAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), EventWaitHandleRights.FullControl, AccessControlType.Allow);
            eventSecurity.AddAccessRule(rule);

            return new EventWaitHandle(true, EventResetMode.ManualReset, eventName, out created, eventSecurity);
        }
    }
}
