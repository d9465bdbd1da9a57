Imports Galtarix.AbsDB
Imports BCDBCom = Galtarix.BCDBCom
Imports VBColl = Galtarix.VBA.Interop
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Friend Class BatchInfoEditor : Implements IDisposable

    Private m_oAbsBatchInfo As AbsBatchInfo
    Private m_oAbsOps As AbsOpsSession

    Public Sub New()
        ' The ops session lives from construction until Dispose, which closes the batch catalog
        ' and releases the COM object.
        m_oAbsOps = AbsLogin.OpenOpsSession(0)
    End Sub

    'Load up catalog of batches, put in listview
    Public Sub LoadBatches(ByRef lstBIE As ListView)

        ' Clearing first keeps a reload from duplicating rows.
        lstBIE.Items.Clear()
        Dim oBCRow As BCDBCom.BatchCatalogRow

        Using oBatchCatRtc As New BatchCatDbClientRtc()
            Dim oBCRowColl As VBColl.Collection = oBatchCatRtc.GetBatches()
            For Each oBCRow In oBCRowColl
                With oBCRow
                    Dim item As ListViewItem = lstBIE.Items.Add(.BatchName)
                    item.SubItems.Add(.ClassName)
                    item.SubItems.Add(oBatchCatRtc.GetProcessName(.ProcessID))
                    ' GetStatusString throws on an unknown state, so one such row stops the whole
                    ' load.
                    item.SubItems.Add(GetStatusString(.State))

                    'Attach data to the listviewitem for later retrieval
                    item.Tag = .ExternalBatchID
                End With
            Next oBCRow
        End Using
    End Sub

    ' GetStatusString returns a string representing the batch state.  It often sounds
    ' like an action to perform, but it is really just a state.

    Private Overloads Shared Function GetStatusString(ByRef nStatus As Integer) As String

        ' Each state is a single value (2, 4, 8, 32, 64, 128). Any other value, including a
        ' combination, throws ArgumentException.
        Select Case nStatus
            Case AbsBatchState.ABS_BATCHSTATUS_COMPLETED
                ' workflow processing is complete
                Return My.Resources.Completed
            Case AbsBatchState.ABS_BATCHSTATUS_READY
                ' batch is ready for another workflow step
                Return My.Resources.Ready
            Case AbsBatchState.ABS_BATCHSTATUS_INPROGRESS
                ' a workflow step is in progress ( timeout has not occured )
                Return My.Resources.InProgress
            Case AbsBatchState.ABS_BATCHSTATUS_SUSPENDED
                ' batch is suspended ( Btw Steps ) 
                Return My.Resources.Suspended
            Case AbsBatchState.ABS_BATCHSTATUS_ERROR
                ' batch is in error state, requires operator to do something
                Return My.Resources.ErrorMessage
            Case AbsBatchState.ABS_BATCHSTATUS_RESERVED
                ' batch is reserved for the cover sheet RTC
                Return My.Resources.Reserved
            Case Else
                ' This is just for bug testing; batch states which are not 
                ' returned by ReleaseBatch method will be handled here.
                '  if workflow had any bug or missing object then this state scenario 
                '  could be true
                Throw New ArgumentException("Invalid parameter passed to GetStatusString (nStatus = " + nStatus.ToString(), "nStatus")
        End Select
    End Function

    ''' <summary>
    ''' An empty name is treated like a missing batch. A batch must be selected before any GetSel,
    ''' DBRead or DBWrite call, or m_oAbsBatchInfo is Nothing.
    ''' </summary>
    Public Sub SetSelectedBatch(ByVal lBatchId As Integer)
        Dim oABI As AbsBatchInfo

        oABI = m_oAbsOps.GetBatchInfo(lBatchId)
        If oABI Is Nothing OrElse String.IsNullOrEmpty(oABI.Name) Then
            Throw New InvalidBatchIdException()
        End If
        m_oAbsBatchInfo = oABI
    End Sub

    Public Function GetSelBatchClass() As String
        Return m_oAbsBatchInfo.BatchClassName
    End Function

    Public Function GetSelBatchState() As AbsBatchState
        Return CType(m_oAbsBatchInfo.State(), AbsBatchState)
    End Function

    Public Function GetSelBatchStatusString() As String
        Return GetStatusString(m_oAbsBatchInfo.State())
    End Function

    Public Function GetSelBatchRelVer() As Integer
        Return m_oAbsBatchInfo.RelVersion()
    End Function

    ''' <summary>
    ''' The outputs are reset first. With no matching document class, or no active release setup,
    ''' the caller gets empty strings.
    ''' </summary>
    Public Sub DBRead(ByRef DocClassName As String, ByRef ConnectString As String, ByRef ImageRelDir As String, ByRef OCRFTRelDir As String, ByRef PDFRelDir As String)
        ConnectString = String.Empty
        ImageRelDir = String.Empty
        OCRFTRelDir = String.Empty
        PDFRelDir = String.Empty

        'Lock an AbsDB batch

        Dim oAbsBatch As AbsBatch = m_oAbsOps.LockBatch(m_oAbsBatchInfo, AbsBatchState.ABS_BATCHSTATUS_SUSPENDED)
        ' The lock is always released in Finally, even when a read throws.
        Try

            'Get Document Capture release settings
            Dim oABDocColl As AbsDocumentDefColl = oAbsBatch.BatchDef.GetDocumentDefColl( _
                    AbsClass.ABS_DOCUMENT_CLASS, AbsCollType.ABS_COLL_ALL)
            ' Reading searches all document classes, while DBWrite searches only active ones.
            For Each oAbsDoc As AbsDocumentDef In oABDocColl
                If oAbsDoc.Name = DocClassName Then
                    Dim oARSColl As AbsReleaseSetupColl = oAbsBatch.BatchDef.GetReleaseSetupCollFromDocDef( _
                            oAbsDoc, AbsClass.ABS_DOCUMENT_CLASS, AbsCollType.ABS_COLL_ACTIVE)
                    'Loop through release setups until Docu Cap is found
                    For Each oARS As AbsReleaseSetup In oARSColl
                        ConnectString = oARS.ConnectString
                        ImageRelDir = oARS.ReleaseDir
                        OCRFTRelDir = oARS.TextFileDir
                        PDFRelDir = oARS.GaltarixPDFDir

                        Exit For
                    Next oARS
                    Exit For
                End If
            Next oAbsDoc

        Finally
            UnlockBatch(oAbsBatch)
        End Try

    End Sub

    ''' <summary>
    ''' COM errors are shown in a message box and not rethrown, so the caller cannot tell that the
    ''' write failed.
    ''' </summary>
    Public Sub DBWrite(ByRef DocClassName As String, ByRef ConnectString As String _
                     , ByRef ImageRelDir As String, ByRef OCRFTRelDir As String _
                     , ByRef PDFRelDir As String)
        Dim oAbsBatch As AbsBatch = Nothing

        Try
            Dim bFound = False
            oAbsBatch = m_oAbsOps.LockBatch(m_oAbsBatchInfo _
                                , AbsBatchState.ABS_BATCHSTATUS_SUSPENDED)
            Dim oABDocColl As AbsDocumentDefColl = oAbsBatch.BatchDef _
                    .GetDocumentDefColl(AbsClass.ABS_DOCUMENT_CLASS, AbsCollType.ABS_COLL_ACTIVE)
            For Each oAbsDoc As AbsDocumentDef In oABDocColl
                If oAbsDoc.Name = DocClassName Then
                    Dim oAbsReleaseSetup As AbsReleaseSetup = oAbsBatch.BatchDef _
                            .GetReleaseSetup(oAbsDoc)

                    bFound = True
                    If Not oAbsReleaseSetup Is Nothing Then
                        ' Batch class fields are written only with updates allowed and inside a
                        ' transaction.
                        m_oAbsOps.AllowBatchClassUpdates = True
                        m_oAbsOps.BeginTransaction()
                        oAbsReleaseSetup.ConnectString = ConnectString
                        oAbsReleaseSetup.ReleaseDir = ImageRelDir
                        oAbsReleaseSetup.TextFileDir = OCRFTRelDir
                        oAbsReleaseSetup.GaltarixPDFDir = PDFRelDir
                        m_oAbsOps.EndTransaction()
                    End If
                    Exit For
                End If
            Next oAbsDoc
            ' Clearing oAbsBatch after unlocking keeps Finally from unlocking a second time.
            UnlockBatch(oAbsBatch)
            oAbsBatch = Nothing

        Catch oExc As COMException
            ShowMsgBox(oExc.Message, MsgBoxStyle.Exclamation)
        Finally
            ' If an error hits between BeginTransaction and EndTransaction, the transaction is
            ' cancelled so partial values are not kept.
            If m_oAbsOps.InTransaction() Then
                m_oAbsOps.CancelTransaction()
            End If
            If Not oAbsBatch Is Nothing Then
                UnlockBatch(oAbsBatch)
            End If
        End Try
    End Sub

    Public Function GetSelBatchDocClasses() As System.Collections.Generic.List(Of String)
        Dim colDocCls As New List(Of String)

        ' On a COM error a message is shown and the names collected so far are returned, possibly
        ' none.
        Try
            Dim oAbsBatch As AbsBatch = m_oAbsOps.LockBatch(m_oAbsBatchInfo, AbsBatchState.ABS_BATCHSTATUS_SUSPENDED)

            Try
                'Get Document Capture release settings
                Dim oABDocColl As AbsDocumentDefColl = oAbsBatch.BatchDef.GetDocumentDefColl(AbsClass.ABS_DOCUMENT_CLASS, AbsCollType.ABS_COLL_ALL)
                For Each oAbsDoc As AbsDocumentDef In oABDocColl
                    colDocCls.Add(oAbsDoc.Name)
                Next oAbsDoc

            Finally
                UnlockBatch(oAbsBatch)
            End Try

        Catch oExc As COMException
            ShowMsgBox(oExc.Message, MsgBoxStyle.Exclamation)
        End Try
        Return colDocCls
    End Function

    ' ReadStringFromFile - takes a binary .ttt file, reads from it, and creates 
    ' the string which is retrieved from it.
    Private Function ReadStringFromFile(ByRef hFile As Short, ByRef StartByte As Short, ByRef DataLen As Short) As String
        Dim DBString As String
        Dim TempString As String
        Dim i As Integer

        DBString = ""

        For i = 0 To DataLen - 1
            TempString = Space(1)
            FileGet(hFile, TempString, StartByte + i * 2)
            DBString = DBString & TempString
        Next

        Return DBString
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not m_oAbsOps Is Nothing Then
                    m_oAbsOps.CloseBatchCatDb()
                    If Marshal.IsComObject(m_oAbsOps) Then Marshal.ReleaseComObject(m_oAbsOps)
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
