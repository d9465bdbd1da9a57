// Stand-in for Galtarix.VBA.Interop's Collection: VBA's collection, enumerated in the order added.
using System.Collections;
using System.Collections.Generic;

namespace Galtarix.VBA.Interop
{
	public class Collection : IEnumerable
	{
		private readonly List<object> m_oItems = new List<object>();

		public void Add(object oItem)
		{
			m_oItems.Add(oItem);
		}

		public IEnumerator GetEnumerator()
		{
			return m_oItems.GetEnumerator();
		}
	}
}
