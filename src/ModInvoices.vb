' Exports invoices from QuickBooks through the QBFC session library for a chosen date range into a
' local SQL Server Compact file, and does the work on a BackgroundWorker so the Start form stays
' responsive. InitializeBW copies the options from the Start form, opens the QBFC session and then
' the database connection, and starts the worker only when both succeed; AbortBW asks the worker
' to cancel. OnWork first rebuilds the ExportResults table, and when line items are chosen the
' LineItemResults table, from column definitions stored in the database. It then sends one invoice
' query, copies each invoice, its custom fields and its lines into an in-memory DataSet, cleans
' the text and inserts the rows. Progress goes through OnProgressChanged to the form's thread, and
' OnWorkComplete calls DisposeBW before it reports the outcome to the Start form. All stages share
' the module-level worker, session, request set, connection and option flags, so InitializeBW must
' run before the worker reads any of them.
Imports System.Text.RegularExpressions
Imports Interop.QBFC10
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.IO

Module ModInvoices

    'SUB: Declarations
    Private worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True for the whole of InitializeBW, so that AbortBW ignores a cancel request while this
    ''' run's worker does not exist yet. Each of the three outcome branches in InitializeBW (session
    ''' failure, database failure, success) sets it back to False.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' These two flags record which connection step failed in InitializeBW. The database step is
    ''' tried only after the session step succeeds, so at most one of them is True after a run.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it finds a cancellation pending. It makes OnWork skip every database
    ''' write and makes OnWorkComplete call ExportCancelled instead of ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from the Start form when a run begins. When True, OnWork also rebuilds and fills
    ''' LineItemResults and tells the invoice query to return invoice lines.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' When True, the query asks for data extensions, and each distinct label becomes a CSTM_
    ''' column in ExportResults.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception text from the connection step that failed, and is appended to the
    ''' message box shown for that failure.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Copies of the form's date pickers, taken before the worker starts. OnWork reads these copies
    ''' on the worker thread and never reads the controls.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Matched against Fields.FieldType and LineItemFields.RecordType in every definition query, so
    ''' it selects which column definitions this export uses.
    ''' </summary>
    Private FieldType As String = "Invoices"
    ''' <summary>
    ''' A character class for newline, carriage return, tab and vertical tab. OnWork replaces each
    ''' match with its own semicolon, so a CR LF pair becomes two semicolons.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Created in InitializeBW from the configured release and implementation. OnWork appends the
    ''' invoice query to it, and DisposeBW clears its requests.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every export. InitializeBW opens its connection and session,
    ''' OnWork sends the request through it, and DisposeBW or the failure branches end the session
    ''' and close the connection.
    ''' </summary>
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' Connection to the database file in the DataDirectory folder. InitializeBW opens it, every
    ''' command in OnWork uses it on the worker thread, and DisposeBW closes it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    'SUB: Initializes the background worker class and kicks off the execution process
    Public Sub InitializeBW()
        'SUB: Initializes starting variable values
        isInitializing = True
        ' Each flag is reset here, so the outcome of a previous run cannot affect the branches
        ' taken in this run.
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The options are read on the calling thread before the worker exists. Two separate tests
        ' follow, so each include flag depends only on its own radio button.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If


        'SUB: Pull settings from the config file
        Dim curAppPath As String = ""

        Dim QBAppName As String = My.Settings.QBAppName
        Dim QBVersion As String = My.Settings.QBRelease
        ' CShort throws if the stored implementation setting cannot be converted to a Short. That
        ' conversion runs before the Try below, so such an error is not handled by the failure
        ' branch there.
        Dim QBImplementation As Short = CShort(My.Settings.QBImplementation)

        'SUB: Begin the QB session and create a message set request object
        Try
            ' The request set is created before the connection opens. OpenConnection receives an
            ' empty application ID and the configured application name. BeginSession receives an
            ' empty file name, which uses the company file that is currently open, and omDontCare
            ' accepts whatever open mode that file is in.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBVersion, QBImplementation, 0)
            SessMgr.OpenConnection("", QBAppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            ' Any failure in the three calls above ends up here. The stored QBConOK setting is set
            ' to False and saved at once, so the value persists past this run.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each have their own Try. An error from ending a
            ' session that never began therefore still lets the connection close, and both errors
            ' are ignored.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
        End Try

        'SUB: Begin the SQL Connection/s and Initialize the backgroundworker class object
        If isQBConFailure = False Then
            ' The database is opened only after the session succeeds, so a session failure never
            ' leaves the database connection open.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        ' On a session failure nothing else remains open: the catch block has already ended the
        ' session, and the database was never opened.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Control returns to the Start form through ExportCancelled. No worker is created on
            ' this branch, because the start condition below requires both flags to be False.
            Start.ExportCancelled()
        End If

        ' On a database failure the session did open, so it is ended and closed here before the
        ' message box, each step in its own Try.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        'SUB: Actual Progress Bar Initialization
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    'SUB: Disposes of the existing backgroundworker object and cleans up 
    Private Sub DisposeBW()
        ' OnWorkComplete is the only caller, once the worker has finished. All five steps share
        ' one Try, so the first step that throws skips the remaining steps without a message. The
        ' database is closed first and the QBFC session last.
        Try
            thread_conn.Close()
            worker.Dispose()
            ' ClearRequests empties the request set that OnWork appended the invoice query to.
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
        End Try
    End Sub

    'SUB: Aborts the current backgroundworker process and kicks off the cleanup sub
    Public Sub AbortBW()
        ' While InitializeBW is running, the request is ignored because this run's worker does not
        ' exist yet. Afterwards, CancelAsync only sets CancellationPending. OnWork checks that
        ' flag once per invoice, so the loop stops copying at the next invoice, and OnWorkComplete
        ' still runs afterwards.
        If isInitializing = True Then

        Else
            worker.CancelAsync()
        End If
    End Sub

    'SUB: Occurs when the backgroundworker process completes work
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' On an unhandled error in OnWork the message is shown and ExportCancelled is called.
        If e.Error IsNot Nothing Then
            ' e.Error holds any exception that escaped OnWork, such as the one thrown for an error
            ' status, a failed SQL statement, or a missing DataSet column. Cleanup runs before the
            ' message box, so the session and database are released while the message is on
            ' screen.
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' When there is no error, IsSyncCancelled chooses the form callback: False calls
            ' ExportComplete and True calls ExportCancelled. Cleanup has already run in both
            ' cases.
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub

    'SUB: Kicks off a progress report when called by the backgroundworker
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' ReportProgress on the worker raises this event, and Start.Invoke runs ChangeProgressBar
        ' synchronously on the thread that owns the form. UserState is a String in every
        ' ReportProgress call in this module, which matches the delegate's second parameter.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    'SUB: Handles call from backgroundworker to change 
    'the progress bar and status label during processing
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Updates the bar and the status label on the form's thread. Every percentage OnWork sends
    ''' lies between 0 and 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    'SUB: Backgroundworker execution code is handed over to this sub
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        'Initialize Progress Bar
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Rebuild the result table columns
        Dim cmd As SqlCeCommand = New SqlCeCommand
        ' One command object and one reader variable are reused for every statement in this
        ' method. All of them run on thread_conn, which InitializeBW opened.
        cmd.Connection = thread_conn
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every ExportResults column except RowID is dropped, including CSTM_ columns from a
        ' previous export, while the reader over the schema view is still open. The table is then
        ' rebuilt from the Fields definitions, so no column from an earlier export carries over.
        Dim reader As SqlCeDataReader = cmd.ExecuteReader
        Do While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                If reader.Item(0).ToString <> "RowID" Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End If
        Loop
        ' Each Fields row for this FieldType becomes a column, with its SQLType text used as the
        ' column type. For example, a row ('Memo', 'nvarchar(500)') gives ALTER TABLE
        ' ExportResults ADD COLUMN Memo nvarchar(500). Rows with a null FieldName are skipped.
        ' There is no IsIncluded filter here, so excluded fields are also created, filled, and
        ' dropped only after the insert.
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = cmd.ExecuteReader
        Do While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                cmd.ExecuteNonQuery()
            End If
        Loop
        ' Rows from the previous export are removed after the rebuild. If this run is cancelled or
        ' finds no invoices, ExportResults stays empty.
        cmd.CommandText = "DELETE From ExportResults"
        cmd.ExecuteNonQuery()

        ' LineItemResults is rebuilt in the same way from LineItemFields, matched on RecordType,
        ' but only when line items were requested. Otherwise its columns and rows are left as they
        ' were.
        If IncludeLineItems = True Then
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader.Close()
            reader = cmd.ExecuteReader
            Do While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    If reader.Item(0).ToString <> "RowID" Then
                        cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader.Item(0).ToString
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Loop
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = cmd.ExecuteReader
            Do While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            Loop
            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()
        End If

        'Quickbooks Declarations
        Dim ItemQueryRq As IInvoiceQuery = Nothing
        Dim ItemQueryRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim InvoiceRetList As IInvoiceRetList = Nothing
        Dim InvoiceRet As IInvoiceRet = Nothing
        Dim i As Integer = 0
        Dim retCount As Integer = 0

        'Initiate the new quickbooks request
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        ItemQueryRq = msgSetRq.AppendInvoiceQueryRq()

        'Specify query filters and default values for export process
        ItemQueryRq.IncludeLinkedTxns.SetValue(False)

        'If chosen, include custom options in the export
        If IncludeCustomItems = True Then ItemQueryRq.OwnerIDList.Add("0")

        'If chosen, include line items in the export
        If IncludeLineItems = True Then
            ItemQueryRq.IncludeLineItems.SetValue(True)
        Else
            ItemQueryRq.IncludeLineItems.SetValue(False)
        End If

        ' ToShortDateString followed by DateTime.Parse keeps only the date part. For example, a
        ' picker value of 3:45 PM on some day becomes midnight of that day, so both ends of the
        ' filter are whole days. Formatting and parsing both use the current culture.
        ItemQueryRq.ORInvoiceQuery.InvoiceFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(DateTime.Parse(StartDate.ToShortDateString))
        ItemQueryRq.ORInvoiceQuery.InvoiceFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(DateTime.Parse(EndDate.ToShortDateString))

        'Create new dataset to store new export
        Dim dSet As DataSet = New DataSet
        dSet.Tables.Add("temp")
        dSet.Tables.Add("tempLI")
        Dim dRow As DataRow = Nothing
        Dim dRowLI As DataRow = Nothing

        'Add shared and custom columns
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = cmd.ExecuteReader
        Do While reader.Read
            dSet.Tables("temp").Columns.Add(reader.Item(0).ToString)
        Loop
        ' When line items are off, tempLI gets no columns. Every later use of tempLI sits behind
        ' the same flag.
        If IncludeLineItems = True Then
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = cmd.ExecuteReader
            Do While reader.Read
                dSet.Tables("tempLI").Columns.Add(reader.Item(0).ToString)
            Loop
        End If

        'Quickbooks Fields
        Dim qbID As String = Nothing
        Dim qbTimeCreated As String = Nothing
        Dim qbTimeModified As String = Nothing
        Dim qbTxnNumber As String = Nothing
        Dim qbCustomer As String = Nothing
        Dim qbClass As String = Nothing
        Dim qbARAccount As String = Nothing
        Dim qbTemplate As String = Nothing
        Dim qbTxnDate As String = Nothing
        Dim qbRefNumber As String = Nothing
        Dim qbBillL1 As String = Nothing
        Dim qbBillL2 As String = Nothing
        Dim qbBillL3 As String = Nothing
        Dim qbBillCity As String = Nothing
        Dim qbBillState As String = Nothing
        Dim qbBillZip As String = Nothing
        Dim qbBillCountry As String = Nothing
        Dim qbShipL1 As String = Nothing
        Dim qbShipL2 As String = Nothing
        Dim qbShipL3 As String = Nothing
        Dim qbShipCity As String = Nothing
        Dim qbShipState As String = Nothing
        Dim qbShipZip As String = Nothing
        Dim qbShipCountry As String = Nothing
        Dim qbIsPending As String = Nothing
        Dim qbIsFinCharge As String = Nothing
        Dim qbPONumber As String = Nothing
        Dim qbPymtTerms As String = Nothing
        Dim qbDueDate As String = Nothing
        Dim qbSalesRep As String = Nothing
        Dim qbFOB As String = Nothing
        Dim qbShipDate As String = Nothing
        Dim qbShipMethod As String = Nothing
        Dim qbSubTotal As String = Nothing
        Dim qbSalesTaxItem As String = Nothing
        Dim qbSalesTaxPercent As String = Nothing
        Dim qbSalesTaxTotal As String = Nothing
        Dim qbAppliedAmount As String = Nothing
        Dim qbBalanceRemaining As String = Nothing
        Dim qbMemo As String = Nothing
        Dim qbIsPaid As String = Nothing
        Dim qbCustomerMsg As String = Nothing
        Dim qbToBePrinted As String = Nothing
        Dim qbToBeEmailed As String = Nothing
        Dim qbSalesTaxCode As String = Nothing
        Dim qbSuggestedDiscountAmount As String = Nothing
        Dim qbSuggestedDiscountDate As String = Nothing
        Dim qbOther As String = Nothing

        'Quickbooks Line Item Fields
        Dim qbILINVID As String = Nothing
        Dim qbILTYPE As String = Nothing
        Dim qbILTLID As String = Nothing
        Dim qbILGRPItem As String = Nothing
        Dim qbILDesc As String = Nothing
        Dim qbILQTY As String = Nothing
        Dim qbIL_UOM As String = Nothing
        Dim qbILPERUNIT As String = Nothing
        Dim qbILPartNum As String = Nothing
        Dim qbILModGRPItem As String = Nothing
        Dim qbILModAmount As String = Nothing
        Dim qbMODSalesTaxCode As String = Nothing
        Dim qbMODCheckCode As String = Nothing
        Dim qbMODCheckDesc As String = Nothing

        'Custom Field Fields
        Dim qbCFLBL As String = Nothing
        Dim qbCFValue As String = Nothing

        'Initiate the query and pull response back from Quickbooks
        ItemQueryRs = SessMgr.DoRequests(msgSetRq)
        responseList = ItemQueryRs.ResponseList
        response = responseList.GetAt(0)

        ' Only status 0 is processed. An error status ends the export with its message; any other
        ' status writes no rows, yet the export still finishes through the normal completion path.
        If response.StatusCode = 0 Then
            responseType = response.Type
            ' The response type is checked before Detail is treated as an invoice list. A
            ' different type leaves both DataSet tables with no rows.
            If responseType.GetValue = ENResponseType.rtInvoiceQueryRs Then
                InvoiceRetList = response.Detail
                ' retCount is the last index, not the count. For example, 5 invoices give retCount
                ' 4, and the guard retCount + 1 > 0 skips the loop when the list is empty.
                retCount = InvoiceRetList.Count - 1
                If retCount + 1 > 0 Then
                    Dim tempPercentage As Double = 0
                    Dim curStat As String = ""
                    For i = 0 To retCount
                        ' Cancellation is checked once per invoice. Once it is seen, the remaining
                        ' iterations only set IsSyncCancelled again. The invoices already copied
                        ' are discarded, because the writes after the loop are skipped.
                        If worker.CancellationPending = False Then
                            ' The percentage is the index divided by the last index. With 5
                            ' invoices (retCount 4), i = 2 gives 2 / 4 * 100 = 50 and the status
                            ' reads record # 3 of 5, and the last invoice gives 100. With a single
                            ' invoice retCount is 0, which is why progress is reported only when
                            ' retCount > 0.
                            tempPercentage = (i / retCount) * 100
                            curStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (retCount + 1).ToString

                            'Initialize the fields to blank
                            qbID = ""
                            qbTimeCreated = ""
                            qbTimeModified = ""
                            qbTxnNumber = ""
                            qbCustomer = ""
                            qbClass = ""
                            qbARAccount = ""
                            qbTemplate = ""
                            qbTxnDate = ""
                            qbRefNumber = ""
                            qbBillL1 = ""
                            qbBillL2 = ""
                            qbBillL3 = ""
                            qbBillCity = ""
                            qbBillState = ""
                            qbBillZip = ""
                            qbBillCountry = ""
                            qbShipL1 = ""
                            qbShipL2 = ""
                            qbShipL3 = ""
                            qbShipCity = ""
                            qbShipState = ""
                            qbShipZip = ""
                            qbShipCountry = ""
                            qbIsPending = ""
                            qbIsFinCharge = ""
                            qbPONumber = ""
                            qbPymtTerms = ""
                            qbDueDate = ""
                            qbSalesRep = ""
                            qbFOB = ""
                            qbShipDate = ""
                            qbShipMethod = ""
                            qbSubTotal = ""
                            qbSalesTaxItem = ""
                            qbSalesTaxPercent = ""
                            qbSalesTaxTotal = ""
                            qbAppliedAmount = ""
                            qbBalanceRemaining = ""
                            qbMemo = ""
                            qbIsPaid = ""
                            qbCustomerMsg = ""
                            qbToBePrinted = ""
                            qbToBeEmailed = ""
                            qbSalesTaxCode = ""
                            qbSuggestedDiscountAmount = ""
                            qbSuggestedDiscountDate = ""
                            qbOther = ""

                            'Transfer fields into the DataColumn
                            InvoiceRet = InvoiceRetList.GetAt(i)

                            'Pull in top level values
                            If Not InvoiceRet.TxnID Is Nothing Then qbID = InvoiceRet.TxnID.GetValue
                            If Not InvoiceRet.TimeCreated Is Nothing Then qbTimeCreated = InvoiceRet.TimeCreated.GetValue
                            If Not InvoiceRet.TimeModified Is Nothing Then qbTimeModified = InvoiceRet.TimeModified.GetValue
                            If Not InvoiceRet.TxnNumber Is Nothing Then qbTxnNumber = InvoiceRet.TxnNumber.GetValue
                            If Not InvoiceRet.CustomerRef Is Nothing Then
                                If Not InvoiceRet.CustomerRef.FullName Is Nothing Then
                                    qbCustomer = InvoiceRet.CustomerRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.ClassRef Is Nothing Then
                                If Not InvoiceRet.ClassRef.FullName Is Nothing Then
                                    qbClass = InvoiceRet.ClassRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.ARAccountRef Is Nothing Then
                                If Not InvoiceRet.ARAccountRef.FullName Is Nothing Then
                                    qbARAccount = InvoiceRet.ARAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.TemplateRef Is Nothing Then
                                If Not InvoiceRet.TemplateRef.FullName Is Nothing Then
                                    qbTemplate = InvoiceRet.TemplateRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.TxnDate Is Nothing Then qbTxnDate = InvoiceRet.TxnDate.GetValue
                            If Not InvoiceRet.RefNumber Is Nothing Then qbRefNumber = InvoiceRet.RefNumber.GetValue
                            If Not InvoiceRet.BillAddress Is Nothing Then
                                If Not InvoiceRet.BillAddress.Addr1 Is Nothing Then qbBillL1 = InvoiceRet.BillAddress.Addr1.GetValue
                                If Not InvoiceRet.BillAddress.Addr2 Is Nothing Then qbBillL2 = InvoiceRet.BillAddress.Addr2.GetValue
                                If Not InvoiceRet.BillAddress.Addr3 Is Nothing Then qbBillL3 = InvoiceRet.BillAddress.Addr3.GetValue
                                If Not InvoiceRet.BillAddress.City Is Nothing Then qbBillCity = InvoiceRet.BillAddress.City.GetValue
                                If Not InvoiceRet.BillAddress.State Is Nothing Then qbBillState = InvoiceRet.BillAddress.State.GetValue
                                If Not InvoiceRet.BillAddress.PostalCode Is Nothing Then qbBillZip = InvoiceRet.BillAddress.PostalCode.GetValue
                                If Not InvoiceRet.BillAddress.Country Is Nothing Then qbBillCountry = InvoiceRet.BillAddress.Country.GetValue
                            End If
                            If Not InvoiceRet.ShipAddress Is Nothing Then
                                If Not InvoiceRet.ShipAddress.Addr1 Is Nothing Then qbShipL1 = InvoiceRet.ShipAddress.Addr1.GetValue
                                If Not InvoiceRet.ShipAddress.Addr2 Is Nothing Then qbShipL2 = InvoiceRet.ShipAddress.Addr2.GetValue
                                If Not InvoiceRet.ShipAddress.Addr3 Is Nothing Then qbShipL3 = InvoiceRet.ShipAddress.Addr3.GetValue
                                If Not InvoiceRet.ShipAddress.City Is Nothing Then qbShipCity = InvoiceRet.ShipAddress.City.GetValue
                                If Not InvoiceRet.ShipAddress.State Is Nothing Then qbShipState = InvoiceRet.ShipAddress.State.GetValue
                                If Not InvoiceRet.ShipAddress.PostalCode Is Nothing Then qbShipZip = InvoiceRet.ShipAddress.PostalCode.GetValue
                                If Not InvoiceRet.ShipAddress.Country Is Nothing Then qbShipCountry = InvoiceRet.ShipAddress.Country.GetValue
                            End If
                            If Not InvoiceRet.IsPending Is Nothing Then qbIsPending = InvoiceRet.IsPending.GetValue
                            If Not InvoiceRet.IsFinanceCharge Is Nothing Then qbIsFinCharge = InvoiceRet.IsFinanceCharge.GetValue
                            If Not InvoiceRet.PONumber Is Nothing Then qbPONumber = InvoiceRet.PONumber.GetValue
                            If Not InvoiceRet.TermsRef Is Nothing Then
                                If Not InvoiceRet.TermsRef.FullName Is Nothing Then
                                    qbPymtTerms = InvoiceRet.TermsRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.DueDate Is Nothing Then qbDueDate = InvoiceRet.DueDate.GetValue
                            If Not InvoiceRet.SalesRepRef Is Nothing Then
                                If Not InvoiceRet.SalesRepRef.FullName Is Nothing Then
                                    qbSalesRep = InvoiceRet.SalesRepRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.FOB Is Nothing Then qbFOB = InvoiceRet.FOB.GetValue
                            If Not InvoiceRet.ShipDate Is Nothing Then qbShipDate = InvoiceRet.ShipDate.GetValue
                            If Not InvoiceRet.ShipMethodRef Is Nothing Then
                                If Not InvoiceRet.ShipMethodRef.FullName Is Nothing Then
                                    qbShipMethod = InvoiceRet.ShipMethodRef.FullName.GetValue
                                End If
                            End If
                            ' Amounts and percentages are read with GetAsString. Other fields use
                            ' GetValue and are converted to String implicitly, so, for example,
                            ' IsPending becomes True or False as text.
                            If Not InvoiceRet.Subtotal Is Nothing Then qbSubTotal = InvoiceRet.Subtotal.GetAsString()
                            If Not InvoiceRet.ItemSalesTaxRef Is Nothing Then
                                If Not InvoiceRet.ItemSalesTaxRef.FullName Is Nothing Then
                                    qbSalesTaxItem = InvoiceRet.ItemSalesTaxRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.SalesTaxPercentage Is Nothing Then qbSalesTaxPercent = InvoiceRet.SalesTaxPercentage.GetAsString()
                            If Not InvoiceRet.SalesTaxTotal Is Nothing Then qbSalesTaxTotal = InvoiceRet.SalesTaxTotal.GetAsString()
                            If Not InvoiceRet.AppliedAmount Is Nothing Then qbAppliedAmount = InvoiceRet.AppliedAmount.GetAsString()
                            If Not InvoiceRet.BalanceRemaining Is Nothing Then qbBalanceRemaining = InvoiceRet.BalanceRemaining.GetAsString()
                            If Not InvoiceRet.Memo Is Nothing Then qbMemo = InvoiceRet.Memo.GetValue
                            If Not InvoiceRet.IsPaid Is Nothing Then qbIsPaid = InvoiceRet.IsPaid.GetValue
                            If Not InvoiceRet.CustomerMsgRef Is Nothing Then
                                If Not InvoiceRet.CustomerMsgRef.FullName Is Nothing Then qbCustomerMsg = InvoiceRet.CustomerMsgRef.FullName.GetValue
                            End If
                            If Not InvoiceRet.IsToBePrinted Is Nothing Then qbToBePrinted = InvoiceRet.IsToBePrinted.GetValue
                            If Not InvoiceRet.IsToBeEmailed Is Nothing Then qbToBeEmailed = InvoiceRet.IsToBeEmailed.GetValue
                            If Not InvoiceRet.CustomerSalesTaxCodeRef Is Nothing Then
                                If Not InvoiceRet.CustomerSalesTaxCodeRef.FullName Is Nothing Then
                                    qbSalesTaxCode = InvoiceRet.CustomerSalesTaxCodeRef.FullName.GetValue
                                End If
                            End If
                            If Not InvoiceRet.SuggestedDiscountAmount Is Nothing Then qbSuggestedDiscountAmount = InvoiceRet.SuggestedDiscountAmount.GetAsString()
                            If Not InvoiceRet.SuggestedDiscountDate Is Nothing Then qbSuggestedDiscountDate = InvoiceRet.SuggestedDiscountDate.GetValue
                            If Not InvoiceRet.Other Is Nothing Then qbOther = InvoiceRet.Other.GetValue

                            'Write values to temp dataset table
                            dRow = dSet.Tables("temp").NewRow
                            dRow("QuickbooksID") = qbID
                            dRow("DateCreated") = qbTimeCreated
                            dRow("LastModified") = qbTimeModified
                            dRow("TxnNumber") = qbTxnNumber
                            dRow("Customer") = qbCustomer
                            dRow("Class") = qbClass
                            dRow("AR_Account") = qbARAccount
                            dRow("Template") = qbTemplate
                            dRow("TxnDate") = qbTxnDate
                            dRow("ReferenceNumber") = qbRefNumber
                            dRow("BillAddress_L1") = qbBillL1
                            dRow("BillAddress_L2") = qbBillL2
                            dRow("BillAddress_L3") = qbBillL3
                            dRow("BillAddress_City") = qbBillCity
                            dRow("BillAddress_State") = qbBillState
                            dRow("BillAddress_ZIP") = qbBillZip
                            dRow("BillAddress_Country") = qbBillCountry
                            dRow("ShipAddress_L1") = qbShipL1
                            dRow("ShipAddress_L2") = qbShipL2
                            dRow("ShipAddress_L3") = qbShipL3
                            dRow("ShipAddress_City") = qbShipCity
                            dRow("ShipAddress_State") = qbShipState
                            dRow("ShipAddress_ZIP") = qbShipZip
                            dRow("ShipAddress_Country") = qbShipCountry
                            dRow("IsPending") = qbIsPending
                            dRow("IsFinanceCharge") = qbIsFinCharge
                            dRow("PO_Number") = qbPONumber
                            dRow("PymtTerms") = qbPymtTerms
                            dRow("DueDate") = qbDueDate
                            dRow("SalesRep") = qbSalesRep
                            dRow("FOB") = qbFOB
                            dRow("ShipDate") = qbShipDate
                            dRow("ShipMethod") = qbShipMethod
                            dRow("Subtotal") = qbSubTotal
                            dRow("SalesTaxItem") = qbSalesTaxItem
                            dRow("SalesTaxPercent") = qbSalesTaxPercent
                            dRow("SalesTaxTotal") = qbSalesTaxTotal
                            dRow("AppliedAmount") = qbAppliedAmount
                            dRow("BalanceRemaining") = qbBalanceRemaining
                            dRow("Memo") = qbMemo
                            dRow("IsPaid") = qbIsPaid
                            dRow("CustomerMsg") = qbCustomerMsg
                            dRow("ToBePrinted") = qbToBePrinted
                            dRow("ToBeEmailed") = qbToBeEmailed
                            dRow("SalesTaxCode") = qbSalesTaxCode
                            dRow("SugDiscAmount") = qbSuggestedDiscountAmount
                            dRow("SugDiscDate") = qbSuggestedDiscountDate
                            dRow("Other") = qbOther

                            'Pull in custom fields
                            If IncludeCustomItems = True Then
                                If Not InvoiceRet.DataExtRetList Is Nothing Then
                                    ' Labels become column names by replacing every non-word
                                    ' character with an underscore and adding the prefix CSTM_.
                                    ' For example, the label Job # becomes Job__ and then
                                    ' CSTM_Job__.
                                    Dim rg As New Regex("\W", RegexOptions.IgnoreCase)
                                    For i2 = 0 To (InvoiceRet.DataExtRetList.Count - 1)
                                        qbCFLBL = ""
                                        qbCFValue = ""
                                        Dim DataExt As IDataExtRet = InvoiceRet.DataExtRetList.GetAt(i2)
                                        If Not DataExt.DataExtName Is Nothing Then
                                            qbCFLBL = DataExt.DataExtName.GetValue
                                            qbCFLBL = rg.Replace(qbCFLBL, "_")
                                            qbCFLBL = "CSTM_" & qbCFLBL
                                        End If
                                        ' A missing or empty value stays an empty string, and an
                                        ' empty label causes the extension to be skipped.
                                        If Not DataExt.DataExtValue Is Nothing Then
                                            If DataExt.DataExtValue.IsEmpty = True Then
                                                qbCFValue = ""
                                            Else
                                                qbCFValue = DataExt.DataExtValue.GetValue
                                            End If
                                        End If
                                        If Not qbCFLBL Is Nothing Then
                                            If qbCFLBL <> "" Then
                                                ' The first invoice with a new label adds an
                                                ' nvarchar(250) column to ExportResults and a
                                                ' matching column to temp, and later invoices reuse
                                                ' it. Rows added before the column existed hold
                                                ' DBNull in it. The cleanup pass skips those cells,
                                                ' and the INSERT writes them as empty quoted
                                                ' strings.
                                                If Not dSet.Tables("temp").Columns.Contains(qbCFLBL) Then
                                                    cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & qbCFLBL & " nvarchar(250)"
                                                    ' This ALTER TABLE runs inside the invoice loop, so
                                                    ' the database column exists before any INSERT after
                                                    ' the loop references it.
                                                    cmd.ExecuteNonQuery()
                                                    dSet.Tables("temp").Columns.Add(qbCFLBL)
                                                    dRow(qbCFLBL) = qbCFValue
                                                Else
                                                    dRow(qbCFLBL) = qbCFValue
                                                End If
                                            End If
                                        End If
                                    Next i2
                                End If
                            End If
                            dSet.Tables("temp").Rows.Add(dRow)

                            'Add in Line Item records
                            If IncludeLineItems = True Then
                                ' Each invoice line becomes one tempLI row, linked to its invoice
                                ' through ParentQBID, which holds the invoice's TxnID.
                                If Not InvoiceRet.ORInvoiceLineRetList Is Nothing Then
                                    For i3 = 0 To (InvoiceRet.ORInvoiceLineRetList.Count - 1)

                                        'Initialize line item fields
                                        Dim InvoiceORLine As IORInvoiceLineRet = InvoiceRet.ORInvoiceLineRetList.GetAt(i3)

                                        qbILINVID = ""
                                        qbILTYPE = ""
                                        qbILTLID = ""
                                        qbILGRPItem = ""
                                        qbILDesc = ""
                                        qbILQTY = ""
                                        qbIL_UOM = ""
                                        qbILPERUNIT = ""
                                        qbILPartNum = ""
                                        qbILModGRPItem = ""
                                        qbILModAmount = ""
                                        qbMODSalesTaxCode = ""
                                        qbMODCheckCode = ""
                                        qbMODCheckDesc = ""


                                        ' A line is either a single item line or a group. A line
                                        ' that is neither still produces a tempLI row, with every
                                        ' field empty.
                                        If Not InvoiceORLine.InvoiceLineRet Is Nothing Then
                                            If Not InvoiceRet.TxnID Is Nothing Then qbILINVID = InvoiceRet.TxnID.GetValue
                                            ' ItemType separates the two kinds of line in
                                            ' LineItemResults: LineItem here, LineGroup in the
                                            ' group branch.
                                            qbILTYPE = "LineItem"
                                            If Not InvoiceORLine.InvoiceLineRet.TxnLineID Is Nothing Then qbILTLID = InvoiceORLine.InvoiceLineRet.TxnLineID.GetValue
                                            If Not InvoiceORLine.InvoiceLineRet.ItemRef Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineRet.ItemRef.FullName Is Nothing Then
                                                    qbILGRPItem = InvoiceORLine.InvoiceLineRet.ItemRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineRet.Desc Is Nothing Then qbILDesc = InvoiceORLine.InvoiceLineRet.Desc.GetValue
                                            If Not InvoiceORLine.InvoiceLineRet.Quantity Is Nothing Then qbILQTY = InvoiceORLine.InvoiceLineRet.Quantity.GetValue
                                            If Not InvoiceORLine.InvoiceLineRet.UnitOfMeasure Is Nothing Then qbIL_UOM = InvoiceORLine.InvoiceLineRet.UnitOfMeasure.GetValue
                                            ' Rate and RatePercent are alternatives under ORRate.
                                            ' Both are checked, so whichever is present fills its
                                            ' column and the other stays empty.
                                            If Not InvoiceORLine.InvoiceLineRet.ORRate Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineRet.ORRate.Rate Is Nothing Then
                                                    qbILPERUNIT = InvoiceORLine.InvoiceLineRet.ORRate.Rate.GetAsString()
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineRet.ORRate Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineRet.ORRate.RatePercent Is Nothing Then
                                                    qbILPartNum = InvoiceORLine.InvoiceLineRet.ORRate.RatePercent.GetAsString()
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineRet.ClassRef Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineRet.ClassRef.FullName Is Nothing Then
                                                    qbILModGRPItem = InvoiceORLine.InvoiceLineRet.ClassRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineRet.Amount Is Nothing Then qbILModAmount = InvoiceORLine.InvoiceLineRet.Amount.GetAsString()
                                            If Not InvoiceORLine.InvoiceLineRet.SalesTaxCodeRef Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineRet.SalesTaxCodeRef.FullName Is Nothing Then
                                                    qbMODSalesTaxCode = InvoiceORLine.InvoiceLineRet.SalesTaxCodeRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineRet.Other1 Is Nothing Then qbMODCheckCode = InvoiceORLine.InvoiceLineRet.Other1.GetValue
                                            If Not InvoiceORLine.InvoiceLineRet.Other2 Is Nothing Then qbMODCheckDesc = InvoiceORLine.InvoiceLineRet.Other2.GetValue
                                        ElseIf Not InvoiceORLine.InvoiceLineGroupRet Is Nothing Then
                                            If Not InvoiceRet.TxnID Is Nothing Then qbILINVID = InvoiceRet.TxnID.GetValue
                                            qbILTYPE = "LineGroup"
                                            If Not InvoiceORLine.InvoiceLineGroupRet.TxnLineID Is Nothing Then qbILTLID = InvoiceORLine.InvoiceLineGroupRet.TxnLineID.GetValue
                                            If Not InvoiceORLine.InvoiceLineGroupRet.ItemGroupRef Is Nothing Then
                                                If Not InvoiceORLine.InvoiceLineGroupRet.ItemGroupRef.FullName Is Nothing Then
                                                    qbILGRPItem = InvoiceORLine.InvoiceLineGroupRet.ItemGroupRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not InvoiceORLine.InvoiceLineGroupRet.Desc Is Nothing Then qbILDesc = InvoiceORLine.InvoiceLineGroupRet.Desc.GetValue
                                            If Not InvoiceORLine.InvoiceLineGroupRet.Quantity Is Nothing Then qbILQTY = InvoiceORLine.InvoiceLineGroupRet.Quantity.GetValue
                                            If Not InvoiceORLine.InvoiceLineGroupRet.UnitOfMeasure Is Nothing Then qbIL_UOM = InvoiceORLine.InvoiceLineGroupRet.UnitOfMeasure.GetValue
                                            qbILPERUNIT = "N/A - Grouped Item"
                                            qbILPartNum = "N/A - Grouped Item"
                                            qbILModGRPItem = "N/A - Grouped Item"
                                            If Not InvoiceORLine.InvoiceLineGroupRet.TotalAmount Is Nothing Then qbILModAmount = InvoiceORLine.InvoiceLineGroupRet.TotalAmount.GetAsString()
                                            qbMODSalesTaxCode = "N/A - Grouped Item"
                                            qbMODCheckCode = "N/A - Grouped Item"
                                            qbMODCheckDesc = "N/A - Grouped Item"
                                        End If
                                        ' These names must match LineItemFields entries, because
                                        ' the tempLI columns were created from that table.
                                        dRowLI = dSet.Tables("tempLI").NewRow
                                        dRowLI("ParentQBID") = qbILINVID
                                        dRowLI("ItemType") = qbILTYPE
                                        dRowLI("QuickbooksID") = qbILTLID
                                        dRowLI("ItemName") = qbILGRPItem
                                        dRowLI("Description") = qbILDesc
                                        dRowLI("Quantity") = qbILQTY
                                        dRowLI("UnitOfMeasure") = qbIL_UOM
                                        dRowLI("Rate") = qbILPERUNIT
                                        dRowLI("RatePercent") = qbILPartNum
                                        dRowLI("Class") = qbILModGRPItem
                                        dRowLI("Amount") = qbILModAmount
                                        dRowLI("SalesTaxCode") = qbMODSalesTaxCode
                                        dRowLI("Custom1") = qbMODCheckCode
                                        dRowLI("Custom2") = qbMODCheckDesc
                                        dSet.Tables("tempLI").Rows.Add(dRowLI)
                                    Next i3
                                End If
                            End If
                            If retCount > 0 Then
                                worker.ReportProgress(CInt(tempPercentage), curStat)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        ' Writing happens only when no cancellation was seen. The local QBFC references are
        ' released first, because the reply is not read again.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ItemQueryRq = Nothing
            ItemQueryRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            InvoiceRetList = Nothing
            InvoiceRet = Nothing

            'Remove Rich Text
            Dim tempCol As Integer
            Dim tempColLI As Integer
            ' maxColCount is the last column index of temp, read after any CSTM_ columns were
            ' added, so the cleanup covers every column.
            Dim maxColCount As Integer = (dSet.Tables("temp").Columns.Count - 1)
            Dim maxRowCount As Integer = (dSet.Tables("temp").Rows.Count)
            Dim maxColLICount As Integer = (dSet.Tables("tempLI").Columns.Count - 1)
            Dim maxRowLICount As Integer = (dSet.Tables("tempLI").Rows.Count)
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            For Each curRow As DataRow In dSet.Tables("temp").Rows()
                For tempCol = 0 To maxColCount
                    If Not curRow(tempCol) Is DBNull.Value Then
                        ' Each non-null value is cleaned in this order: control characters become
                        ' semicolons, then commas, apostrophes and pipes are removed. For example,
                        ' North St, Unit 4 + CR LF + Rear's door becomes North St Unit 4;;Rears
                        ' door. Removing apostrophes keeps each value intact when the INSERT below
                        ' wraps it in single quotes.
                        curRow(tempCol) = rgx.Replace(curRow(tempCol), ";")
                        curRow(tempCol) = Replace(curRow(tempCol).ToString, ",", "")
                        curRow(tempCol) = Replace(curRow(tempCol).ToString, "'", "")
                        curRow(tempCol) = Replace(curRow(tempCol).ToString, "|", "")
                    End If
                Next
            Next

            ' Line rows get the same cleaning, and only when line items were collected.
            If IncludeLineItems = True Then
                For Each curRow As DataRow In dSet.Tables("tempLI").Rows()
                    For tempColLI = 0 To maxColLICount
                        If Not curRow(tempColLI) Is DBNull.Value Then
                            curRow(tempColLI) = rgx.Replace(curRow(tempColLI), ";")
                            curRow(tempColLI) = Replace(curRow(tempColLI).ToString, ",", "")
                            curRow(tempColLI) = Replace(curRow(tempColLI).ToString, "'", "")
                            curRow(tempColLI) = Replace(curRow(tempColLI).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Write export records to tables
            Dim fieldList As String = ""
            Dim valueList As New System.Text.StringBuilder
            Dim rowValue As String
            Dim rowValueLI As String
            ' The column list covers temp's columns, including CSTM_ columns added during the
            ' loop. TrimEnd removes the final comma, so columns A and B give A,B.
            For Each dCol As DataColumn In dSet.Tables("temp").Columns
                valueList.Append(dCol.ColumnName.ToString & ",")
            Next
            fieldList = valueList.ToString.TrimEnd(",")
            ' Each row becomes one INSERT, with every value quoted as text in column order, for
            ' example INSERT INTO ExportResults (A,B) VALUES ('1','x'). A DBNull value becomes an
            ' empty quoted string.
            For Each curRow As DataRow In dSet.Tables("temp").Rows
                rowValue = ""
                Dim rowValues As New System.Text.StringBuilder
                For Each dCol As DataColumn In dSet.Tables("temp").Columns
                    rowValues.Append("'" + curRow(dCol.ColumnName).ToString + "',")
                Next
                rowValue = rowValues.ToString.TrimEnd(",")

                cmd.CommandText = "INSERT INTO ExportResults (" + fieldList + ") VALUES (" + rowValue + ")"
                cmd.ExecuteNonQuery()
            Next

            ' Line rows are inserted the same way into LineItemResults. Both the tempLI columns
            ' and the table's columns came from LineItemFields.
            If IncludeLineItems = True Then
                Dim fieldListLI As String = ""
                Dim valueListLI As New System.Text.StringBuilder
                For Each dCol As DataColumn In dSet.Tables("tempLI").Columns
                    valueListLI.Append(dCol.ColumnName.ToString & ",")
                Next
                fieldListLI = valueListLI.ToString.TrimEnd(",")
                For Each curRow As DataRow In dSet.Tables("tempLI").Rows
                    rowValueLI = ""
                    Dim rowValuesLI As New System.Text.StringBuilder
                    For Each dCol As DataColumn In dSet.Tables("tempLI").Columns
                        rowValuesLI.Append("'" + curRow(dCol.ColumnName).ToString + "',")
                    Next
                    rowValueLI = rowValuesLI.ToString.TrimEnd(",")

                    cmd.CommandText = "INSERT INTO LineItemResults (" + fieldListLI + ") VALUES (" + rowValueLI + ")"
                    cmd.ExecuteNonQuery()

                Next
            End If

            'Strip out excluded fields from this particular export
            cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader.Close()
            reader = cmd.ExecuteReader
            Do While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            Loop

            'SUB: Cleanup and EOP
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' On cancellation no rows are written, so the tables rebuilt at the start of this
            ' method stay empty.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The command, reader and DataSet are released on the completed and cancelled paths. The
        ' database connection stays open until DisposeBW.
        cmd.Dispose()
        reader.Dispose()
        dSet.Tables.Clear()
        dSet.Dispose()
    End Sub

End Module
