// Stand-in for Galtarix.AscentCaptureModule, the capture runtime modules' COM object model
// (batch, documents, folders, index fields, tables, batch fields, the runtime session).
// Plain holders of the values the host example or a test gives them; collections are
// looked up by name like the COM collections (a missing name throws).
using System;
using System.Collections;
using System.Collections.ObjectModel;

namespace Galtarix.AscentCaptureModule
{
    public class Batch
    {
        public string Name { get; set; }
        public string BatchClassName { get; set; }
        public string Description { get; set; }
        public DateTime CreationDate { get; set; }
        public BatchFields BatchFields { get; } = new BatchFields();
    }

    public class Document
    {
        public Batch Batch { get; set; }
        public int ID { get; set; }
        public string DocumentClassName { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public class Folder
    {
        public Batch Batch { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public class IndexField
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string TypeName { get; set; }
        public object Table { get; set; }
    }

    public class BatchField
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public class Table
    {
        public string Name { get; set; }
        public TableRows TableRows { get; } = new TableRows();
    }

    public class TableRow
    {
        public long RowNumber { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public class TableRows : Collection<TableRow> { }

    public class IndexFields : Collection<IndexField>
    {
        /// <summary>Item by name (string) or by 1-based position (int), as the COM collection.</summary>
        public object this[object index]
        {
            get { return index is string ? (object)Find(this, (string)index, f => f.Name) : this[Convert.ToInt32(index) - 1]; }
        }

        internal static T Find<T>(Collection<T> items, string name, Func<T, string> nameOf)
        {
            foreach (T item in items)
            {
                if (string.Equals(nameOf(item), name, StringComparison.OrdinalIgnoreCase)) return item;
            }
            throw new ArgumentException("No item named '" + name + "'.");
        }
    }

    public class BatchFields : Collection<BatchField>
    {
        public BatchField this[string name] { get { return IndexFields.Find(this, name, f => f.Name); } }
    }

    /// <summary>The runtime session of a capture module.</summary>
    public class RuntimeSession
    {
        public string StationID { get; set; }
        public string UserID { get; set; }
        public string UserName { get; set; }
    }
}
