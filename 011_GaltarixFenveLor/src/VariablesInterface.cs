/*
 * COM-visible wrappers that forward every call, unchanged, to a same-named implementation loaded
 * at runtime from the matching DorvolinVariables type. VariableInterface creates one inner object
 * when it is constructed and passes every property and method through to it. Its Names getter
 * wraps the inner names collection in a VarNames, which in turn forwards indexing, Count and
 * enumeration. Neither class adds logic of its own, so behaviour, validation and errors all come
 * from the inner implementation.
 */
using System.Runtime.InteropServices;
using System.Collections;
using System;

namespace Galtarix.FenveLor
{
    /// <summary>
    /// A dual interface can be called both late-bound through IDispatch and early-bound through the
    /// vtable. The fixed Guid is how COM identifies it, so registered clients depend on it staying
    /// the same.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("5ACA5F0B-EEDB-4875-8EF0-8CC7E2FF3F05"), ComVisible(true)]
    public interface IVariableInterface
    {
        string StartDelimiter { get; }

        string EndDelimiter { get; }

        string BatchFieldDelimiter { get; }

        string LocalizationID { get; }

        bool IsUniversalLanguage { get; }

        string GetDisplayList(bool bHasBatch, bool bHasDocument, bool bHasBatchFields, bool bHasBatchDef);

        IVarNames Names { get; }

        /// <summary>
        /// The context objects are write-only and typed as object, so COM clients can pass any
        /// automation object. They are handed to the inner implementation unchecked.
        /// </summary>
        object BatchDef { set; }

        object Session { set; }

        object AdminSession { set; }

        object Batch { set; }
        object Document { set; }

        string Value(string strName);
        /// <summary>
        /// ByRef lets the inner call rewrite strText in place, and the caller sees the rewritten
        /// text. The bool carries the inner call's result.
        /// </summary>
        bool Expand(ref string strText);
        bool Validate(string strText, int nSqlType);
        string ExpandMacro(string strMacro);
        string GetDefaultForType(int nSqlType);

        bool TranslateToUniversal(ref string strText);
        bool TranslateToLocal(ref string strText);
        string TranslateMacroToUniversal(string strText);
        string TranslateMacroToLocal(string strText);
        bool TranslateMacroWithDelimitersToUniversal(ref string strText);
        bool TranslateMacroWithDelimitersToLocal(ref string strText);

        void Dispose();

        bool EnableIndexFieldExpansion { set; }
    }

