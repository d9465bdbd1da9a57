// Stand-in for SQLDMO (SQL Server's distributed management objects, a COM library): Application lists the SQL
// Servers the network announces. No SQL Server announces itself here, so the list is empty.
using System.Collections;
using System.Collections.Generic;

namespace SQLDMO
{
	public class NameList : IEnumerable
	{
		private readonly List<string> m_oNames;

		internal NameList(List<string> oNames)
		{
			m_oNames = oNames;
		}

		public IEnumerator GetEnumerator()
		{
			return m_oNames.GetEnumerator();
		}
	}

	public class Application
	{
		public NameList ListAvailableSQLServers()
		{
			return new NameList(new List<string>());
		}
	}
}
