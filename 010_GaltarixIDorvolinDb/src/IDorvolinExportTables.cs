/*
 * Dual COM collection of export tables and WHERE conditions passed to ExportXml; AddTable appends
 * an entry, while InsertTable places it at an index, each with optional order-by columns.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("00116D52-01E7-4fdb-83F4-6A59C9EB3740")]
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IDorvolinExportTables
	{
		void AddWhereCondition(string strWhereCondition);
		void AddTable(string strTable, string strColumns);
		void AddTable(string strTable, string strColumns, string strOrderByColumns);
		void InsertTable(Int32 nIndex, string strTable, string strColumns);
		void InsertTable(Int32 nIndex, string strTable, string strColumns, string strOrderByColumns);
		string FormatExportStatement(IDorvolinExportTable oExportTable);
	}
}