    /// <summary>
    /// With ClassInterfaceType.None, COM clients see only the members of IVariableInterface. The
    /// ProgId is the name those clients create the class by.
    /// </summary>
    [ProgId("Galtarix.FenveLor.Interface")]
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("9FB4A1A4-309B-4105-83AB-8D1C5DB1987E")]
    public class VariableInterface : IVariableInterface
    {
        /// <summary>
        /// Every member delegates to this one instance, created in the constructor and never
        /// replaced.
        /// </summary>
        private Galtarix.IDorvolinVariables.IVariableInterface variableInterface;

        public VariableInterface()
        {
            // Replace changes every occurrence of the text. For example,
            // "Galtarix.FenveLor.VariableInterface, FenveLor, …" becomes
            // "Galtarix.DorvolinVariables.VariableInterface, DorvolinVariables, …", so both the
            // namespace and the assembly name are swapped.
            string typeName = GetType().AssemblyQualifiedName.Replace("FenveLor", "DorvolinVariables");
            Type implementingType = Type.GetType(typeName);

            // If no such type can be loaded, Type.GetType returns null and CreateInstance throws.
            // The created object must implement the DorvolinVariables interface, or the cast
            // throws.
            variableInterface = (Galtarix.IDorvolinVariables.IVariableInterface)Activator.CreateInstance(implementingType);
        }

        public string StartDelimiter { get { return variableInterface.StartDelimiter; } }

        public string EndDelimiter { get { return variableInterface.EndDelimiter; } }

        public string BatchFieldDelimiter { get { return variableInterface.BatchFieldDelimiter; } }

        public string LocalizationID { get { return variableInterface.LocalizationID; } }

        public bool IsUniversalLanguage { get { return variableInterface.IsUniversalLanguage; } }

        public string GetDisplayList(bool bHasBatch, bool bHasDocument, bool bHasBatchFields, bool bHasBatchDef)
        {
            return variableInterface.GetDisplayList(bHasBatch, bHasDocument, bHasBatchFields, bHasBatchDef);
        }

        /// <summary>
        /// A new VarNames wrapper is built around the inner Names value on every read.
        /// </summary>
        public IVarNames Names { get { return new VarNames(variableInterface.Names); } }

        public object BatchDef { set { variableInterface.BatchDef = value; } }

        public object Session { set { variableInterface.Session = value; } }

        public object AdminSession { set { variableInterface.AdminSession = value; } }

        public object Batch { set { variableInterface.Batch = value; } }

        public object Document { set { variableInterface.Document = value; } }

        public string Value(string strName)
        {
            return variableInterface.Value(strName);
        }

        public bool Expand(ref string strText)
        {
            return variableInterface.Expand(ref strText);
        }

        public bool Validate(string strText, int nSqlType)
        {
            return variableInterface.Validate(strText, nSqlType);
        }

        public string ExpandMacro(string strMacro)
        {
            return variableInterface.ExpandMacro(strMacro);
        }

        public string GetDefaultForType(int nSqlType)
        {
            return variableInterface.GetDefaultForType(nSqlType);
        }

        public bool TranslateToUniversal(ref string strText)
        {
            return variableInterface.TranslateToUniversal(ref strText);
        }

        public bool TranslateToLocal(ref string strText)
        {
            return variableInterface.TranslateToLocal(ref strText);
        }

        public string TranslateMacroToUniversal(string strText)
        {
            return variableInterface.TranslateMacroToUniversal(strText);
        }

        public string TranslateMacroToLocal(string strText)
        {
            return variableInterface.TranslateMacroToLocal(strText);
        }

        public bool TranslateMacroWithDelimitersToUniversal(ref string strText)
        {
            return variableInterface.TranslateMacroWithDelimitersToUniversal(ref strText);
        }

        public bool TranslateMacroWithDelimitersToLocal(ref string strText)
        {
            return variableInterface.TranslateMacroWithDelimitersToLocal(ref strText);
        }

        /// <summary>
        /// The inner object must implement IDisposable, because the explicit cast throws otherwise.
        /// </summary>
        public void Dispose()
        {
            ((IDisposable)variableInterface).Dispose();
        }

        public bool EnableIndexFieldExpansion { set { variableInterface.EnableIndexFieldExpansion = value; } }
    }
	
	/// <summary>
	/// Collection class of strings.
	/// </summary>

    [InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("852FDE3C-8C75-4550-9749-07F8FF6CE9B1"), ComVisible(true)]
    public interface IVarNames
    {
        string this[int nIndex] { get; }

        int Count { get; }

        IEnumerator GetEnumerator();
    }
	
	/// <summary>
	/// Collection class of strings.
	/// </summary>
    [ProgId("Galtarix.FenveLor.VarNames")]
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("7570E0F1-0100-4FA7-88C4-E15F51BDDA78")]
    public class VarNames : IVarNames, IEnumerable
    {
        private Galtarix.IDorvolinVariables.IVarNames varNames;

        /// <summary>
        /// This parameterless constructor is the one COM calls. It finds and creates the inner
        /// collection by the same name rewrite as VariableInterface.
        /// </summary>
        public VarNames()
        {
            string typeName = GetType().AssemblyQualifiedName.Replace("FenveLor", "DorvolinVariables");
            Type implementingType = Type.GetType(typeName);

            varNames = (Galtarix.IDorvolinVariables.IVarNames)Activator.CreateInstance(implementingType);
        }

        /// <summary>
        /// This constructor wraps an existing inner collection, as the Names getter does, without
        /// creating a new one.
        /// </summary>
        public VarNames(Galtarix.IDorvolinVariables.IVarNames varNames)
        {
            this.varNames = varNames;
        }

        public string this[int nIndex] { get { return varNames[nIndex]; } }
        public IEnumerator GetEnumerator()
        {
            // The inner collection must also implement IEnumerable for this cast to succeed.
            return ((IEnumerable)varNames).GetEnumerator();
        }

        public int Count { get { return varNames.Count; } }
    }
}
