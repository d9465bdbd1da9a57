''' <summary>
''' Holds constants and enumerations shared across the plugin: database kinds, the modes
''' DbValidation runs in, match-handling choices, error codes, tab indexes and validation triggers.
''' The runtime and setup classes compare configuration values against these enums to decide what a
''' lookup does.
''' </summary>
Module modEnums

    Public Const HIDD_DATABASE_VALIDATION_ODBC_DATA_SOURCE = 156210
    Public Const HIDD_DATABASE_VALIDATION_DATABASE_TAB = 156673
    Public Const HIDD_DATABASE_VALIDATION_TABLE_SETTINGS_TAB = 156674
    Public Const HIDD_DATABASE_VALIDATION_OPTIONS_TAB = 156675
    Public Const HIDD_DATABASE_VALIDATION_WORKSTATION_TAB = 156676
    Public Const HIDD_DATABASE_VALIDATION_ACISERVER_TAB = 156677
    Public Const HIDD_DATABASE_VALIDATION_MULTIPLE_MATCH = 156688
    Public Const HIDD_DATABASE_VALIDATION_ERROR = 156689

    Public Enum DorvolinDbType As Integer
        DorvolinDbTypeAccess = 1
        DorvolinDbTypeODBC = 2
    End Enum

    ''' <summary>
    ''' LoadValidation sets Runtime; the setup class's warning and error publishing sets Publish.
    ''' </summary>
    Public Enum DorvolinDbValMode As Integer
        DorvolinDbValModeSetup = 0
        DorvolinDbValModePublish = 1
        DorvolinDbValModeRuntime = 2
    End Enum

    ''' <summary>
    ''' HandleMultipleMatch handles RemainOnField, Continue and Choose; None falls to its Case Else
    ''' and throws.
    ''' </summary>
    Public Enum DorvolinDbValMultipleMatch As Integer
        DorvolinDbValMultipleMatchNone = 0
        DorvolinDbValMultipleMatchRemainOnField = 1
        DorvolinDbValMultipleMatchContinue = 2
        DorvolinDbValMultipleMatchChoose = 3
    End Enum

    ''' <summary>
    ''' HandleNoMatch throws for None. RuntimeEvent lets the document continue after an exception
    ''' only when the value is Continue.
    ''' </summary>
    Public Enum DorvolinDbValNoMatch As Integer
        DorvolinDbValNoMatchNone = 0
        DorvolinDbValNoMatchRemainOnField = 1
        DorvolinDbValNoMatchContinue = 2
    End Enum

    ''' <summary>
    ''' The negative values are HRESULT-style codes used as exception HResults and Err.Raise
    ''' numbers. DorvolinDbValErrDbLookupMgr is a small positive number instead.
    ''' </summary>
    Public Enum DorvolinDbValResource As Integer
        DorvolinDbValErrBase = -2147212504
        DorvolinDbValErrQuery = -2147212502
        DorvolinDbValErrInvalidTrigger = -2147212496
        DorvolinDbValErrIndexFieldNotFound = -2147212495
        DorvolinDbValErrCloseConnection = -2147212494
        DorvolinDbValErrSchema = -2147212493
        DorvolinDbValErrDbLookupMgr = 9020
    End Enum

    ''' <summary>
    ''' First and Last alias the Database and ACIServer values, so they give the bounds 0 to 4 of
    ''' the tab indexes.
    ''' </summary>
    Public Enum DorvolinDbValTabs As Integer
        DorvolinDbValTabFirst = 0
        DorvolinDbValTabDatabase = 0
        DorvolinDbValTabTableSettings = 1
        DorvolinDbValTabOptions = 2
        DorvolinDbValTabWorkstation = 3
        DorvolinDbValTabACIServer = 4
        DorvolinDbValTabLast = 4
    End Enum

    ''' <summary>
    ''' ValidationApplies compares each process event against one of these. None matches no event,
    ''' so validation never runs.
    ''' </summary>
    Public Enum DorvolinDbValTrigger As Integer
        DorvolinDbValTriggerNone = 0
        DorvolinDbValDocumentPreProcess = 1
        DorvolinDbValFieldPreProcess = 2
        DorvolinDbValFieldPostProcess = 3
        DorvolinDbValDocumentPostProcess = 4
    End Enum

    Public Enum RuntimeEventErrorResult As Integer
        Success = 0
        Error_Renamed = 1
        Retry = 2
    End Enum

End Module
