Imports Galtarix.IDorvolinDb
Imports Galtarix.DBCopy

Friend Class clsDatabaseInstaller : Implements IDisposable

    Private m_oConfig As IDorvolinConfig
    Private m_oDatabase As KdoDatabaseRtc

    Public Sub New()
        m_oDatabase = New KdoDatabaseRtc()

        ' Set database security password
        ' This can be done in the global section of an RTC module.  It will
        ' allow the RTC module to access the KDO.
        m_oDatabase.ActivatePassword = "YOUR_ACTIVATE_PASSWORD"
    End Sub

    ''' <summary>
    ''' Both install paths set IsCreatedDatabase and then run the same finishing steps. Only this
    ''' flag records whether the database was attached or newly created.
    ''' </summary>
    Public Sub InstallExistingDatabase(ByRef oDorvolinConfig As IDorvolinConfig)
        m_oConfig = oDorvolinConfig

        '
        ' *******  IMPORTANT ******
        ' To comply with Galtarix standards, always set the 
        ' ActivatePassword property before calling 
        ' Create() or InitializeExistingDatabase()
        ' 
        m_oDatabase.InitializeExistingDatabase()

        oDorvolinConfig.IsCreatedDatabase = False

        FinishInstallation()
    End Sub

    Public Sub CreateDatabase(ByRef oDorvolinConfig As IDorvolinConfig)
        m_oConfig = oDorvolinConfig

        m_oDatabase.Create()

        oDorvolinConfig.IsCreatedDatabase = True

        FinishInstallation()
    End Sub

    ''' <summary>
    ''' IsDatabaseInstalled is set before defaults are written and the catalog is exported. If
    ''' either step throws, the flag stays True.
    ''' </summary>
    Private Sub FinishInstallation()
        ' mark this option to true and Om will install watchdog into system startup
        m_oConfig.IsDatabaseInstalled = True
        InitializeDefaultValues()
        ExportCatalogToXml()
    End Sub

    Private Sub InitializeDefaultValues()

        m_oConfig.IsDatabaseInstalled = True

        ' Defaults are written inside an admin session that is opened here and closed right after.
        m_oDatabase.OpenAdmin()

        '
        ' There are no CreateDefaultValues() or CreateDefaultChildren() methods 
        ' when using the Galtarix BCDBCom KDO.  They only exist in the Galtarix DB KDO.
        ' An equivalent, CreateDefaultValues(), was created for this sample RTC 
        ' , and is called from KdoDatabaseRtc.Initialize() 
        '
        m_oDatabase.InitDefaultValues()

        m_oDatabase.Close()

    End Sub

    Private Sub ExportCatalogToXml()
        Dim p As New AcisXML
        p.SimpleExportCatalogToXml()
    End Sub


#Region "IDisposable Members"

    ''' <summary>
    ''' Only the database object is released. The config object belongs to the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_oDatabase.Dispose()
    End Sub

#End Region



End Class
