// Stand-in for Galtarix.AscentCapture.UserInterface.AboutBoxForm: the product's About box for a help topic,
// showing the program's name and version with an OK button.
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace Galtarix.AscentCapture.UserInterface
{
	public class AboutBoxForm : Form
	{
		public AboutBoxForm(int nHelpContextId)
		{
			HelpContextId = nHelpContextId;
			Text = "About";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size(320, 130);
			Assembly oEntry = Assembly.GetEntryAssembly();
			Label oLabel = new Label();
			oLabel.SetBounds(12, 12, 296, 60);
			oLabel.Text = oEntry == null ? "" : oEntry.GetName().Name + "\nVersion " + oEntry.GetName().Version;
			Button oOK = new Button();
			oOK.Text = "OK";
			oOK.DialogResult = DialogResult.OK;
			oOK.SetBounds(233, 95, 75, 23);
			Controls.Add(oLabel);
			Controls.Add(oOK);
			AcceptButton = oOK;
			CancelButton = oOK;
		}

		/// <summary>The help topic the box was opened for.</summary>
		public int HelpContextId { get; private set; }
	}
}
