Option Strict Off
Option Explicit On

''' <summary>
''' Edits, per document class of the selected batch class, the connection string and the image, text
''' and PDF folders.
''' </summary>
Friend Class frmBIEEdit
    Inherits System.Windows.Forms.Form

	Public g_bChangesMade As Boolean
	Private m_bDoNotClose As Boolean = False
	Public g_nComboIndex As Integer
	Private m_oBIE As BatchInfoEditor

    ''' <summary>
    ''' m_oBIE must be set before ShowDialog, since OnLoad reads it at once.
    ''' </summary>
    Public Sub EditBatchInfo(ByRef oBIE As BatchInfoEditor)
        m_oBIE = oBIE
        Me.ShowDialog()
    End Sub

    Private Sub btnBrowseImg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBrowseImg.Click
        'Show directory selection dialog.  If a path is selected, display in textbox.
        With frmBrowse
            ' frmBrowse is the shared default instance for all three browse buttons, so it is
            ' re-initialized with the current path each time.
            .InitializeDialog(txtRelDir.Text, My.Resources.ImgDlg)
        End With
        If frmBrowse.ShowDialog() = Windows.Forms.DialogResult.OK Then _
        txtRelDir.Text = frmBrowse.txtPath.Text
    End Sub

    Private Sub btnBrowseOCR_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBrowseOCR.Click
        'Show directory selection dialog.  If a path is selected, display in textbox.
        With frmBrowse
            .InitializeDialog(txtTxtDir.Text, My.Resources.OCRDlg)
        End With
        If frmBrowse.ShowDialog() = Windows.Forms.DialogResult.OK Then _
        txtTxtDir.Text = frmBrowse.txtPath.Text
    End Sub

    Private Sub btnBrowsePDF_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnBrowsePDF.Click
        'Show directory selection dialog.  If a path is selected, display in textbox.
        With frmBrowse
            .InitializeDialog(txtPDFDir.Text, My.Resources.PDFDlg)
        End With
        If frmBrowse.ShowDialog() = Windows.Forms.DialogResult.OK Then _
        txtPDFDir.Text = frmBrowse.txtPath.Text
    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        If DiscardChangesPrompt() Then
            Me.Close()
        Else
            ' The Cancel button's DialogResult still closes this modal dialog after the handler
            ' returns, with a close reason other than UserClosing; this flag makes OnFormClosing
            ' veto that one close.
            m_bDoNotClose = True
        End If
    End Sub


    ''' <summary>
    ''' Returns True when nothing changed or the user agrees to discard. A Yes clears the changes
    ''' flag.
    ''' </summary>
    Private Function DiscardChangesPrompt() As Boolean
        Dim bContinue As Boolean
        Dim nResult As Microsoft.VisualBasic.MsgBoxResult

        bContinue = True

        If g_bChangesMade Then
            'Changes have been made.  Ask user if ok to discard changes.
            nResult = MsgBox(My.Resources.CancelChangesPrompt, _
                vbYesNo + vbQuestion, My.Resources.CancelChangesDlg)
            If nResult = vbNo Then
                bContinue = False
            Else
                SetChanges(False)
            End If
        End If

        DiscardChangesPrompt = bContinue

    End Function

    ''' <summary>
    ''' Returns True when there was nothing to save, the user declined, or the changes were saved;
    ''' False when they could not be saved (a folder was not created).
    ''' </summary>
    Private Function SaveChangesPrompt(ByRef nDocIdx As Integer) As Boolean
        Dim nResult As Microsoft.VisualBasic.MsgBoxResult

        If g_bChangesMade Then
            'Changes have been made.  Ask user if they want to save changes.
            nResult = MsgBox(My.Resources.SaveChangesPrompt, _
                vbYesNo + vbQuestion, My.Resources.SaveChangesDlg)
            If nResult = vbYes Then
                SaveChanges(nDocIdx)
                SaveChangesPrompt = Not g_bChangesMade
                Exit Function
            End If
        End If

        SaveChangesPrompt = True

    End Function

    Private Sub SaveChanges(ByRef nDocIdx As Integer)

        Dim bSave As Boolean = True
        Dim strDocClass As String

        'Trim whitespace from textbox entries
        txtConnStr.Text = Trim(txtConnStr.Text)
        txtRelDir.Text = Trim(txtRelDir.Text)
        txtTxtDir.Text = Trim(txtTxtDir.Text)
        txtPDFDir.Text = Trim(txtPDFDir.Text)

        Try
            Cursor = Windows.Forms.Cursors.WaitCursor

            'Make sure directores exist before saving changes and refreshing display
            If m_oBIE.GetSelBatchRelVer() <> 2 Then
                ' OrElse stops at the first folder that fails, so later folders are not offered
                ' for creation.
                If (Not CheckCreateDir(txtRelDir.Text)) _
                OrElse (Not CheckCreateDir(txtTxtDir.Text)) _
                OrElse (Not CheckCreateDir(txtPDFDir.Text)) Then
                    bSave = False
                End If
            End If

            If bSave Then

                ' -1 from OK or Apply means the current selection; the combo handler passes the
                ' previously selected index instead.
                If nDocIdx < 0 Then nDocIdx = DCCombo.SelectedIndex  'No doc index provided; default to currently selected index in combo box.

                'Save changes and refresh display
                strDocClass = GetItemString(DCCombo, nDocIdx)
                m_oBIE.DBWrite(strDocClass, txtConnStr.Text, txtRelDir.Text, _
                                txtTxtDir.Text, txtPDFDir.Text)

                SetChanges(False)
            End If

        Finally
            Cursor = System.Windows.Forms.Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' An empty path, or the user declining creation, still returns True. Only the four caught
    ''' exception types make it False; any other exception propagates to the caller.
    ''' </summary>
    Private Function CheckCreateDir(ByRef strPath As String) As Boolean
        Dim nMsgBoxResult As Microsoft.VisualBasic.MsgBoxResult
        Dim strMsg As String
        Dim strCaption As String
        Dim bValidDir As Boolean = True

        'Check to make sure each directory exists:
        If Not String.IsNullOrEmpty(strPath) AndAlso Not System.IO.Directory.Exists(strPath) Then
            'If directory doesn't exist, alert user and ask if ok to create directories
            strMsg = String.Format(My.Resources.CreateDirPrompt, strPath)
            strCaption = My.Resources.CreateDirDlg
            nMsgBoxResult = MsgBox(strMsg, vbYesNo + vbQuestion, strCaption)
            If nMsgBoxResult = vbYes Then
                Try
                    'Create the directory
                    System.IO.Directory.CreateDirectory(strPath)
                Catch ioEx As System.IO.IOException
                    ShowInvalidPathBox(ioEx.Message)
                    bValidDir = False
                Catch unAuthEx As System.UnauthorizedAccessException
                    ShowInvalidPathBox(unAuthEx.Message)
                    bValidDir = False
                Catch argEx As ArgumentException
                    ShowInvalidPathBox(argEx.Message)
                    bValidDir = False
                Catch secEx As System.Security.SecurityException
                    ShowInvalidPathBox(secEx.Message)
                    bValidDir = False
                End Try
            End If
        End If

        Return bValidDir
    End Function

    Private Sub ShowInvalidPathBox(ByRef strMsg As String)
        MsgBox(String.Format(My.Resources.InvalidPath, strMsg), vbOKOnly + vbExclamation, frmMain.Text)
    End Sub

    Private Sub btnApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnApply.Click
        Dim nDocIdx As Integer = -1  'Nonexistent index - use combo box's selectedIndex to save data

        SaveChanges(nDocIdx)
    End Sub

    Private Sub btnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
        Dim nDocIdx As Integer = -1  'Nonexistent index - use combo box's selectedIndex to save data

        ' If a folder was not created, SaveChanges leaves g_bChangesMade True, so the Close below
        ' asks whether to discard the unsaved values.
        SaveChanges(nDocIdx)
        Me.Close()
    End Sub

    Private Sub DCCombo_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles DCCombo.SelectedIndexChanged
        If g_nComboIndex <> DCCombo.SelectedIndex Then
            ' Saves under the previous index, because the text boxes still hold that class's
            ' values. Only a save that failed puts the selection back on the old class.
            If SaveChangesPrompt(g_nComboIndex) Then
                'Update display if changes are either not present or saved
                DisplayCurrValues()
                g_nComboIndex = DCCombo.SelectedIndex
            Else
                'Changes made but not saved, restore combo index
                DCCombo.SelectedIndex = g_nComboIndex
            End If
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        Dim strDocClass As String
        Dim dcList As List(Of String)

        Cursor = Windows.Forms.Cursors.WaitCursor

        Try
            lblCurrBatchClass.Text = m_oBIE.GetSelBatchClass()

            'Populate DCCombo with classes, show values in text boxes
            DCCombo.Items.Clear()

            dcList = m_oBIE.GetSelBatchDocClasses()
            ' With no classes, a placeholder item is added so that index 0 below still exists, and
            ' only Cancel and Help stay usable.
            If dcList.Count < 1 Then
                'If config file doesn't contain document class, add message to combo box
                'and disable all controls other than Cancel and Help
                DCCombo.Items.Add(My.Resources.None)
                btnOK.Enabled = False
                btnApply.Enabled = False
                lblConnStr.Enabled = False
                txtConnStr.Enabled = False
                FrameImageFiles.Enabled = False
                lblRelDirImg.Enabled = False
                txtRelDir.Enabled = False
                btnBrowseImg.Enabled = False
                FrameOCRFT.Enabled = False
                lblRelDirOCR.Enabled = False
                txtTxtDir.Enabled = False
                btnBrowseOCR.Enabled = False
                FramePFFFiles.Enabled = False
                lblRelDirPDF.Enabled = False
                txtPDFDir.Enabled = False
                btnBrowsePDF.Enabled = False
            Else
                'Add classes from config file to combo box in alphabetical order
                For Each strDocClass In dcList
                    DCCombo.Items.Add(strDocClass)
                Next
            End If

            'Initialize selected index and display
            DCCombo.SelectedIndex = 0
            DisplayCurrValues()
        Finally
            Cursor = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    Private Sub DisplayCurrValues()
        Dim strConnStr As String = String.Empty
        Dim strDocClass As String
        Dim strRelDir As String = String.Empty
        Dim strTxtDir As String = String.Empty
        Dim strPDFDir As String = String.Empty

        Cursor = Windows.Forms.Cursors.WaitCursor

        Try
            strDocClass = GetItemString(DCCombo, DCCombo.SelectedIndex)
            m_oBIE.DBRead(strDocClass, strConnStr, strRelDir, strTxtDir, strPDFDir)
            txtConnStr.Text = strConnStr
            txtRelDir.Text = strRelDir
            txtTxtDir.Text = strTxtDir
            txtPDFDir.Text = strPDFDir

            ' Must come after the text assignments: each one fires TextChanged, which sets the
            ' changes flag.
            SetChanges(False)
        Finally
            Cursor = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    Private Sub SetChanges(ByRef bFlag As Boolean)
        'Changes only occcurred if value of bFlag is different than g_bChangesMade
        If bFlag <> g_bChangesMade Then
            'Reset g_bChangesMade and update Apply button availability
            g_bChangesMade = bFlag
            ' OK and Apply are enabled only while there are unsaved changes.
            btnApply.Enabled = bFlag
            btnOK.Enabled = bFlag
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        'If form is closing due to action in Windows (not canceled with "Cancel"
        'button), the e.Cancel property will reflect whether Cancel was successfully
        'called.  Otherwise, set CancelEventArgs.Cancel = True
        If e.CloseReason = CloseReason.UserClosing Then
            If Not DiscardChangesPrompt() Then
                e.Cancel = True
            End If
        ElseIf m_bDoNotClose Then
            e.Cancel = True
            m_bDoNotClose = False
        End If

        'Close Browse form if this form is allowed to close
        If Not e.Cancel Then
            ' Closes the shared browse dialog along with this one.
            frmBrowse.Close()
        End If

    End Sub


    Private Sub txtConnStr_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtConnStr.TextChanged
        SetChanges(True)
    End Sub

    Private Sub txtPDFDir_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPDFDir.TextChanged
        SetChanges(True)
    End Sub

  Private Sub txtRelDir_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtRelDir.TextChanged
    SetChanges(True)
  End Sub


  Private Sub txtTxtDir_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtTxtDir.TextChanged
    SetChanges(True)
  End Sub

  Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
    'Show batch class help topic
    Help.Show(156176)
  End Sub

  Protected Overrides Sub OnHelpRequested(ByVal hevent As System.Windows.Forms.HelpEventArgs)
    MyBase.OnHelpRequested(hevent)
    'If help is requested for this form and not handled by subsequent controls, display help for batch classes.
    If Not hevent.Handled Then
      ' Reuses the Help button's handler; Handled stops the request going further.
      btnHelp.PerformClick()
      hevent.Handled = True
    End If
  End Sub
End Class
