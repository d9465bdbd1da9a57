/*
 * Loads .NET validation, field and recognition scripts for a COM client and fires their events. It
 * loads a script assembly from disk, creates the first exported type that derives from the
 * expected script base class, and calls non-public Raise methods on that base class through
 * reflection. A Load call must come first, because it sets m_oScriptObject and the document,
 * folder, field or batch that the Trigger methods read. The document and folder paths also fill
 * each FieldScript member marked with IndexFieldVariableAttribute. Field triggers resolve a field
 * name that may name a table cell, point the field's event at a matching script method, raise the
 * event, and turn ValidationErrorException into a validation message. Other script exceptions are
 * rethrown with the assembly path as a prefix, and batch unloading or Dispose releases the COM
 * objects held here.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using Galtarix.RENLETEC.Configuration;
using Galtarix.AscentCapture.Scripting;
using Galtarix.AscentCaptureModule;
using Microsoft.VisualBasic;


namespace Galtarix.AscentCapture.Scripting.NetScript
{
    /// <summary>
    /// COM sees this class only through INetScript, because no class interface is generated, under
    /// the fixed Guid and ProgId. Changing either breaks clients that create or bind to it by those
    /// values.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None),
     ComVisible(true),
     ComDefaultInterface(typeof (INetScript)),
     Guid("8893823B-A17F-4549-A443-BFE56E818816"),
     ProgId("NetScript.NetScript")]
    public class NetScript : INetScript, IDisposable
    {
        #region IndexFieldTableInfo Structure

        /// <summary>
        /// Result of ParseTableInfo. An empty TableName with RowNumber 1 means a plain index field.
        /// A non-empty TableName asks GetIndexFieldObject to use the same-named field in row
        /// RowNumber of that field's table.
        /// </summary>
        private class IndexFieldTableInfo
        {
            public string FieldName;
            public string TableName;
            public long RowNumber;
        }

        #endregion

        #region Members

        /// <summary>
        /// Script instance created by the most recent Load call. Every Trigger method calls through
        /// it, so a Load call must come before any trigger.
        /// </summary>
        protected object m_oScriptObject;
        /// <summary>
        /// Assembly path from the most recent Load call. It appears only as the bracketed prefix of
        /// rethrown script error messages.
        /// </summary>
        protected string m_stScriptAssembly;
        /// <summary>
        /// Taken from the loaded document or folder and passed to the batch loading and unloading
        /// events. It stays null after LoadFieldScript or LoadRecognitionScript.
        /// </summary>
        private Batch m_oBatch;
        /// <summary>
        /// A non-null document or folder makes field triggers search the script for a per-field
        /// FieldScript member; otherwise they treat the script object as the field script for
        /// m_oIndexField.
        /// </summary>
        protected Document m_oDocument;
        private Folder m_oFolder;
        /// <summary>
        /// Set only by LoadFieldScript, and the only field GetIndexFieldObject uses in single-field
        /// mode.
        /// </summary>
        private IndexField m_oIndexField;
        /// <summary>
        /// Taken from the last SuppressFieldEventsOnDocCloseAttribute on the validation script
        /// class; stays false when the class has none.
        /// </summary>
        private bool m_bSuppressFieldEventsOnDocClose;
        /// <summary>
        /// Makes Dispose release the COM objects only once.
        /// </summary>
        private bool m_bDispose;
        /// <summary>
        /// Maps an index field type name to its loaded Assembly. The first assembly registered for
        /// a type name stays; later registrations for the same name are ignored.
        /// </summary>
        private Hashtable m_oAssemblies = new Hashtable();

        #endregion

        #region Properites

        /// <summary>
        /// Exposes the attribute setting read when a document or folder validation script was
        /// created.
        /// </summary>
        public bool SuppressFieldEventsOnDocClose
        {
            get { return m_bSuppressFieldEventsOnDocClose; }
        }

        #endregion

        #region INetScript Methods

        /// <summary>
        /// Requires a COM Document. The batch comes from that document. Custom field script
        /// assemblies must be registered through AddCustomFieldScript before this call, or the
        /// field variables get plain FieldScript instances.
        /// </summary>
        public void LoadDocumentScript(object oDocument,
                                       string strAssembly,
                                       ApplicationEnum eApplication)
        {
            m_stScriptAssembly = strAssembly;
            m_oDocument = (Document) oDocument;
            m_oBatch = m_oDocument.Batch;
            m_oScriptObject = CreateValidationScriptObject(strAssembly,
                                                           typeof (DocumentValidationScript),
                                                           m_oDocument.IndexFields,
                                                           eApplication);
        }


        /// <summary>
        /// Registers strAssembly under the field's TypeName, then reads the assembly stored for
        /// that type name. If that type name was registered earlier, the earlier assembly is used
        /// rather than strAssembly. Document, folder and batch stay unset, so the field triggers
        /// take the single-field branch.
        /// </summary>
        public void LoadFieldScript(object oIndexField,
                                    string strAssembly,
                                    ApplicationEnum eApplication)
        {
            m_stScriptAssembly = strAssembly;
            m_oIndexField = (IndexField) oIndexField;
            AddCustomFieldScript(m_oIndexField.TypeName, strAssembly);
            Assembly oAssembly = (Assembly) m_oAssemblies[m_oIndexField.TypeName];
            m_oScriptObject = CreateFieldScriptObject(oAssembly,
                                                      typeof (FieldScript),
                                                      m_oIndexField,
                                                      eApplication);
        }


        /// <summary>
        /// Same as the document path, but creates a FolderValidationScript subclass and takes the
        /// index fields and batch from the folder.
        /// </summary>
        public void LoadFolderScript(object oFolder,
                                     string strAssembly,
                                     ApplicationEnum eApplication)
        {
            m_stScriptAssembly = strAssembly;
            m_oFolder = (Folder) oFolder;
            m_oBatch = m_oFolder.Batch;
            m_oScriptObject = CreateValidationScriptObject(strAssembly,
                                                           typeof (FolderValidationScript),
                                                           m_oFolder.IndexFields,
                                                           eApplication);
        }


        /// <summary>
        /// Sets neither document, folder nor batch; only the RecognitionScript subclass instance is
        /// kept.
        /// </summary>
        public void LoadRecognitionScript(string strAssembly)
        {
            m_stScriptAssembly = strAssembly;
            m_oScriptObject = CreateRecognitionScriptObject(strAssembly);
        }


        /// <summary>
        /// Loads the assembly immediately. A duplicate type name is skipped without loading. If the
        /// load throws, nothing is added.
        /// </summary>
        public void AddCustomFieldScript(string strFieldTypeName, string strAssembly)
        {
            if (!m_oAssemblies.ContainsKey(strFieldTypeName))
            {
                m_oAssemblies.Add(strFieldTypeName, LoadScriptAssembly(strAssembly));
            }
        }


        /// <summary>
        /// Returns strDefaultValue unchanged for recognition scripts, which have no index fields,
        /// and when no FieldScript member matches the name. A table-qualified name such as
        /// "Qty\t#Items\t#2" reads the Qty field of row 2 if that row has it.
        /// </summary>
        public string GetIndexFieldValue(string strIndexFieldName, string strDefaultValue)
        {
            string strValue = strDefaultValue;

            if (!m_oScriptObject.GetType().IsSubclassOf(typeof (RecognitionScript)))
            {
                IndexFieldTableInfo tableInfo = ParseTableInfo(strIndexFieldName);
                IndexField oIndexField = GetIndexFieldObject(m_oScriptObject,
                                                             tableInfo.FieldName,
                                                             tableInfo.TableName,
                                                             tableInfo.RowNumber);
                if (oIndexField != null)
                {
                    strValue = oIndexField.Value;
                }
            }

            return strValue;
        }


        public void TriggerBatchLoad()
        {
            // Selects the script base class to search for the Raise method, based on whether the
            // loaded script is a document or a folder validation script.
            Type eScriptType = m_oScriptObject.GetType();
            Type eBaseType = null;

            if (eScriptType.IsSubclassOf(typeof (DocumentValidationScript)))
            {
                eBaseType = typeof (DocumentValidationScript);
            }
            else if (eScriptType.IsSubclassOf(typeof (FolderValidationScript)))
            {
                eBaseType = typeof (FolderValidationScript);
            }

            try
            {
                InvokeScriptMethod(eBaseType,
                                   m_oScriptObject,
                                   "RaiseBatchLoadingEvent",
                                   new object[] {m_oBatch});
            }
            catch (TargetInvocationException ex)
            {
                // Script errors arrive wrapped by MethodInfo.Invoke and are rethrown with the
                // assembly prefix; other exception types pass through unchanged.
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// Mirrors TriggerBatchLoad, with the unloading Raise method.
        /// </summary>
        public void TriggerBatchUnload()
        {
            Type eScriptType = m_oScriptObject.GetType();
            Type eBaseType = null;

            if (eScriptType.IsSubclassOf(typeof (DocumentValidationScript)))
            {
                eBaseType = typeof (DocumentValidationScript);
            }
            else if (eScriptType.IsSubclassOf(typeof (FolderValidationScript)))
            {
                eBaseType = typeof (FolderValidationScript);
            }

            try
            {
                InvokeScriptMethod(eBaseType,
                                   m_oScriptObject,
                                   "RaiseBatchUnloadingEvent",
                                   new object[] {m_oBatch});
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
            finally
            {
                // Runs even when the script throws. Afterwards batch, document, folder and field
                // are null and their COM wrappers are released, so another Load is needed before
                // further triggers.
                ReleaseCOMObjects();
            }
        }


        /// <summary>
        /// The caller's incoming bSaveAndSkip is not passed to the script; it is overwritten with
        /// the SaveAndSkip of the args object that the Raise method returns.
        /// </summary>
        public void TriggerDocumentPreProcessing(bool bAlreadyProcessed,
                                                 ref bool bSaveAndSkip)
        {
            try
            {
                PreDocumentEventArgs oArgs =
                    (PreDocumentEventArgs)
                    InvokeScriptMethod(typeof (DocumentValidationScript),
                                       m_oScriptObject,
                                       "RaiseDocumentPreProcessingEvent",
                                       new object[] {m_oDocument, bAlreadyProcessed});
                bSaveAndSkip = oArgs.SaveAndSkip;
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// Passes the acceptance flag to the script and gets nothing back; only script errors come
        /// out, prefixed.
        /// </summary>
        public void TriggerDocumentPostProcessing(bool bDataAccepted)
        {
            try
            {
                InvokeScriptMethod(typeof (DocumentValidationScript),
                                   m_oScriptObject,
                                   "RaiseDocumentPostProcessingEvent",
                                   new object[] {m_oDocument, bDataAccepted});
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// In document or folder mode, the display value stays unchanged when no FieldScript member
        /// carries this field's name. Otherwise the field's formatting event is first pointed at a
        /// script method named after the field, and the IndexField may be moved to a table cell.
        /// The args object is created here and its DisplayValue is copied back after the script
        /// runs.
        /// </summary>
        public void TriggerFieldFormatting(string strIndexFieldName, ref string strDisplayValue)
        {
            IndexFieldTableInfo tableInfo = ParseTableInfo(strIndexFieldName);
            object oIndexFieldVariable = null;
            IndexField oIndexField = null;

            if ((m_oDocument != null) || (m_oFolder != null))
            {
                oIndexFieldVariable = FindIndexFieldVariable(tableInfo.FieldName, m_oScriptObject);
                if (oIndexFieldVariable != null)
                {
                    // Finds FieldScript's delegate field of the formatting handler type. Its name
                    // becomes both the event name and the suffix of the script method name in
                    // OverrideIndexFieldEventHandler.
                    FieldInfo oFormatFieldEventHandler =
                        GetFieldFromType(typeof (FieldScript), typeof (FormatFieldEventHandler));
                    OverrideIndexFieldEventHandler(tableInfo.FieldName,
                                                   oIndexFieldVariable,
                                                   m_oScriptObject,
                                                   oFormatFieldEventHandler);

                    oIndexField = GetIndexFieldObject(m_oScriptObject,
                                                      tableInfo.FieldName,
                                                      tableInfo.TableName,
                                                      tableInfo.RowNumber);
                }
            }
            else
            {
                // Single-field mode: the script object is itself the FieldScript subclass, bound
                // to the field from LoadFieldScript.
                oIndexFieldVariable = m_oScriptObject;
                oIndexField = m_oIndexField;
            }

            if (oIndexFieldVariable != null)
            {
                try
                {
                    FormatFieldEventArgs oArgs = new FormatFieldEventArgs(oIndexField, strDisplayValue);
                    InvokeScriptMethod(typeof (FieldScript),
                                       oIndexFieldVariable,
                                       "RaiseFieldFormattingEvent",
                                       new object[] {oArgs});
                    strDisplayValue = oArgs.DisplayValue;
                }
                catch (TargetInvocationException ex)
                {
                    RethrowExceptionWithPrefix(ex);
                }
            }
        }


        /// <summary>
        /// Returns false only when the script throws ValidationErrorException; the message and
        /// active field name are then set. If no FieldScript member matches, all ref values stay as
        /// passed and the result is true. The skip flags are reset only after the script returns.
        /// </summary>
        public bool TriggerFieldPreProcessing(string strIndexFieldName,
                                              ref bool bSaveAndSkipDocumentOrFolder,
                                              ref bool bSaveAndSkipField,
                                              ref string strValidationErrorMessage,
                                              ref string strActiveIndexFieldName)
        {
            IndexFieldTableInfo tableInfo = ParseTableInfo(strIndexFieldName);
            bool bDataIsValid = true;
            object oIndexFieldVariable = null;
            IndexField oIndexField = null;

            if ((m_oDocument != null) || (m_oFolder != null))
            {
                oIndexFieldVariable = FindIndexFieldVariable(tableInfo.FieldName, m_oScriptObject);
                if (oIndexFieldVariable != null)
                {
                    FieldInfo oPreFieldEventHandler =
                        GetFieldFromType(typeof (FieldScript), typeof (PreFieldEventHandler));
                    OverrideIndexFieldEventHandler(tableInfo.FieldName,
                                                   oIndexFieldVariable,
                                                   m_oScriptObject,
                                                   oPreFieldEventHandler);

                    oIndexField = GetIndexFieldObject(m_oScriptObject,
                                                      tableInfo.FieldName,
                                                      tableInfo.TableName,
                                                      tableInfo.RowNumber);
                }
            }
            else
            {
                oIndexFieldVariable = m_oScriptObject;
                oIndexField = m_oIndexField;
            }

            if (oIndexFieldVariable != null)
            {
                try
                {
                    PreFieldEventArgs oArgs =
                        (PreFieldEventArgs)
                        InvokeScriptMethod(typeof (FieldScript),
                                           oIndexFieldVariable,
                                           "RaiseFieldPreProcessingEvent",
                                           new object[] {oIndexField});
                    bSaveAndSkipDocumentOrFolder = false;
                    bSaveAndSkipField = false;
                    // Maps the script's SkipMode onto the two flags. For example, SkipCurrentField
                    // sets only bSaveAndSkipField; any other mode leaves both flags false.
                    if (oArgs.SkipMode == PreFieldEventArgs.SkipModeEnum.SkipEntireDocumentOrFolder)
                    {
                        bSaveAndSkipDocumentOrFolder = true;
                    }
                    else if (oArgs.SkipMode == PreFieldEventArgs.SkipModeEnum.SkipCurrentField)
                    {
                        bSaveAndSkipField = true;
                    }
                }
                catch (TargetInvocationException ex)
                {
                    // Converts a ValidationErrorException into a false result with the message and
                    // field name; any other inner exception is rethrown with the prefix.
                    bDataIsValid = HandleFieldException(ex,
                                                        ref strValidationErrorMessage,
                                                        ref strActiveIndexFieldName);
                }
            }

            return bDataIsValid;
        }


        /// <summary>
        /// Same lookup and override steps as the pre-processing trigger. The entered value goes to
        /// the script, and nothing comes back except a possible validation failure.
        /// </summary>
        public bool TriggerFieldPostProcessing(string strIndexFieldName,
                                               string strEnteredValue,
                                               ref string strValidationErrorMessage,
                                               ref string strActiveIndexFieldName)
        {
            IndexFieldTableInfo tableInfo = ParseTableInfo(strIndexFieldName);
            bool bDataIsValid = true;
            object oIndexFieldVariable = null;
            IndexField oIndexField = null;

            if ((m_oDocument != null) || (m_oFolder != null))
            {
                oIndexFieldVariable = FindIndexFieldVariable(tableInfo.FieldName, m_oScriptObject);
                if (oIndexFieldVariable != null)
                {
                    FieldInfo oPostFieldEventHandler =
                        GetFieldFromType(typeof (FieldScript), typeof (PostFieldEventHandler));
                    OverrideIndexFieldEventHandler(tableInfo.FieldName,
                                                   oIndexFieldVariable,
                                                   m_oScriptObject,
                                                   oPostFieldEventHandler);

                    oIndexField = GetIndexFieldObject(m_oScriptObject,
                                                      tableInfo.FieldName,
                                                      tableInfo.TableName,
                                                      tableInfo.RowNumber);
                }
            }
            else
            {
                oIndexFieldVariable = m_oScriptObject;
                oIndexField = m_oIndexField;
            }

            if (oIndexFieldVariable != null)
            {
                try
                {
                    InvokeScriptMethod(typeof (FieldScript),
                                       oIndexFieldVariable,
                                       "RaiseFieldPostProcessingEvent",
                                       new object[] {oIndexField, strEnteredValue});
                }
                catch (TargetInvocationException ex)
                {
                    bDataIsValid = HandleFieldException(ex,
                                                        ref strValidationErrorMessage,
                                                        ref strActiveIndexFieldName);
                }
            }

            return bDataIsValid;
        }


        /// <summary>
        /// Folder counterpart of TriggerDocumentPreProcessing; SaveAndSkip comes only from the
        /// returned PreFolderEventArgs.
        /// </summary>
        public void TriggerFolderPreProcessing(bool bAlreadyProcessed,
                                               ref bool bSaveAndSkip)
        {
            try
            {
                PreFolderEventArgs oArgs = (PreFolderEventArgs)
                                           InvokeScriptMethod(typeof (FolderValidationScript),
                                                              m_oScriptObject,
                                                              "RaiseFolderPreProcessingEvent",
                                                              new object[] {m_oFolder, bAlreadyProcessed});
                bSaveAndSkip = oArgs.SaveAndSkip;
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// Folder counterpart of TriggerDocumentPostProcessing.
        /// </summary>
        public void TriggerFolderPostProcessing(bool bDataAccepted)
        {
            try
            {
                InvokeScriptMethod(typeof (FolderValidationScript),
                                   m_oScriptObject,
                                   "RaiseFolderPostProcessingEvent",
                                   new object[] {m_oFolder, bDataAccepted});
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }

        /// <summary>
        /// The incoming flag is passed to the Raise method, and that method's bool return value
        /// replaces it.
        /// </summary>
        public void TriggerRecognitionLoading(ref bool bImageFileRequired)
        {
            try
            {
                bImageFileRequired = (bool)
                                     InvokeScriptMethod(typeof (RecognitionScript),
                                                        m_oScriptObject,
                                                        "RaiseBatchLoadingEvent",
                                                        new object[] {bImageFileRequired});
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }

        /// <summary>
        /// Passes null as the argument array, which matches a Raise method that takes no
        /// parameters.
        /// </summary>
        public void TriggerRecognitionUnloading()
        {
            try
            {
                InvokeScriptMethod(typeof (RecognitionScript),
                                   m_oScriptObject,
                                   "RaiseBatchUnloadingEvent",
                                   null);
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// The array order must match the parameter order of RaiseRecognitionPreProcessingEvent.
        /// Results come from the returned args object, not from the array, so the script's changes
        /// reach the caller only through that object.
        /// </summary>
        public void TriggerRecognitionPreProcessing(ref int nConfidence,
                                                    string strImageFile,
                                                    ref int nRegistrationHorizBMU,
                                                    ref int nRegistrationVertBMU,
                                                    ref bool bSaveAndSkip,
                                                    string strSearchText,
                                                    ref string strValue)
        {
            try
            {
                object[] oArgs = new object[] {nConfidence,
                                               strImageFile,
                                               nRegistrationHorizBMU,
                                               nRegistrationVertBMU,
                                               bSaveAndSkip,
                                               strSearchText,
                                               strValue};
                PreRecognitionEventArgs oResult =
                    (PreRecognitionEventArgs)
                    InvokeScriptMethod(typeof (RecognitionScript),
                                       m_oScriptObject,
                                       "RaiseRecognitionPreProcessingEvent",
                                       oArgs);
                nConfidence = oResult.Confidence;
                nRegistrationHorizBMU = oResult.RegistrationHorizBMU;
                nRegistrationVertBMU = oResult.RegistrationVertBMU;
                bSaveAndSkip = oResult.SaveAndSkip;
                strValue = oResult.Value;
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }


        /// <summary>
        /// Same packing as pre-processing without bSaveAndSkip. Confidence, registration values and
        /// the value are copied back from the returned PostRecognitionEventArgs.
        /// </summary>
        public void TriggerRecognitionPostProcessing(ref int nConfidence,
                                                     string strImageFile,
                                                     ref int nRegistrationHorizBMU,
                                                     ref int nRegistrationVertBMU,
                                                     string strSearchText,
                                                     ref string strValue)
        {
            try
            {
                object[] oArgs = new object[] {nConfidence,
                                               strImageFile,
                                               nRegistrationHorizBMU,
                                               nRegistrationVertBMU,
                                               strSearchText,
                                               strValue};
                PostRecognitionEventArgs oResult =
                    (PostRecognitionEventArgs)
                    InvokeScriptMethod(typeof (RecognitionScript),
                                       m_oScriptObject,
                                       "RaiseRecognitionPostProcessingEvent",
                                       oArgs);
                nConfidence = oResult.Confidence;
                nRegistrationHorizBMU = oResult.RegistrationHorizBMU;
                nRegistrationVertBMU = oResult.RegistrationVertBMU;
                strValue = oResult.Value;
            }
            catch (TargetInvocationException ex)
            {
                RethrowExceptionWithPrefix(ex);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// In debug mode the assembly path is rebuilt by cutting off the local scripts folder plus
        /// its separator and joining the rest to the debug folder. For example,
        /// "&lt;local&gt;\Scripts\B\S\S.dll" becomes "&lt;debug&gt;\B\S\S.dll". Otherwise the given
        /// path is loaded as is.
        /// </summary>
        protected Assembly LoadScriptAssembly(string strAssembly)
        {
            Assembly oAssembly = null;
            string strAssemblyPath;
            string strDebugPath = "";
            if (IsScriptInDebugMode(strAssembly, ref strDebugPath))
            {
                string strLocalScriptsFolder = GetLocalScriptsFolder();
                strAssemblyPath = Path.Combine(strDebugPath, strAssembly.Substring(strLocalScriptsFolder.Length + 1));
            }
            else
            {
                strAssemblyPath = strAssembly;
            }
            oAssembly = Assembly.LoadFile(strAssemblyPath);

            return oAssembly;
        }

        /// <summary>
        /// Reports debug mode only when a debugger is attached to this process, the
        /// VisualStudio.DTE ProgID is registered, the script's solution file exists, and that
        /// solution's debugger reports mode 3. strAssemblyDebugPath is set only when the result is
        /// true; otherwise it is emptied.
        /// </summary>
        private bool IsScriptInDebugMode(string strAssembly, ref string strAssemblyDebugPath)
        {
            bool bIsDebugMode = false;

            if (Debugger.IsAttached)
            {
                Type visualStudioType = Type.GetTypeFromProgID("VisualStudio.DTE", false);
                if (visualStudioType == null)
                {
                    return false;
                }

                string strScriptsFolder = GetAdminScriptsFolder();
                string strLocalScriptsFolder = GetLocalScriptsFolder();
                // Expects strAssembly to begin with the local scripts folder and a separator, then
                // an 8-character batch class ID, a separator, and the script folder name. For
                // example, if the folder is "C:\L\Scripts", then "C:\L\Scripts\0000000A\S1\S1.dll"
                // gives "0000000A" and "S1".
                string strBatchClassID = strAssembly.Substring(strLocalScriptsFolder.Length + 1, 8);
                string strScriptCLSID = strAssembly.Substring(strLocalScriptsFolder.Length + 10);
                strScriptCLSID = strScriptCLSID.Substring(0, strScriptCLSID.IndexOf('\\'));
                string strSolutionPath;
                // When the admin scripts folder is on a network path, the solution and debug
                // output are looked for under the local AdminDB\Scripts copy instead of the server
                // folder.
                if (IsNetworkPath(strScriptsFolder))
                {
                    strSolutionPath = Path.Combine(AscentInfo.LocalPath,
                                                   string.Format("AdminDB\\Scripts\\{0}\\{1}\\{1}.sln",
                                                                 strBatchClassID,
                                                                 strScriptCLSID));
                    strAssemblyDebugPath = Path.Combine(AscentInfo.LocalPath, "AdminDB\\Scripts");
                }
                else
                {
                    strSolutionPath = Path.Combine(strScriptsFolder,
                                                   string.Format("{0}\\{1}\\{1}.sln", strBatchClassID,
                                                                 strScriptCLSID));
                    strAssemblyDebugPath = strScriptsFolder;
                }
                if (File.Exists(strSolutionPath))
                {
                    // The Visual Basic GetObject call, given a file path, returns the COM object
                    // bound to that file. Here it is the instance with the solution open, and its
                    // DTE, Debugger and CurrentMode properties are read by late binding.
                    object oVsShell = Interaction.GetObject(strSolutionPath);
                    if (oVsShell != null)
                    {
                        object oVsDTE = oVsShell.GetType().InvokeMember("DTE",
                                                                        BindingFlags.GetProperty,
                                                                        null,
                                                                        oVsShell,
                                                                        null);
                        object oDebugger = oVsDTE.GetType().InvokeMember("Debugger",
                                                                         BindingFlags.GetProperty,
                                                                         null,
                                                                         oVsDTE,
                                                                         null);
                        object oCurrentMode = oDebugger.GetType().InvokeMember("CurrentMode",
                                                                               BindingFlags.GetProperty,
                                                                               null,
                                                                               oDebugger,
                                                                               null);
                        // Only the value 3 counts as debug mode; any other mode keeps the assembly
                        // loading from its normal path.
                        if ((int) oCurrentMode == 3)
                        {
                            bIsDebugMode = true;
                        }

                        // Releases the wrapper for the solution object once its mode has been
                        // read.
                        Marshal.ReleaseComObject(oVsShell);
                    }
                }
            }
            // Clears the output so that a path built before the mode check is not returned with a
            // false result.
            if (!bIsDebugMode)
            {
                strAssemblyDebugPath = string.Empty;
            }

            return bIsDebugMode;
        }


        /// <summary>
        /// A path starting with two backslashes is treated as network at once. Otherwise the drive
        /// of the path is checked for DriveType.Network.
        /// </summary>
        public bool IsNetworkPath(string strPath)
        {
            bool bIsNetworkPath = false;
            if (strPath.StartsWith(@"\\"))
            {
                return true;
            }

            DriveInfo oDriveInfo = new DriveInfo(strPath);
            if (oDriveInfo.DriveType == DriveType.Network)
            {
                bIsNetworkPath = true;
            }

            return bIsNetworkPath;
        }

        /// <summary>
        /// The server-side scripts folder. IsScriptInDebugMode uses it as the solution root unless
        /// it is on the network.
        /// </summary>
        private string GetAdminScriptsFolder()
        {
            return Path.Combine(AscentInfo.ServerPath, @"AdminDB\Scripts");
        }

        /// <summary>
        /// The local folder that script assembly paths are expected to start with. Both
        /// path-cutting steps rely on its length.
        /// </summary>
        private string GetLocalScriptsFolder()
        {
            return Path.Combine(AscentInfo.LocalPath, "Scripts");
        }

        /// <summary>
        /// Uses only the first exported type that derives from oBaseType and returns null when
        /// there is none. Before returning, it reads the suppress attribute and fills each
        /// FieldScript member tagged with IndexFieldVariableAttribute. Field type names registered
        /// through AddCustomFieldScript get an instance of their own FieldScript subclass; others
        /// get a plain FieldScript bound to the IndexField.
        /// </summary>
        private object CreateValidationScriptObject(string strAssembly,
                                                    Type oBaseType,
                                                    IndexFields oIndexFields,
                                                    ApplicationEnum eApplication)
        {
            object oScriptObject = null;
            Assembly oAssembly = LoadScriptAssembly(strAssembly);
            Type[] arEntryPoints = oAssembly.GetExportedTypes();

            foreach (Type oScriptType in arEntryPoints)
            {
                if (oScriptType.IsSubclassOf(oBaseType))
                {
                    oScriptObject = oAssembly.CreateInstance(oScriptType.FullName);

                    object[] suppressFieldEventsOnDocCloseCollection =
                        oScriptObject.GetType().GetCustomAttributes(
                            typeof (SuppressFieldEventsOnDocCloseAttribute), false);
                    // When the attribute occurs several times, the last entry returned decides the
                    // setting.
                    if (suppressFieldEventsOnDocCloseCollection.Length > 0)
                    {
                        SuppressFieldEventsOnDocCloseAttribute suppressFieldEventsOnDocCloseAttribute =
                            (SuppressFieldEventsOnDocCloseAttribute)
                            suppressFieldEventsOnDocCloseCollection[suppressFieldEventsOnDocCloseCollection.Length - 1];
                        m_bSuppressFieldEventsOnDocClose =
                            suppressFieldEventsOnDocCloseAttribute.SuppressFieldEventsOnDocClose;
                    }

                    FieldInfo[] arFields = oScriptObject.GetType().GetFields(BindingFlags.NonPublic |
                                                                             BindingFlags.Public |
                                                                             BindingFlags.Instance);

                    foreach (FieldInfo oField in arFields)
                    {
                        // Only members declared exactly as FieldScript are filled; a member typed
                        // as a subclass or an interface is skipped.
                        if (oField.FieldType == typeof (FieldScript))
                        {
                            object[] arAttributes = oField.GetCustomAttributes(typeof (IndexFieldVariableAttribute),
                                                                               false);
                            foreach (IndexFieldVariableAttribute oAttribute in arAttributes)
                            {
                                // Skips attributes derived from IndexFieldVariableAttribute, which
                                // GetCustomAttributes also returns.
                                if (oAttribute.GetType() == typeof (IndexFieldVariableAttribute))
                                {
                                    string strFieldTypeName = GetFieldTypeName(oIndexFields, oAttribute.Name);
                                    if (string.IsNullOrEmpty(strFieldTypeName))
                                    {
                                        // The named index field does not exist or has an empty
                                        // type name, so this member stays unset and the loop goes
                                        // on to the next member.
                                        break;
                                    }

                                    FieldScript oFieldScript = null;
                                    if (m_oAssemblies.ContainsKey(strFieldTypeName))
                                    {
                                        Assembly oFieldScriptAssembly = (Assembly) m_oAssemblies[strFieldTypeName];
                                        // If the registered assembly exports no FieldScript
                                        // subclass, CreateFieldScriptObject returns null and the
                                        // member is set to null.
                                        oFieldScript = (FieldScript)
                                                       CreateFieldScriptObject(oFieldScriptAssembly,
                                                                               typeof (FieldScript),
                                                                               (IndexField) oIndexFields[oAttribute.Name],
                                                                               eApplication);
                                    }
                                    else
                                    {
                                        oFieldScript = new FieldScript();
                                        SetIndexField(oFieldScript,
                                                      (IndexField) oIndexFields[oAttribute.Name]);
                                        SetApplicationField(oFieldScript,
                                                            typeof (FieldScript),
                                                            eApplication);
                                    }
                                    // Only the first matching attribute fills a member.
                                    oField.SetValue(oScriptObject, oFieldScript);
                                    break;
                                }
                            }
                        }
                    }

                    // Sets the application value through the base class, where GetFieldFromType
                    // looks for the ApplicationEnum field.
                    SetApplicationField(oScriptObject, oBaseType, eApplication);

                    break;
                }
            }

            return oScriptObject;
        }

        /// <summary>
        /// Returns the first exported subclass of oBaseType with its IndexField and application
        /// already set, or null when the assembly exports none.
        /// </summary>
        private object CreateFieldScriptObject(Assembly oAssembly,
                                               Type oBaseType,
                                               IndexField oIndexField,
                                               ApplicationEnum eApplication)
        {
            object oScriptObject = null;

            Type[] arEntryPoints = oAssembly.GetExportedTypes();
            foreach (Type oScriptType in arEntryPoints)
            {
                if (oScriptType.IsSubclassOf(oBaseType))
                {
                    oScriptObject = oAssembly.CreateInstance(oScriptType.FullName);
                    SetIndexField(oScriptObject, oIndexField);
                    SetApplicationField(oScriptObject, oBaseType, eApplication);
                    break;
                }
            }

            return oScriptObject;
        }


        /// <summary>
        /// Only creates the instance: recognition scripts get no index field or application value
        /// here.
        /// </summary>
        private object CreateRecognitionScriptObject(string strAssembly)
        {
            object oScriptObject = null;
            Assembly oAssembly = LoadScriptAssembly(strAssembly);
            Type[] arEntryPoints = oAssembly.GetExportedTypes();

            foreach (Type oScriptType in arEntryPoints)
            {
                if (oScriptType.IsSubclassOf(typeof (RecognitionScript)))
                {
                    oScriptObject = oAssembly.CreateInstance(oScriptType.FullName);
                    break;
                }
            }

            return oScriptObject;
        }


        /// <summary>
        /// Writes into the first non-public instance field of type ApplicationEnum found on
        /// oBaseType.
        /// </summary>
        private void SetApplicationField(object oScriptObject, Type oBaseType, ApplicationEnum eApplication)
        {
            FieldInfo oFieldInfo = GetFieldFromType(oBaseType, typeof (ApplicationEnum));
            oFieldInfo.SetValue(oScriptObject, eApplication);
        }


        /// <summary>
        /// The FieldInfo comes from FieldScript, so this also works on FieldScript subclasses.
        /// GetIndexFieldObject calls it again to point a variable at a table cell.
        /// </summary>
        private void SetIndexField(object oFieldScriptObject, IndexField oIndexField)
        {
            FieldInfo oField = GetFieldFromType(typeof (FieldScript), typeof (IndexField));
            oField.SetValue(oFieldScriptObject, oIndexField);
        }

        /// <summary>
        /// An empty string means the field was not found or has no type name;
        /// CreateValidationScriptObject skips the member in either case.
        /// </summary>
        private string GetFieldTypeName(IndexFields oIndexFields, string strIndexFieldName)
        {
            string strFieldTypeName = string.Empty;

            IndexField oIndexField = GetIndexFieldByName(oIndexFields, strIndexFieldName);
            if (oIndexField != null)
            {
                strFieldTypeName = oIndexField.TypeName;
            }

            return strFieldTypeName;
        }


        /// <summary>
        /// Any exception from the collection indexer, such as an unknown name, is turned into null.
        /// </summary>
        private IndexField GetIndexFieldByName(IndexFields oIndexFields, string strIndexFieldName)
        {
            IndexField oIndexField = null;

            try
            {
                oIndexField = (IndexField) oIndexFields[strIndexFieldName];
            }
            catch (Exception)
            {
                oIndexField = null;
            }

            return oIndexField;
        }

        /// <summary>
        /// Searches only non-public instance members and compares attribute names case-sensitively.
        /// If several members carry the same name, the last one found wins, because the break
        /// leaves only the attribute loop. Returns null when no member carries the name.
        /// </summary>
        private object FindIndexFieldVariable(string strIndexFieldName, object oScriptObject)
        {
            object oIndexFieldVariable = null;
            Type eScriptType = oScriptObject.GetType();

            FieldInfo[] arFields = eScriptType.GetFields(BindingFlags.NonPublic | BindingFlags.Instance);

            foreach (FieldInfo oField in arFields)
            {
                object[] arAttributes = oField.GetCustomAttributes(typeof (IndexFieldVariableAttribute), false);
                foreach (IndexFieldVariableAttribute oAttribute in arAttributes)
                {
                    if (oAttribute.Name == strIndexFieldName)
                    {
                        oIndexFieldVariable = oField.GetValue(oScriptObject);
                        break;
                    }
                }
            }

            return oIndexFieldVariable;
        }

        /// <summary>
        /// Looks for a script method named "&lt;field&gt;_&lt;handler field name&gt;", ignoring
        /// case, where the field name is first passed through
        /// ScriptGeneratorBase.ReplaceNonAlphanumericCharacters. The first match is bound to the
        /// script object as a delegate of the event's handler type and passed to the matching
        /// non-public Override method of FieldScript. Nothing changes when no method matches.
        /// </summary>
        private void OverrideIndexFieldEventHandler(string strIndexFieldName,
                                                    object oIndexFieldVariable,
                                                    object oScriptObject,
                                                    FieldInfo oFieldInfo)
        {
            Type eScriptType = oScriptObject.GetType();

            MethodInfo[] arMethods =
                eScriptType.GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);

            foreach (MethodInfo oMethod in arMethods)
            {
                string strEventMethodName = string.Format("{0}_{1}",
                                                          ScriptGeneratorBase.ReplaceNonAlphanumericCharacters(strIndexFieldName),
                                                          oFieldInfo.Name);
                if (oMethod.Name.ToLower().Equals(strEventMethodName.ToLower()))
                {
                    Type eFieldScriptType = typeof (FieldScript);
                    // The handler field's name is also used as the event name on the field
                    // variable's type.
                    EventInfo oEventInfo =
                        oIndexFieldVariable.GetType().GetEvent(oFieldInfo.Name,
                                                               BindingFlags.Instance | BindingFlags.NonPublic |
                                                               BindingFlags.Public);
                    Type eEventType = oEventInfo.EventHandlerType;
                    Delegate oDelegate = Delegate.CreateDelegate(eEventType,
                                                                 oScriptObject,
                                                                 oMethod);

                    // Chooses the FieldScript override method by delegate type; the three handler
                    // types map one-to-one.
                    string strMethodName = "";
                    if (oFieldInfo.FieldType == typeof (FormatFieldEventHandler))
                    {
                        strMethodName = "OverrideFieldFormattingEventHandler";
                    }
                    else if (oFieldInfo.FieldType == typeof (PostFieldEventHandler))
                    {
                        strMethodName = "OverrideFieldPostProcessingEventHandler";
                    }
                    else if (oFieldInfo.FieldType == typeof (PreFieldEventHandler))
                    {
                        strMethodName = "OverrideFieldPreProcessingEventHandler";
                    }
                    MethodInfo oOverrideFieldEventMethod =
                        eFieldScriptType.GetMethod(strMethodName,
                                                   BindingFlags.Instance | BindingFlags.NonPublic);
                    oOverrideFieldEventMethod.Invoke(oIndexFieldVariable, new object[] {oDelegate});
                    break;
                }
            }
        }


        /// <summary>
        /// Single-field mode uses the loaded script object; other modes look up the FieldScript
        /// member for the name, and null comes back if there is none. A non-empty table name only
        /// triggers the row search, because the table comes from the field's own Table property.
        /// When the row and field are found, the variable is pointed at that cell; otherwise the
        /// variable's own field is returned.
        /// </summary>
        private IndexField GetIndexFieldObject(object oScriptObject,
                                               string strIndexFieldName,
                                               string strTableName,
                                               long lRowNumber)
        {
            IndexField oIndexField = null;

            if ((m_oDocument != null) || (m_oFolder != null) || (m_oIndexField != null))
            {
                object oIndexFieldVariable = null;
                if (m_oIndexField != null)
                {
                    oIndexFieldVariable = m_oScriptObject;
                }
                else
                {
                    oIndexFieldVariable = FindIndexFieldVariable(strIndexFieldName, m_oScriptObject);
                }
                if (oIndexFieldVariable != null)
                {
                    FieldInfo oIndexFieldVariableField = GetFieldFromType(typeof (FieldScript), typeof (IndexField));
                    oIndexField = (IndexField) oIndexFieldVariableField.GetValue(oIndexFieldVariable);

                    if (!string.IsNullOrEmpty(strTableName))
                    {
                        bool bIndexFieldFound = false;
                        // Rows are matched by RowNumber, so the default 1 from ParseTableInfo
                        // selects the row numbered 1.
                        TableRows oTableRows = ((Table) oIndexField.Table).TableRows;
                        foreach (TableRow oTableRow in oTableRows)
                        {
                            if (oTableRow.RowNumber == lRowNumber)
                            {
                                IndexFields oIndexFields = oTableRow.IndexFields;
                                foreach (IndexField oItem in oIndexFields)
                                {
                                    // Exact, case-sensitive name match within the row; the first
                                    // match wins.
                                    if (oItem.Name.CompareTo(strIndexFieldName) == 0)
                                    {
                                        bIndexFieldFound = true;
                                        oIndexField = oItem;
                                        break;
                                    }
                                }

                                // Keeps the COM collection wrappers reachable until their
                                // enumeration is done.
                                GC.KeepAlive(oIndexFields);
                                break;
                            }
                        }

                        GC.KeepAlive(oTableRows);

                        if (bIndexFieldFound)
                        {
                            // Moves the variable to the table cell, so the script's next event
                            // sees that cell. The change persists until another call moves it
                            // again.
                            SetIndexField(oIndexFieldVariable, oIndexField);
                        }
                    }
                }
            }

            return oIndexField;
        }

        /// <summary>
        /// Returns the first non-public instance field of exactly oFieldType on oObjectType, or
        /// null. The helpers rely on each script base class having only one field of the type they
        /// look for.
        /// </summary>
        private FieldInfo GetFieldFromType(Type oObjectType, Type oFieldType)
        {
            FieldInfo oFieldInfo = null;

            FieldInfo[] arFields = oObjectType.GetFields(BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (FieldInfo oField in arFields)
            {
                if (oField.FieldType == oFieldType)
                {
                    oFieldInfo = oField;
                    break;
                }
            }

            return oFieldInfo;
        }


        /// <summary>
        /// Finds a non-public instance method by name on oType, so the caller must pass the type
        /// where it can be found. Returns that method's return value. Exceptions thrown inside
        /// reach the caller wrapped in TargetInvocationException.
        /// </summary>
        protected object InvokeScriptMethod(Type oType, object oObject, string strMethodName, object[] oParams)
        {
            MethodInfo oMethod = oType.GetMethod(strMethodName, BindingFlags.Instance | BindingFlags.NonPublic);

            return oMethod.Invoke(oObject, oParams);
        }

        /// <summary>
        /// Only returns false: a ValidationErrorException sets the message and the active field
        /// name (empty when ActiveField is null), and any other inner exception is rethrown with
        /// the prefix.
        /// </summary>
        private bool HandleFieldException(TargetInvocationException oEx,
                                          ref string strValidationErrorMessage,
                                          ref string strActiveIndexField)
        {
            bool bIsValid = true;

            if (oEx.InnerException is ValidationErrorException)
            {
                ValidationErrorException oVEx = (ValidationErrorException) oEx.InnerException;
                IndexField oIndexField = oVEx.ActiveField;

                strValidationErrorMessage = oVEx.Message;
                strActiveIndexField = oIndexField != null ? oIndexField.Name : "";
                bIsValid = false;
            }
            else
            {
                RethrowExceptionWithPrefix(oEx);
            }

            return bIsValid;
        }

        /// <summary>
        /// Keeps only the inner message, not its type or stack. For example, assembly "S.dll" and
        /// message "Bad value" give "[ S.dll ] Bad value".
        /// </summary>
        private void RethrowExceptionWithPrefix(Exception oEx)
        {
            throw new Exception(string.Format("[ {0} ] {1}", m_stScriptAssembly, oEx.InnerException.Message));
        }

        /// <summary>
        /// Splits on a tab followed by '#'. "Qty\t#Items\t#2" gives Qty, Items and row 2. "Qty" or
        /// a two-part name gives only the first part with no table. A row text that is not a number
        /// falls back to 1.
        /// </summary>
        private IndexFieldTableInfo ParseTableInfo(string strName)
        {
            IndexFieldTableInfo tableInfo = new IndexFieldTableInfo();
            string[] strSplittedValues = strName.Split(new string[] {"\t#"},
                                                       StringSplitOptions.None);
            tableInfo.FieldName = strSplittedValues[0];
            tableInfo.TableName = string.Empty;
            tableInfo.RowNumber = 1;
            // Only exactly three parts count as a table reference; four or more are treated like a
            // plain name.
            if (strSplittedValues.Length == 3)
            {
                tableInfo.TableName = strSplittedValues[1];
                if (!long.TryParse(strSplittedValues[2],
                                   out tableInfo.RowNumber))
                {
                    tableInfo.RowNumber = 1;
                }
            }

            return tableInfo;
        }

        /// <summary>
        /// FinalReleaseComObject drops every reference the runtime wrapper holds, so the COM object
        /// is released now and not at finalization. Non-COM objects are only set to null. The
        /// fields are cleared, so a second call does nothing; wrappers the script object still
        /// references can no longer be used.
        /// </summary>
        private void ReleaseCOMObjects()
        {
            if (m_oBatch != null)
            {
                if (Marshal.IsComObject(m_oBatch)) Marshal.FinalReleaseComObject(m_oBatch);
                m_oBatch = null;
            }
            if (m_oDocument != null)
            {
                if (Marshal.IsComObject(m_oDocument)) Marshal.FinalReleaseComObject(m_oDocument);
                m_oDocument = null;
            }
            if (m_oFolder != null)
            {
                if (Marshal.IsComObject(m_oFolder)) Marshal.FinalReleaseComObject(m_oFolder);
                m_oFolder = null;
            }
            if (m_oIndexField != null)
            {
                if (Marshal.IsComObject(m_oIndexField)) Marshal.FinalReleaseComObject(m_oIndexField);
                m_oIndexField = null;
            }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases the held COM objects only once; the script object and loaded assemblies stay as
        /// they are. If TriggerBatchUnload already ran, the fields are null and nothing more is
        /// released.
        /// </summary>
        public void Dispose()
        {
            if (!m_bDispose)
            {
                ReleaseCOMObjects();
                m_bDispose = true;
            }
        }

        #endregion
    }
}
