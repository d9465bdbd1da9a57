/*
 * Data types exchanged through COM for reader fields and parameters, numbered 0 to 26 without
 * gaps. IDorvolinDataReader.GetFieldDataType reports a field's type with it, and DorvolinParameter
 * carries one. The zero member NoError is what an unassigned DorvolinParameter.DataType holds,
 * because enum fields default to 0.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("BD3D35BF-55E7-49c3-B288-C2BC51AEEF91"),
	 ComVisible(true)]
	public enum DorvolinDbDataTypeEnum
	{
		NoError                  = 0,
		AutoNumber               = 1,
		SharedAutoNumber         = 2,
		MaxIdAutoNumber          = 3,
		Boolean                  = 4,
		Int8                     = 5,
		Int16                    = 6,
		Int32                    = 7,
		Int64                    = 8,
		Single                   = 9,
		Double                   = 10,
		VarChar                  = 11,
		DateTime                 = 12,
		Blob                     = 13,
		Memo                     = 14,
		FieldMemo                = 15,
		NoteMemo                 = 16,
		Table                    = 17,
		SetupAutoNumber          = 18,
		BatchAutoNumber          = 19,
		BatchID                  = 20,
		Signature                = 21,
		ExtMemo                  = 22,
		UniqueIdentifier         = 23,
		Shadowed                 = 24,
		Sid                      = 25,
		GenerateGUID             = 26
	}
}
