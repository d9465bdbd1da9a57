using System;
using Galtarix.AscentCaptureModule;

namespace Galtarix.AscentCapture.Scripting
{
    /// <summary>
    /// Base class of a document validation script. NetScript creates the script, fills its
    /// FieldScript variables and calls the Raise methods by reflection.
    /// </summary>
    public class DocumentValidationScript
    {
        private ApplicationEnum m_eApplication;

        /// <summary>Raised when the batch opens; the sender is the batch.</summary>
        public event EventHandler BatchLoading;
        /// <summary>Raised when the batch closes; the sender is the batch.</summary>
        public event EventHandler BatchUnloading;
        public event PreDocumentEventHandler DocumentPreProcessing;
        public event PostDocumentEventHandler DocumentPostProcessing;

        /// <summary>The capture module that runs the script.</summary>
        public ApplicationEnum Application
        {
            get { return m_eApplication; }
        }

        internal void RaiseBatchLoadingEvent(Batch oBatch)
        {
            if (BatchLoading != null) BatchLoading(oBatch, EventArgs.Empty);
        }

        internal void RaiseBatchUnloadingEvent(Batch oBatch)
        {
            if (BatchUnloading != null) BatchUnloading(oBatch, EventArgs.Empty);
        }

        internal PreDocumentEventArgs RaiseDocumentPreProcessingEvent(Document oDocument, bool bAlreadyProcessed)
        {
            PreDocumentEventArgs oArgs = new PreDocumentEventArgs(oDocument, bAlreadyProcessed);
            if (DocumentPreProcessing != null) DocumentPreProcessing(this, oArgs);
            return oArgs;
        }

        internal void RaiseDocumentPostProcessingEvent(Document oDocument, bool bDataAccepted)
        {
            if (DocumentPostProcessing != null) DocumentPostProcessing(this, new PostDocumentEventArgs(oDocument, bDataAccepted));
        }
    }

    /// <summary>Base class of a folder validation script (as DocumentValidationScript, for folders).</summary>
    public class FolderValidationScript
    {
        private ApplicationEnum m_eApplication;

        /// <summary>Raised when the batch opens; the sender is the batch.</summary>
        public event EventHandler BatchLoading;
        /// <summary>Raised when the batch closes; the sender is the batch.</summary>
        public event EventHandler BatchUnloading;
        public event PreFolderEventHandler FolderPreProcessing;
        public event PostFolderEventHandler FolderPostProcessing;

        /// <summary>The capture module that runs the script.</summary>
        public ApplicationEnum Application
        {
            get { return m_eApplication; }
        }

        internal void RaiseBatchLoadingEvent(Batch oBatch)
        {
            if (BatchLoading != null) BatchLoading(oBatch, EventArgs.Empty);
        }

        internal void RaiseBatchUnloadingEvent(Batch oBatch)
        {
            if (BatchUnloading != null) BatchUnloading(oBatch, EventArgs.Empty);
        }

        internal PreFolderEventArgs RaiseFolderPreProcessingEvent(Folder oFolder, bool bAlreadyProcessed)
        {
            PreFolderEventArgs oArgs = new PreFolderEventArgs(oFolder, bAlreadyProcessed);
            if (FolderPreProcessing != null) FolderPreProcessing(this, oArgs);
            return oArgs;
        }

        internal void RaiseFolderPostProcessingEvent(Folder oFolder, bool bDataAccepted)
        {
            if (FolderPostProcessing != null) FolderPostProcessing(this, new PostFolderEventArgs(oFolder, bDataAccepted));
        }
    }

    /// <summary>Base class of a recognition script, run by the recognition module.</summary>
    public class RecognitionScript
    {
        public event RecognitionBatchLoadingHandler BatchLoading;
        public event RecognitionBatchUnloadingHandler BatchUnloading;
        public event PreRecognitionEventHandler RecognitionPreProcessing;
        public event PostRecognitionEventHandler RecognitionPostProcessing;

        /// <summary>Returns whether the script needs the image file (the handler may change the host's default).</summary>
        internal bool RaiseBatchLoadingEvent(bool bImageFileRequired)
        {
            if (BatchLoading != null) BatchLoading(this, ref bImageFileRequired);
            return bImageFileRequired;
        }

        internal void RaiseBatchUnloadingEvent()
        {
            if (BatchUnloading != null) BatchUnloading(this);
        }

        internal PreRecognitionEventArgs RaiseRecognitionPreProcessingEvent(int nConfidence, string strImageFile,
            int nRegistrationHorizBMU, int nRegistrationVertBMU, bool bSaveAndSkip, string strSearchText, string strValue)
        {
            PreRecognitionEventArgs oArgs = new PreRecognitionEventArgs(nConfidence, strImageFile, nRegistrationHorizBMU,
                nRegistrationVertBMU, bSaveAndSkip, strSearchText, strValue);
            if (RecognitionPreProcessing != null) RecognitionPreProcessing(this, oArgs);
            return oArgs;
        }

        internal PostRecognitionEventArgs RaiseRecognitionPostProcessingEvent(int nConfidence, string strImageFile,
            int nRegistrationHorizBMU, int nRegistrationVertBMU, string strSearchText, string strValue)
        {
            PostRecognitionEventArgs oArgs = new PostRecognitionEventArgs(nConfidence, strImageFile, nRegistrationHorizBMU,
                nRegistrationVertBMU, strSearchText, strValue);
            if (RecognitionPostProcessing != null) RecognitionPostProcessing(this, oArgs);
            return oArgs;
        }
    }
}
