using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using Galtarix.IKdoLib;
using Galtarix.DBCopy;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Xml;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// Generates classes.xml, the list of the published batch classes and their files that remote sites download:
	/// Classes/BatchClasses/BatchClass@ID,@Name,@GUID with File@Path,@Modified children for each file of the class's
	/// folder PubTypes\xxxxxxxx.pub and of its custom folder PubTypes\Custom\{GUID}. The list is shared by the server
	/// and generated again when the published classes or their custom data change.
	/// </summary>
	internal class ClasssesFileListGen : IXMLFileCache
	{
		private static ClasssesFileListGen sm_oInstance;

		private DataElement m_oDataElement;
		private long m_lUpdatedTimeStamp;
		private long m_lGeneratedTimeStamp;
		private bool m_bCustomDataChanged = true;

		public static ClasssesFileListGen GetClasssesFileListGen()
		{
			lock (typeof(ClasssesFileListGen))
			{
				if (sm_oInstance == null)
					sm_oInstance = new ClasssesFileListGen();
				return sm_oInstance;
			}
		}

		private ClasssesFileListGen()
		{
		}

		public string FileName
		{
			get { return Path.Combine(ACISData.AscentPubTypesFolder, "classes.xml"); }
		}

		public DataElement GetDataElement()
		{
			return GetDataElement(1);
		}

		public DataElement GetDataElement(int nMaxTries)
		{
			lock (this)
			{
				long lFolderTime = Directory.Exists(ACISData.AscentPubTypesFolder) ? Directory.GetLastWriteTimeUtc(ACISData.AscentPubTypesFolder).Ticks : 0;
				if (m_oDataElement == null || m_bCustomDataChanged || m_lGeneratedTimeStamp < Math.Max(m_lUpdatedTimeStamp, lFolderTime))
				{
					DataElement oElement = new DataElement();
					oElement.SetXmlString(Generate());
					m_oDataElement = oElement;
					m_lGeneratedTimeStamp = Math.Max(DateTime.UtcNow.Ticks, Math.Max(m_lUpdatedTimeStamp, lFolderTime));
					m_bCustomDataChanged = false;
					if (m_lUpdatedTimeStamp == 0)
						m_lUpdatedTimeStamp = DateTime.Now.Ticks;
				}
				return m_oDataElement.CopyElement();
			}
		}

		public long GetUpdatedTimeStamp()
		{
			return m_lUpdatedTimeStamp;
		}

		/// <summary>Marks the list as changed at the given time (a batch class was published).</summary>
		public void SetUpdatedTimeStamp(long lTicks)
		{
			lock (this)
				m_lUpdatedTimeStamp = lTicks;
		}

		/// <summary>Marks the custom data as changed: the list is generated again on the next request.</summary>
		public void SetCustomDataChanged(bool bChanged)
		{
			lock (this)
				m_bCustomDataChanged = bChanged;
		}

		/// <summary>The list is generated, not read from a file: there is nothing to validate.</summary>
		public void SetValidationType(ValidationType eValidationType)
		{
		}

		private string Generate()
		{
			using (KdbLog oLog = new KdbLog())
			{
				// Names and GUIDs of the batch classes, by ID.
				Dictionary<int, string[]> oBatchDefs = new Dictionary<int, string[]>();
				IKdoDatabase oDatabase = ACISData.OpenNewKdoDatabase();
				using (new KcDatabase(ref oDatabase))
				{
					IKdoRecordset oRs = oDatabase.OpenRecordset("SELECT BatchDefID, Name, BatchDefGUID FROM BatchDef");
					using (new KcRecordset(ref oRs))
					{
						for (; !oRs.EOF; oRs.MoveNext())
							oBatchDefs[oRs.get_FieldValueLong("BatchDefID")] = new string[] { oRs.get_FieldValueString("Name"), oRs.get_FieldValueString("BatchDefGUID") };
					}
				}

				XmlDocument oDocument = new XmlDocument();
				XmlElement oClasses = oDocument.CreateElement("BatchClasses");
				oDocument.AppendChild(oDocument.CreateElement("Classes")).AppendChild(oClasses);
				string strPubTypes = ACISData.AscentPubTypesFolder;
				if (Directory.Exists(strPubTypes))
				{
					foreach (string strPubFolder in Directory.GetDirectories(strPubTypes, "*.pub"))
					{
						int nID;
						if (!int.TryParse(Path.GetFileNameWithoutExtension(strPubFolder), NumberStyles.HexNumber, null, out nID))
							continue;
						string[] astrDef;
						if (!oBatchDefs.TryGetValue(nID, out astrDef))
							astrDef = new string[] { Path.GetFileName(strPubFolder), "" };
						XmlElement oClass = oDocument.CreateElement("BatchClass");
						oClass.SetAttribute("ID", nID.ToString());
						oClass.SetAttribute("Name", astrDef[0]);
						oClass.SetAttribute("GUID", astrDef[1]);
						oClasses.AppendChild(oClass);
						AddFiles(oClass, strPubFolder);
						if (astrDef[1].Length > 0)
							AddFiles(oClass, Path.Combine(strPubTypes, "Custom", astrDef[1]));
					}
				}
				oLog.Log("classes.xml generated with " + oClasses.ChildNodes.Count + " batch classes");
				return oDocument.OuterXml;
			}
		}

		private static void AddFiles(XmlElement oClass, string strFolder)
		{
			if (!Directory.Exists(strFolder))
				return;
			foreach (string strFile in Directory.GetFiles(strFolder, "*", SearchOption.AllDirectories))
			{
				XmlElement oFile = oClass.OwnerDocument.CreateElement("File");
				oFile.SetAttribute("Path", strFile);
				oFile.SetAttribute("Modified", File.GetLastWriteTimeUtc(strFile).ToString("s"));
				oClass.AppendChild(oFile);
			}
		}
	}
}
