/*
 * Dual COM list of parameters for stored procedures and functions. Add requires the concrete
 * DorvolinParameter class, while lookup by index or by name returns the interface.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("BB72F7AB-70AC-4d3d-8153-4D8E25B2A1C3")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinParameterList
	{
		int Count
		{
			get;
		}
		void Add(DorvolinParameter oParameter);
		IDorvolinParameter this[int nIndex]
		{
			get;
		}
		IDorvolinParameter GetParameter(string strName);
		bool HasOutParameter
		{
			get;
		}

		int TransactionCacheSize
		{
			get;
		}

	}
}
