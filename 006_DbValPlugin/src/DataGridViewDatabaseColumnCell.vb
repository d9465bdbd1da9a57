' Grid cell that shows a row's index-field mapping as text and passes editing to the custom panel
' control named by EditType. Its display text comes from the row's bound DbValColumn rather than
' from the cell value.
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Handles usage of DMS Index Field to Database Column relationship
''' </summary>
''' <remarks></remarks>
Friend Class DataGridViewDatabaseColumnCell
    Inherits DataGridViewTextBoxCell
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            Return GetType(DataGridViewDatabaseColumnEditingControl)
        End Get
    End Property

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        ' Mono's text-box cell would swap the panel for its own text box here.
        If Not TypeOf DataGridView.EditingControl Is DataGridViewDatabaseColumnEditingControl Then
            MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        End If
    End Sub

    ''' <summary>
    ''' The value argument is ignored, and the row's DataBoundItem must be a DbValColumn.
    ''' Display-only takes priority over a mapping, so a display-only column shows the resource
    ''' caption even when IndexField is set.
    ''' </summary>
    Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, ByVal valueTypeConverter As TypeConverter, ByVal formattedValueTypeConverter As TypeConverter, ByVal context As DataGridViewDataErrorContexts) As Object
        Dim column As DbValColumn = DataGridView.Rows(rowIndex).DataBoundItem
        If column.DisplayOnly Then
            Return My.Resources.strDisplayOnly
        ElseIf column.IsMapped Then
            Return column.IndexField
        Else
            Return String.Empty
        End If
    End Function


 End Class
