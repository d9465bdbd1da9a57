Option Explicit On

''' <summary>
''' The progress window of compact and repair: a message and a progress bar fed with a fraction
''' (0 to 1) of the work done.
''' </summary>
Friend Class frmStatus
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar

    Public Sub New()
        MyBase.New()
        lblStatus = New System.Windows.Forms.Label
        prgStatus = New System.Windows.Forms.ProgressBar
        lblStatus.SetBounds(12, 12, 376, 44)
        prgStatus.SetBounds(12, 64, 376, 20)
        prgStatus.Maximum = 100
        Controls.Add(lblStatus)
        Controls.Add(prgStatus)
        ClientSize = New System.Drawing.Size(400, 96)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    End Sub

    Public Property StatusMessage() As String
        Get
            Return lblStatus.Text
        End Get
        Set(ByVal Value As String)
            lblStatus.Text = Value
            lblStatus.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The part of the work done, from 0 to 1.
    ''' </summary>
    Public Property Percent() As Double
        Get
            Return prgStatus.Value / 100.0
        End Get
        Set(ByVal Value As Double)
            prgStatus.Value = CInt(Math.Max(0, Math.Min(1, Value)) * 100)
        End Set
    End Property

End Class
