/*
 * Reads BatchProperties.xml from a given folder once, at construction, into read-only fields. The
 * fields are the batch definition GUID, a major.minor capture version, and three lists of file
 * entries for images, OCR and PDF. When the file is absent, Exists is false, the GUID and version
 * stay null, and the lists are empty. Each FileInfo takes a name, a last update date and a
 * read-only flag from the attributes of one File element.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Galtarix.RENLETEC.Xml;
using Galtarix.DorvolinFileSys;
using System.Xml;

namespace Galtarix.ACIS.ACIService {
	internal class BatchPropertiesFile {
		/// <summary>
		/// Within this class, the name FileInfo refers to this nested type, not to
		/// System.IO.FileInfo.
		/// </summary>
		public class FileInfo {
			private readonly string m_strRelativeName;
			private readonly DateTime m_dtmUtcFileDateTime;
			private readonly bool m_bReadOnly;

			public FileInfo(DataElement oFileElement) {
				m_strRelativeName = oFileElement.GetStringAttribute("Name");
				m_dtmUtcFileDateTime = oFileElement.GetDateAttribute("LastUpdate");
				m_bReadOnly = oFileElement.GetBooleanAttribute("ReadOnly");
			}

			public bool ReadOnly {
				get {
					return m_bReadOnly;
				}
			}

			public DateTime UtcLastUpdateTime {
				get {
					return m_dtmUtcFileDateTime;
				}
			}

			public string RelativeName {
				get {
					return m_strRelativeName;
				}
			}
		}

		private readonly bool m_bExists;
		private readonly string m_strFileName;
		private readonly string m_strBatchDefGUID;
		private readonly Version m_oCaptureVersion;

		/// <summary>
		/// These start as empty lists so a missing file yields empty lists rather than null. When
		/// the file exists, the constructor replaces them.
		/// </summary>
		private readonly List<FileInfo> m_oImageFiles = new List<FileInfo>();
		private readonly List<FileInfo> m_oOcrFiles = new List<FileInfo>();
		private readonly List<FileInfo> m_oPdfFiles = new List<FileInfo>();

		public BatchPropertiesFile(string strParentPath) {
			IDorvolinRobustFilesystem oFileSys = new DorvolinRobustFilesystem();
			m_strFileName = Path.Combine(strParentPath, "BatchProperties.xml");
			if (oFileSys.FileExists(m_strFileName, false)) {
				m_bExists = true;
				DataElement oBatchProperties = new DataElement();
				// Loaded without schema validation. Load or parse errors are not caught here and
				// leave the constructor.
				oBatchProperties.LoadFromFile(m_strFileName, ValidationType.None);
				DataElement delBatchDefGuid = oBatchProperties.FindChildElementByName("BatchDefGUID");
				if (delBatchDefGuid != null) {
					m_strBatchDefGUID = delBatchDefGuid.ElementText;
				}
				// A missing or non-numeric element counts as 0. For example, AscentMajor "10" with
				// no AscentMinor gives version 10.0.
				int nMajor = GetIntElementValue(oBatchProperties, "AscentMajor");
				int nMinor = GetIntElementValue(oBatchProperties, "AscentMinor");
				m_oCaptureVersion = new System.Version(nMajor, nMinor);
				// The queries are paths below the root, for example each File under IMAGES/Files.
				m_oImageFiles = CreateFileInfoList(oBatchProperties.FindChildElementsByQuery("IMAGES/Files/File"));
				m_oOcrFiles = CreateFileInfoList(oBatchProperties.FindChildElementsByQuery("OCRS/Files/File"));
				m_oPdfFiles = CreateFileInfoList(oBatchProperties.FindChildElementsByQuery("PDFS/Files/File"));
			}
		}

		public System.Version CaptureVersion {
			get {
				return m_oCaptureVersion;
			}
		}

		private static int GetIntElementValue(DataElement delBatchProperties, string strSubElementName) {
			int nReturn = 0;
			DataElement delSub = delBatchProperties.FindChildElementByName(strSubElementName);
			if (delSub != null) {
				string strValue = delSub.ElementText;
				// A failed TryParse sets nReturn to 0, so no default needs restoring.
				Int32.TryParse(strValue, out nReturn);
			}
			return nReturn;
		}

		/// <summary>
		/// Returns the list itself, not a copy, so changes made by a caller show up in this object.
		/// </summary>
		public List<FileInfo> PdfFiles {
			get {
				return m_oPdfFiles;
			}
		}

		public List<FileInfo> OcrFiles {
			get {
				return m_oOcrFiles;
			}
		}

		public List<FileInfo> ImageFiles {
			get {
				return m_oImageFiles;
			}
		}

		public string BatchDefGUID {
			get {
				return m_strBatchDefGUID;
			}
		}

		public bool Exists {
			get {
				return m_bExists;
			}
		}

		public string FileName {
			get {
				return m_strFileName;
			}
		}

		private static List<FileInfo> CreateFileInfoList(System.Collections.IEnumerator enumFiles) {
			List<FileInfo> oList = new List<FileInfo>();
			// A null enumerator gives an empty list. Each item is cast to DataElement, so any
			// other item type throws.
			while (enumFiles != null && enumFiles.MoveNext()) {
				DataElement oItem = (DataElement)enumFiles.Current;
				oList.Add(new FileInfo(oItem));
			}
			return oList;
		}
	}
}
