' Grid column whose template is the custom index-field cell, bound by name and data property to
' IndexField with normal window colours.
Imports System.Windows.Forms

''' <summary>
''' Summary of DataGridViewDatabaseColumnColumn.
''' </summary>
Friend Class DataGridViewDatabaseColumnColumn
    Inherits DataGridViewColumn
    Public Sub New()
        MyBase.New(New DataGridViewDatabaseColumnCell())
        Name = "IndexField"
        DataPropertyName = "IndexField"
        HeaderText = My.Resources.strIndexFieldToAutoFill
        DefaultCellStyle.BackColor = SystemColors.Window
        DefaultCellStyle.ForeColor = SystemColors.WindowText
    End Sub
End Class
