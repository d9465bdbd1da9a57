/*
 * Dual COM cursor returned by the connection's GetDataReader methods; fields of the current row
 * are addressed by integer index for name, value and DorvolinDbDataTypeEnum type.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("A84C0FC7-85E4-4128-9B83-B726028B9D33")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinDataReader
	{
		bool IsEOF();
		int GetFieldCount();
		string GetFieldName(int nField);
		object GetFieldValue(int nField);
		bool MoveNextRow();
		void CloseReader();
		DorvolinDbDataTypeEnum GetFieldDataType(int nField);
	}
}
