/*
 * Read-only description of one table to export: its name, columns and ordering columns.
 */
namespace Galtarix.IDorvolinDb
{
	public interface IDorvolinExportTable
	{
		string TableName
		{
			get;
		}
		string Columns
		{
			get;
		}
		string OrderByColumns
		{
			get;
		}

	}
}
