namespace Galtarix.AscentCapture.BatchNotification
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.ServiceModel;
    using System.Xml.Serialization;
    using Galtarix.RENLETEC.Error;
    using Galtarix.AscentCapture.BatchNotification.KfsNotificationService;
    /// <summary>
    /// Batch notification built from the notification XML.
    /// </summary>
    public class Notification
    {
        /// <summary>
        /// KFSNotification object
        /// </summary>
        KFSNotification m_KFSNotification;
        
        /// <summary>
        /// This function is used to construct the notification using the notification XML.
        /// </summary>
        /// <param name="notificationXML">Notification XML</param>
        public Notification(string notificationXML)
        {
            try
            {
                m_KFSNotification = this.FromXMLString(notificationXML);
            }
            catch (Exception )
            {
            }
        }
        
        /// <summary>
        /// This function called to get the batch macros from Ascent Capture batch.
        /// </summary>
        /// <param name="keys">Repeated macro name list</param>
        /// <param name="values">Repeated macro values list</param>
        public void GetMacros(out string[] keys, out string[] values)
        {
            
            List<string> macroKeys = new List<string>();
            List<string> macroValues = new List<string>();
            try
            {
                if (m_KFSNotification != null)
                {
                    foreach (NotificationData notificationData in m_KFSNotification.NotificationList)
                    {
                        if (notificationData != null && notificationData.MacroExpansionList != null && notificationData.MacroExpansionList.Length > 0)
                        {
                            foreach (MacroExpansion macroExpansion in notificationData.MacroExpansionList)
                            {
                                if (macroExpansion != null && macroExpansion.Key != null && macroExpansion.Value != null && macroExpansion.Value.Contains("{") && macroExpansion.Value.Contains("}"))
                                {
                                    macroKeys.Add(macroExpansion.Key);
                                    macroValues.Add(macroExpansion.Value);
                                }
                            }
                       }
                    }
                }
            }
            catch (Exception )
            {
            }

            keys = macroKeys.ToArray();
            values = macroValues.ToArray();
        }

        /// <summary>
        /// This function called after KFS resolves the macros to set the notification macros values.
        /// </summary>
        /// <param name="keys">Repeated macro name list</param>
        /// <param name="values">Repeated macro values list</param>
        /// <param name="expandedValues">Ascent Capture resolved macro values list</param>
        public string SetMacros(string[] keys, string[] values, string[] expandedValues)
        {
            
            int keyLength = keys.Length;
            int keyIndex = 0;
            try
            {
                if (values.Length == keyLength && expandedValues.Length == keyLength)
                {
                    foreach (NotificationData notificationData in m_KFSNotification.NotificationList)
                    {
                        if (notificationData != null && notificationData.MacroExpansionList != null && notificationData.MacroExpansionList.Length > 0)
                        {
                            foreach (MacroExpansion macroExpansion in notificationData.MacroExpansionList)
                            {
                                if (macroExpansion != null && macroExpansion.Key != null && macroExpansion.Value != null && macroExpansion.Key == keys[keyIndex] && macroExpansion.Value == values[keyIndex])
                                {
                                    macroExpansion.ExpandedValue = expandedValues[keyIndex];
                                    keyIndex++;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception )
            {
            }

            return ToXmlString(m_KFSNotification);
        }
        /// <summary>
        /// This function called to initiate the notification with KFS.
        /// </summary>
        /// <param name="reason">Batch Notification reason</param>
        public void NotifyKFS(string reason)
        {
            
            KFSNotifier.Instance.ScheduleNotification(m_KFSNotification, reason);
        }

        /// <summary>
        /// Convert the KFSNotification object to XML string
        /// </summary>
        /// <param name="notification">KFSNotification object</param>
        /// <returns></returns>
        private string ToXmlString(KFSNotification notification)
        {
            string notificationXml = string.Empty;
            using (StringWriter stringWriter = new StringWriter())
            {
                //Pass the string writer to XMLTextWriter, used for writing the XML.
                using (System.Xml.XmlTextWriter xmlWriter = new System.Xml.XmlTextWriter(stringWriter))
                {
                    //Serialize the class into an Xml.
                    XmlSerializer xs = new System.Xml.Serialization.XmlSerializer(typeof(KFSNotification));
                    xs.Serialize(xmlWriter, notification);
                    notificationXml = stringWriter.ToString();
                }
            }

            return notificationXml;
        }

        /// <summary>
        /// Convert the KFSNotification XML string to object
        /// </summary>
        /// <param name="strXML">KFSNotification XML string</param>
        /// <returns></returns>
        private KFSNotification FromXMLString(string strXML)
        {
            KFSNotification objKFSNotification = null;
            using (StringReader stringReader = new StringReader(strXML))
            {
                XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(KFSNotification));
                try
                {
                    objKFSNotification = (KFSNotification)xmlSerializer.Deserialize(stringReader);
                }
                catch(System.InvalidOperationException)
                {
                    //Handled but not loged to avoid unwanted error logs.                                                                   
                }                                               
            }

            return objKFSNotification;
        }
    }
}
