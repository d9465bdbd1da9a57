// Stand-in for Galtarix.AscentCaptureAdminMod, the administration module's COM object model
// (the application with its document and folder classes, field types, recognition profiles).
// Plain holders of the values the host example or a test gives them; a collection is indexed
// by name like the COM collection (a missing name throws).
using System;
using System.Collections.ObjectModel;

namespace Galtarix.AscentCaptureAdminMod
{
    public class AdminApplication
    {
        public NamedItems<DocumentClass> DocumentClasses { get; } = new NamedItems<DocumentClass>();
        public NamedItems<FolderClass> FolderClasses { get; } = new NamedItems<FolderClass>();
        public NamedItems<RecognitionProf> RecognitionProfs { get; } = new NamedItems<RecognitionProf>();
        public NamedItems<FieldType> FieldTypes { get; } = new NamedItems<FieldType>();
    }

    public interface INamedItem
    {
        string Name { get; }
    }

    public class NamedItems<T> : Collection<T> where T : INamedItem
    {
        public T this[string name]
        {
            get
            {
                foreach (T item in this)
                {
                    if (string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)) return item;
                }
                throw new ArgumentException("No item named '" + name + "'.");
            }
        }
    }

    public class DocumentClass : INamedItem
    {
        public string Name { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public class FolderClass : INamedItem
    {
        public string Name { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public class IndexField : INamedItem
    {
        public string Name { get; set; }
    }

    public class IndexFields : NamedItems<IndexField> { }

    public class FieldType : INamedItem
    {
        public string Name { get; set; }
    }

    public class RecognitionProf : INamedItem
    {
        public string Name { get; set; }
    }

    /// <summary>A batch class as the administration module defines it (name and batch field names).</summary>
    public class BatchClass : INamedItem
    {
        public string Name { get; set; }
        public Collection<string> BatchFieldNames { get; } = new Collection<string>();
    }
}
