// Stand-in for Galtarix.ReleaseLib, the release host's type library (the export connector's setup object
// model): only the types that 017's setup utilities name. ReleaseSetupData is the setup object the host
// hands the connector (017 only stores it); the enums are the link source and index field types.
namespace Galtarix.ReleaseLib
{
    /// <summary>The release setup object of the host (a plain holder here).</summary>
    public class ReleaseSetupData
    {
    }

    /// <summary>Where a link takes its value from.</summary>
    public enum DorvolinLinkSourceType
    {
    }

    /// <summary>Data type of an index field.</summary>
    public enum DorvolinIndexFieldType
    {
        DorvolinIndexFieldTypeChar,
        DorvolinIndexFieldTypeSmallInt,
        DorvolinIndexFieldTypeDate,
        DorvolinIndexFieldTypeNumeric,
        DorvolinIndexFieldTypeDouble,
        DorvolinIndexFieldTypeInteger,
        DorvolinIndexFieldTypeFloat,
        DorvolinIndexFieldTypeVarChar,
        DorvolinIndexFieldTypeTime
    }
}
