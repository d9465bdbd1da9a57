Imports Microsoft.Win32 : Imports Galtarix.RENLETEC.Configuration
Imports Galtarix.UnattendedModules

''' <summary>
''' RunInstaller lets the install tools find this class; the service runs as LocalSystem.
''' </summary>
<System.ComponentModel.RunInstallerAttribute(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer
    Implements IProjectInstaller

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents serviceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents _serviceInstaller As System.ServiceProcess.ServiceInstaller
    Private Sub InitializeComponent()
        Me.serviceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller
        Me._serviceInstaller = New System.ServiceProcess.ServiceInstaller
        '
        'serviceProcessInstaller
        '
        Me.serviceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.serviceProcessInstaller.Password = Nothing
        Me.serviceProcessInstaller.Username = Nothing
        '
        '_serviceInstaller
        '
        Me._serviceInstaller.Description = "ACIS Remote Synchronization Agent"
        Me._serviceInstaller.ServiceName = "ACIS Remote Synchronization Agent"
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.serviceProcessInstaller, Me.ServiceInstaller})

    End Sub

#End Region

#Region " Work Methods "

    Public ReadOnly Property ServiceInstaller() As System.ServiceProcess.ServiceInstaller Implements IProjectInstaller.ServiceInstaller
        Get
            Return Me._serviceInstaller
        End Get
    End Property

    ' to register the serviced instance is installed.  It is the 
    'responsibilities of the service to have made sure it can be started.
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        ' The base install runs first so the service's registry key exists before it is opened.
        MyBase.Install(stateSaver)

        Dim regKey As RegistryKey
        regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceInstaller.ServiceName, True)
        Try
            'add the /SERVICE switch to the command line associated with our service
            Dim strCommand As String
            ' Instance 1 keeps the plain command; a later instance such as 3 gets "-instance:3" so
            ' each service starts its own instance.
            If AscentInfo.InstanceID > 1 Then
                ' The path is quoted so a path with spaces stays a single argument.
                strCommand = String.Format("""{0}"" /SERVICE -instance:{1}", Context.Parameters("assemblypath"), AscentInfo.InstanceID)
            Else
                strCommand = String.Format("""{0}"" /SERVICE", Context.Parameters("assemblypath"))
            End If
            ' ImagePath is the command the service manager launches, so /SERVICE reaches every
            ' start.
            regKey.SetValue("ImagePath", strCommand)
        Finally
            ' Closing in Finally releases the key even if SetValue throws.
            regKey.Close()
        End Try
    End Sub

#End Region

End Class
