using System;
using System.IO;
using System.Threading;
using System.Xml;
using Galtarix.RENLETEC.Strings;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.ACIS.ACIService
{
	///<summary>provides a caching mechanism that shares elements across the server</summary>
	internal class XMLFileCache : IXMLFileCache
	{
		private			DataElement				m_oDataElement = new DataElement();
		private			string					m_strFullFileName;
		private			long					m_lLastUpdated;
		private			ValidationType			m_eValidationType;
		private const	int						cm_nDefaultMaxTries = 50;
		private const	int						cm_nDefaultMaxMillisecondsWait = 500;

		///<summary>provides a caching mechanism that shares xml file caches</summary>
		private static InsensitiveHash m_oHashXMLFileCaches = new InsensitiveHash();

		///<summary>provides a caching mechanism that shares xml file caches</summary>
		public static XMLFileCache GetXMLFileCache(string strFilePath)
		{
			using (Galtarix.RENLETEC.Log.KdbLog log = new Galtarix.RENLETEC.Log.KdbLog())
			{
				lock(typeof(XMLFileCache)){

					// 1.1 Look into the cache to see if another actor has already requested the config file 
					XMLFileCache oXMLFileCache = (XMLFileCache) m_oHashXMLFileCaches.Get(strFilePath);
					if (oXMLFileCache!=null) 
					{
						log.Log("XMLFileCache.GetXMLFileCache("+strFilePath+") returned XMLFileCache from cache");
						log.Return = oXMLFileCache;
						return oXMLFileCache;
					}

					// 1.2 we don't have the file name cached. Let's create a new XMLFileCache 
					oXMLFileCache = new XMLFileCache(strFilePath);
					m_oHashXMLFileCaches.Put(strFilePath, oXMLFileCache);

					log.Log("XMLFileCache.GetXMLFileCache("+strFilePath+") creates XMLFileCache");
					log.Return = oXMLFileCache;
					return oXMLFileCache;
				}
			}
		}

		///<summary>constructor</summary>
		private XMLFileCache(string strFileName)
		{
			using (Galtarix.RENLETEC.Log.KdbLog log = new Galtarix.RENLETEC.Log.KdbLog())
			{
				log.LogVariable("strFileName", strFileName);
				if (File.Exists(strFileName)==false)
					throw new ACISInternalException(this, ACISInterface.ACIServerExceptionsEnum.XMLFILENOTFOUNDE, strFileName);
				m_strFullFileName = strFileName;
				m_eValidationType = ValidationType.DTD;				
			}
		}

		///<summary>Returns a data element that contains the file's xml in the form of a data element tree</summary>
		public DataElement GetDataElement()
		{
			return GetDataElement(cm_nDefaultMaxTries);
		}
		
		///<summary>Returns a copy of a data element that contains the file's xml in the form of a data element tree</summary>
		public DataElement GetDataElement(int nMaxTries)
		{
			lock(this)
			{
				using (Galtarix.RENLETEC.Log.KdbLog log = new Galtarix.RENLETEC.Log.KdbLog())
				{
					FileInfo oFileInfo = new FileInfo (m_strFullFileName);
					long lLastWriteTimeTicks = oFileInfo.LastWriteTime.Ticks;

					#region read and parse the file if it has changed
					if (m_lLastUpdated != lLastWriteTimeTicks)
					{
						// Load a temporary data element first to make sure all went well
						int nTry = 0;
						DataElement oTempElement = new DataElement();
						while (oTempElement.IsNull())
						{
							try
							{
								oTempElement.LoadFromFile(oFileInfo.FullName, m_eValidationType);

								// The data element can be loaded without generating an exception, but it may not have any child elements.
								if (oTempElement.GetChildElements().MoveNext()==false)
								{
									if (nTry++ < nMaxTries)
									{
										log.Log(this.GetType().Name+".GetDataElement() last modified="+new DateTime(m_lLastUpdated).ToString()+",file timestamp="+
											new DateTime(lLastWriteTimeTicks).ToString()+". The returned DataElement was read in from file but has no child elements. The XML file ("+oFileInfo.Name+") may be in the process of being written.");
										oTempElement.Delete();
										Sleep(cm_nDefaultMaxMillisecondsWait);
									}
									else
										throw new ACISInternalException(this, ACISInterface.ACIServerExceptionsEnum.XMLFILEINTRANSITIONE, oFileInfo.Name);
								}
								else
								{
									log.Log(this.GetType().Name+".GetDataElement() last modified="+new DateTime(m_lLastUpdated).ToString()+",file timestamp="+
										new DateTime(lLastWriteTimeTicks).ToString()+". The returned DataElement was read in from file.");
									m_lLastUpdated = lLastWriteTimeTicks;
								}
							}
							catch (ACISInternalException)
							{
								throw;
							}
							catch (System.Exception )
							{
								if (nTry++ < nMaxTries)
									Sleep(cm_nDefaultMaxMillisecondsWait);
								else
									throw;
							}
						}

						// all went well -we can use the element we loaded
						m_oDataElement = oTempElement;
					}
					#endregion

					return m_oDataElement.CopyElement(); //copy the element so that everyone gets their own clean element
				}
			}
		}

		///<summary>Returns the last timestamp of the file cache</summary>
		public long GetUpdatedTimeStamp()
		{
			return m_lLastUpdated;
		}

		///<summary>Returns the file name of the XMLFileCache</summary>
		public string FileName
		{
			get
			{
				return m_strFullFileName;
			}
		}

		/// <summary>Sets the type of checking the parser performs on the XML file</summary>
		public void SetValidationType (ValidationType eValidationType)
		{
			m_eValidationType = eValidationType;
		}

		/// <summary>Private method that waits the specified number of milliseconds</summary>
		private void Sleep (int nMilliSeconds)
		{
			try
			{
				Thread.Sleep (nMilliSeconds);
			}
			catch (System.Exception)
			{
			}
		}
	}
}
