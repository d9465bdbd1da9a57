/*
 * COM-visible set of connection kinds with sparse values, so an integer cast from a caller may
 * match no named member; zero is Unknown.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("BC6AEF5B-4B54-308B-837F-7266DDE2DCF5")]
	[ComVisible(true)]
	public enum DorvolinConnectionTypeEnum
	{
      Unknown                  = 0,
	   DAOAccess                = 1001,
		ADOAccess                = 2001,
		ADOSqlServer             = 2002,
		DataSetXML               = 2003,
		AdoNetDb2                = 2004,
		AdoNetOracle             = 2005 
   }
}
