/*
 * Dual COM description of one table's constraint: its table name, a set of columns tested with
 * HasColumn, and primary key columns returned as a string array.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.IDorvolinDb
{
	[Guid("67AC2C8C-04DE-47a9-8D57-3262B58ABC96")]
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IDorvolinTableConstraint
	{
		void AddColumn(string strColumnName);
		bool HasColumn(string strColumnName);
		string TableName
		{
			get;
			set;
		}
		void AddPrimaryKeyColumn(string strPrimaryKeyColumnName);
		string[] GetPrimaryKeyColumns();
	}
}
