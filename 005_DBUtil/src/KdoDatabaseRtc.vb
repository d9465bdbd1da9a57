Option Explicit On

Imports Galtarix.IKdoLib

''' <summary>
''' The database utility's connection to the system database as the data layer's configuration
''' names it. Opening logs on to the configured back end with the configured user and password
''' (a failed login is COM error 4148), then opens the database.
''' </summary>
Friend Class KdoDatabaseRtc
    Inherits KdoDatabaseClass
    Implements IDisposable

    Public Shadows Sub Open()
        Logon(Utilities.GetIDorvolinConfig())
        MyBase.Open()
    End Sub

    ''' <summary>
    ''' Opens with the back end and logon of another configuration file (e.g. a temporary copy). A
    ''' refused logon leaves the database closed (IsOpen False) instead of throwing.
    ''' </summary>
    Public Shadows Sub OpenWithConfig(ByVal strConfigFile As String)
        If Not System.IO.File.Exists(strConfigFile) Then
            MyBase.OpenWithConfig(strConfigFile)
        End If
        Try
            Logon(New Galtarix.DorvolinDb.DorvolinConfig(strConfigFile))
        Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = KdoStore.KdoErrLoginFailed
            Exit Sub
        End Try
        MyBase.OpenWithConfig(strConfigFile)
    End Sub

    ''' <summary>
    ''' Writes the default values of a new database: its tables and default rows come with the
    ''' schema, which opening applies.
    ''' </summary>
    Public Sub InitDefaultValues()
        If Not IsOpen Then
            MyBase.Open()
        End If
    End Sub

    ''' <summary>
    ''' Creates the system database and, for another back end, its (empty) database with the
    ''' configured logon.
    ''' </summary>
    Public Shadows Sub Create()
        MyBase.Create()
        Dim oCfg As Galtarix.IDorvolinDb.IDorvolinConfig = Utilities.GetIDorvolinConfig()
        If Not oCfg.IsAscentCaptureInstance Then
            Dim strStore As String = StorePath(oCfg)
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strStore))
            KdoStore.SetLogon(strStore, If(oCfg.IsDBMSSqlServer And Not oCfg.SqlAuthentication, Nothing, oCfg.UserID), oCfg.UserPassword)
        End If
    End Sub

    Private Shared Sub Logon(ByVal oCfg As Galtarix.IDorvolinDb.IDorvolinConfig)
        If oCfg.IsAscentCaptureInstance Then
            Exit Sub
        End If
        KdoStore.CheckLogon(StorePath(oCfg), oCfg.UserID, oCfg.UserPassword)
    End Sub

    Private Shared Function StorePath(ByVal oCfg As Galtarix.IDorvolinDb.IDorvolinConfig) As String
        Dim strKind As String
        If oCfg.IsDBMSOracle Then
            strKind = "Oracle"
        ElseIf oCfg.IsDBMSIbmDb2 Then
            strKind = "IbmDb2"
        Else
            strKind = "SqlServer"
        End If
        Return KdoStore.GetPath(strKind, oCfg.DatabaseServer, oCfg.DatabaseName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class
