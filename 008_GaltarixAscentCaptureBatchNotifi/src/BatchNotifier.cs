namespace Galtarix.AscentCapture.BatchNotification
{
    using System;
    using System.Runtime.InteropServices;
    using System.ServiceModel;
    using System.Xml.Serialization;
    using Galtarix.RENLETEC.Error;

    /// <summary>
    /// Delegate function defined for BatchAvailableEvent
    /// </summary>
    public delegate void BatchAvailableEventDelegate();

    /// <summary>
    /// COM interface definition of BatchNotificationService.
    /// </summary>
    [ComVisible(true)]
    [Guid("50a97216-7ea2-4619-b76b-9a5a7386119a")]
    public interface IBatchNotifier
    {
        /// <summary>
        /// Declare the method called by client to subscribe the event.
        /// </summary>
        /// <param name="lACProcessID">AC process</param>
        /// <param name="nWaitInterval">Calling interval in seconds</param>
        void EnableBatchNotificationEvents(int lACProcessID, int nWaitInterval);

        /// <summary>
        /// Declare the method called by client to unsubscribe the event.
        /// </summary>
        void DisableBatchNotificationEvents();

        /// <summary>
        /// Declare the method called by Batch Notification service to trigger the event.
        /// </summary>
        /// <param name="lACProcessID">AC process</param>
        void RaiseBatchAvailableEvent(int lACProcessID);

        /// <summary>
        /// This function is called by the Galtarix AscentCapture Start-up Station plug-in to set the notification XML from the notification profile.
        /// </summary>
        /// <param name="strNotificationXML">Notification XML</param>
        void KFSSetNotificationXML(string strNotificationXML);

        /// <summary>
        /// This function is called by AscentCapture tasks to send the notification to KFS.
        /// </summary>
        /// <param name="reason">Notification reason</param>
        void KFSBatchNotify(string reason);
                
        /// <summary>
        /// This function is called by AscentCapture tasks to get the repeated macro list.
        /// </summary>
        /// <param name="keys">Repeated macro name list</param>
        /// <param name="values">Repeated macro values list</param>
        void KFSGetMacros(out string[] keys, out string[] values);

        /// <summary>
        /// This function is called by AscentCapture tasks to update the macro values after resolving the value in the batch.
        /// </summary>
        /// <param name="keys">Repeated macro name list</param>
        /// <param name="values">Repeated macro values list</param>
        /// <param name="expandedValues">Ascent Capture resolved macro value list</param>
        string KFSSetMacroValues(string[] keys, string[] values, string[] expandedValues);
        
        /// <summary>
        /// This function is called when AscentCapture is stopped to stop the retrial thread
        /// </summary>        
        void KFSShutdown();
        
        /// <summary>
        /// This function is called by AscentCapture tasks to update the macro values after resolving the value in the batch for VB.
        /// </summary>
        /// <param name="keys">Repeated macro name list</param>
        /// <param name="values">Repeated macro values list</param>
        /// <param name="expandedValues">Ascent Capture resolved macro value list</param>
        [return: MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string KFSSetMacroValuesVB([MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]ref string[] keys, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]ref string[] values, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]ref string[] expandedValues);
    }
}
