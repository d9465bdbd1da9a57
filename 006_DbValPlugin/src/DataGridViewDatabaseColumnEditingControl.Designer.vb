Imports System.Windows.Forms

Partial Class DataGridViewDatabaseColumnEditingControl

    Private WithEvents m_contextMenuStrip As ContextMenuStrip
    Private components As System.ComponentModel.IContainer
    Private WithEvents unusedMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents displayOnlyMenuItem As System.Windows.Forms.ToolStripMenuItem

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.m_contextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.unusedMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.displayOnlyMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.m_contextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'm_contextMenuStrip
        '
        Me.m_contextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.unusedMenuItem, Me.displayOnlyMenuItem})
        Me.m_contextMenuStrip.Name = "ContextMenuStrip1"
        Me.m_contextMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.m_contextMenuStrip.ShowImageMargin = False
        Me.m_contextMenuStrip.Size = New System.Drawing.Size(114, 48)
        '
        'unusedMenuItem
        '
        Me.unusedMenuItem.Name = "unusedMenuItem"
        Me.unusedMenuItem.Size = New System.Drawing.Size(113, 22)
        Me.unusedMenuItem.Text = "(pas d'utilisation)"
        '
        'displayOnlyMenuItem
        '
        Me.displayOnlyMenuItem.Name = "displayOnlyMenuItem"
        Me.displayOnlyMenuItem.Size = New System.Drawing.Size(113, 22)
        Me.displayOnlyMenuItem.Text = "(affichage uniquement)"
        Me.m_contextMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
