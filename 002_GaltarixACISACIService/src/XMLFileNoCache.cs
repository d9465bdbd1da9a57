using System;
using System.IO;
using System.Threading;
using System.Xml;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.ACIS.ACIService
{
	///<summary>No caching mechanism, load the specified XMLFile every time</summary>
	/// <seealso cref="XMLFileCache"/>
	internal class XMLFileNoCache : IXMLFileCache
	{
		private string			m_strFile;
		private ValidationType	m_eValidationType;
		private const int		cm_nDefaultMaxTries = 50;
		private const int		cm_nDefaultMaxMillisecondsWait = 500;


		public XMLFileNoCache(string strFile)
		{
			m_strFile = strFile;
			m_eValidationType = ValidationType.DTD;
		}

		public DataElement GetDataElement2()
		{
			return GetDataElement2(cm_nDefaultMaxTries);
		}

		///<summary>Returns a copy of a data element that contains the file's xml in the form of a data element tree</summary>
		public DataElement GetDataElement2(int nMaxTries)
		{
			using (Galtarix.RENLETEC.Log.KdbLog log = new Galtarix.RENLETEC.Log.KdbLog()) 
			{
				// The data element can be loaded without generating an exception, but it may not have any child elements
				int nTry = 0;
				DataElement oTempElement = new DataElement();
				while (oTempElement.IsNull())
				{
					oTempElement.LoadFromFile(m_strFile, ValidationType.None);
					if (oTempElement.GetChildElements().MoveNext()==false)
					{
						if (nTry++ < nMaxTries)
						{
							log.Log(this.GetType().Name+".GetDataElement() ,file timestamp="+
								new DateTime(GetUpdatedTimeStamp()).ToString()+". The returned DataElement was read in from file but has no child elements. The XML file ("+m_strFile+") may be in the process of being written.");
							oTempElement.Delete();
							Sleep(cm_nDefaultMaxMillisecondsWait);
						}
						else
							throw new ACISInternalException(this, ACISInterface.ACIServerExceptionsEnum.XMLFILEINTRANSITIONE, m_strFile);
					}
					else
					{
						log.Log(this.GetType().Name+".GetDataElement() ,file timestamp="+
							new DateTime(GetUpdatedTimeStamp()).ToString()+". The returned DataElement was read in from file.");
					}
				}
				return oTempElement;
			}
		}

		///<summary>Returns a copy of a data element that contains the file's xml in the form of a data element tree</summary>
		public DataElement GetDataElement()
		{
			return GetDataElement(cm_nDefaultMaxTries);
		}

		///<summary>Returns a copy of a data element that contains the file's xml in the form of a data element tree</summary>
		public DataElement GetDataElement(int nMaxTries)
		{
			using (Galtarix.RENLETEC.Log.KdbLog log = new Galtarix.RENLETEC.Log.KdbLog()) 
			{
				// The data element can be loaded without generating an exception, but it may not have any child elements
				int nTry = 0;
				DataElement oTempElement = new DataElement();
				while (oTempElement.IsNull())
				{
					oTempElement.LoadFromFile(m_strFile, m_eValidationType);
					if (oTempElement.GetChildElements().MoveNext()==false)
					{
						if (nTry++ < nMaxTries)
						{
							log.Log(this.GetType().Name+".GetDataElement() ,file timestamp="+
								new DateTime(GetUpdatedTimeStamp()).ToString()+". The returned DataElement was read in from file but has no child elements. The XML file ("+m_strFile+") may be in the process of being written.");
							oTempElement.Delete();
							Sleep(cm_nDefaultMaxMillisecondsWait);
						}
						else
							throw new ACISInternalException(this, ACISInterface.ACIServerExceptionsEnum.XMLFILEINTRANSITIONE, m_strFile);
					}
					else
					{
						log.Log(this.GetType().Name+".GetDataElement() ,file timestamp="+
							new DateTime(GetUpdatedTimeStamp()).ToString()+". The returned DataElement was read in from file.");
					}
				}
				return oTempElement;
			}
		}

		/// <summary>Sets the type of checking the parser performs on the XML file</summary>
		public void SetValidationType (ValidationType eValidationType)
		{
			m_eValidationType = eValidationType;
		}

		///<summary>Returns the last timestamp of the file cache</summary>
		public long GetUpdatedTimeStamp()
		{
			return System.IO.File.GetLastWriteTime(m_strFile).Ticks;
		}

		///<summary>Returns the file name of the XMLFileCache</summary>
		public string FileName
		{
			get
			{
				return m_strFile;
			}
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
