// Stand-in for Galtarix.BCDBCom, for DBUtil (005): the catalog's batches as rows (table BatchCatalog).
using Galtarix.IKdoLib;

namespace Galtarix.BCDBCom
{
    public class BatchCatalogRow
    {
        public int ExternalBatchID;
        public string BatchName;
        public string ClassName;
        public int ProcessID;
        public int State;
    }

    public partial class BatchCatDBClientClass
    {
        /// <summary>Every batch of the catalog, in the order of its external batch ID.</summary>
        public Galtarix.VBA.Interop.Collection GetBatches()
        {
            Galtarix.VBA.Interop.Collection oRows = new Galtarix.VBA.Interop.Collection();
            KdoRecordset oRs = Query("SELECT ExternalBatchID, BatchName, ClassName, ProcessID, State FROM BatchCatalog ORDER BY ExternalBatchID");
            for (; !oRs.EOF; oRs.MoveNext())
                oRows.Add(new BatchCatalogRow
                {
                    ExternalBatchID = oRs.get_FieldValueLong("ExternalBatchID"),
                    BatchName = oRs.get_FieldValueString("BatchName"),
                    ClassName = oRs.get_FieldValueString("ClassName"),
                    ProcessID = oRs.get_FieldValueLong("ProcessID"),
                    State = oRs.get_FieldValueLong("State")
                });
            oRs.Close();
            return oRows;
        }
    }
}
