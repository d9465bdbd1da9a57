Option Strict On
Option Explicit On

Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Class ACIRsaService
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ACIRsaService
        '
        Me.ServiceName = "ACIS Remote Synchronization Agent"

    End Sub

    Public Sub New(ByVal oAscView As frmMain)
        InitializeComponent()

        m_oAscView = oAscView

        ' Indicates the Main Form that a synchronization timer is required
        m_oAscView.SyncTimerNeeded = True

        ' Create a second thread and call the RunServiceDelegate
        Dim thread As New Threading.Thread(AddressOf RunServiceDelegate)
        thread.Start()

    End Sub

    Private Sub RunServiceDelegate()
        Run(Me)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
    End Sub

    Protected Overrides Sub OnStop()
        ' Invoke needs a window handle; without one, Application.Exit is not called here.
        If m_oAscView.IsHandleCreated Then
            m_oAscView.Invoke(New Action(AddressOf Application.Exit))
        End If
    End Sub

    Private m_oAscView As frmMain

End Class
