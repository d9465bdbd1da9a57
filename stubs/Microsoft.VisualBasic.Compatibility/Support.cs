// Stand-in for Microsoft.VisualBasic.Compatibility.VB6.Support (not in Mono): SetCancel and SetDefault make a
// button the Cancel or default (Accept) button of its form, as VB6's Cancel and Default properties did.
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
	[StandardModule]
	public static class Support
	{
		public static void SetCancel(Button oButton, bool bValue)
		{
			Form oForm = oButton.FindForm();
			if (oForm == null)
				return;
			if (bValue)
				oForm.CancelButton = oButton;
			else if (oForm.CancelButton == oButton)
				oForm.CancelButton = null;
		}

		public static void SetDefault(Button oButton, bool bValue)
		{
			Form oForm = oButton.FindForm();
			if (oForm == null)
				return;
			if (bValue)
				oForm.AcceptButton = oButton;
			else if (oForm.AcceptButton == oButton)
				oForm.AcceptButton = null;
		}
	}
}
