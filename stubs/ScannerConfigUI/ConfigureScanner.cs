// Stand-in for ScannerConfigUI.dll of the scanner driver software: the ConfigureScanner dialog that adds a
// scanner. OK stores the scanner's name as the driver's scanner (HKCU Software\Galtarix\Condor\1.0\Settings@Scanner).
using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ScannerConfigUI
{
	public class ConfigureScanner : Form
	{
		private const string cm_strSettingsKey = "Software\\Galtarix\\Condor\\1.0\\Settings";

		private readonly Label m_oLabel = new Label();
		private readonly TextBox m_oScanner = new TextBox();
		private readonly Button m_oOK = new Button();
		private readonly Button m_oCancel = new Button();
		private bool m_bRunFromAscent;

		public ConfigureScanner()
		{
			Text = "Configure Scanner";
			ClientSize = new Size(320, 100);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterScreen;

			m_oScanner.Name = "txtScanner";
			m_oOK.Name = "btnOK";
			m_oLabel.Text = "Scanner:";
			m_oLabel.Location = new Point(12, 15);
			m_oLabel.Size = new Size(70, 20);
			m_oScanner.Location = new Point(85, 12);
			m_oScanner.Size = new Size(220, 20);
			using (RegistryKey oKey = Registry.CurrentUser.OpenSubKey(cm_strSettingsKey))
			{
				m_oScanner.Text = (oKey == null) ? "" : Convert.ToString(oKey.GetValue("Scanner", ""));
			}

			m_oOK.Text = "OK";
			m_oOK.Location = new Point(149, 60);
			m_oOK.Size = new Size(75, 25);
			m_oOK.Click += OnOK;
			m_oCancel.Text = "Cancel";
			m_oCancel.Location = new Point(230, 60);
			m_oCancel.Size = new Size(75, 25);
			m_oCancel.DialogResult = DialogResult.Cancel;

			Controls.AddRange(new Control[] { m_oLabel, m_oScanner, m_oOK, m_oCancel });
			AcceptButton = m_oOK;
			CancelButton = m_oCancel;
		}

		// Started from the capture product: the dialog only adds a scanner.
		public bool RunFromAscent
		{
			get { return m_bRunFromAscent; }
			set
			{
				m_bRunFromAscent = value;
				Text = value ? "Add Scanner" : "Configure Scanner";
			}
		}

		private void OnOK(object sender, EventArgs e)
		{
			if (m_oScanner.Text.Trim().Length == 0)
			{
				m_oScanner.Focus();
				return;
			}
			using (RegistryKey oKey = Registry.CurrentUser.CreateSubKey(cm_strSettingsKey))
			{
				oKey.SetValue("Scanner", m_oScanner.Text.Trim());
			}
			DialogResult = DialogResult.OK;
		}
	}
}
