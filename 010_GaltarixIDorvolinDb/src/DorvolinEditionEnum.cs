/*
 * COM-visible server editions with sparse values, returned by IDorvolinWorkspace.GetServerEdition
 * and IDorvolinConnection.Edition; zero is Unknown.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("52BE8460-D1DC-359E-9FBF-992C2870E63D"),
	 ComVisible(true)]
	public enum DorvolinEditionEnum
	{
		Unknown                  = 0,
		SqlServerDesktop         = 1001,
		SqlServerDeveloper       = 1002,
		SqlServerStandard        = 1003,
		SqlServerEnterprise      = 1004,
		DB2                      = 2001,
		Oracle                   = 3001		
	}
}
