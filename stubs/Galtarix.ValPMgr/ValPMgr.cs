// Stand-in for Galtarix.ValPMgr, the capture product's validation plug-in manager (an outside host
// program): the plug-in contracts, the events and results, and plain holders of the setup and
// runtime data that the host gives a validation plug-in.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Galtarix.ValPMgr
{
    public enum DorvolinValPluginSetupEvent
    {
        DorvolinValCalledByLoad = 0,
        DorvolinValCalledByWarning = 1,
        DorvolinValCalledByError = 2
    }

    public enum DorvolinValPluginRuntimeEvent
    {
        DorvolinValDocLoad = 0,
        DorvolinValConnectionClose = 1,
        DorvolinValPreDocProcess = 2,
        DorvolinValPreFieldProcess = 3,
        DorvolinValPostFieldProcess = 4,
        DorvolinValPostDocProcess = 5,
        DorvolinValScriptFunction = 6
    }

    public enum DorvolinValPluginRuntimeResult
    {
        DorvolinValResultContinue = 0,
        DorvolinValResultError = 1
    }

    public enum DorvolinValPluginRuntimeCaller
    {
        DorvolinValCallerValidation = 0,
        DorvolinValCallerVerification = 1
    }

    public interface IValPluginData
    {
        string CustomStorageString { get; set; }
    }

    public interface IIndexFieldDefinition
    {
        string Name { get; }
    }

    public class IndexFieldDefinition : IIndexFieldDefinition
    {
        public IndexFieldDefinition(string name) { Name = name; }
        public string Name { get; }
    }

    /// <summary>The index fields of the document class; an unknown name throws.</summary>
    public class IndexFieldDefinitions : IEnumerable<IndexFieldDefinition>
    {
        private readonly List<IndexFieldDefinition> m_items = new List<IndexFieldDefinition>();

        public void Add(string name) { m_items.Add(new IndexFieldDefinition(name)); }

        public IIndexFieldDefinition this[string name]
        {
            get
            {
                foreach (IndexFieldDefinition item in m_items)
                    if (item.Name == name) return item;
                throw new KeyNotFoundException("Index field not found: " + name);
            }
        }

        public IEnumerator<IndexFieldDefinition> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public interface IValPluginSetupData : IValPluginData
    {
        IndexFieldDefinitions IndexFieldDefinitions { get; }
        void ReturnMessage(string message);
    }

    /// <summary>What the host hands the plug-in at setup and publish time; messages are kept in order.</summary>
    public class ValPluginSetupData : IValPluginSetupData
    {
        public string CustomStorageString { get; set; }
        public IndexFieldDefinitions IndexFieldDefinitions { get; } = new IndexFieldDefinitions();
        public List<string> Messages { get; } = new List<string>();
        public void ReturnMessage(string message) { Messages.Add(message); }
    }

    public interface IIndexField
    {
        string Value { get; set; }
        int Confidence { get; set; }
    }

    public class IndexField : IIndexField
    {
        public IndexField(string name, string value) { Name = name; Value = value; }
        public string Name { get; }
        public string Value { get; set; }
        public int Confidence { get; set; }
    }

    /// <summary>The document's index field values; an unknown name throws.</summary>
    public class IndexFields : IEnumerable<IndexField>
    {
        private readonly List<IndexField> m_items = new List<IndexField>();

        public IndexField Add(string name, string value)
        {
            IndexField item = new IndexField(name, value);
            m_items.Add(item);
            return item;
        }

        public IIndexField this[string name]
        {
            get
            {
                foreach (IndexField item in m_items)
                    if (item.Name == name) return item;
                throw new KeyNotFoundException("Index field not found: " + name);
            }
        }

        public IEnumerator<IndexField> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>What the host hands the plug-in for each runtime event.</summary>
    public class ValPluginRuntimeData : IValPluginData
    {
        public string Name { get; set; }
        public string IndexFieldName { get; set; }
        public DorvolinValPluginRuntimeCaller Caller { get; set; }
        public string CustomStorageString { get; set; }
        public string ErrorMessage { get; set; }
        public IndexFields IndexFields { get; } = new IndexFields();
    }

    public interface IValPluginSetup
    {
        void SetupEvent(DorvolinValPluginSetupEvent nEventType, ValPluginSetupData oSetupData);
    }

    public interface IValPluginRuntime
    {
        DorvolinValPluginRuntimeResult RuntimeEvent(DorvolinValPluginRuntimeEvent nEventType, ValPluginRuntimeData oRuntimeData);
        string RuntimeScriptEvent(ValPluginRuntimeData oRuntimeData, string strParam);
    }
}
