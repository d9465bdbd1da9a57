// Stand-in for ADODB (the COM interop of Microsoft ActiveX Data Objects): the connection, schema
// recordset and field members that DbValPlugin uses to list aliases. ADO reaches a database through
// an OLE DB provider, and there is none on this platform: Open fails as ADO does when the provider
// is missing (the caller then keeps its list without aliases).
using System;
using System.Collections;
using System.Data;
using System.Runtime.InteropServices;

namespace ADODB
{
    public enum SchemaEnum
    {
        adSchemaTables = 20,
        adSchemaViews = 23
    }

    public interface Connection
    {
        string ConnectionString { get; set; }
        void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1);
        void Close();
        Recordset OpenSchema(SchemaEnum Schema, object Restrictions, object SchemaID);
    }

    public class ConnectionClass : Connection
    {
        private const int adErrProviderNotFound = unchecked((int)0x800A0E7A);
        private bool m_bOpen;

        public string ConnectionString { get; set; }

        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            throw new COMException("Provider cannot be found. It may not be properly installed.", adErrProviderNotFound);
        }

        public void Close()
        {
            if (!m_bOpen) throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
            m_bOpen = false;
        }

        public Recordset OpenSchema(SchemaEnum Schema, object Restrictions, object SchemaID)
        {
            throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
        }
    }

    /// <summary>A forward reading cursor over the rows of a table.</summary>
    public class Recordset
    {
        private readonly DataTable m_oTable;
        private int m_nRow;

        public Recordset(DataTable oTable) { m_oTable = oTable; }

        public bool EOF { get { return m_nRow >= m_oTable.Rows.Count; } }
        public void MoveFirst() { m_nRow = 0; }
        public void MoveNext() { m_nRow++; }
        public Fields Fields { get { return new Fields(m_oTable.Rows[m_nRow]); } }
    }

    public class Fields : IEnumerable
    {
        private readonly DataRow m_oRow;
        public Fields(DataRow oRow) { m_oRow = oRow; }
        public Field this[object Index] { get { return new Field(m_oRow, Convert.ToString(Index)); } }
        public IEnumerator GetEnumerator()
        {
            foreach (DataColumn oColumn in m_oRow.Table.Columns) yield return new Field(m_oRow, oColumn.ColumnName);
        }
    }

    public class Field
    {
        private readonly DataRow m_oRow;
        public Field(DataRow oRow, string strName) { m_oRow = oRow; Name = strName; }
        public string Name { get; }
        public object Value { get { return m_oRow[Name]; } }
    }
}
