Imports System.Runtime.Serialization

''' <summary>
''' Exception to indicate that a function depends on Server property being set, but it hasn't been yet
''' </summary>
Public Class ServerNotSetException
    Inherits Exception

    ''' <summary>
    ''' Private Constant so language strings only need to be set in one place
    ''' </summary>
    Private Const ErrorMessage As String = "absErrorServerNotSet"


#Region "Constructors"

    ''' <summary>
    ''' Constructor that sets the Message property to an 'empty' message (i.e. holds language key)
    ''' </summary>
    ''' <remarks>When writing messages to ACLog, the logging methods will call ACUiAPI.GetLanguageString()
    ''' This distinguishes exception messages from other log output</remarks>
    Public Sub New()
        ' Message holds the key constant, not readable text, so code that inspects Message sees
        ' the key.
        MyBase.New(ErrorMessage)

    End Sub

    ''' <summary>
    ''' Constructor that passes message to Exception.Message property
    ''' </summary>
    ''' <param name="message">'Empty' message (i.e. holds language key)</param>
    ''' <remarks>When writing messages to ACLog, the logging methods will call ACUiAPI.GetLanguageString()
    ''' This distinguishes exception messages from other log output</remarks>
    Public Sub New(ByVal message As String)
        ' The message is stored unchanged, so it should also be a language key for it to resolve
        ' in the log.
        MyBase.New(message)

    End Sub

    ''' <summary>
    ''' Constructor that passes message to Exception.Message property and passes given inner exception
    ''' to Exception.InnerException property
    ''' </summary>
    ''' <param name="innerException">Exception to set to InnerException property</param>
    ''' <remarks>To be used for exceptions that recovered from earlier exceptions</remarks>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        ' Keeping the inner exception keeps the original failure and its stack trace reachable
        ' from this one.
        MyBase.New(message, innerException)

    End Sub

    ''' <summary>
    ''' Constructor required for serialization; used to rehydrate exception objects
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The base constructor restores Message and InnerException from info; this class adds no
        ' fields of its own.
        MyBase.New(info, context)

    End Sub

#End Region

End Class
