/*
 * Argument objects for the script events: a Raise method in FieldScript or a script base class
 * builds one and passes it to the handlers, and for formatting, pre-processing and recognition
 * events the host reads it back afterwards. Properties with a public setter carry a handler's
 * decision back; private-set ones carry host input and cannot change after construction. The
 * post-field, post-document and post-folder args are built inside their Raise methods and not
 * returned, so they only inform the handler.
 */
using System;
using Galtarix.AscentCaptureModule;

namespace Galtarix.AscentCapture.Scripting
{
    /// <summary>
    /// Passed in by the caller of RaiseFieldFormattingEvent, which keeps the reference and reads
    /// DisplayValue after the handlers run.
    /// </summary>
    public class FormatFieldEventArgs : EventArgs
    {
        public FormatFieldEventArgs(IndexField oIndexField, string strDisplayValue)
        {
            IndexField = oIndexField;
            DisplayValue = strDisplayValue;
        }

        public IndexField IndexField { get; private set; }
        /// <summary>
        /// Settable so a handler can replace the text shown for the field; with several handlers,
        /// each sees the value the one before it left.
        /// </summary>
        public string DisplayValue { get; set; }
    }

    public class PreFieldEventArgs : EventArgs
    {
        public enum SkipModeEnum
        {
            NoSkip = 0,
            SkipEntireDocumentOrFolder = 1,
            SkipCurrentField = 2
        }

        public PreFieldEventArgs(IndexField oIndexField)
        {
            IndexField = oIndexField;
            // Set explicitly to NoSkip (0), which is what the host gets back from
            // RaiseFieldPreProcessingEvent when no handler changes it.
            SkipMode = SkipModeEnum.NoSkip;
        }

        public IndexField IndexField { get; private set; }
        public SkipModeEnum SkipMode { get; set; }
    }

    public class PostFieldEventArgs : EventArgs
    {
        public PostFieldEventArgs(IndexField oIndexField, string strValue)
        {
            IndexField = oIndexField;
            Value = strValue;
        }

        public IndexField IndexField { get; private set; }
        /// <summary>The value the operator entered.</summary>
        public string Value { get; private set; }
    }

    public class PreDocumentEventArgs : EventArgs
    {
        public PreDocumentEventArgs(Document oDocument, bool bAlreadyProcessed)
        {
            Document = oDocument;
            AlreadyProcessed = bAlreadyProcessed;
        }

        public Document Document { get; private set; }
        public bool AlreadyProcessed { get; private set; }
        /// <summary>
        /// Not set by the constructor, so it starts false; a handler sets it and the host reads it
        /// from the args that RaiseDocumentPreProcessingEvent returns.
        /// </summary>
        public bool SaveAndSkip { get; set; }
    }

    public class PostDocumentEventArgs : EventArgs
    {
        public PostDocumentEventArgs(Document oDocument, bool bDataAccepted)
        {
            Document = oDocument;
            DataAccepted = bDataAccepted;
        }

        public Document Document { get; private set; }
        public bool DataAccepted { get; private set; }
    }

    public class PreFolderEventArgs : EventArgs
    {
        public PreFolderEventArgs(Folder oFolder, bool bAlreadyProcessed)
        {
            Folder = oFolder;
            AlreadyProcessed = bAlreadyProcessed;
        }

        public Folder Folder { get; private set; }
        public bool AlreadyProcessed { get; private set; }
        /// <summary>
        /// Starts false as in the document form; the host reads it from the args that
        /// RaiseFolderPreProcessingEvent returns.
        /// </summary>
        public bool SaveAndSkip { get; set; }
    }

    public class PostFolderEventArgs : EventArgs
    {
        public PostFolderEventArgs(Folder oFolder, bool bDataAccepted)
        {
            Folder = oFolder;
            DataAccepted = bDataAccepted;
        }

        public Folder Folder { get; private set; }
        public bool DataAccepted { get; private set; }
    }

    public class PreRecognitionEventArgs : EventArgs
    {
        public PreRecognitionEventArgs(int nConfidence, string strImageFile, int nRegistrationHorizBMU,
                                       int nRegistrationVertBMU, bool bSaveAndSkip, string strSearchText,
                                       string strValue)
        {
            Confidence = nConfidence;
            ImageFile = strImageFile;
            RegistrationHorizBMU = nRegistrationHorizBMU;
            RegistrationVertBMU = nRegistrationVertBMU;
            // Unlike the document and folder args, SaveAndSkip starts from a value the host
            // supplies rather than false.
            SaveAndSkip = bSaveAndSkip;
            SearchText = strSearchText;
            Value = strValue;
        }

        /// <summary>
        /// Confidence, the registration values, SaveAndSkip and Value are settable so a handler can
        /// adjust them before the host reads the returned args; ImageFile and SearchText stay
        /// fixed.
        /// </summary>
        public int Confidence { get; set; }
        public string ImageFile { get; private set; }
        public int RegistrationHorizBMU { get; set; }
        public int RegistrationVertBMU { get; set; }
        public bool SaveAndSkip { get; set; }
        public string SearchText { get; private set; }
        public string Value { get; set; }
    }

    /// <summary>
    /// Returned by RaiseRecognitionPostProcessingEvent, so unlike the other post-event args its
    /// settable Confidence, registration values and Value reach the host after the handler runs.
    /// </summary>
    public class PostRecognitionEventArgs : EventArgs
    {
        public PostRecognitionEventArgs(int nConfidence, string strImageFile, int nRegistrationHorizBMU,
                                        int nRegistrationVertBMU, string strSearchText, string strValue)
        {
            Confidence = nConfidence;
            ImageFile = strImageFile;
            RegistrationHorizBMU = nRegistrationHorizBMU;
            RegistrationVertBMU = nRegistrationVertBMU;
            SearchText = strSearchText;
            Value = strValue;
        }

        public int Confidence { get; set; }
        public string ImageFile { get; private set; }
        public int RegistrationHorizBMU { get; set; }
        public int RegistrationVertBMU { get; set; }
        public string SearchText { get; private set; }
        public string Value { get; set; }
    }
}
