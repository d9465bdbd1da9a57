// Stand-in for Galtarix.IDorvolinVariables, the interfaces of the variable library
// (Galtarix.DorvolinVariables) that Galtarix.FenveLor forwards to, member for member as FenveLor mirrors them.
namespace Galtarix.IDorvolinVariables
{
    public interface IVariableInterface
    {
        string StartDelimiter { get; }
        string EndDelimiter { get; }
        string BatchFieldDelimiter { get; }
        string LocalizationID { get; }
        bool IsUniversalLanguage { get; }

        string GetDisplayList(bool bHasBatch, bool bHasDocument, bool bHasBatchFields, bool bHasBatchDef);

        IVarNames Names { get; }

        object BatchDef { set; }
        object Session { set; }
        object AdminSession { set; }
        object Batch { set; }
        object Document { set; }

        string Value(string strName);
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

    public interface IVarNames
    {
        string this[int nIndex] { get; }
        int Count { get; }
    }
}
