Imports System.Data.Odbc
Imports System.IO
Imports Galtarix.ValPMgr
Imports DbValPlugin

''' <summary>
''' The plug-in as the validation plug-in manager drives it: through IValPluginSetup and
''' IValPluginRuntime, over an ODBC data source "DbValTest" (unixODBC, SQLite driver) on a SQLite
''' file with Customers(CustNo INTEGER, Name TEXT, Born DATE): key 1 has one row, key 2 two rows.
''' Dialogs are answered by a timer on the test's thread.
''' </summary>
Public Class DbValPluginTests

    ''' <summary>
    ''' If this driver library exists it is named in odbc.ini. Otherwise the entry names SQLite3,
    ''' and unixODBC looks that driver up among its installed drivers.
    ''' </summary>
    Private Const Driver As String = "/usr/lib/x86_64-linux-gnu/odbc/libsqlite3odbc.so"

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used, so every test shares the
    ''' database and the DSN built here.
    ''' </summary>
    Shared Sub New()
        ' The files go under the folder named by BACKEND_RUN, or under the temp folder when that
        ' variable is not set.
        Dim strDir As String = Path.Combine(If(Environment.GetEnvironmentVariable("BACKEND_RUN"), Path.GetTempPath()), "dbval-tests")
        Directory.CreateDirectory(strDir)
        Dim strDb As String = Path.Combine(strDir, "customers.db")
        ' The database is deleted first. On an old file, CREATE TABLE would fail and the keys
        ' would no longer have one and two rows.
        File.Delete(strDb)
        File.WriteAllText(Path.Combine(strDir, "odbc.ini"), "[DbValTest]" & vbLf & "Driver=" & If(File.Exists(Driver), Driver, "SQLite3") & vbLf & "Database=" & strDb & vbLf)
        ' ODBCINI points unixODBC at this file for the process. It is set before the first
        ' connection, so DSN=DbValTest can be resolved.
        Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(strDir, "odbc.ini"))
        Using oConnection As New OdbcConnection("DSN=DbValTest")
            oConnection.Open()
            ' The rows for key 2 are inserted Bob first, then Bea. The choice dialog lists them in
            ' that order.
            For Each strSql As String In {"CREATE TABLE Customers (CustNo INTEGER, Name TEXT, Born DATE)",
                    "INSERT INTO Customers VALUES (1, 'Ann', '2001-02-03')", "INSERT INTO Customers VALUES (2, 'Bob', '1990-01-01')",
                    "INSERT INTO Customers VALUES (2, 'Bea', '1991-01-01')"}
                Using oCommand As New OdbcCommand(strSql, oConnection)
                    oCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Builds a one-line profile. It always has CustNo as the input field and match column, trigger
    ''' 3 and database type 2 with the DSN as its connection. By default it has NoMatch and
    ''' MultipleMatch of 1 and Name mapped to CustName. The attribute and column texts are pasted in
    ''' as raw XML, and some tests change the result with a plain Replace.
    ''' </summary>
    Private Shared Function Profile(Optional ByVal strAttributes As String = "NoMatch=""1"" MultipleMatch=""1""",
                                    Optional ByVal strColumns As String = "<Column Name=""Name"" IndexField=""CustName"" />",
                                    Optional ByVal strDsn As String = "DbValTest") As String
        Return "<Validation InputIndexField=""CustNo"" Trigger=""3"" " & strAttributes & "><Database Type=""2"" Connection=""" & strDsn &
            """><Table Name=""Customers""><Columns><Column Name=""CustNo"" Match=""1"" />" & strColumns & "</Columns></Table></Database></Validation>"
    End Function

    ''' <summary>Runs the call; each dialog it opens is handed to the action.</summary>
    Private Shared Sub WithAnswers(ByVal oAction As Action(Of Form), ByVal oCall As Action)
        ' Each form is handed to the action once only. Only forms that have an AcceptButton count,
        ' which leaves out forms other than dialogs.
        Dim oSeen As New List(Of Form)
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If oForm.Visible AndAlso oForm.AcceptButton IsNot Nothing AndAlso Not oSeen.Contains(oForm) Then
                                                oSeen.Add(oForm)
                                                ' The action runs inside the tick, while the
                                                ' plug-in's call is waiting on the dialog.
                                                oAction(oForm)
                                            End If
                                        Next
                                    End Sub
            ' Without an action the timer never starts, so a dialog opened then would stay open.
            oTimer.Enabled = oAction IsNot Nothing
            oCall()
        End Using
    End Sub

    ''' <summary>Document load, then one process event for the key; the result and the data.</summary>
    Private Shared Function Run(ByVal strProfile As String, ByVal strKey As String,
                                Optional ByVal eEvent As DorvolinValPluginRuntimeEvent = DorvolinValPluginRuntimeEvent.DorvolinValPostFieldProcess,
                                Optional ByVal strCustName As String = "", Optional ByVal strFieldName As String = "CustNo",
                                Optional ByVal eCaller As DorvolinValPluginRuntimeCaller = DorvolinValPluginRuntimeCaller.DorvolinValCallerValidation,
                                Optional ByVal oAnswer As Action(Of Form) = Nothing) As (Result As DorvolinValPluginRuntimeResult, Data As ValPluginRuntimeData)
        ' Each run uses a new runtime, so nothing from an earlier DocLoad carries over.
        Dim oRuntime As IValPluginRuntime = New DbValPluginRuntime()
        ' strFieldName names the field that was just processed, and a field trigger looks up only
        ' for its input field.
        Dim oData As New ValPluginRuntimeData With {.Name = "Customers", .CustomStorageString = strProfile, .IndexFieldName = strFieldName, .Caller = eCaller}
        oData.IndexFields.Add("CustNo", strKey)
        oData.IndexFields.Add("CustName", strCustName)
        ' The process event is sent only after DocLoad, which must return Continue.
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValDocLoad, oData))
        Dim eResult As DorvolinValPluginRuntimeResult
        ' The result is taken from inside the lambda, so the dialogs the event opens are answered
        ' while it runs.
        WithAnswers(oAnswer, Sub() eResult = oRuntime.RuntimeEvent(eEvent, oData))
        Return (eResult, oData)
    End Function

    ''' <summary>
    ''' Writes each index field as name=value:confidence, joined by commas. For example,
    ''' "CustNo=1:0,CustName=Ann:100" means the lookup filled CustName with confidence 100 and left
    ''' the key at 0.
    ''' </summary>
    Private Shared Function Fields(ByVal oData As ValPluginRuntimeData) As String
        Return String.Join(",", oData.IndexFields.Select(Function(f) f.Name & "=" & f.Value & ":" & f.Confidence))
    End Function

    <Fact>
    Public Sub SetupLoadListsTheDatabaseAndOkStoresTheProfile()
        ' The profile sets NoMatch 2, MultipleMatch 3 and a display-only Born column, so the
        ' checks below can show that OK keeps each of them.
        Dim oData As New ValPluginSetupData With {.CustomStorageString = Profile("NoMatch=""2"" MultipleMatch=""3""", "<Column Name=""Name"" IndexField=""CustName"" /><Column Name=""Born"" DisplayOnly=""1"" />")}
        oData.IndexFieldDefinitions.Add("CustNo")
        oData.IndexFieldDefinitions.Add("CustName")
        Dim oTables As New List(Of String)
        Dim oSetup As IValPluginSetup = New DbValPluginSetup()
        WithAnswers(Sub(oForm)
                        ' The assignment converts the form without a check. It holds because this
                        ' properties dialog is the only one the load opens.
                        Dim oDialog As DbValPropertiesDialog = oForm
                        oTables.AddRange(oDialog.cboTable.Items.Cast(Of String))
                        oDialog.chkNeverOverwrite.Checked = True
                        oDialog.cmdOK.PerformClick()
                    End Sub,
                    Sub() oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByLoad, oData))

        ' The table list comes from the DSN's database, which holds the single Customers table.
        Assert.Equal({"Customers"}, oTables)
        Dim oStored As XElement = XElement.Parse(oData.CustomStorageString)
        Assert.Equal("1", oStored.@NeverOverwrite)
        Assert.Equal("2", oStored.@NoMatch)
        Assert.Equal("3", oStored.@MultipleMatch)
        Dim oColumns As List(Of XElement) = oStored.<Database>.<Table>.<Columns>.<Column>.ToList()
        ' The columns are stored in profile order: match column, mapped column, display-only
        ' column.
        Assert.Equal({"CustNo", "Name", "Born"}, oColumns.Select(Function(c) c.@Name))
        ' The match column is an INTEGER column, so it is stored as numeric.
        Assert.Equal("1", oColumns(0).@Match)
        ' IsNumeric was not in the profile; it is added from the column's INTEGER type.
        Assert.Equal("1", oColumns(0).@IsNumeric)
        Assert.Equal("CustName", oColumns(1).@IndexField)
        Assert.Equal("1", oColumns(2).@DisplayOnly)

        ' A profile with no Table element opens with no error shown.
        Dim strStatus As String = Nothing
        ' The greedy pattern removes everything from the first <Table to the last </Table>. That
        ' works because Profile returns a single line.
        Dim oNoTable As New ValPluginSetupData With {.CustomStorageString = Text.RegularExpressions.Regex.Replace(Profile(), "<Table.*</Table>", "")}
        WithAnswers(Sub(oForm)
                        strStatus = CType(oForm, DbValPropertiesDialog).lblStatus.Text
                        CType(oForm, DbValPropertiesDialog).cmdCancel.PerformClick()
                    End Sub,
                    Sub() oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByLoad, oNoTable))
        Assert.Equal("", strStatus)
    End Sub

    <Fact>
    Public Sub SetupFromNothingPicksDatabaseTableAndMapping()
        ' Empty storage makes the dialog start with no database chosen, so every choice below is
        ' made through its controls.
        Dim oData As New ValPluginSetupData()
        oData.IndexFieldDefinitions.Add("CustNo")
        oData.IndexFieldDefinitions.Add("CustName")
        Dim oSetup As IValPluginSetup = New DbValPluginSetup()
        WithAnswers(Sub(oForm)
                        Dim oDialog As DbValPropertiesDialog = oForm
                        oDialog.optODBC.Checked = True
                        oDialog.txtConnection.Text = "DbValTest"
                        ' Connect loads the table list, and selecting the table loads its columns,
                        ' so the steps after it depend on this order.
                        oDialog.cmdConnect.PerformClick()
                        oDialog.cboTable.SelectedItem = "Customers"
                        oDialog.cboMatchColumn.SelectedItem = "CustNo"
                        oDialog.cboInputIndexField.Text = "CustNo"
                        ' The mapping is set on the DbValColumn behind grid row 1, the Name
                        ' column, rather than typed into the cell.
                        CType(oDialog.dgvColumns.Rows(1).DataBoundItem, DbValColumn).IndexField = "CustName"
                        oDialog.cmdOK.PerformClick()
                    End Sub,
                    Sub() oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByLoad, oData))

        Dim oStored As XElement = XElement.Parse(oData.CustomStorageString)
        Assert.Equal("CustNo", oStored.@InputIndexField)
        Assert.Equal("DbValTest", oStored.<Database>.@Connection)
        Assert.Equal("2", oStored.<Database>.@Type)
        ' Born has neither a match nor a mapping, and the stored profile leaves it out.
        Assert.Equal({"CustNo:1:", "Name::CustName"}, oStored.<Database>.<Table>.<Columns>.<Column>.Select(Function(c) c.@Name & ":" & c.@Match & ":" & c.@IndexField))
        ' The stored profile looks up at run time.
        Assert.Equal("CustNo=1:0,CustName=Ann:100", Fields(Run(oData.CustomStorageString, "1").Data))
    End Sub

    <Fact>
    Public Sub TheIndexFieldCellEditsThroughItsOwnControl()
        ' Profile() has no Born column. A display-only Born can therefore come only from the edit
        ' below.
        Dim oData As New ValPluginSetupData With {.CustomStorageString = Profile()}
        oData.IndexFieldDefinitions.Add("CustNo")
        oData.IndexFieldDefinitions.Add("CustName")
        Dim oEditor As Control = Nothing
        WithAnswers(Sub(oForm)
                        Dim oDialog As DbValPropertiesDialog = oForm
                        oDialog.tabSettings.SelectedIndex = 1
                        ' Column 1 of row 2 is the index-field cell of the Born row.
                        ' BeginEdit(True) opens its editing control.
                        oDialog.dgvColumns.CurrentCell = oDialog.dgvColumns(1, 2)
                        oDialog.dgvColumns.BeginEdit(True)
                        oEditor = oDialog.dgvColumns.EditingControl
                        If TypeOf oEditor Is DataGridViewDatabaseColumnEditingControl Then
                            ' The button opens the menu; its second item, display-only, is clicked on the menu (Mono's
                            ' PerformClick of an item raises only the item's own Click).
                            oEditor.Controls.OfType(Of Button).Single().PerformClick()
                            ' The menu the button opened is read from the control's private field.
                            ' Its item is then clicked through ToolStrip's OnItemClicked.
                            Dim oMenu As ToolStrip = GetType(DataGridViewDatabaseColumnEditingControl).GetField("_m_contextMenuStrip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oEditor)
                            GetType(ToolStrip).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oMenu, {New ToolStripItemClickedEventArgs(oMenu.Items(1))})
                        End If
                        oDialog.cmdOK.PerformClick()
                    End Sub,
                    Sub() CType(New DbValPluginSetup(), IValPluginSetup).SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByLoad, oData))

        ' The editor's type is checked after the run, because the If in the handler would pass
        ' over a wrong editor without failing.
        Assert.IsType(Of DataGridViewDatabaseColumnEditingControl)(oEditor)
        ' Born is now the only display-only column, which proves the menu item took effect.
        Assert.Equal({"Born"}, XElement.Parse(oData.CustomStorageString)...<Column>.Where(Function(c) c.@DisplayOnly = "1").Select(Function(c) c.@Name))
    End Sub

    <Fact>
    Public Sub ColumnsAreMarkedNumericOrDateByTheirSchemaType()
        ' The connection is opened over ODBC with the DSN and empty strings for the other
        ' settings. Using closes it again.
        Using oConnection As New DbValConnection(Nothing, DorvolinDbType.DorvolinDbTypeODBC, "DbValTest", "", "", "")
            Dim oTable As New DbValTable With {.Name = "Customers"}
            oConnection.LoadColumns(oTable)
            ' INTEGER gives a numeric column, DATE a date column, and TEXT neither.
            Assert.Equal({"CustNo:True:False", "Name:False:False", "Born:False:True"},
                         oTable.Columns.Values.Select(Function(c) c.Name & ":" & c.IsNumeric & ":" & c.IsDate))
        End Using
    End Sub

    <Fact>
    Public Sub PublishWarningsReportAConnectionFailure()
        Dim oSetup As IValPluginSetup = New DbValPluginSetup()
        Dim oGood As New ValPluginSetupData With {.CustomStorageString = Profile()}
        ' With a reachable DSN, the warning check adds no messages.
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByWarning, oGood)
        Assert.Empty(oGood.Messages)

        Dim oBad As New ValPluginSetupData With {.CustomStorageString = Profile(strDsn:="NoSuchDsn")}
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByWarning, oBad)
        ' The plug-in's own text comes first, then the driver manager's error text, which is why
        ' the second is only checked for containing its words.
        Assert.Equal(2, oBad.Messages.Count)
        Assert.Equal("Unable to connect to the database.", oBad.Messages(0))
        Assert.Contains("Data source name not found", oBad.Messages(1))
    End Sub

    <Fact>
    Public Sub PublishErrorsReportAMissingColumnOrIndexField()
        Dim oSetup As IValPluginSetup = New DbValPluginSetup()
        Dim oColumn As New ValPluginSetupData With {.CustomStorageString = Profile(strColumns:="<Column Name=""Phone"" IndexField=""CustName"" />")}
        oColumn.IndexFieldDefinitions.Add("CustNo")
        oColumn.IndexFieldDefinitions.Add("CustName")
        ' The profile maps a Phone column that Customers does not have.
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByError, oColumn)
        Assert.Equal({"A column of the database validation is missing from the database table."}, oColumn.Messages)

        Dim oField As New ValPluginSetupData With {.CustomStorageString = Profile(strColumns:="<Column Name=""Name"" IndexField=""Customer"" /><Column Name=""Born"" IndexField=""Birth"" />")}
        oField.IndexFieldDefinitions.Add("CustNo")
        ' Customer and Birth are both missing from the class, yet a single message is reported.
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByError, oField)
        Assert.Equal({"An index field of the database validation is missing from the document class."}, oField.Messages)
    End Sub

    <Fact>
    Public Sub OneRowFillsTheMappedFieldsAndCloseEnds()
        ' This is the bare runtime sequence that Run wraps, ending with the close event.
        Dim oRuntime As IValPluginRuntime = New DbValPluginRuntime()
        Dim oData As New ValPluginRuntimeData With {.Name = "Customers", .CustomStorageString = Profile(), .IndexFieldName = "CustNo"}
        oData.IndexFields.Add("CustNo", "1")
        oData.IndexFields.Add("CustName", "")
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValDocLoad, oData))
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValPostFieldProcess, oData))
        ' Only the mapped field gets the value and full confidence; the key field keeps confidence
        ' 0.
        Assert.Equal("CustNo=1:0,CustName=Ann:100", Fields(oData))
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValConnectionClose, oData))
    End Sub

    <Fact>
    Public Sub NeverOverwriteKeepsAFilledField()
        ' This profile sets no MultipleMatch, and key 1 matches a single row anyway.
        Dim r = Run(Profile("NoMatch=""1"" NeverOverwrite=""1"""), "1", strCustName:="Zoe")
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, r.Result)
        ' With NeverOverwrite, the filled value Zoe stays as it is and its confidence stays 0.
        Assert.Equal("CustNo=1:0,CustName=Zoe:0", Fields(r.Data))
    End Sub

    <Fact>
    Public Sub NoMatchRemainsOnFieldOrContinues()
        ' Key 9 matches no row. NoMatch 1 keeps the document on the field with an error; NoMatch 2
        ' lets it go on and sets no message.
        Dim r = Run(Profile(), "9")
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultError, r.Result)
        Assert.Equal("No record in the database matches the value of 'CustNo'.", r.Data.ErrorMessage)

        r = Run(Profile("NoMatch=""2"""), "9")
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, r.Result)
        Assert.Null(r.Data.ErrorMessage)
    End Sub

    <Fact>
    Public Sub MultipleMatchRemainsOnFieldOrIsChosen()
        ' Key 2 matches two rows. With the default MultipleMatch of 1 this is an error.
        Dim r = Run(Profile(), "2")
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultError, r.Result)
        Assert.Equal("More than one record in the database matches the value of 'CustNo'.", r.Data.ErrorMessage)

        Dim oRows As New List(Of String)
        r = Run(Profile("NoMatch=""1"" MultipleMatch=""3"""), "2",
                oAnswer:=Sub(oForm)
                             Dim oDialog As DbValChooseResultDialog = oForm
                             ' Cell 1 is the Name column, so the rows read back as the customer
                             ' names in table order.
                             oRows.AddRange(oDialog.matchDataGridView.Rows.Cast(Of DataGridViewRow).Select(Function(row) CStr(row.Cells(1).Value)))
                             ' The current cell is moved to the second row, Bea, before OK, so OK
                             ' takes that row.
                             oDialog.matchDataGridView.CurrentCell = oDialog.matchDataGridView(0, 1)
                             oDialog.cmdOK.PerformClick()
                         End Sub)
        Assert.Equal({"Bob", "Bea"}, oRows)
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, r.Result)
        Assert.Equal("CustNo=2:0,CustName=Bea:100", Fields(r.Data))
    End Sub

    <Fact>
    Public Sub CancellingTheChoiceReportsTheError()
        Dim r = Run(Profile("NoMatch=""1"" MultipleMatch=""3"""), "2", oAnswer:=Sub(oForm) CType(oForm, DbValChooseResultDialog).cmdCancel.PerformClick())
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultError, r.Result)
        Assert.Equal("No record was selected.", r.Data.ErrorMessage)
        ' After cancelling, CustName stays empty with confidence 0.
        Assert.Equal("CustNo=2:0,CustName=:0", Fields(r.Data))
    End Sub

    <Fact>
    Public Sub TheTriggerFieldAndCallerDecideWhetherToLookUp()
        ' Field post-process trigger: another event, or another field, looks nothing up.
        Assert.Equal("CustNo=1:0,CustName=:0", Fields(Run(Profile(), "1", DorvolinValPluginRuntimeEvent.DorvolinValPreFieldProcess).Data))
        ' The event is the right one, but the processed field is CustName, not the profile's input
        ' field.
        Assert.Equal("CustNo=1:0,CustName=:0", Fields(Run(Profile(), "1", strFieldName:="CustName").Data))
        ' A document trigger needs only its event.
        Dim r = Run(Profile().Replace("Trigger=""3""", "Trigger=""4"""), "1", DorvolinValPluginRuntimeEvent.DorvolinValPostDocProcess, strFieldName:="")
        Assert.Equal("CustNo=1:0,CustName=Ann:100", Fields(r.Data))
        ' Verification looks up only when the profile applies to it.
        Dim eVerification As DorvolinValPluginRuntimeCaller = DorvolinValPluginRuntimeCaller.DorvolinValCallerVerification
        ' Under the verification caller, the default profile looks nothing up.
        ' ApplyToVerification="1" in the next run makes it look up there too.
        Assert.Equal("CustNo=1:0,CustName=:0", Fields(Run(Profile(), "1", eCaller:=eVerification).Data))
        Assert.Equal("CustNo=1:0,CustName=Ann:100", Fields(Run(Profile("NoMatch=""1"" ApplyToVerification=""1"""), "1", eCaller:=eVerification).Data))
    End Sub

    <Fact>
    Public Sub AConversionErrorShowsTheErrorDialogWithRetry()
        ' IsNumeric is set on the match column, the only column with Match="1". The key "abc" then
        ' cannot be converted.
        Dim strProfile As String = Profile("NoMatch=""2""").Replace("Match=""1""", "Match=""1"" IsNumeric=""1""")
        Dim nDialogs As Integer = 0
        ' The first dialog is answered Retry, which runs the event again; the second OK.
        Dim r = Run(strProfile, "abc", oAnswer:=Sub(oForm)
                                                    ' Each dialog is a new form, so WithAnswers passes
                                                    ' both of them through.
                                                    nDialogs += 1
                                                    Assert.Equal("Customers", CType(oForm, DbValErrorDialog).txtValidationName.Text)
                                                    ' The action sets DialogResult directly instead of
                                                    ' clicking a button.
                                                    oForm.DialogResult = If(nDialogs = 1, DialogResult.Retry, DialogResult.OK)
                                                End Sub)
        Assert.Equal(2, nDialogs)
        ' With the Continue rule a conversion error lets the document go on; with FatalErrorToQC it
        ' goes to the host.
        Assert.Equal(DorvolinValPluginRuntimeResult.DorvolinValResultContinue, r.Result)
        ' With FatalErrorToQC, the FormatException leaves RuntimeEvent and comes through Run after
        ' the dialog is answered OK.
        Assert.Throws(Of FormatException)(Sub() Run(strProfile.Replace("NoMatch=""2""", "NoMatch=""2"" FatalErrorToQC=""1"""), "abc",
                                                    oAnswer:=Sub(oForm) oForm.DialogResult = DialogResult.OK))
    End Sub

    <Fact>
    Public Sub TheScriptFunctionReturnsTheResultXml()
        ' DocLoad runs first so that the script event can use the loaded profile and the key "1".
        Dim oRuntime As IValPluginRuntime = New DbValPluginRuntime()
        Dim oData As New ValPluginRuntimeData With {.Name = "Customers", .CustomStorageString = Profile(), .IndexFieldName = "CustNo"}
        oData.IndexFields.Add("CustNo", "1")
        oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValDocLoad, oData)
        Dim oResult As XElement = XElement.Parse(oRuntime.RuntimeScriptEvent(oData, "p"))
        ' Only the Name column of the returned rows is checked, and it holds the one matching
        ' customer.
        Assert.Equal({"Ann"}, oResult.<Rows>.<Row>.<Columns>.<Column>.Where(Function(c) c.@Name = "Name").Select(Function(c) c.Value))
    End Sub

End Class
