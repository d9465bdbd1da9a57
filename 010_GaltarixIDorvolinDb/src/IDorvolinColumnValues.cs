/*
 * Dual COM collection of values keyed by table and column, where AddValue2 also takes a lookup
 * value. Format returns a string for a column using a default value and an
 * IDorvolinSQLFormatterHelper; the collection is passed to ExportXml and ImportXml.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("28B6C994-D049-4b94-80A9-2175520EA156")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinColumnValues
	{
		void AddValue(string strTableName, string strColumnName, object oValue);
		void AddValue2(string strTableName, string strColumnName, object oLookupValue, object oValue);
		string Format(string strTable, string strColumnName, object oDefaultValue, IDorvolinSQLFormatterHelper oFormatterHelper);
	}
}
