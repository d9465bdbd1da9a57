Imports System.Reflection
Imports Galtarix.IKdoLib
Imports Galtarix.DorvolinDb
Imports DBUtil

''' <summary>
''' What the tests share: the run data (scripts/run: registry, server folder with the SQLite system
''' database), the program's globals as its startup sets them, SQL on the system database, and the
''' answering of the dialogs and message boxes the program opens (a timer on the test's thread).
''' </summary>
Friend Module Harness

    Public ReadOnly Property ServerPath As String
        Get
            Return Galtarix.RENLETEC.Configuration.AscentInfo.ServerPath
        End Get
    End Property

    ''' <summary>
    ''' A fresh start: the built-in database, an empty catalog, no Security Boost, the program's
    ''' globals (capture folder, boost object, login).
    ''' </summary>
    Public Sub Reset()
        File.Delete(DorvolinConfig.DefaultFile)
        Dim strStores As String = Path.GetDirectoryName(KdoDatabase.SystemDatabasePath)
        For Each strKind As String In {"SqlServer", "Oracle", "IbmDb2"}
            If Directory.Exists(Path.Combine(strStores, strKind)) Then Directory.Delete(Path.Combine(strStores, strKind), True)
        Next
        Sql("DELETE FROM BatchCatalog; DELETE FROM DocumentClass; DELETE FROM ReleaseSetup; DELETE FROM BatchDef; DELETE FROM UserProfile; UPDATE SiteInfo SET SiteID = 1, SiteName = 'Site 1'")
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\Galtarix Image Products\Ascent Capture\3.0\Security Boost", False)
        Utilities.g_oACBoost = New Galtarix.ACSBST.CBstClass
        Utilities.g_oACBoost.Init("<ACSBST_INIT_KEY>")
        Assert.True(Utilities.FindCaptureDirectory())
        Assert.True(Utilities.UserLogin())
    End Sub

    ''' <summary>Runs SQL on the system database; the first column of the last row, if any.</summary>
    Public Function Sql(ByVal strSql As String, ByVal ParamArray aoParameters As Object()) As Object
        Dim oDatabase As New KdoDatabaseClass
        oDatabase.Open()
        Try
            Dim oResult As Object = Nothing
            For Each strStatement As String In strSql.Split(";"c)
                Dim oCommand As KdoCommand = oDatabase.GetNewCommand(strStatement, CommandType.KdoCmdText)
                For i As Integer = 0 To aoParameters.Length - 2 Step 2
                    oCommand.AddParameter(aoParameters(i), aoParameters(i + 1), 0, ParameterType.KdoParameterInput)
                Next
                If strStatement.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Dim oRs As KdoRecordset = oCommand.OpenRecordset()
                    oResult = If(oRs.EOF, Nothing, oRs.get_FieldValue(0))
                    oRs.Close()
                Else
                    oCommand.Execute()
                End If
            Next
            Return oResult
        Finally
            oDatabase.Close()
        End Try
    End Function

    ''' <summary>The text of a message box form, or Nothing for another form.</summary>
    Public Function MessageText(ByVal oForm As Form) As String
        Dim oField As FieldInfo = oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(oField Is Nothing, Nothing, CStr(oField.GetValue(oForm)))
    End Function

    ''' <summary>
    ''' Runs the call; every dialog it opens goes to the handler on each tick while it is open (so the
    ''' handler must act only when the dialog is ready), every message box once. Message boxes the
    ''' handler leaves open are answered Yes (or OK). The texts of the message boxes are returned.
    ''' </summary>
    Public Function WithAnswers(ByVal oCall As Action, Optional ByVal oHandler As Action(Of Form) = Nothing) As List(Of String)
        Dim oMessages As New List(Of String)
        Dim oSeen As New List(Of Form)
        Dim oBusy As New List(Of Form)
        Using oTimer As New Timer With {.Interval = 50}
            AddHandler oTimer.Tick, Sub()
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If Not oForm.Visible OrElse Not oForm.Modal OrElse oSeen.Contains(oForm) Then Continue For
                                            Dim strText As String = MessageText(oForm)
                                            If strText IsNot Nothing Then
                                                oSeen.Add(oForm)
                                                oMessages.Add(strText)
                                            End If
                                            If oHandler IsNot Nothing AndAlso strText Is Nothing AndAlso Not oBusy.Contains(oForm) Then
                                                ' Run from the message loop, not in this tick, so that the
                                                ' timer still answers what the handler's clicks open.
                                                oBusy.Add(oForm)
                                                oForm.BeginInvoke(Sub()
                                                                      Try
                                                                          oHandler(oForm)
                                                                      Finally
                                                                          oBusy.Remove(oForm)
                                                                      End Try
                                                                  End Sub)
                                            ElseIf oHandler IsNot Nothing AndAlso strText IsNot Nothing Then
                                                oHandler(oForm)
                                            End If
                                            If strText IsNot Nothing AndAlso oForm.Visible Then
                                                oForm.DialogResult = If(oForm.Controls.OfType(Of Button).Any(Function(b) b.Text.Replace("&", "") = "Yes"), DialogResult.Yes, DialogResult.OK)
                                            End If
                                        Next
                                    End Sub
            oTimer.Start()
            oCall()
        End Using
        Return oMessages
    End Function

    ''' <summary>Closes the move dialog once the move has ended; its messages go to the list.</summary>
    Public Sub CloseMoveWhenDone(ByVal oForm As Form, Optional ByVal oMoveLog As List(Of String) = Nothing)
        Dim oMove As frmDataArchitecture = TryCast(oForm, frmDataArchitecture)
        If oMove IsNot Nothing AndAlso oMove.btnCancel.DialogResult <> DialogResult.None Then
            If oMoveLog IsNot Nothing Then oMoveLog.Add(oMove.txtMsg.Text)
            oMove.btnCancel.PerformClick()
        End If
    End Sub

    ''' <summary>The main form as the program opens it (OnLoad shown), closed by the caller.</summary>
    Public Function OpenMain() As frmMain
        Dim oMain As New frmMain
        oMain.Show()
        Application.DoEvents()
        Return oMain
    End Function

End Module

''' <summary>
''' Closes the program's default form instances after the tests, so that none is left to the
''' finalizer when the runner unloads the tests.
''' </summary>
Public Class DefaultFormsCleanup
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim oForms As Object = DBUtil.My.MyProject.Forms
        For Each oProperty As Reflection.PropertyInfo In oForms.GetType().GetProperties()
            If GetType(Form).IsAssignableFrom(oProperty.PropertyType) AndAlso oProperty.CanWrite Then
                Dim oField As Reflection.FieldInfo = oForms.GetType().GetField("m_" & oProperty.Name)
                If oField IsNot Nothing AndAlso oField.GetValue(oForms) IsNot Nothing Then oProperty.SetValue(oForms, Nothing)
            End If
        Next
    End Sub
End Class

<CollectionDefinition("DBUtil")>
Public Class DBUtilCollection
    Implements ICollectionFixture(Of DefaultFormsCleanup)
End Class
