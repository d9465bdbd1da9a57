/*
 * Declares three COM-visible interfaces that capture and administration modules call: one for
 * loading and firing scripts, one for generating script projects, and one for formatting and
 * validating field values. Each is a dual interface with a fixed GUID, so clients can bind either
 * early through the vtable or late through IDispatch. Early-bound clients depend on member order,
 * so reordering or inserting members breaks them unless the GUID changes too. Many methods take
 * `ref` parameters, which marshal as in/out: the caller passes a value in and reads back whatever
 * the implementation leaves there.
 */
using System.Runtime.InteropServices;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
    /// <summary>The script runtime as the capture modules call it (NetScript).</summary>
    [ComVisible(true),
     InterfaceType(ComInterfaceType.InterfaceIsDual),
     Guid("470B6CFE-95C5-4C14-BCA0-CB276A784C03")]
    public interface INetScript
    {
        /// <summary>
        /// This property is read-only for callers, since the interface declares no setter.
        /// </summary>
        bool SuppressFieldEventsOnDocClose { get; }

        /// <summary>
        /// The module object arrives typed as `object`, so the interface fixes no COM type for it;
        /// the assembly is named by a string.
        /// </summary>
        void LoadDocumentScript(object oDocument, string strAssembly, ApplicationEnum eApplication);
        void LoadFieldScript(object oIndexField, string strAssembly, ApplicationEnum eApplication);
        void LoadFolderScript(object oFolder, string strAssembly, ApplicationEnum eApplication);
        void LoadRecognitionScript(string strAssembly);
        void AddCustomFieldScript(string strFieldTypeName, string strAssembly);
        string GetIndexFieldValue(string strIndexFieldName, string strDefaultValue);

        void TriggerBatchLoad();
        void TriggerBatchUnload();
        /// <summary>
        /// `bSaveAndSkip` is in/out: the caller's value goes in and is read back after the call.
        /// </summary>
        void TriggerDocumentPreProcessing(bool bAlreadyProcessed, ref bool bSaveAndSkip);
        void TriggerDocumentPostProcessing(bool bDataAccepted);
        void TriggerFieldFormatting(string strIndexFieldName, ref string strDisplayValue);
        /// <summary>
        /// This method reports through both its bool return and four in/out parameters, including
        /// the name of the field to make active.
        /// </summary>
        bool TriggerFieldPreProcessing(string strIndexFieldName, ref bool bSaveAndSkipDocumentOrFolder,
                                       ref bool bSaveAndSkipField, ref string strValidationErrorMessage,
                                       ref string strActiveIndexFieldName);
        bool TriggerFieldPostProcessing(string strIndexFieldName, string strEnteredValue,
                                        ref string strValidationErrorMessage, ref string strActiveIndexFieldName);
        void TriggerFolderPreProcessing(bool bAlreadyProcessed, ref bool bSaveAndSkip);
        void TriggerFolderPostProcessing(bool bDataAccepted);
        void TriggerRecognitionLoading(ref bool bImageFileRequired);
        void TriggerRecognitionUnloading();
        /// <summary>
        /// Confidence, registration offsets, skip flag and value are in/out, while the image file
        /// and search text are inputs only.
        /// </summary>
        void TriggerRecognitionPreProcessing(ref int nConfidence, string strImageFile, ref int nRegistrationHorizBMU,
                                             ref int nRegistrationVertBMU, ref bool bSaveAndSkip, string strSearchText,
                                             ref string strValue);
        void TriggerRecognitionPostProcessing(ref int nConfidence, string strImageFile, ref int nRegistrationHorizBMU,
                                              ref int nRegistrationVertBMU, string strSearchText, ref string strValue);
    }

    /// <summary>The script project generator as the administration module calls it (NetScriptGenerator).</summary>
    [ComVisible(true),
     InterfaceType(ComInterfaceType.InterfaceIsDual),
     Guid("ED9DA370-B7C8-4309-9272-05E14B81C717")]
    public interface INetScriptGenerator
    {
        /// <summary>
        /// The administration application is passed untyped as `object`; `nScriptID` identifies the
        /// script being generated.
        /// </summary>
        void GenerateDocumentScript(object oAdminApplication, string strDocumentClassName, string strOriginalName,
                                    string strScriptName, int nScriptID);
        void GenerateFolderScript(object oAdminApplication, string strFolderClassName, string strOriginalName,
                                  string strScriptName, int nScriptID);
        void GenerateRecognitionScript(object oAdminApplication, string strRecognitionProfileName, int nScriptID);
        void GenerateFieldScript(object oAdminApplication, string strFieldTypeName, int nScriptID);
    }

    /// <summary>Field formatting and validation as the capture modules call them (NetScriptUtility).</summary>
    [ComVisible(true),
     InterfaceType(ComInterfaceType.InterfaceIsDual),
     Guid("A5C780FC-4CA1-41C5-A607-4284383E2143")]
    public interface INetScriptUtility
    {
        /// <summary>
        /// Each Format and Validate method returns a bool and takes the value by `ref`, so the
        /// caller's string can come back rewritten.
        /// </summary>
        bool FormatDecimal(ref string strValue, int nPrecision, int nScale);
        bool FormatDouble(ref string strValue);
        bool FormatReal(ref string strValue);
        bool FormatInteger(ref string strValue);
        bool FormatSmallInteger(ref string strValue);
        bool FormatDate(ref string strValue);
        bool FormatTime(ref string strValue);
        bool ValidateDecimal(ref string strValue, int nPrecision, int nScale);
        bool ValidateDouble(ref string strValue);
        bool ValidateReal(ref string strValue);
        bool ValidateInteger(ref string strValue);
        bool ValidateSmallInteger(ref string strValue);
        bool ValidateDate(ref string strValue);
        bool ValidateTime(ref string strValue);
        bool ValidateVarChar(ref string strValue, int nMaxLength);
    }
}
