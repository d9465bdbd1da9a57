// Stand-in for Microsoft.VisualBasic.Compatibility.VB6.PanelArray (not in Mono): the designer's control array of
// panels, which numbers its panels by SetIndex.
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
	public class PanelArray : Component, ISupportInitialize
	{
		private readonly Dictionary<short, Panel> m_oPanels = new Dictionary<short, Panel>();

		public PanelArray(IContainer oContainer)
		{
			oContainer.Add(this);
		}

		public void SetIndex(Panel oPanel, short nIndex)
		{
			m_oPanels[nIndex] = oPanel;
		}

		public void BeginInit()
		{
		}

		public void EndInit()
		{
		}
	}
}
