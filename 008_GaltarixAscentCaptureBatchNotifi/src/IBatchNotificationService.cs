namespace Galtarix.AscentCapture.BatchNotification
{
    using System;
    using System.Runtime.InteropServices;
    using System.ServiceModel;
    using System.Xml.Serialization;
    using Galtarix.RENLETEC.Error;

    /// <summary>
    /// COM interface definition of BatchNotificationService.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("7c96389a-b5d6-4065-9ea3-2842c1b43df0")]
    public interface IBatchNotificationEvents
    {
        /// <summary>
        /// Event handler for BatchNotificationEventHandler
        /// </summary>
        [DispId(1)]
        void BatchAvailableEventHandler();
    }
    /// <summary>
    /// Interface definition of BatchNotificationService.
    /// </summary>
    public interface IBatchNotificationService
    {
        /// <summary>
        /// Called by client to register the batch ready event.
        /// </summary>
        /// <param name="strUri">URI of the batch ready event.</param>
        void RegisterWorkstation(string strUri);

        /// <summary>
        /// Called by client to unregister the batch ready event.
        /// </summary>
        /// <param name="strUri">URI of the batch ready event.</param>
        void UnregisterWorkstation(string strUri);

        /// <summary>
        /// This method registers process ID locally. This method used when client(COM) is local to the registry..
        /// </summary>
        /// <param name="lACProcessId">AC process</param>
        void RegisterProcessIdLocally(int lACProcessId);

        /// <summary>
        /// Method definition for the caller to call BatchAvailableEvent.
        /// </summary>
        /// <param name="lACProcessId">AC process</param>
        void ServiceBatchAvailableEventHandler(int lACProcessId);
    }
}
