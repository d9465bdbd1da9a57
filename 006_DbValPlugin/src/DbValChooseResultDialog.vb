Option Explicit On
Option Strict On

Friend Class DbValChooseResultDialog
    ' ***********************************************************
    '            declarations
    ' ***********************************************************
    Private dataTable As DataTable
    ''' <summary>
    ''' This is set only by the Enter key. While it is Nothing, SelectedRow reads the grid's current
    ''' row instead.
    ''' </summary>
    Private m_oCurrentRow As DataRowView = Nothing

    ' ***********************************************************
    '            Constructor
    ' ***********************************************************
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' ***********************************************************
    '            ShowForm Method
    ' ***********************************************************
    Public Function ShowForm(ByVal strValidationName As String, ByVal dataTable As DataTable) As DialogResult
        ' ***********************************************************
        '         load the form elements for the caller
        ' ***********************************************************
        txtDatabaseLookup.Text = strValidationName
        ' The table is only stored here. The grid binds it in OnLoad, which ShowDialog triggers,
        ' so it must be assigned before the dialog is shown.
        Me.dataTable = dataTable

        ' ***********************************************************
        '        display this dialog to the user and return the
        '        user selection to the caller
        ' ***********************************************************
        Return Me.ShowDialog()
    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Binding at load time uses the table passed to ShowForm, and column sizing then measures
        ' the loaded rows.
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        '' ***************************************************************
        '' Purpose: Load DataGridView with the match DataTable
        ''
        '' Outputs: DataGridView - matchDataGridView
        ''          columns are sized to fit data
        ''
        '' ***************************************************************

        ' Load datagrid with the match DataTable
        matchDataGridView.DataSource = dataTable
        ' resize the columns to fit the data they are displaying
        matchDataGridView.AutoResizeColumns()
    End Sub

    ' ***********************************************************
    '            SelectedRow Property
    ' ***********************************************************
    Public ReadOnly Property SelectedRow() As DataRow
        Get
            ' ***********************************************************
            '       user pressed Enter on a row so m_oCurrentRow
            '       will not be nothing
            ' ***********************************************************
            If Not (m_oCurrentRow Is Nothing) Then
                Return m_oCurrentRow.Row
            Else
                ' ***********************************************************
                '         user clicked OK button so find selected row in grid
                ' ***********************************************************
                Dim rowView As DataRowView = CType(matchDataGridView.CurrentRow.DataBoundItem, DataRowView)
                ' With MultiSelect off and full-row selection, the current row is the single
                ' highlighted row.
                Return rowView.Row
            End If
        End Get
    End Property

    Private Sub matchDataGridView_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles matchDataGridView.CellDoubleClick
        ' ***********************************************************
        '       User double-clicked on a match.  Accept the dialog
        '       with the current row selected
        ' ***********************************************************
        If e.RowIndex < 0 Then
            Return
        End If
        Me.AcceptButton.PerformClick()
    End Sub

    Private Sub matchDataGridView_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles matchDataGridView.PreviewKeyDown
        ' ***********************************************************
        '       User pressed the enter key after selecting a specific
        '       match row.  
        ' ***********************************************************
        If e.KeyCode = Keys.Enter Then
            ' save the current row for retrieval later
            m_oCurrentRow = CType(matchDataGridView.CurrentRow.DataBoundItem, DataRowView)
            ' accept the dialog as if the OK button was clicked
            Me.AcceptButton.PerformClick()
        End If
    End Sub

    ' ***********************************************************
    '             cmdHelp_Click
    ' ***********************************************************
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Help.Show(HIDD_DATABASE_VALIDATION_MULTIPLE_MATCH)
    End Sub

    Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
        MyBase.OnHelpRequested(hevent)

        ' if the form handles the ALT-H keystroke, then use the
        ' cmdHelp button (i.e. same functionality as cmdHelp_Click)

        If Not hevent.Handled Then
            cmdHelp.PerformClick()
            hevent.Handled = True
        End If
        Return
    End Sub

End Class
