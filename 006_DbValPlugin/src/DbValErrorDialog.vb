Option Explicit On
Option Strict On


Friend Class DbValErrorDialog

    Public Sub New(ByVal strValidationName As String, ByVal strDetails As String, ByVal bEnableRetry As Boolean)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Load form elements with caller specified values.
        txtValidationName.Text = strValidationName
        txtDetails.Text = strDetails
        ' Retry stays visible when disabled. Its DialogResult is Retry, so the caller tells a
        ' retry from OK by the value ShowDialog returns.
        cmdRetry.Enabled = bEnableRetry

    End Sub

    Private Sub cmdHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdHelp.Click
        Help.Show(HIDD_DATABASE_VALIDATION_ERROR)
    End Sub

    ' ***********************************************************
    ' if the form handles the ALT-H keystroke, then use the
    ' cmdHelp button (i.e. same functionality as cmdHelp_Click)
    ' ***********************************************************
    Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
        MyBase.OnHelpRequested(hevent)
        ' Only a request the base left unhandled reaches the Help button, and marking it handled
        ' stops further processing.
        If Not hevent.Handled Then
            cmdHelp.PerformClick()
            hevent.Handled = True
        End If
    End Sub

End Class
