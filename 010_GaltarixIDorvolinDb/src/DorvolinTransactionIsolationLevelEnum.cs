/*
 * COM-visible transaction isolation levels, ordered 0 to 3 from ReadUncommitted to Serializable.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("BAFF347E-336F-400e-BDA1-7960827A0A58"),
	 ComVisible(true)]
	public enum DorvolinTransactionIsolationLevelEnum
	{
		ReadUncommitted              = 0,
		ReadCommitted                = 1,
		RepeatableRead               = 2,
		Serializable                 = 3
	}
}
