' Implements the COM-visible runtime side of a database validation plugin, which the host calls
' with document, field and connection events. A document-load event loads the validation settings
' into m_oValidation. The document and field process events look up the value of the configured
' input index field through the module-wide g_oLookup, turn the XML reply into a DataTable, and
' then fill index fields, ask the user to pick a row or set an error message, depending on how
' many rows came back. RuntimeEvent stores the event type and runtime data in fields that every
' helper reads, so settings must be loaded before any lookup event. Connection close clears the
' lookup connection cache and disposes the validation object.
Imports Galtarix.ValPMgr
Imports Galtarix.RENLETEC.Error
Imports Galtarix.ACXmlUtl
Imports System.Globalization
Imports System.Data.Odbc

<System.Runtime.InteropServices.ComVisible(True), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("75663BDC-4656-426E-9171-CC968CFF8123"), _
    System.Runtime.InteropServices.ProgId("DbValPlugin.DbValPluginRuntime")> _
    Public Class DbValPluginRuntime
    Implements IValPluginRuntime
    Implements System.IDisposable

#Region "Members"

    ''' <summary>
    ''' Replaced on every RuntimeEvent and RuntimeScriptEvent call; all helpers read the current
    ''' document's index fields, caller and error message through it.
    ''' </summary>
    Private m_oRuntimeData As ValPluginRuntimeData
    ''' <summary>
    ''' Created once per instance and configured by LoadValidation; UnloadValidation disposes it
    ''' through Dispose.
    ''' </summary>
    Private m_oValidation As New DbValidation()
    ''' <summary>
    ''' ValidationApplies reads this to match the current event against the configured trigger.
    ''' </summary>
    Private m_lEventType As DorvolinValPluginRuntimeEvent

    Private m_strMatchColumn As String

#End Region

#Region "Interface implementation"

    ''' <summary>
    ''' The Do loop exists so that choosing Retry in the error dialog runs the same event again from
    ''' the start with the same data. Any other answer maps the exception to a result or rethrows
    ''' it, using FatalErrorToQC and NoMatchBehavior.
    ''' </summary>
    Private Function RuntimeEvent(ByVal nEventType As DorvolinValPluginRuntimeEvent, ByVal oRuntimeData As ValPluginRuntimeData) As DorvolinValPluginRuntimeResult Implements IValPluginRuntime.RuntimeEvent
        m_oRuntimeData = oRuntimeData
        m_lEventType = nEventType

        Do
            ' Reset on each pass so a retried event does not keep a result from the failed
            ' attempt.
            RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultContinue

            Try
                Select Case (nEventType)
                    Case DorvolinValPluginRuntimeEvent.DorvolinValDocLoad
                        ' load config data
                        RuntimeEvent = LoadValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValConnectionClose
                        ' release resources 
                        RuntimeEvent = UnloadValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValPreDocProcess
                        ' do validation or lookup
                        RuntimeEvent = DoDatabaseValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValPreFieldProcess
                        RuntimeEvent = DoDatabaseValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValPostFieldProcess
                        ' do validation or lookup
                        RuntimeEvent = DoDatabaseValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValPostDocProcess
                        ' do validation or lookup        
                        RuntimeEvent = DoDatabaseValidation()
                    Case DorvolinValPluginRuntimeEvent.DorvolinValScriptFunction
                        ' Script Function handled in a separate call
                        RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
                    Case Else
                        RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
                End Select

                ' Leaves on success; without this the loop would run the event again.
                Exit Function

            Catch ex As Exception
                ' Continue Do goes back to the top of the loop, so the whole dispatch, including
                ' any lookup, runs again.
                If Windows.Forms.DialogResult.Retry = New DbValErrorDialog(m_oRuntimeData.Name, ex.Message, True).ShowDialog() Then
                    Continue Do
                End If

                ' Format and overflow exceptions, and ODBC errors whose message contains one of
                ' these codes, are turned into a result rather than rethrown, unless
                ' FatalErrorToQC is set or there is no validation object.
                If (TypeOf ex Is System.FormatException OrElse TypeOf ex Is OverflowException _
                    OrElse (TypeOf ex Is OdbcException _
                        AndAlso _
                            (ex.Message.Contains("CLI0111E") OrElse ex.Message.Contains("CLI0112E") _
                             OrElse ex.Message.Contains("CLI0113E") OrElse ex.Message.Contains("CLI0114E") _
                             OrElse ex.Message.Contains("SQL0420N")))) Then
                    If (m_oValidation Is Nothing OrElse m_oValidation.FatalErrorToQC = True) Then
                        Throw
                    Else
                        ' Only the Continue setting lets the document proceed; RemainOnField and
                        ' None both give an Error result.
                        If m_oValidation.NoMatchBehavior = DorvolinDbValNoMatch.DorvolinDbValNoMatchContinue Then
                            RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
                        Else
                            RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultError
                        End If
                        Exit Function
                    End If
                Else
                    ' For any other exception, RemainOnField also rethrows. For example, with
                    ' FatalErrorToQC off and RemainOnField set, an OdbcException containing
                    ' SQL0420N returns Error, while an InvalidOperationException is rethrown.
                    If (m_oValidation Is Nothing OrElse m_oValidation.FatalErrorToQC = True _
                        OrElse m_oValidation.NoMatchBehavior = DorvolinDbValNoMatch.DorvolinDbValNoMatchRemainOnField) Then
                        Throw
                    Else
                        ' With Continue, the user sees a lookup-failure message and the document
                        ' proceeds; None gives an Error result.
                        If m_oValidation.NoMatchBehavior = DorvolinDbValNoMatch.DorvolinDbValNoMatchContinue Then
                            MessageBox.Show(My.Resources.strLookupFailure, My.Resources.strDatabaseValidation, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
                        Else
                            RuntimeEvent = DorvolinValPluginRuntimeResult.DorvolinValResultError
                        End If
                        Exit Function
                    End If
                End If

            End Try
        Loop
    End Function

    ''' <summary>
    ''' Looks up the value of the input index field, using settings from UpdateRuntimeParam that
    ''' merge the script parameter into the stored configuration. Returns the XML reply string
    ''' rather than a table.
    ''' </summary>
    Private Function RuntimeScriptEvent(ByVal oRuntimeData As ValPluginRuntimeData, ByVal strParam As String) As String Implements IValPluginRuntime.RuntimeScriptEvent
        Dim strResult As String = String.Empty
        Dim strCustomParamsIn As String
        Dim strParameterIn As String
        Dim xmlDataTable As System.Data.DataTable

        ' Assign the input parameters to the members for internal use.
        m_oRuntimeData = oRuntimeData
        ' Recorded so that the stored event type reflects a script call, even though script calls
        ' never go through ValidationApplies.
        m_lEventType = DorvolinValPluginRuntimeEvent.DorvolinValScriptFunction

        ' Create a new DBLookup Manager.
        strParameterIn = m_oRuntimeData.IndexFields(m_oValidation.InputIndexField).Value
        If g_oLookup Is Nothing Then
            g_oLookup = New Galtarix.DBLookup.DBLookupMgr
        End If

        ' Init is called before every lookup, here and in DoDatabaseLookup.
        g_oLookup.Init(False)

        ' update cache information with changes made after validation is loaded
        strCustomParamsIn = m_oValidation.UpdateRuntimeParam(m_oRuntimeData.CustomStorageString, strParam)

        ' Do a lookup 
        strResult = g_oLookup.Lookup(strCustomParamsIn, strParameterIn)

        ' Create new empty data table to hold results in XML format
        xmlDataTable = New System.Data.DataTable()

        ' Convert the results to a datatable.
        If Len(strResult) > 0 Then
            ' strResult is passed ByRef, so a non-empty reply comes back with its date and number
            ' text reformatted, and that reformatted XML is what gets returned; the table itself
            ' is discarded.
            xmlDataTable = XMLStringToDataTable(strResult)
        End If

        ' Return the results.  
        Return strResult

    End Function

#End Region

#Region "Implementation"

    ''' <summary>
    ''' Puts the validation object into runtime mode and loads its settings from the runtime data,
    ''' without publishing errors or warnings. Any exception from Load is handled by RuntimeEvent's
    ''' retry and error logic.
    ''' </summary>
    Public Function LoadValidation() As DorvolinValPluginRuntimeResult
        m_oValidation.Mode = DorvolinDbValMode.DorvolinDbValModeRuntime
        m_oValidation.Name = m_oRuntimeData.Name

        ' Call the internal Load method of the DbValidation object, passing in
        ' the runtime data (equivalent to setup data in Setup Mode) & 2 "false" parameters
        '(one for PublishErrors, the other for PublishWarnings)
        Me.m_oValidation.Load(Me.m_oRuntimeData, False, False)
        Return DorvolinValPluginRuntimeResult.DorvolinValResultContinue
    End Function

    ''' <summary>
    ''' Sends the ClearConnectionCache parameter string to the shared lookup manager, which every
    ''' instance in the assembly uses, and then disposes this instance's validation object.
    ''' </summary>
    Public Function UnloadValidation() As DorvolinValPluginRuntimeResult
        If g_oLookup IsNot Nothing Then
            g_oLookup.Lookup("ClearConnectionCache", "")
        End If
        Me.Dispose()

        Return DorvolinValPluginRuntimeResult.DorvolinValResultContinue
    End Function

    ''' <summary>
    ''' Starts from Error, and switches to Continue when validation does not apply to this event or
    ''' when DoDatabaseLookup reports success.
    ''' </summary>
    Public Function DoDatabaseValidation() As DorvolinValPluginRuntimeResult
        Dim lErrorNum As Integer
        Dim strOutputCurrentField As String = String.Empty
        DoDatabaseValidation = DorvolinValPluginRuntimeResult.DorvolinValResultError

        If ValidationApplies() = True Then
            If DoDatabaseLookup(lErrorNum) Then
                DoDatabaseValidation = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
            End If
        Else
            DoDatabaseValidation = DorvolinValPluginRuntimeResult.DorvolinValResultContinue
        End If
    End Function

    ''' <summary>
    ''' Returns False for verification callers when ApplyToVerification is off. Otherwise the event
    ''' must match the configured trigger, and field-level events must also come from the input
    ''' index field. For example, a post-field event on field A, while InputIndexField is B, returns
    ''' False even when the trigger is FieldPostProcess.
    ''' </summary>
    Public Function ValidationApplies() As Boolean
        Dim blnFromIndexField As Boolean

        If (Me.m_oValidation.ApplyToVerification = False) And (m_oRuntimeData.Caller = DorvolinValPluginRuntimeCaller.DorvolinValCallerVerification) Then
            ValidationApplies = False
            Exit Function
        End If

        blnFromIndexField = (Me.m_oRuntimeData.IndexFieldName = Me.m_oValidation.InputIndexField)

        Select Case (Me.m_lEventType)
            Case DorvolinValPluginRuntimeEvent.DorvolinValPreDocProcess
                ValidationApplies = Me.m_oValidation.Trigger = modEnums.DorvolinDbValTrigger.DorvolinDbValDocumentPreProcess
            Case DorvolinValPluginRuntimeEvent.DorvolinValPostDocProcess
                ValidationApplies = Me.m_oValidation.Trigger = modEnums.DorvolinDbValTrigger.DorvolinDbValDocumentPostProcess
            Case DorvolinValPluginRuntimeEvent.DorvolinValPreFieldProcess
                ValidationApplies = (Me.m_oValidation.Trigger = modEnums.DorvolinDbValTrigger.DorvolinDbValFieldPreProcess) And blnFromIndexField
            Case DorvolinValPluginRuntimeEvent.DorvolinValPostFieldProcess
                ValidationApplies = (Me.m_oValidation.Trigger = modEnums.DorvolinDbValTrigger.DorvolinDbValFieldPostProcess) And blnFromIndexField
            Case Else
                ' RuntimeEvent only reaches this method for the four process events, so this
                ' branch is hit only by other callers.
                Err.Raise(DorvolinDbValResource.DorvolinDbValErrInvalidTrigger)
        End Select
    End Function

    ''' <summary>
    ''' Queries with the stored configuration string and the input field's value. No rows goes to
    ''' HandleNoMatch, two or more go to HandleMultipleMatch, and exactly one row is written into
    ''' the index fields.
    ''' </summary>
    Public Function DoDatabaseLookup(ByRef lngCustomError As Integer) As Boolean
        Dim strLoookupParam As String
        Dim strResult As String
        Dim resultSet As DataTable

        strLoookupParam = m_oRuntimeData.IndexFields(m_oValidation.InputIndexField).Value

        ' get the results from the database
        If g_oLookup Is Nothing Then
            g_oLookup = New Galtarix.DBLookup.DBLookupMgr
        End If

        g_oLookup.Init(False)
        strResult = g_oLookup.Lookup(m_oRuntimeData.CustomStorageString, strLoookupParam)

        ' Convert the string that came from the DBLookup call into a table 
        resultSet = New DataTable()

        ' An empty reply leaves the table with no rows, so it is handled as no match.
        If Len(strResult) > 0 Then
            resultSet = XMLStringToDataTable(strResult)
        End If

        ' Check to see if the lookup returned zero matches  
        If resultSet.Rows.Count = 0 Then
            Return HandleNoMatch()
        End If

        ' Check to see if the lookup returned multiple matches. 
        If resultSet.Rows.Count > 1 Then
            Return HandleMultipleMatch(resultSet)
        End If

        ' A single record was retrieved.  Fill in the index fields with the retrieved data.
        FillIndexFields(resultSet.Rows(0))
        Return True
    End Function

    ''' <summary>
    ''' RemainOnField sets an error that names the match column and fails validation; Continue
    ''' passes it. None or any other value throws, which RuntimeEvent turns into an Error result
    ''' unless FatalErrorToQC sends it on.
    ''' </summary>
    Private Function HandleNoMatch() As Boolean
        Select Case m_oValidation.NoMatchBehavior
            Case DorvolinDbValNoMatch.DorvolinDbValNoMatchRemainOnField
                ' add error to the output parameter data, return "false" to indicate validation failure
                m_oRuntimeData.ErrorMessage = String.Format(My.Resources.strNoMatch, m_oValidation.LookupTable.MatchColumn)
                Return False
            Case DorvolinDbValNoMatch.DorvolinDbValNoMatchContinue
                ' continue validation
                Return True
            Case Else
                Throw New InvalidNoMatchBehaviorException()
        End Select
    End Function

    ''' <summary>
    ''' Choose shows every row in a dialog and fills fields from the row the user picks. Cancelling
    ''' sets a user-cancel error and fails validation. RemainOnField fails with an error that names
    ''' the match column. None throws.
    ''' </summary>
    Private Function HandleMultipleMatch(ByVal dataTable As DataTable) As Boolean

        Dim frmChoose As DbValChooseResultDialog

        Select Case m_oValidation.MultipleMatchBehavior
            Case DorvolinDbValMultipleMatch.DorvolinDbValMultipleMatchChoose

                frmChoose = New DbValChooseResultDialog()

                If Windows.Forms.DialogResult.OK = frmChoose.ShowForm(m_oValidation.Name, dataTable) Then
                    ' Accept. Get the selected record and fill it into the index fields
                    FillIndexFields(frmChoose.SelectedRow)
                    Return True
                Else
                    ' Cancel, report error to QC - selection was not made.
                    m_oRuntimeData.ErrorMessage = My.Resources.strUserCancel
                    Return False
                End If

            Case DorvolinDbValMultipleMatch.DorvolinDbValMultipleMatchRemainOnField
                ' add error to the output parameter data, return "false" to indicate validation failure
                m_oRuntimeData.ErrorMessage = String.Format(My.Resources.strMultipleMatch, m_oValidation.LookupTable.MatchColumn)
                Return False

            ' Passes without filling any field, so the index fields keep their current values.
            Case DorvolinDbValMultipleMatch.DorvolinDbValMultipleMatchContinue
                ' continue validation
                Return True

            Case Else
                Throw New InvalidMultipleMatchBehaviorException()

        End Select
    End Function

    ''' <summary>
    ''' Copies each mapped result column into its index field and sets confidence to 100. A DBNull
    ''' cell becomes an empty string. When NeverOverwrite is on, only empty fields are written: a
    ''' field holding ABC is left alone, while an empty one receives the looked-up value.
    ''' </summary>
    Public Sub FillIndexFields(ByVal dataRow As DataRow)
        Dim objIndexField As IIndexField
        Dim strData As String
        Dim objValue As Object

        ' Loop through all validation columns
        For Each col As DbValColumn In m_oValidation.LookupTable.Columns.Values

            ' Unmapped columns are skipped, so they need neither a matching index field nor a
            ' column in the result.
            If (col.IsMapped) Then

                Try
                    ' IndexFields is a collection of string values
                    ' Note that this call does NOT throw the not found index field exception because it throws KEY NOT FOUND instead.
                    objIndexField = m_oRuntimeData.IndexFields.Item(col.IndexField)
                Catch ex As Exception
                    ' Replaces the collection's own lookup failure with a plugin exception that
                    ' carries the field name.
                    Throw New IndexFieldNotFoundException(Nothing, col.IndexField, ex)
                End Try

                ' get the data from the XML-converted data table
                strData = String.Empty

                Try
                    objValue = dataRow.Item(col.Name)

                    If Not IsDBNull(objValue) Then
                        strData = objValue
                    End If

                Catch ex As ArgumentException
                    ' DataRow.Item throws ArgumentException for an unknown column name, which is
                    ' reported here with the configured column's name.
                    Throw New ColumnNotFoundException(Nothing, col.Name, ex)
                End Try

                ' skip this column if the override option is set by the user config
                If (Not Me.m_oValidation.NeverOverwrite) Or String.IsNullOrEmpty(objIndexField.Value) Then

                    ' Set index field value
                    objIndexField.Value = strData

                    ' Set field level confidence to 100 percent.
                    objIndexField.Confidence = 100

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expects Rows/Row/Columns/Column elements. The table's columns, all typed String, come from
    ''' the Column names under the Row/Columns element found beneath Rows. Each Row becomes one
    ''' DataRow, filled by Name attribute. Date and numeric text is normalised, written back into
    ''' the XML, and returned through strXML.
    ''' </summary>
    Private Function XMLStringToDataTable(ByRef strXML As String) As System.Data.DataTable
        Dim datatable As New System.Data.DataTable()
        Dim dateValue As DateTime
        Dim xmlDataElement As DataElement
        Dim xmlDataElementRow As DataElement
        Dim xmlDataElementColumn As DataElement
        Dim xmlElementList As List(Of DataElement)
        Dim xmlElementListRows As List(Of DataElement)
        Dim xmlRootElement As DataElement = New DataElement()

        Dim strColumnName As String
        Dim strColumnType As String
        Dim strValue As String
        Dim datarow As DataRow
        Dim dblValue As Double

        xmlRootElement.XmlString = strXML

        ' Get the header information to create a column header
        xmlDataElement = xmlRootElement.FindChildElementByName("Rows")
        xmlDataElementRow = xmlDataElement.FindChildElementByName("Row/Columns")
        xmlElementList = xmlDataElementRow.FindChildElementsByName("Column")

        For Each xmlDataElementColumn In xmlElementList

            strColumnName = xmlDataElementColumn.GetStringAttribute("Name", String.Empty)
            datatable.Columns.Add(strColumnName, GetType(System.String))

        Next

        ' Add rows
        xmlElementListRows = xmlRootElement.FindChildElementsByName("Rows/Row")

        For Each xmlDataElementRow In xmlElementListRows

            xmlElementList = xmlDataElementRow.FindChildElementsByName("Columns/Column")
            datarow = datatable.NewRow()

            ' loop thru all columns per row
            For Each xmlDataElementColumn In xmlElementList

                strColumnName = xmlDataElementColumn.GetStringAttribute("Name", String.Empty)
                strColumnType = xmlDataElementColumn.GetStringAttribute("DBDataType", String.Empty)

                If Len(xmlDataElementColumn.Text) > 0 Then

                    If (strColumnType = "System.DateTime") Then
                        ' CDate parses using the current culture, and assigning the result to a
                        ' String formats it the same way, so dates come back in local display
                        ' form.
                        dateValue = CDate(xmlDataElementColumn.Text)
                        strValue = dateValue
                        ' DataRow.Item throws when a row's Column name was not part of the header
                        ' columns.
                        datarow.Item(strColumnName) = strValue

                        ' replace current date format for display
                        xmlDataElementColumn.Text = strValue
                    ElseIf (strColumnType = "System.Double") Or (strColumnType = "System.Single") Or (strColumnType = "System.Decimal") Then
                        dblValue = 0

                        ' The invariant parse comes first, so a value such as 1,234.5 becomes
                        ' 1234.5 whatever the locale; it is then written in the UI culture, for
                        ' example 1234,5 where the comma is the decimal mark. A current-culture
                        ' parse is the fallback, and text that fails both parses is kept as it is.
                        If Double.TryParse(xmlDataElementColumn.Text, NumberStyles.Number, CultureInfo.InvariantCulture.NumberFormat, dblValue) Then
                            datarow.Item(strColumnName) = dblValue.ToString(CultureInfo.CurrentUICulture.NumberFormat)
                            xmlDataElementColumn.Text = dblValue.ToString(CultureInfo.CurrentUICulture.NumberFormat)
                        ElseIf Double.TryParse(xmlDataElementColumn.Text, dblValue) Then
                            datarow.Item(strColumnName) = dblValue.ToString(CultureInfo.CurrentUICulture.NumberFormat)
                            xmlDataElementColumn.Text = dblValue.ToString(CultureInfo.CurrentUICulture.NumberFormat)
                        Else
                            datarow.Item(strColumnName) = xmlDataElementColumn.Text
                        End If
                    Else
                        datarow.Item(strColumnName) = xmlDataElementColumn.Text
                    End If
                Else
                    ' Empty text is stored as an empty string rather than DBNull, so
                    ' FillIndexFields writes an empty value.
                    datarow.Item(strColumnName) = xmlDataElementColumn.Text
                End If

            Next

            datatable.Rows.Add(datarow)
        Next

        ' Assign cleaned xmlstring so it can be written to verification
        strXML = xmlRootElement.XmlString

        Return datatable
    End Function

    ''' <summary>
    ''' Only the validation object is released; the shared g_oLookup stays alive for other
    ''' instances.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_oValidation.Dispose()
    End Sub

#End Region

End Class
