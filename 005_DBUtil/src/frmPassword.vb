Option Explicit On

''' <summary>
''' Asks for the user ID and password of the database when the configured ones are refused.
''' </summary>
Friend Class frmPassword
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The text boxes are Friend, so other code in the assembly can read the entered user ID and
    ''' password once the dialog closes.
    ''' </summary>
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents lblUserID As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        lblMessage = New System.Windows.Forms.Label With {.Text = "The database could not be opened with the configured user ID and password. Enter the user ID and password of the database."}
        lblUserID = New System.Windows.Forms.Label With {.Text = "&User ID:"}
        lblPassword = New System.Windows.Forms.Label With {.Text = "&Password:"}
        txtUserID = New System.Windows.Forms.TextBox
        ' UseSystemPasswordChar masks the typed password with the system's password character.
        txtPassword = New System.Windows.Forms.TextBox With {.UseSystemPasswordChar = True}
        ' Because each button has a DialogResult, a click closes a modal ShowDialog with OK or
        ' Cancel without any click handler.
        btnOK = New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK}
        btnCancel = New System.Windows.Forms.Button With {.Text = "Cancel", .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        ' The layout is in pixels: labels start at x 12 and text boxes at x 96 with width 212,
        ' ending at 308; Cancel also ends at 308 (233 + 75), 12 short of the 320-wide client area.
        lblMessage.SetBounds(12, 12, 296, 44)
        lblUserID.SetBounds(12, 66, 80, 20)
        txtUserID.SetBounds(96, 63, 212, 20)
        lblPassword.SetBounds(12, 96, 80, 20)
        txtPassword.SetBounds(96, 93, 212, 20)
        btnOK.SetBounds(152, 128, 75, 23)
        btnCancel.SetBounds(233, 128, 75, 23)
        Controls.AddRange(New System.Windows.Forms.Control() {lblMessage, lblUserID, txtUserID, lblPassword, txtPassword, btnOK, btnCancel})
        ' Enter presses OK and Escape presses Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel
        Text = "Database Logon"
        ClientSize = New System.Drawing.Size(320, 163)
        ' The fixed border with no maximize or minimize box stops the hand-placed layout from
        ' being resized.
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    End Sub

End Class
