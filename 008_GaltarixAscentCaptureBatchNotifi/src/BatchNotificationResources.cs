namespace Galtarix.AscentCapture.BatchNotification
{
    using System.Runtime.InteropServices;
    using Galtarix.RENLETEC.Error;

    /// <summary>
    /// Class used to associate the native resource with the managed counterpart.
    /// </summary>
    [ComVisible(false)]
    internal class BatchNotificationResources : DorvolinResourceManager
    {
        /// <summary>
        /// Initializes a new instance of the BatchNotificationResources class.
        /// </summary>
        public BatchNotificationResources()
            : base(typeof(BatchNotificationResources).FullName)
        { }
    }
}
