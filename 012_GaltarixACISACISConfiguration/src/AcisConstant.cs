/*
 * Holds the ACIS configuration's table names and, for each column, a Field pairing the column name
 * with the value a new record starts with. The private constructor leaves only static members to
 * use. Helpers create new record IDs, give the "not set" value of each data type and read date
 * columns, where null, DBNull and empty strings all become DateTime.MinValue, the same value
 * GetNullValue gives for DATETIME.
 */
using System;
using System.Globalization;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// The ACIS configuration's table fields (names as in database/acis.sql) with their default values,
    /// and the helpers the records use to read and write them.
    /// </summary>
    public sealed class AcisConstant
    {
        /// <summary>A table field: its column name and the value a new record starts with.</summary>
        public sealed class Field
        {
            /// <summary>
            /// Both values are readonly, so a Field never changes after creation and can be shared
            /// as a static.
            /// </summary>
            private readonly string m_strFieldName;
            private readonly object m_oDefaultValue;

            /// <summary>
            /// Internal, so only this assembly defines fields; other code reads the ones below.
            /// </summary>
            internal Field(string strFieldName, object oDefaultValue)
            {
                m_strFieldName = strFieldName;
                m_oDefaultValue = oDefaultValue;
            }

            public string FieldName
            {
                get { return m_strFieldName; }
            }

            public object DefaultValue
            {
                get { return m_oDefaultValue; }
            }
        }

        /// <summary>
        /// GetNullValue treats every type other than DATETIME and INTEGER as a string.
        /// </summary>
        public enum DataTypeT
        {
            INTEGER,
            STRING,
            DATETIME
        }

        /// <summary>
        /// No instances: every member is static or constant.
        /// </summary>
        private AcisConstant()
        {
        }

        #region Tables

        /// <summary>
        /// Table names, used together with the field names below.
        /// </summary>
        public const string Profile_Table = "AcisProfile";
        public const string Module_Table = "AcisProfileModule";
        public const string BatchClass_Table = "AcisProfileBatchClass";
        public const string License_Table = "AcisProfileLicense";
        public const string VolLicenseLimit_Table = "AcisProfileVolLicenseLimit";
        public const string SitePriority_Table = "AcisSitePriority";
        public const string Site_Table = "AcisRemoteSite";

        #endregion

        #region Fields

        // Polling intervals are in seconds; -1 switches scheduled polling or retries off.
        public static readonly Field Profile_Fld_ProfileID = new Field("ProfileID", "");
        /// <summary>
        /// DefaultValue is an object, and its boxed type differs by field: string, int, bool or
        /// DateTime, as given here.
        /// </summary>
        public static readonly Field Profile_Fld_Name = new Field("Name", "");
        public static readonly Field Profile_Fld_Revision = new Field("Revision", 0);
        /// <summary>
        /// Stored as the int value of ProfileEnum.NonSystem, not as the enum itself.
        /// </summary>
        public static readonly Field Profile_Fld_SystemProfile = new Field("SystemProfile", (int)ProfileEnum.NonSystem);
        public static readonly Field Profile_Fld_AllBatchClasses = new Field("AllBatchClasses", false);
        public static readonly Field Profile_Fld_RescanLocation = new Field("RescanLocation", 0);
        public static readonly Field Profile_Fld_RetainImages = new Field("RetainImages", true);
        public static readonly Field Profile_Fld_CentralControl = new Field("CentralControl", false);
        /// <summary>
        /// DateTime.MinValue equals GetNullValue(DATETIME), so a new profile's polling start reads
        /// as not set.
        /// </summary>
        public static readonly Field Profile_Fld_RSAPollingStart = new Field("RSAPollingStart", DateTime.MinValue);
        public static readonly Field Profile_Fld_RSAPollingInterval = new Field("RSAPollingInterval", -1);
        public static readonly Field Profile_Fld_RSARetryUpto = new Field("RSARetryUpto", -1);
        /// <summary>
        /// 600 seconds, that is ten minutes between retries.
        /// </summary>
        public static readonly Field Profile_Fld_RSARetryInterval = new Field("RSARetryInterval", 600);
        /// <summary>
        /// 300 seconds is five minutes; the interactive interval below is 30 seconds.
        /// </summary>
        public static readonly Field Profile_Fld_RSAStatusPollingInterval = new Field("RSAStatusPollingInterval", 300);
        public static readonly Field Profile_Fld_InteractivePollingInterval = new Field("InteractivePollingInterval", 30);

        /// <summary>
        /// String ID columns start empty, the same value GetNullValue gives for STRING.
        /// </summary>
        public static readonly Field Module_Fld_ID = new Field("ID", "");
        public static readonly Field Module_Fld_ProfileID = new Field("ProfileID", "");
        /// <summary>
        /// 0 matches GetNullValue(INTEGER) for a batch class not yet chosen.
        /// </summary>
        public static readonly Field Module_Fld_BatchClassID = new Field("BatchClassID", 0);
        public static readonly Field Module_Fld_UniqueID = new Field("UniqueID", "");
        public static readonly Field Module_Fld_Location = new Field("Location", 0);
        public static readonly Field Module_Fld_SiteGUID = new Field("SiteGUID", "");

        /// <summary>
        /// Column names such as ID and ProfileID repeat across tables, but each table has its own
        /// Field object.
        /// </summary>
        public static readonly Field BatchClass_Fld_ID = new Field("ID", "");
        public static readonly Field BatchClass_Fld_ProfileID = new Field("ProfileID", "");
        public static readonly Field BatchClass_Fld_BatchClassID = new Field("BatchClassID", 0);
        public static readonly Field BatchClass_Fld_Overridden = new Field("Overridden", false);
        /// <summary>
        /// Same defaults as the profile's RescanLocation and RetainImages: 0 and true.
        /// </summary>
        public static readonly Field BatchClass_Fld_RescanLocation = new Field("RescanLocation", 0);
        public static readonly Field BatchClass_Fld_RetainImages = new Field("RetainImages", true);

        public static readonly Field License_Fld_ID = new Field("ID", "");
        public static readonly Field License_Fld_ProfileID = new Field("ProfileID", "");
        public static readonly Field License_Fld_LicenseID = new Field("LicenseID", 0);
        /// <summary>
        /// A new licence row holds a count of 0.
        /// </summary>
        public static readonly Field License_Fld_Count = new Field("Count", 0);

        public static readonly Field VolLicenseLimit_Fld_ID = new Field("ID", "");
        public static readonly Field VolLicenseLimit_Fld_ProfileID = new Field("ProfileID", "");
        public static readonly Field VolLicenseLimit_Fld_LicenseID = new Field("LicenseID", 0);
        public static readonly Field VolLicenseLimit_Fld_Period = new Field("Period", -1);
        /// <summary>
        /// Both limits start at 0.
        /// </summary>
        public static readonly Field VolLicenseLimit_Fld_PeriodicLimit = new Field("PeriodicLimit", 0);
        public static readonly Field VolLicenseLimit_Fld_AbsoluteLimit = new Field("AbsoluteLimit", 0);

        public static readonly Field SitePriority_Fld_ProfileID = new Field("ProfileID", "");
        public static readonly Field SitePriority_Fld_SiteGUID = new Field("SiteGUID", "");
        public static readonly Field SitePriority_Fld_Priority = new Field("Priority", 0);

        /// <summary>
        /// Each of the site's date columns starts at DateTime.MinValue, the DATETIME "not set"
        /// value.
        /// </summary>
        public static readonly Field Site_Fld_SiteGUID = new Field("SiteGUID", "");
        public static readonly Field Site_Fld_SiteName = new Field("SiteName", "");
        public static readonly Field Site_Fld_SiteID = new Field("SiteID", 0);
        public static readonly Field Site_Fld_Revision = new Field("Revision", 0);
        public static readonly Field Site_Fld_ACVersion = new Field("ACVersion", "");
        public static readonly Field Site_Fld_LastUpload = new Field("LastUpload", DateTime.MinValue);
        public static readonly Field Site_Fld_LastDownloadStart = new Field("LastDownloadStart", DateTime.MinValue);
        public static readonly Field Site_Fld_LastDownloadComplete = new Field("LastDownloadComplete", DateTime.MinValue);
        /// <summary>
        /// Revision and version counters of a new site start at 0.
        /// </summary>
        public static readonly Field Site_Fld_LastACISAdminRevision = new Field("LastACISAdminRevision", 0);
        public static readonly Field Site_Fld_BatchCatalogRevision = new Field("BatchCatalogRevision", 0);
        public static readonly Field Site_Fld_LicenseVersion = new Field("LicenseVersion", 0);
        public static readonly Field Site_Fld_DatabaseVersion = new Field("DatabaseVersion", 0);
        public static readonly Field Site_Fld_ProfileID = new Field("ProfileID", "");

        #endregion

        /// <summary>A new record ID: a GUID in braces.</summary>
        public static string NewGuid()
        {
            // The "B" format gives 32 hex digits in hyphenated groups inside braces, 38
            // characters, upper-cased here.
            return Guid.NewGuid().ToString("B").ToUpperInvariant();
        }

        /// <summary>The value that stands for "not set" in a field of the type.</summary>
        public static object GetNullValue(DataTypeT eType)
        {
            // The values match the defaults of the Field definitions above: MinValue for dates, 0
            // for integers and the empty string otherwise.
            switch (eType)
            {
                case DataTypeT.DATETIME:
                    return DateTime.MinValue;
                case DataTypeT.INTEGER:
                    return 0;
                default:
                    return "";
            }
        }

        /// <summary>A date field of the current row; the null value when it is empty.</summary>
        [CLSCompliant(false)]
        public static DateTime GetDateTimeField(Galtarix.IKdoLib.IKdoRecordset oRecordset, string strFieldName)
        {
            object oValue = oRecordset.get_FieldValue(strFieldName);
            // The checks run in this order, so the string cast runs only on a value already known
            // to be a string.
            if (oValue == null || oValue is DBNull || (oValue is string && ((string)oValue).Length == 0))
            {
                // The boxed DateTime.MinValue is unboxed here.
                return (DateTime)GetNullValue(DataTypeT.DATETIME);
            }
            // Invariant culture, so a string date is read the same way whatever the machine's
            // regional settings.
            return Convert.ToDateTime(oValue, CultureInfo.InvariantCulture);
        }
    }
}
