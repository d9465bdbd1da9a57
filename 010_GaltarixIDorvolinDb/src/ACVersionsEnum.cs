/*
 * COM-visible list of version identifiers, numbered 0 to 11 without gaps, with Unknown as the zero
 * default.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{ 
	[Guid("AC890500-EE52-31B9-8E3E-F142836B517B"),
		ComVisible(true)]
	public enum ACVersionsEnum
	{
		Unknown = 0,
		v3_x = 1,
		v4_x = 2,
		v5_0 = 3,
		v5_01 = 4,
		v5_5x = 5,
		v6_x = 6,
		v6_10 = 7,
		v7_0 = 8,
		v7_5 = 9,
		v8_0 = 10,
		v9_0 = 11
	}
}
