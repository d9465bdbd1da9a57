namespace Galtarix.AscentCapture.BatchNotification
{
    using System;

    /// <summary>
    /// Notification profile handed in by the capture module as XML (root element KFSNotification).
    /// </summary>
    [Serializable]
    public class KFSNotification
    {
        /// <summary>
        /// API key sent with every notification of this profile.
        /// </summary>
        public string APIKey;

        /// <summary>
        /// URL of the notification web service.
        /// </summary>
        public string ServiceURL;

        /// <summary>
        /// Notifications of the profile, one per reason.
        /// </summary>
        public NotificationData[] NotificationList;
    }

    /// <summary>
    /// One notification of the profile.
    /// </summary>
    [Serializable]
    public class NotificationData
    {
        /// <summary>
        /// Notification ID known to the notification web service.
        /// </summary>
        public long ID;

        /// <summary>
        /// Reason for which the notification is sent.
        /// </summary>
        public string Reason;

        /// <summary>
        /// Fields of the notification.
        /// </summary>
        public MacroExpansion[] MacroExpansionList;
    }

    /// <summary>
    /// One field of a notification: its name, its value (may hold a {macro}) and the value Ascent Capture resolved.
    /// </summary>
    [Serializable]
    public class MacroExpansion
    {
        /// <summary>
        /// Field name.
        /// </summary>
        public string Key;

        /// <summary>
        /// Field value, a macro when it holds { and }.
        /// </summary>
        public string Value;

        /// <summary>
        /// Value of the macro resolved in the batch.
        /// </summary>
        public string ExpandedValue;
    }
}
