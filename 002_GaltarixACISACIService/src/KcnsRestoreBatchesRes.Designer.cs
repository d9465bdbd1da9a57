namespace Galtarix.ACIS.ACIService {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class KcnsRestoreBatchesRes {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal KcnsRestoreBatchesRes() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Galtarix.ACIS.ACIService.KcnsRestoreBatchesRes", typeof(KcnsRestoreBatchesRes).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  Error deleting temporary file extracted from CAB file, file=&apos;&quot;{0}\Class.cab&quot;&apos;, error= &apos;{1}&apos;.
        /// </summary>
        internal static string BatchCABCleanupError {
            get {
                return ResourceManager.GetString("BatchCABCleanupError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Error inserting batch class &apos;{0}&apos;.
        /// </summary>
        internal static string BatchClassInsertionError {
            get {
                return ResourceManager.GetString("BatchClassInsertionError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Inserting batch class &apos;{0}&apos;..
        /// </summary>
        internal static string BatchInserting {
            get {
                return ResourceManager.GetString("BatchInserting", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Error while interacting with the database.
        /// </summary>
        internal static string DatabaseError {
            get {
                return ResourceManager.GetString("DatabaseError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Error occurred while deompressing batch class &apos;{0}&apos; from &apos;{1}&apos;.
        /// </summary>
        internal static string DecrompressionError {
            get {
                return ResourceManager.GetString("DecrompressionError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  This operation must be performed using the KcnsRestoreBatches utility on the KCNS station for the remote site (Site &apos;{0}&apos;).
        /// </summary>
        internal static string ExecutedOnRemoteSite {
            get {
                return ResourceManager.GetString("ExecutedOnRemoteSite", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to ERROR.
        /// </summary>
        internal static string IDS_ERROR_MSG {
            get {
                return ResourceManager.GetString("IDS_ERROR_MSG", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  Directory &apos;{0}&apos; does not contain a batch class, skipping...
        /// </summary>
        internal static string InvalidBCDirWarning {
            get {
                return ResourceManager.GetString("InvalidBCDirWarning", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invalid directory structure.
        /// </summary>
        internal static string InvalidDirStructureError {
            get {
                return ResourceManager.GetString("InvalidDirStructureError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to No DAT or config file found in &apos;{0}&apos;.
        /// </summary>
        internal static string MissingBatchClassFileError {
            get {
                return ResourceManager.GetString("MissingBatchClassFileError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  &apos;{0}&apos; is missing batch definition GUID, skipping...
        /// </summary>
        internal static string MissingBatchDefGUID {
            get {
                return ResourceManager.GetString("MissingBatchDefGUID", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Missing DAT file in &apos;{0}&apos;.
        /// </summary>
        internal static string MissingBatchFileError {
            get {
                return ResourceManager.GetString("MissingBatchFileError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  &apos;{0}&apos; is missing batch GUID, skipping...
        /// </summary>
        internal static string MissingBatchGUID {
            get {
                return ResourceManager.GetString("MissingBatchGUID", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Missing batch class wizard pages CAB file in &apos;{0}&apos;.
        /// </summary>
        internal static string MissingBCCabError {
            get {
                return ResourceManager.GetString("MissingBCCabError", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Restoration error... for details, refer to log file &apos;&quot;{0}&quot;&apos;..
        /// </summary>
        internal static string RestorationFailed {
            get {
                return ResourceManager.GetString("RestorationFailed", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Restoration skipped... for details, refer to log file &apos;&quot;{0}&quot;&apos;..
        /// </summary>
        internal static string RestorationSkipped {
            get {
                return ResourceManager.GetString("RestorationSkipped", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Restoration successful.
        /// </summary>
        internal static string RestorationSuccessful {
            get {
                return ResourceManager.GetString("RestorationSuccessful", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Another instance of the KCNS Restore Batches Utility is currently running..
        /// </summary>
        internal static string SingleInstanceOnly {
            get {
                return ResourceManager.GetString("SingleInstanceOnly", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to  Total batch classes inserted: {0}, updated: {1}.
        /// </summary>
        internal static string TotalBatchesInserted {
            get {
                return ResourceManager.GetString("TotalBatchesInserted", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Total batch classes skipped: {0}.
        /// </summary>
        internal static string TotalBatchesSkipped {
            get {
                return ResourceManager.GetString("TotalBatchesSkipped", resourceCulture);
            }
        }
    }
}
