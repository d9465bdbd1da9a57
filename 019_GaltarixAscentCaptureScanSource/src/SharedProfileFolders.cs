using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: Contents of SharedProfileMod.xml: the shared profile folders (full paths) with their modified and
	// transfer times (kept in UTC), and the DisableSharingProfiles setting.
	//********************************************************************************************************************
	[XmlRoot("SharedProfileFolders")]
	public class SharedProfileFolders
	{
		private List<SharedFolderElement> m_aFolderElements = new List<SharedFolderElement>();

		public SharedProfileFolders()
		{
		}

		[XmlAttribute("DisableSharingProfiles")]
		public int DisableSharingProfiles { get; set; }

		[XmlElement("Folder")]
		public List<SharedFolderElement> FolderElements
		{
			get { return m_aFolderElements; }
			set { m_aFolderElements = value ?? new List<SharedFolderElement>(); }
		}

		public bool Exists(string strFolder)
		{
			return Find(strFolder) != null;
		}

		// Modified time of the folder, DateTime.MinValue when it is not listed.
		public DateTime GetDateTime(string strFolder)
		{
			SharedFolderElement oElement = Find(strFolder);
			return (oElement == null) ? DateTime.MinValue : oElement.ModifiedTime.ToUniversalTime();
		}

		// Adds the folder or updates its modified time.
		public void SetDateTime(string strFolder, DateTime dtModified)
		{
			FindOrAdd(strFolder).ModifiedTime = dtModified.ToUniversalTime();
		}

		// Time the folder was last transferred, DateTime.MinValue when it is not listed or never was.
		public DateTime GetTransferDateTime(string strFolder)
		{
			SharedFolderElement oElement = Find(strFolder);
			return (oElement == null) ? DateTime.MinValue : oElement.TransferTime.ToUniversalTime();
		}

		public void SetTransferDateTime(string strFolder, DateTime dtTransfer)
		{
			FindOrAdd(strFolder).TransferTime = dtTransfer.ToUniversalTime();
		}

		// Removes the folder's entry (the one caller matches the full path: bByFolderName false).
		public void Remove(string strFolder, bool bByFolderName)
		{
			m_aFolderElements.Remove(Find(strFolder));
		}

		private SharedFolderElement Find(string strFolder)
		{
			return m_aFolderElements.Find(o => string.Equals(o.Name, strFolder, StringComparison.OrdinalIgnoreCase));
		}

		private SharedFolderElement FindOrAdd(string strFolder)
		{
			SharedFolderElement oElement = Find(strFolder);
			if (oElement == null)
			{
				oElement = new SharedFolderElement { Name = strFolder, ModifiedTime = DateTime.MinValue, TransferTime = DateTime.MinValue };
				m_aFolderElements.Add(oElement);
			}
			return oElement;
		}
	}

	//********************************************************************************************************************
	// PURPOSE: One shared profile folder in SharedProfileMod.xml.
	//********************************************************************************************************************
	public class SharedFolderElement
	{
		// Full path of the shared profile folder.
		[XmlAttribute("Name")]
		public string Name { get; set; }

		[XmlAttribute("Modified")]
		public DateTime ModifiedTime { get; set; }

		[XmlAttribute("Transferred")]
		public DateTime TransferTime { get; set; }
	}
}
