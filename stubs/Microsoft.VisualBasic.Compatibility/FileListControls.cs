// Stand-in for the VB6 folder and drive lists of Microsoft.VisualBasic.Compatibility.VB6 (not in Mono).
// DirListBox lists the open folder's ancestors (DirList(-1) the open folder, -2 its parent, ...) followed by its
// subfolders (DirList(0), DirList(1), ...); double-clicking an entry opens it and raises Change.
// DriveListBox lists the drives, which here are the mounted roots; Drive takes a path and selects the drive
// (the longest mounted root) that holds it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
	public class DirListBox : ListBox
	{
		private readonly List<string> m_oPaths = new List<string>();
		private int m_nOpenIndex;
		private string m_strPath = "";

		public event EventHandler Change;

		public DirListBox()
		{
			IntegralHeight = false;
			Path = Directory.GetCurrentDirectory();
		}

		/// <summary>The open folder; setting a missing folder throws IOException.</summary>
		public string Path
		{
			get { return m_strPath; }
			set
			{
				string strPath = System.IO.Path.GetFullPath(value);
				if (!Directory.Exists(strPath))
					throw new IOException("Path not found: " + value);
				bool bChanged = strPath != m_strPath;
				m_strPath = strPath;
				Fill();
				if (bChanged && Change != null)
					Change(this, EventArgs.Empty);
			}
		}

		/// <summary>The entry selected, relative to the open folder (-1).</summary>
		public int DirListIndex
		{
			get { return SelectedIndex < 0 ? -1 : SelectedIndex - m_nOpenIndex - 1; }
		}

		public string DirList(int nIndex)
		{
			return m_oPaths[nIndex + m_nOpenIndex + 1];
		}

		protected override void OnDoubleClick(EventArgs e)
		{
			base.OnDoubleClick(e);
			if (SelectedIndex >= 0)
				Path = m_oPaths[SelectedIndex];
		}

		private void Fill()
		{
			m_oPaths.Clear();
			BeginUpdate();
			Items.Clear();
			List<string> oAncestors = new List<string>();
			for (DirectoryInfo oDir = new DirectoryInfo(m_strPath); oDir != null; oDir = oDir.Parent)
				oAncestors.Insert(0, oDir.FullName);
			for (int i = 0; i < oAncestors.Count; i++)
				Add(oAncestors[i], new string(' ', 2 * i) + (i == 0 ? oAncestors[i] : System.IO.Path.GetFileName(oAncestors[i])));
			m_nOpenIndex = oAncestors.Count - 1;
			string[] astrSubDirs;
			try
			{
				astrSubDirs = Directory.GetDirectories(m_strPath);
			}
			catch (UnauthorizedAccessException)
			{
				astrSubDirs = new string[0];
			}
			Array.Sort(astrSubDirs, StringComparer.OrdinalIgnoreCase);
			foreach (string strSubDir in astrSubDirs)
				Add(strSubDir, new string(' ', 2 * oAncestors.Count) + System.IO.Path.GetFileName(strSubDir));
			EndUpdate();
			SelectedIndex = m_nOpenIndex;
		}

		private void Add(string strPath, string strText)
		{
			m_oPaths.Add(strPath);
			Items.Add(strText);
		}
	}

	public class DriveListBox : ComboBox
	{
		public DriveListBox()
		{
			DropDownStyle = ComboBoxStyle.DropDownList;
			foreach (DriveInfo oDrive in DriveInfo.GetDrives())
				if (Directory.Exists(oDrive.Name))
					Items.Add(oDrive.Name);
			if (Items.Count > 0)
				SelectedIndex = 0;
		}

		/// <summary>The selected drive; setting a path selects the drive that holds it.</summary>
		public string Drive
		{
			get { return Text; }
			set
			{
				string strPath = System.IO.Path.GetFullPath(value);
				int nBest = -1;
				for (int i = 0; i < Items.Count; i++)
				{
					string strRoot = (string)Items[i];
					bool bHolds = strPath.StartsWith(strRoot, StringComparison.OrdinalIgnoreCase) &&
						(strPath.Length == strRoot.Length || strRoot.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) || strPath[strRoot.Length] == System.IO.Path.DirectorySeparatorChar);
					if (bHolds && (nBest < 0 || strRoot.Length > ((string)Items[nBest]).Length))
						nBest = i;
				}
				if (nBest < 0)
					throw new IOException("Device unavailable: " + value);
				SelectedIndex = nBest;
			}
		}
	}
}
