Friend Class frmBrowse
	Inherits System.Windows.Forms.Form
	'
	' Description:  Initializes the dialog.  
	'				Sets the start of the browse path.  
	'				Sets the title of the dialog.
	'
	'ByRef Path As String    - I/O If a valid path is passed then
	'						  this is the starting point to browse from.
	'						  If an empty string its not passed in 
	'						  then the current directory is used.
	'ByRef DCaption As String    - I   Caption of our new dialog.

	Sub InitializeDialog(ByRef Path As String, ByRef DCaption As String)
		If DCaption <> "" Then
			Text = DCaption
		End If
		If Path <> "" Then
			'try to set starting location, if it fails try the default drive and path
			Try 
				' Drive is set before the folder, and an invalid path raises before txtPath
				' changes. On either caught error the dialog keeps its default drive and folder.
				drvPath.Drive = Path
				dirPath.Path = Path
				txtPath.Text = Path
			Catch exArg As System.ArgumentException
				Utilities.ShowMsgBox(exArg.Message, MsgBoxStyle.Exclamation)
			Catch exIO As System.IO.IOException
				Utilities.ShowMsgBox(exIO.Message, MsgBoxStyle.Exclamation)
			End Try
		End If
	End Sub

	Private Sub dirPath_Change(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles dirPath.Change
		' DirList at DirListIndex is the full path of the current entry, so txtPath follows the
		' folder list.
		txtPath.Text = dirPath.DirList(dirPath.DirListIndex)
	End Sub

	Private Sub dirPath_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles dirPath.SelectedIndexChanged
		txtPath.Text = dirPath.DirList(dirPath.DirListIndex)
	End Sub

	Private Sub drvPath_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles drvPath.SelectedIndexChanged
        On Error GoTo LocalError

        dirPath.Path = drvPath.Drive
        Exit Sub
LocalError:
        Utilities.ShowMsgBox(String.Format(My.Resources.Resources.BadDriveError, Err.Number, Err.Description), MsgBoxStyle.Exclamation)
        ' The drive list is set back to match the folder still shown, so the two lists stay in
        ' step after a drive that can't be read.
        drvPath.Drive = dirPath.DirList(dirPath.DirListIndex)
	End Sub

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		MyBase.OnLoad(e)
		' Shows the starting folder, whether it came from InitializeDialog or the default.
		txtPath.Text = dirPath.DirList(dirPath.DirListIndex)
	End Sub
End Class
