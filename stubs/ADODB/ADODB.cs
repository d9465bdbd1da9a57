// Stand-in for ADODB (the COM interop of Microsoft ActiveX Data Objects): the connection, schema
// recordset and field members that DbValPlugin uses to list aliases. ADO reaches a database through
// an OLE DB provider, and there is none on this platform: Open fails as ADO does when the provider
// is missing (the caller then keeps its list without aliases).
using System;
using System.Collections;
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
        private const int adErrObjectClosed = unchecked((int)0x800A0E78);

        public string ConnectionString { get; set; }

        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            throw new COMException("Provider cannot be found. It may not be properly installed.", adErrProviderNotFound);
        }

        public void Close()
        {
            throw new COMException("Operation is not allowed when the object is closed.", adErrObjectClosed);
        }

        public Recordset OpenSchema(SchemaEnum Schema, object Restrictions, object SchemaID)
        {
            throw new COMException("Operation is not allowed when the object is closed.", adErrObjectClosed);
        }
    }

    /// <summary>A forward reading cursor over the rows of a schema (never made here: no connection opens).</summary>
    public interface Recordset
    {
        bool EOF { get; }
        void MoveFirst();
        void MoveNext();
        Fields Fields { get; }
    }

    public interface Fields : IEnumerable
    {
        Field this[object Index] { get; }
    }

    public interface Field
    {
        string Name { get; }
        object Value { get; }
    }
}
