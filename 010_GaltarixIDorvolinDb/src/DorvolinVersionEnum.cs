/*
 * COM-visible database kinds returned by IDorvolinConnection.Version; values are sparse, so an
 * arbitrary integer may name no member.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("9B62A920-789C-3804-A715-31849FC90150")]
	[ComVisible(true)]
	public enum DorvolinVersionEnum
	{
		Unknown                    = 0,
		Access                     = 1,
		DataSetXML                 = 2,
		SqlServerPre2000           = 1999,
		SqlServer2000              = 2000,
		DB2                        = 3091,
		Oracle                     = 4010		
	}
}
