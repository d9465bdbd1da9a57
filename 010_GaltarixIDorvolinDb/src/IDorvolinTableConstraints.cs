/*
 * Dual COM collection of IDorvolinTableConstraint entries looked up by name, passed to ImportXml
 * together with the column values.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("A37E67E8-8F71-473d-A407-F7A368650A6F")]
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IDorvolinTableConstraints
	{
		Int32 Count
		{
			get;
		}
		void Add(IDorvolinTableConstraint oTableConstraint);
		IDorvolinTableConstraint GetTableConstraint(string strName);
	}
}
