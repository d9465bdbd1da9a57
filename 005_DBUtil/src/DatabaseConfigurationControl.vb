' Base control for database settings pages; EnableApply lets any edit enable the parent's Apply
' button, and m_oDorvolinConfig holds the shared configuration.
Imports Galtarix.IDorvolinDb

Friend Class DatabaseConfigurationControl
    Inherits System.Windows.Forms.UserControl

    Friend m_oDorvolinConfig As IDorvolinConfig

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Friend methods

    Friend Sub EnableApply()
        If Me.ParentForm IsNot Nothing Then
            Dim btn As Button

            ' The button is found by name among the controls of this control's parent.
            btn = CType(Me.Parent.Controls.Item("btnDBApply"), System.Windows.Forms.Button)
            btn.Enabled = True
        End If
    End Sub
End Class
