namespace Galtarix.AscentCapture.Scripting
{
    // Summary:
    //     Represents the method that will be called when the FormatField event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.FormatFieldEventArgs that contains the event data.
    public delegate void FormatFieldEventHandler(object sender, FormatFieldEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PostDocument event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PostDocumentEventArgs that contains the event data.
    public delegate void PostDocumentEventHandler(object sender, PostDocumentEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PostField event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PostFieldEventArgs that contains the event data.
    public delegate void PostFieldEventHandler(object sender, PostFieldEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PostFolder event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PostFolderEventArgs that contains the event
    //     data.
    public delegate void PostFolderEventHandler(object sender, PostFolderEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PostRecognition event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PostRecognitionEventArgs that contains the event
    //     data.
    public delegate void PostRecognitionEventHandler(object sender, PostRecognitionEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PreDocument event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PreDocumentEventArgs that contains the event data.
    public delegate void PreDocumentEventHandler(object sender, PreDocumentEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PreField event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PreFieldEventArgs that contains the event data.
    public delegate void PreFieldEventHandler(object sender, PreFieldEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PreFolder event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PreFolderEventArgs that contains the event
    //     data.
    public delegate void PreFolderEventHandler(object sender, PreFolderEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the PreRecognition event is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   e:
    //     A Galtarix.AscentCapture.Scripting.PreRecognitionEventArgs that contains the event
    //     data.
    public delegate void PreRecognitionEventHandler(object sender, PreRecognitionEventArgs e);
    //
    // Summary:
    //     Represents the method that will be called when the RecognitionBatchLoading event
    //     is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    //
    //   ImageFileRequired:
    //     A value that indicates whether the image file is required.
    public delegate void RecognitionBatchLoadingHandler(object sender, ref bool ImageFileRequired);
    //
    // Summary:
    //     Represents the method that will be called when the RecognitionBatchUnloading event
    //     is raised.
    //
    // Parameters:
    //   sender:
    //     The event source.
    public delegate void RecognitionBatchUnloadingHandler(object sender);
}
