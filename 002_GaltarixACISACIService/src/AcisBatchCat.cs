using System;
using Galtarix.RENLETEC.Login.Server.Profiles;
using Galtarix.RENLETEC.Xml;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// Batch catalog backed by a cached XML file.
	/// </summary>
	internal class AcisBatchCat:IBatchCat
	{	
		private const int			cm_MaxTries		= 50;

		private int					m_nSessionId	= 0;
		private XMLFileCache		m_oXMLFileCache = null;

		public AcisBatchCat(string strBatchCatFile)
		{
			m_oXMLFileCache = XMLFileCache.GetXMLFileCache(strBatchCatFile);
		}
			
		/// <summary>
		/// This method opens the BatchCat.xml file and then compare the timestamp of 
		/// the file with the timestamp passed in the parameter. If the 2 timestamp are same
		/// then the method does not get the xml data else it gets the UPR from the file and
		/// returns to the caller.
		/// </summary>
		/// <param name="dtmLastUpdated">timestamp of the last read.</param>
		/// <param name="dtmCurrent">receives the file's timestamp when it has changed.</param>
		/// <returns>the UPR element, or null if the file has not changed.</returns>
			public DataElement GetUPRElement(DateTime dtmLastUpdated, ref DateTime dtmCurrent)
			{
				using(KdbLog oLog = new KdbLog())
				{
					long lUpdatedTimestamp			= 0;
					DataElement oUPRElement	= null;
					lock(m_oXMLFileCache)
					{
						oUPRElement = m_oXMLFileCache.GetDataElement();
						lUpdatedTimestamp			= m_oXMLFileCache.GetUpdatedTimeStamp();
					}
					if (dtmLastUpdated.Ticks != lUpdatedTimestamp)
					{
						dtmCurrent = new DateTime(lUpdatedTimestamp);
						oLog.Log(GetType().Name + ".GetUPRElement(LastUpdated=" + 
                             dtmLastUpdated.ToString() + ",Updated=" + 
                             dtmCurrent.ToString() + "). Get new DataElement from file.");
					}
					else
					{
						oUPRElement = null;
						oLog.Log(GetType().Name + ".GetUPRElement(LastUpdated=" + 
                             dtmLastUpdated.ToString() + ",Updated=" + 
                             dtmLastUpdated.ToString() + "). File not change since last read.");
					}
					return(oUPRElement);
				}
			}

		#region KTM Stuff
		public virtual string ChangePassword(string strUserId, string strCurrentPassword, string strNewPassword, string strLocale)
		{
            return "";
		}

		public virtual bool IsPasswordChangeSupported()
		{
			return false;
		}

		public virtual int GetUniqueSessionId()
		{
			return ++m_nSessionId;
		}
		#endregion
	}
}
