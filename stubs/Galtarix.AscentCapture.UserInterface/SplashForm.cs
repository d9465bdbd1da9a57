// Stand-in for Galtarix.AscentCapture.UserInterface.SplashForm: the product's splash screen, a borderless
// window with the program's name and version that closes itself after a few seconds unless EnableAutoClose
// is turned off.
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace Galtarix.AscentCapture.UserInterface
{
	public class SplashForm : Form
	{
		private readonly Timer m_oTimer = new Timer();

		public SplashForm()
		{
			FormBorderStyle = FormBorderStyle.None;
			StartPosition = FormStartPosition.CenterScreen;
			ShowInTaskbar = false;
			TopMost = true;
			Size = new Size(400, 200);
			BackColor = Color.White;
			Label oLabel = new Label();
			oLabel.Dock = DockStyle.Fill;
			oLabel.TextAlign = ContentAlignment.MiddleCenter;
			oLabel.Font = new Font(FontFamily.GenericSansSerif, 14f);
			Assembly oEntry = Assembly.GetEntryAssembly();
			oLabel.Text = oEntry == null ? "" : oEntry.GetName().Name + Environment.NewLine + "Version " + oEntry.GetName().Version;
			Controls.Add(oLabel);
			EnableAutoClose = true;
			m_oTimer.Interval = 3000;
			m_oTimer.Tick += delegate { m_oTimer.Stop(); if (EnableAutoClose) Close(); };
		}

		/// <summary>Whether the splash closes itself 3 seconds after it is shown.</summary>
		public bool EnableAutoClose { get; set; }

		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			m_oTimer.Start();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				m_oTimer.Dispose();
			base.Dispose(disposing);
		}
	}
}
