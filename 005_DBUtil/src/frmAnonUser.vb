' Dialog for choosing a user account from the local machine or the user's domain. Each change of
' server selection fills the user list from clsSysUtil.GetUsers. UserName and DomainName can be
' set before the dialog is shown and read back after OK.
Option Strict Off
Option Explicit On

Friend Class frmAnonUser
	Inherits System.Windows.Forms.Form

	Private m_strUserName As String
	Private m_strDomainName As String
	Private m_lLastSelected As Integer

	Public Sub New()
		MyBase.New()
        InitializeComponent()
		cboServers.Items.Add(System.Environment.MachineName)

		If System.Environment.UserDomainName <> System.Environment.MachineName Then
			cboServers.Items.Add(System.Environment.UserDomainName)
		End If

		' Setting a selection here fires cboServers_SelectedIndexChanged, so the user list is
		' filled during construction.
		Call SelectDomain()

	End Sub

	' Mono's FindString throws on Nothing (.NET finds nothing), hence If(..., "").
	Private Sub SelectDomain()

		cboServers.SelectedIndex = cboServers.FindString(If(DomainName, ""))
		' FindString matches by prefix, so if no entry starts with the stored name, the first
		' entry is used instead.
		If cboServers.SelectedIndex = -1 And cboServers.Items.Count > 0 Then
			cboServers.SelectedIndex = 0
		End If

	End Sub

	Private Sub SelectUser()

		lstUsers.SelectedIndex = lstUsers.FindString(If(UserName, ""))
		If lstUsers.SelectedIndex = -1 And lstUsers.Items.Count > 0 Then
			lstUsers.SelectedIndex = 0
		End If

	End Sub


	Private Sub cboServers_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cboServers.SelectedIndexChanged
		Dim strUser As String
		Dim colUsers As Collections.Generic.List(Of String)

		Me.Cursor = Cursors.WaitCursor

		Try
			lstUsers.Items.Clear()
			colUsers = clsSysUtil.GetUsers(cboServers.Text)
			If colUsers.Count = 0 Then
				Utilities.ShowMsgBox(My.Resources.Resources.ErrCantGetUsers, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)

				' Going back to the last index that loaded users fires this handler again for that
				' entry; m_lLastSelected starts at 0, which is the machine-name entry.
				cboServers.SelectedIndex = m_lLastSelected
			Else
				For Each strUser In colUsers
					Call lstUsers.Items.Add(strUser)
				Next
				lstUsers.SelectedItem = m_strUserName

				m_lLastSelected = cboServers.SelectedIndex

				SelectUser()

			End If
		Finally
			Me.Cursor = Cursors.Default
		End Try

	End Sub

	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As EventArgs) Handles cmdOK.Click

        ' The fields are copied from the controls only here; closing the dialog any other way
        ' leaves them as they were last set through the properties.
        m_strUserName = lstUsers.Text
        m_strDomainName = cboServers.Text

        Me.DialogResult = Windows.Forms.DialogResult.OK

	End Sub

	Public Property UserName() As String
		Get
			UserName = m_strUserName
		End Get
		Set(ByVal Value As String)
			m_strUserName = Value
			lstUsers.SelectedItem = m_strUserName
		End Set
	End Property
	Public Property DomainName() As String
		Get
			DomainName = m_strDomainName
		End Get
		Set(ByVal Value As String)
			m_strDomainName = Value
			' If a matching item exists, the selection changes and the user list reloads.
			cboServers.SelectedItem = m_strDomainName
		End Set
	End Property
End Class
