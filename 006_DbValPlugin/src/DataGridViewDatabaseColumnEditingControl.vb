' Acts as the grid's editing control for the index-field cell: a label shows the current text, and
' a button docked to its right opens a context menu. EditingControlDataGridView must be set before
' EditingControlRowIndex, because the row setter reads rows and cells through the stored grid.
' Choosing a menu entry writes straight to the row's bound DbValColumn, refreshes the label
' through the cell's formatting, and marks the current cell dirty.
Imports System.Windows.Forms

''' <summary>
''' Handles User Interface aspects for adding an Index Field to Database Column relationship
''' </summary>
Partial Friend Class DataGridViewDatabaseColumnEditingControl
    Inherits Panel
    Implements IDataGridViewEditingControl

#Region "Private Properties/Members"

    Private m_dataGridView As DatabaseColumnDataGridView
    Private m_cell As DataGridViewDatabaseColumnCell
    Private m_rowIndex As Integer
    Private m_valueChanged As Boolean
    Private m_column As DbValColumn
    Private WithEvents m_label As Label
    Private WithEvents m_button As Button

#End Region

#Region "Construction/De-Construction"

    Public Sub New()
        m_label = New Label
        m_button = New Button
        Me.InitializeComponent()
        m_label.Dock = DockStyle.Fill
        m_label.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(m_label)
        m_button.Dock = DockStyle.Right
        Me.Controls.Add(m_button)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        MyBase.OnPreviewKeyDown(e)
        ' Space and the Apps key open the same menu as the button, giving keyboard access.
        If e.KeyData = Keys.Space Or e.KeyData = Keys.Apps Then
            ShowContextMenu()
        End If
    End Sub

#End Region

#Region "Private Properties/Members"

    Private Sub IndexFieldClicked(sender As Object, e As EventArgs) Handles m_button.Click
        ShowContextMenu()
    End Sub

    Private Sub ShowContextMenu()
        ' The first two items are the fixed choices handled as index 0 and 1 in the click handler.
        ' Names are appended only while the count is still two, so the list is filled once on
        ' first show and reused after that.
        If m_contextMenuStrip.Items.Count = 2 Then
            For Each definition As Galtarix.ValPMgr.IndexFieldDefinition In m_dataGridView.SetupData.IndexFieldDefinitions
                m_contextMenuStrip.Items.Add(definition.Name)
            Next
        End If
        m_contextMenuStrip.Show(Me, 0, Me.Height)
    End Sub

#End Region

#Region "IDataGridViewEditingControl Implementation"

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle) Implements System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        m_label.Font = dataGridViewCellStyle.Font
    End Sub

    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
     Get
        Return m_dataGridView
     End Get
     Set 
        ' The value is stored as the custom grid type so ShowContextMenu can read SetupData, and a
        ' grid of another type fails this conversion.
        m_dataGridView = value
        ' The button is made square to the height of the grid's first cell, so the grid needs at
        ' least one row and one column here.
        m_button.Size = New Size(m_dataGridView(0, 0).Size.Height,m_dataGridView(0, 0).Size.Height)
        m_label.BackColor = m_dataGridView.DefaultCellStyle.SelectionBackColor
        m_label.ForeColor = m_dataGridView.DefaultCellStyle.SelectionForeColor
     End Set
    End Property

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return m_label.Text
        End Get
        Set(ByVal value As Object)
            m_label.Text = value
        End Set
    End Property

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
     Get
        Return m_rowIndex
     End Get
     Set 
         m_rowIndex = value
         ' Column index 1 is assumed to hold the index-field cell. Both the label text and m_cell
         ' come from it, and the cast to the custom cell type fails otherwise.
         m_column = m_dataGridView.Rows(m_rowIndex).DataBoundItem
         m_label.Text = Me.m_dataGridView(1, m_rowIndex).FormattedValue
         m_cell = Me.m_dataGridView(1, m_rowIndex)
     End Set
    End Property

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
     Get
        Return m_valueChanged
     End Get
     Set 
         m_valueChanged = value
         ' Reports the dirty state to the grid so it knows whether to commit the edit.
         m_dataGridView.NotifyCurrentCellDirty(m_valueChanged)
     End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal keyData As System.Windows.Forms.Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey
        Select Case keyData
            Case Keys.Left
                ' Left and Right are claimed and replayed as Up and Down, so horizontal keys move
                ' between rows; other keys return False and stay with the grid.
                SendKeys.Send("{UP}")
                Return True

            Case Keys.Right
                SendKeys.Send("{DOWN}")
                Return True
        End Select
        Return False
    End Function

    Public ReadOnly Property EditingPanelCursor As System.Windows.Forms.Cursor Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return Me.Cursor
        End Get
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object Implements System.Windows.Forms.IDataGridViewEditingControl.GetEditingControlFormattedValue
        context = context
        Return Me.EditingControlFormattedValue
    End Function

    ''' <summary>
    ''' There is nothing to select, because the label is not editable text.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements System.Windows.Forms.IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

#End Region

    Private Sub m_contextMenuStrip_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles m_contextMenuStrip.ItemClicked
        If 0 = m_contextMenuStrip.Items.IndexOf(e.ClickedItem) Then
            m_column.DisplayOnly = False
            m_column.IndexField = Nothing
        ElseIf 1 = m_contextMenuStrip.Items.IndexOf(e.ClickedItem) Then
            m_column.DisplayOnly = True
            m_column.IndexField = Nothing
        Else
            m_column.DisplayOnly = False
            m_column.IndexField = e.ClickedItem.Text
        End If
        ' This is read after the DbValColumn is updated, so the cell's formatting yields the new
        ' text; for example, picking item 1 shows the display-only caption.
        m_label.Text = m_cell.FormattedValue
        ' The display-only caption is not an index field name, so it is not committed.
        m_dataGridView.NotifyCurrentCellDirty(Not m_column.DisplayOnly)
    End Sub

End Class
