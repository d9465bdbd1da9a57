/*
 * Dual COM helper supplied by IDorvolinConnection.FormatterHelper and passed to
 * IDorvolinColumnValues.Format; each method maps a date, boolean, string, GUID or column name to a
 * formatted string.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("5EA07F56-0EC6-4557-A0C7-465E7F77608D")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	[ComVisible(true)]
	public interface IDorvolinSQLFormatterHelper
	{
		string DateFormat(string strDateValue);
		string BooleanFormat(bool bValue);
		string StringFormat(string strValue);
		string FormatColumnName(string strColumnName);
		string ReplaceSingleQuotes(string strValue);
		string GuidFormat(string strValue);
	}
}
