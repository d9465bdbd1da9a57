/*
 * Builds a fixed-size dialog in code and reuses it for loading, saving and deleting a scanner
 * profile. Each Show*Dialog call goes through ShowFor, which sets the mode, title and button text,
 * refills the list from the *.ini files of ProfileFolder, decoded with
 * FileNameConverter.OriginalName, and preselects SelectedProfile. OnOK is reached by the button,
 * Enter or a double-click. It takes the name from the text box when saving and from the list
 * otherwise, and closes with OK only when that name is not empty. Callers set the three properties
 * before showing the dialog and read SelectedProfile afterwards.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: The load, save and delete scanner profile dialog of a scan source. It lists the profiles (*.ini) of
	// ProfileFolder by their original names; SelectedProfile is the original name chosen (or typed, to save).
	//********************************************************************************************************************
	internal class ProfileMgrForm : Form
	{
		private const string cm_strProfileFileSearchPattern	= "*.ini";
		/// <summary>
		/// A file of this name is skipped when the list is filled; the comparison ignores case.
		/// </summary>
		private const string cm_strImageProfileName			= "__ImageAddress__.ini";

		private enum DialogMode { Load, Save, Delete }

		private readonly Label lblSourceCaption = new Label();
		private readonly Label lblSource = new Label();
		private readonly Label lblProfiles = new Label();
		private readonly ListBox lstProfiles = new ListBox();
		private readonly Label lblProfileName = new Label();
		private readonly TextBox txtProfileName = new TextBox();
		private readonly Button btnOK = new Button();
		private readonly Button btnCancel = new Button();

		private DialogMode m_eMode;

		public ProfileMgrForm()
		{
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(360, 300);

			lblSourceCaption.Name = "lblSourceCaption";
			lblSourceCaption.Text = ScanSourceResources.ScanSourceLabel;
			lblSourceCaption.Location = new Point(12, 12);
			lblSourceCaption.Size = new Size(90, 20);
			lblSource.Name = "lblSource";
			lblSource.Location = new Point(105, 12);
			lblSource.Size = new Size(243, 20);

			lblProfiles.Name = "lblProfiles";
			lblProfiles.Text = ScanSourceResources.ProfilesLabel;
			lblProfiles.Location = new Point(12, 40);
			lblProfiles.Size = new Size(336, 18);
			lstProfiles.Name = "lstProfiles";
			lstProfiles.Location = new Point(12, 60);
			lstProfiles.Size = new Size(336, 160);
			lstProfiles.Sorted = true;
			// Picking a list item copies its name into the text box, so in Save mode an existing
			// name can be picked and then edited.
			lstProfiles.SelectedIndexChanged += (s, e) => { if (lstProfiles.SelectedItem != null) txtProfileName.Text = (string)lstProfiles.SelectedItem; };
			// A double-click acts like the OK button; in Save mode it uses the text box, which the
			// selection has just filled.
			lstProfiles.DoubleClick += (s, e) => OnOK(s, e);

			lblProfileName.Name = "lblProfileName";
			lblProfileName.Text = ScanSourceResources.ProfileNameLabel;
			lblProfileName.Location = new Point(12, 232);
			lblProfileName.Size = new Size(90, 20);
			txtProfileName.Name = "txtProfileName";
			txtProfileName.Location = new Point(105, 229);
			txtProfileName.Size = new Size(243, 20);

			btnOK.Name = "btnOK";
			btnOK.Location = new Point(192, 263);
			btnOK.Size = new Size(75, 25);
			btnOK.Click += OnOK;
			btnCancel.Name = "btnCancel";
			btnCancel.Text = ScanSourceResources.CancelButton;
			btnCancel.Location = new Point(273, 263);
			btnCancel.Size = new Size(75, 25);
			// Cancel closes the modal dialog through its DialogResult alone. btnOK has no
			// DialogResult, so OnOK must set one to close the dialog.
			btnCancel.DialogResult = DialogResult.Cancel;

			Controls.AddRange(new Control[] { lblSourceCaption, lblSource, lblProfiles, lstProfiles, lblProfileName, txtProfileName, btnOK, btnCancel });
			AcceptButton = btnOK;
			CancelButton = btnCancel;
		}

		// The scan source's name, as shown.
		public string CurrentSource { get; set; }

		// The local profile folder of the scan source.
		public string ProfileFolder { get; set; }

		// The profile's original (not file safe) name.
		public string SelectedProfile { get; set; }

		public DialogResult ShowLoadDialog()
		{
			return ShowFor(DialogMode.Load, ScanSourceResources.LoadProfileTitle, ScanSourceResources.LoadButton);
		}

		public DialogResult ShowSaveDialog()
		{
			return ShowFor(DialogMode.Save, ScanSourceResources.SaveProfileTitle, ScanSourceResources.SaveButton);
		}

		public DialogResult ShowDeleteDialog()
		{
			return ShowFor(DialogMode.Delete, ScanSourceResources.DeleteProfileTitle, ScanSourceResources.DeleteButton);
		}

		private DialogResult ShowFor(DialogMode eMode, string strTitle, string strButton)
		{
			m_eMode = eMode;
			Text = strTitle;
			btnOK.Text = strButton;
			lblSource.Text = CurrentSource;
			// The name can be typed only when saving; in Load and Delete it must come from the
			// list.
			txtProfileName.ReadOnly = (eMode != DialogMode.Save);

			lstProfiles.Items.Clear();
			foreach (string strProfile in GetProfiles())
			{
				lstProfiles.Items.Add(strProfile);
			}
			txtProfileName.Text = SelectedProfile ?? "";
			// FindStringExact matches without regard to case. When the name is not listed, the
			// text box still shows it but no item is selected, so OK in Load or Delete mode does
			// nothing until an item is picked.
			int nSelected = string.IsNullOrEmpty(SelectedProfile) ? -1 : lstProfiles.FindStringExact(SelectedProfile);
			if (nSelected >= 0)
				lstProfiles.SelectedIndex = nSelected;

			return ShowDialog();
		}

		// The original names of the profiles in ProfileFolder, without the image address profile.
		private List<string> GetProfiles()
		{
			List<string> aProfiles = new List<string>();
			if (!string.IsNullOrEmpty(ProfileFolder) && Directory.Exists(ProfileFolder))
			{
				foreach (string strFile in Directory.GetFiles(ProfileFolder, cm_strProfileFileSearchPattern))
				{
					string strFileName = Path.GetFileName(strFile);
					if (string.Compare(cm_strImageProfileName, strFileName, true) != 0)
						aProfiles.Add(FileNameConverter.OriginalName(Path.GetFileNameWithoutExtension(strFileName)));
				}
			}
			return aProfiles;
		}

		private void OnOK(object sender, EventArgs e)
		{
			string strName;
			if (m_eMode == DialogMode.Save)
				strName = txtProfileName.Text.Trim();
			else
				strName = (string)lstProfiles.SelectedItem;

			// An empty name leaves DialogResult unset, so the dialog stays open. For example, a
			// Save name of only spaces trims to "".
			if (string.IsNullOrEmpty(strName))
			{
				return;
			}

			// This is the decoded name shown in the list or typed by the user, not the file-safe
			// file name.
			SelectedProfile = strName;
			DialogResult = DialogResult.OK;
		}
	}
}
