// Stand-in for Galtarix.VBA.Interop's Collection: VBA's collection, items numbered from 1 and optionally keyed,
// enumerated in the order added.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Galtarix.VBA.Interop
{
	public class Collection : IEnumerable
	{
		private readonly List<object> m_oItems = new List<object>();
		private readonly Dictionary<string, object> m_oKeys = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		public void Add(object oItem)
		{
			m_oItems.Add(oItem);
		}

		public void Add(object oItem, string strKey)
		{
			m_oKeys.Add(strKey, oItem);
			m_oItems.Add(oItem);
		}

		public int Count()
		{
			return m_oItems.Count;
		}

		/// <summary>The item at a position from 1, or with a key.</summary>
		public object Item(object oIndex)
		{
			string strKey = oIndex as string;
			return strKey != null ? m_oKeys[strKey] : m_oItems[Convert.ToInt32(oIndex) - 1];
		}

		public IEnumerator GetEnumerator()
		{
			return m_oItems.GetEnumerator();
		}
	}
}
