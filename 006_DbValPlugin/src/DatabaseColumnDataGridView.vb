Imports System.ComponentModel
Imports System.Windows.Forms
Imports Galtarix.ValPMgr

''' <summary>
''' Provide ability to perform validation within the grid view.
''' </summary>
Public Class DatabaseColumnDataGridView
    Inherits DataGridView

#Region "Properties/Methods/Event Handlers"

    ''' <summary>
    ''' Setup information for the plugin to enable setup of the user interface.
    ''' </summary>
    Public Property SetupData As ValPluginSetupData

    ''' <summary>
    ''' Validate the data grid view.
    ''' </summary>
    Public Sub PerformValidation()
        ' Raises Validating with a fresh CancelEventArgs. If a handler cancels, the caller is
        ' not told.
        OnValidating(New CancelEventArgs)
    End Sub


#End Region

End Class
