' Exports QuickBooks sales receipts into a local SQL Server Compact data file on a
' BackgroundWorker. InitializeBW runs on the form's thread: it copies the date range and options
' from the Start form, opens a QuickBooks session and then the database connection, and starts
' OnWork only when both open. OnWork rebuilds the ExportResults and LineItemResults tables from
' the Fields and LineItemFields definitions, queries receipts in the date range, stages them in an
' in-memory DataSet, strips certain characters, and inserts each staged row. Progress reaches the
' form through OnProgressChanged. OnWorkComplete releases everything through DisposeBW before
' telling Start whether the export completed or was cancelled. All shared state lives in module
' fields that each export reuses, including the session manager, the request set and the
' connection.
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text

Module ModSalesReceipts

    'Thread components
    Dim worker As BackgroundWorker
    ''' <summary>
    ''' True from the start of InitializeBW until the worker is about to start, or until a
    ''' connection failure is being reported. AbortBW reads it so that a cancel during setup does
    ''' not call CancelAsync.
    ''' </summary>
    Dim isInitializing As Boolean = False
    ''' <summary>
    ''' Set when the QuickBooks request set, connection or session cannot be created. The database
    ''' connection is only tried when this stays False, so at most one of the two failure flags is
    ''' True after InitializeBW.
    ''' </summary>
    Dim isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when thread_conn fails to open. InitializeBW then closes the QuickBooks session it
    ''' already opened and does not start the worker.
    ''' </summary>
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it finds a pending cancellation. OnWork reads it to skip the insert
    ''' phase, and OnWorkComplete reads it to choose between ExportComplete and ExportCancelled.
    ''' </summary>
    Dim IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from the form's radio button so OnWork never touches form controls from the worker
    ''' thread. It decides whether LineItemResults is rebuilt, whether line items are requested, and
    ''' whether they are staged and inserted.
    ''' </summary>
    Dim IncludeLineItems As Boolean = False
    ''' <summary>
    ''' When True, OnWork asks QuickBooks for custom fields and adds a CSTM_ column for each new
    ''' custom field name it meets.
    ''' </summary>
    Dim IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception message from whichever connection step failed. It is appended after
    ''' "Details: " in the message box that InitializeBW shows.
    ''' </summary>
    Dim conFailMsg As String = Nothing
    ''' <summary>
    ''' Start and end of the transaction date range, copied from the form's pickers. OnWork sends
    ''' only their date part to QuickBooks.
    ''' </summary>
    Dim StartDate As Date = Nothing
    Dim EndDate As Date = Nothing
    ''' <summary>
    ''' Selects this export's column definitions: it is matched against the FieldType column of
    ''' Fields and the RecordType column of LineItemFields.
    ''' </summary>
    Dim FieldType As String = "Sales Receipts"
    ''' <summary>
    ''' Matches a single newline, carriage return, tab or vertical tab. The finalizing pass replaces
    ''' each match with ";", so "Suite 4\r\nRear" becomes "Suite 4;;Rear".
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Created fresh by InitializeBW for each export. OnWork appends the one sales receipt query to
    ''' it, and DisposeBW clears its requests.
    ''' </summary>
    Dim msgSetRq As Interop.QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager for the module's lifetime. InitializeBW opens a connection and session
    ''' on it for each export, and DisposeBW or the failure paths in InitializeBW end them again.
    ''' </summary>
    Dim SessMgr As New Interop.QBFC10.QBSessionManager
    ''' <summary>
    ''' The single connection that every OnWork command runs on. InitializeBW opens it for each
    ''' export and DisposeBW closes it. ADO.NET resolves |DataDirectory| to the application's data
    ''' directory.
    ''' </summary>
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Must be called on the form's thread, because it reads Start's controls and shows message
    ''' boxes. Every export starts here, and no worker exists until it succeeds.
    ''' </summary>
    Sub InitializeBW()

        ' Every flag is reset so that the outcome or options of a previous export cannot carry
        ' into this one.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The picker values are copied here, on the form's thread, because OnWork runs on the
        ' worker thread and reads only these module copies.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        ' The include options become True only when the matching button is checked; otherwise they
        ' keep the False set just above.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim appName As String
        Dim repVer As String
        Dim conType As String = ""
        Dim QBFCVer As Short

        ' The QuickBooks connection parameters come from user settings. QBImplementation is
        ' converted to Short because the request set takes its version numbers as Short.
        appName = My.Settings.QBAppName
        repVer = My.Settings.QBRelease
        QBFCVer = CShort(My.Settings.QBImplementation)

        Try
            ' In QBFC the first argument of CreateMsgSetRequest is the country string and the next
            ' two are the qbXML major and minor versions. Here the QBRelease setting is passed
            ' first, QBImplementation is passed as the major version, and 0 as the minor version.
            msgSetRq = SessMgr.CreateMsgSetRequest(repVer, QBFCVer, 0)
            ' The empty first argument leaves the application ID blank. appName is the name
            ' QuickBooks shows when it asks the user to authorize this application.
            SessMgr.OpenConnection("", appName.ToString)
            ' An empty file path means the company file already open in QuickBooks, and omDontCare
            ' accepts it in either single-user or multi-user mode.
            SessMgr.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' A QuickBooks failure is saved to the QBConOK setting, so the setting stays False
            ' after the program closes.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each get their own Try, because either may throw when
            ' the step that would have opened it never ran, and the second call must still be
            ' attempted.
            Try
                SessMgr.EndSession()
            Catch ex_dispose As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex_dispose As Exception
            End Try
        End Try

        ' The data file is opened only after QuickBooks connects, so a QuickBooks failure never
        ' leaves thread_conn open.
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        ' isInitializing is cleared before the message box so that AbortBW does not treat the
        ' export as still starting. ExportCancelled then returns the form to its idle state.
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The QuickBooks session opened above is ended here, because DisposeBW is not reached when
        ' the worker never starts.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex_dispose As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' A new worker and new handler attachments are made for each export. isInitializing is
        ' cleared just before RunWorkerAsync, so from then on AbortBW cancels the running worker.
        If Not isQBConFailure And Not isSQLConFailure Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Closes the connection, disposes the worker, clears the queued requests and ends the
    ''' QuickBooks session. All five steps share one Try, so an exception in any step skips the
    ''' steps after it and is not reported.
    ''' </summary>
    Private Sub DisposeBW()

        Try

            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' CancelAsync only sets CancellationPending. OnWork checks that once per receipt, so the
    ''' worker still runs to the end of OnWork and OnWorkComplete still runs. Outside initialization
    ''' this needs a worker made by an earlier InitializeBW.
    ''' </summary>
    Sub AbortBW()

        If isInitializing Then
        Else
            worker.CancelAsync()
        End If

    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Errors from OnWork land here. Cleanup runs before the message, and ExportCancelled
        ' then returns the form to its idle state.
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
        Else

            ' Cleanup runs before either Start method, so the connection and session are already
            ' closed when the form returns to idle.
            DisposeBW()

            'Here is where we need to test for the state of the operation and set the display label accordingly.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs ChangeProgressBar through Start.Invoke with the reported percentage and state.
    ''' UserState is passed on as the String parameter, and every ReportProgress call in OnWork
    ''' supplies a string.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' The delegate's signature matches ChangeProgressBar, so Invoke can pass the percentage and
    ''' status text straight through.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The value must fall inside the progress bar's range. OnWork reports only 0, 100, or
        ' index / retCount * 100, which runs from 0 up to 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It uses only module fields and thread_conn, never form controls.
    ''' Any exception it throws ends the export through OnWorkComplete's e.Error path.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' This status stays shown through the schema rebuild and the QuickBooks call, until the
        ' first receipt is staged.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' One command object, on the shared connection, is reused for every statement in this
        ' method; only its CommandText changes.
        Dim sqlCmd As New SqlCeCommand
        sqlCmd.Connection = thread_conn

        ' Every column of ExportResults except RowID is dropped, so the table can be rebuilt to
        ' match the current field definitions and any custom columns left by an earlier export
        ' disappear.
        Dim sqlSchemaCmd As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        sqlCmd.CommandText = sqlSchemaCmd
        Dim sqlReader As SqlCeDataReader = sqlCmd.ExecuteReader

        While sqlReader.Read
            If Not sqlReader.Item(0) Is DBNull.Value Then
                If sqlReader.Item(0).ToString <> "RowID" Then
                    sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + sqlReader.Item(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End If
        End While
        ' Each Fields row for this record type becomes a column, with SQLType used as its type
        ' declaration. A row with FieldName Memo and SQLType nvarchar(100) produces "ALTER TABLE
        ' ExportResults ADD COLUMN Memo nvarchar(100)".
        sqlSchemaCmd = "SELECT FieldName, SQLType From Fields Where FieldType = '" + FieldType + "'"
        sqlCmd.CommandText = sqlSchemaCmd
        ' The previous reader is closed before the command runs another ExecuteReader.
        sqlReader.Close()
        sqlReader = sqlCmd.ExecuteReader

        While sqlReader.Read
            If Not sqlReader.Item(0) Is DBNull.Value Then
                sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + sqlReader.Item(0).ToString + " " + sqlReader.Item(1).ToString
                sqlCmd.ExecuteNonQuery()
            End If
        End While
        'Now perform the deletion.'
        sqlSchemaCmd = "DELETE From ExportResults"
        ' The rows are removed before QuickBooks is queried, so a run that is cancelled or fails
        ' after this point leaves ExportResults empty.
        sqlCmd.CommandText = sqlSchemaCmd
        sqlCmd.ExecuteNonQuery()

        ' LineItemResults is dropped, rebuilt and emptied only when line items are requested;
        ' otherwise it keeps whatever an earlier export left in it.
        If IncludeLineItems = True Then

            sqlSchemaCmd = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            sqlCmd.CommandText = sqlSchemaCmd
            sqlReader.Close()
            sqlReader = sqlCmd.ExecuteReader
            While sqlReader.Read
                If Not sqlReader.Item(0) Is DBNull.Value Then
                    If sqlReader.Item(0).ToString <> "RowID" Then
                        sqlCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + sqlReader.Item(0).ToString
                        sqlCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            ' The line item definitions are keyed by RecordType, not FieldType, but they are
            ' matched against the same "Sales Receipts" value.
            sqlSchemaCmd = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" + FieldType + "'"
            sqlCmd.CommandText = sqlSchemaCmd
            sqlReader.Close()
            sqlReader = sqlCmd.ExecuteReader
            While sqlReader.Read
                If Not sqlReader.Item(0) Is DBNull.Value Then
                    sqlCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + sqlReader.Item(0).ToString + " " + sqlReader.Item(1).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While

            sqlSchemaCmd = "DELETE From LineItemResults"
            sqlCmd.CommandText = sqlSchemaCmd
            sqlCmd.ExecuteNonQuery()

        End If


        ' The QBFC response objects declared here are cleared again before the insert phase.
        Dim reqTypeSpecific As Interop.QBFC10.ISalesReceiptQuery = Nothing
        Dim msgSetRs As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim rs As Interop.QBFC10.IResponseList = Nothing
        Dim response As Interop.QBFC10.IResponse = Nothing
        Dim responseType As Interop.QBFC10.IResponseType = Nothing
        Dim txnRetList As Interop.QBFC10.ISalesReceiptRetList = Nothing
        Dim txnRet As Interop.QBFC10.ISalesReceiptRet = Nothing
        Dim index As Integer = 0
        Dim recQBID As String
        Dim recTimeCreated As String
        Dim recTimeModified As String
        Dim recTxnNumber As String
        Dim recCustomer As String
        Dim recClass As String
        Dim recTemplate As String
        Dim recTxnDate As String
        Dim recRefNumber As String
        Dim recBillAddressL1 As String
        Dim recBillAddressL2 As String
        Dim recBillAddressL3 As String
        Dim recBillAddressCity As String
        Dim recBillAddressState As String
        Dim recBillAddressZIP As String
        Dim recBillAddressCountry As String
        Dim recShipAddressL1 As String
        Dim recShipAddressL2 As String
        Dim recShipAddressL3 As String
        Dim recShipAddressCity As String
        Dim recShipAddressState As String
        Dim recShipAddressZIP As String
        Dim recShipAddressCountry As String
        Dim recIsPending As String
        Dim recCheckNumber As String
        Dim recPaymentMethod As String
        Dim recDueDate As String
        Dim recSalesRep As String
        Dim recFOB As String
        Dim recShipDate As String
        Dim recShipMethod As String
        Dim recSubtotal As String
        Dim recSalesTaxItem As String
        Dim recSalesTaxPercent As String
        Dim recSalesTaxTotal As String
        Dim recTotalAmount As String
        Dim recMemo As String
        Dim recMsg As String
        Dim recToBePrinted As String
        Dim recToBeEmailed As String
        Dim recSalesTaxCode As String
        Dim recDepositTo As String
        Dim recOther As String
        Dim recTempTargetColumn As String
        Dim recTempTargetValue As String
        Dim recLIParentQBID As String
        Dim recLIItemType As String
        Dim recLIQBID As String
        Dim recLIName As String
        Dim recLIDesc As String
        Dim recLIQty As String
        Dim recLIUM As String
        Dim recLIRate As String
        Dim recLIRatePct As String
        Dim recLIClass As String
        Dim recLIAmount As String
        Dim recLIServiceDate As String
        Dim recLISTaxCode As String
        Dim recLICustom1 As String
        Dim recLICustom2 As String
        Dim recCount As Integer = 0

        ' Sets the request set's on-error behaviour to rollback. It holds the one query appended
        ' just below.
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeRollback

        ' The query is appended to the module's request set, so this is its only request and the
        ' response read later is at index 0.
        reqTypeSpecific = msgSetRq.AppendSalesReceiptQueryRq
        If IncludeCustomItems = True Then
            ' Asking for owner ID "0" makes QuickBooks return the receipts' data extensions, which
            ' are read below from DataExtRetList.
            reqTypeSpecific.OwnerIDList.Add("0")
        End If

        If IncludeLineItems = True Then
            ' Line items come back in ORSalesReceiptLineRetList only when this is True, so the
            ' staging loop finds that list only on line item runs.
            reqTypeSpecific.IncludeLineItems.SetValue(True)
        Else
            reqTypeSpecific.IncludeLineItems.SetValue(False)
        End If

        'Set a date range filter here ....
        reqTypeSpecific.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        reqTypeSpecific.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        ' "temp" stages receipts and "tempLI" stages line items. When line items are off, "tempLI"
        ' never gets columns or rows.
        Dim tempSet As New DataSet
        tempSet.Tables.Add("temp")
        tempSet.Tables.Add("tempLI")
        Dim tempRow As DataRow = Nothing
        Dim tempRowLI As DataRow = Nothing

        'Here I populate the column definitions.'

        sqlSchemaCmd = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "'"
        ' The staging columns come from the same Fields rows as the table columns, and in the same
        ' order. Every name written by tempRow below, from QuickbooksID to Other, must be among
        ' them, or the DataRow indexer throws and the export fails.
        sqlCmd.CommandText = sqlSchemaCmd
        sqlReader.Close()
        sqlReader = sqlCmd.ExecuteReader

        While sqlReader.Read

            tempSet.Tables("temp").Columns.Add(sqlReader.Item(0).ToString)

        End While

        If IncludeLineItems = True Then

            ' In the same way, LineItemFields must list every name written to tempRowLI, from
            ' ParentQBID to Custom2.
            sqlSchemaCmd = "SELECT LineItemField From LineItemFields Where RecordType = '" + FieldType + "'"
            sqlCmd.CommandText = sqlSchemaCmd
            sqlReader.Close()
            sqlReader = sqlCmd.ExecuteReader

            While sqlReader.Read

                tempSet.Tables("tempLI").Columns.Add(sqlReader.Item(0).ToString)

            End While

        End If


        ' The field variables are only given a value here. Each receipt and each line item resets
        ' its own set to "" before reading.
        recQBID = Nothing
        recTimeCreated = Nothing
        recTimeModified = Nothing
        recTxnNumber = Nothing
        recCustomer = Nothing
        recClass = Nothing
        recTemplate = Nothing
        recTxnDate = Nothing
        recRefNumber = Nothing
        recBillAddressL1 = Nothing
        recBillAddressL2 = Nothing
        recBillAddressL3 = Nothing
        recBillAddressCity = Nothing
        recBillAddressState = Nothing
        recBillAddressZIP = Nothing
        recBillAddressCountry = Nothing
        recShipAddressL1 = Nothing
        recShipAddressL2 = Nothing
        recShipAddressL3 = Nothing
        recShipAddressCity = Nothing
        recShipAddressState = Nothing
        recShipAddressZIP = Nothing
        recShipAddressCountry = Nothing
        recIsPending = Nothing
        recCheckNumber = Nothing
        recPaymentMethod = Nothing
        recDueDate = Nothing
        recSalesRep = Nothing
        recFOB = Nothing
        recShipDate = Nothing
        recShipMethod = Nothing
        recSubtotal = Nothing
        recSalesTaxItem = Nothing
        recSalesTaxPercent = Nothing
        recSalesTaxTotal = Nothing
        recTotalAmount = Nothing
        recMemo = Nothing
        recMsg = Nothing
        recToBePrinted = Nothing
        recToBeEmailed = Nothing
        recSalesTaxCode = Nothing
        recDepositTo = Nothing
        recOther = Nothing
        recLIParentQBID = Nothing
        recLIItemType = Nothing
        recLIQBID = Nothing
        recLIName = Nothing
        recLIDesc = Nothing
        recLIQty = Nothing
        recLIUM = Nothing
        recLIRate = Nothing
        recLIRatePct = Nothing
        recLIClass = Nothing
        recLIAmount = Nothing
        recLIServiceDate = Nothing
        recLISTaxCode = Nothing
        recLICustom1 = Nothing
        recLICustom2 = Nothing
        recTempTargetColumn = Nothing
        recTempTargetValue = Nothing

        ' Sends the request set and blocks the worker until QuickBooks answers. A cancellation
        ' cannot interrupt this call and only takes effect in the receipt loop.
        msgSetRs = SessMgr.DoRequests(msgSetRq)

        rs = msgSetRs.ResponseList
        ' Only one request was appended, so the only response read is at index 0.
        response = rs.GetAt(0)

        ' A status code of 0 means the query succeeded, and only then is the detail read.
        If response.StatusCode = 0 Then
            responseType = response.Type
            ' Only a response of type rtSalesReceiptQueryRs is read. Any other type, like a nonzero
            ' status code that is not an error, leaves the freshly emptied tables with no new rows
            ' and no message.
            If responseType.GetValue = Interop.QBFC10.ENResponseType.rtSalesReceiptQueryRs Then

                Dim progress As Double = 0
                Dim statusString As String = ""
                ' The detail is taken as a sales receipt list because the response type was just
                ' checked.
                txnRetList = response.Detail
                ' retCount holds the last index, not the count: 3 receipts give retCount 2 and
                ' indexes 0 to 2.
                Dim retCount As Integer = txnRetList.Count - 1

                ' An empty result skips the loop, so nothing is staged and the insert phase
                ' inserts no rows.
                If retCount + 1 > 0 Then
                    For index = 0 To retCount
                        'Check to see if cancellationPending is true

                        If Not worker.CancellationPending Then

                            ' With 5 receipts, retCount is 4. Index 2 gives 2 / 4 * 100 = 50 and
                            ' the status "Exporting record # 3 of 5". With a single receipt this
                            ' is 0 / 0, which is NaN, and the guard further down skips reporting
                            ' it.
                            progress = index / retCount * 100
                            statusString = "Status: Exporting record # " + (index + 1).ToString + " of " + (retCount + 1).ToString
                            ' The fields are reset for each receipt, so a field missing from this
                            ' receipt is written as "" rather than the previous receipt's value.
                            recQBID = ""
                            recTimeCreated = ""
                            recTimeModified = ""
                            recTxnNumber = ""
                            recCustomer = ""
                            recClass = ""
                            recTemplate = ""
                            recTxnDate = ""
                            recRefNumber = ""
                            recBillAddressL1 = ""
                            recBillAddressL2 = ""
                            recBillAddressL3 = ""
                            recBillAddressCity = ""
                            recBillAddressState = ""
                            recBillAddressZIP = ""
                            recBillAddressCountry = ""
                            recShipAddressL1 = ""
                            recShipAddressL2 = ""
                            recShipAddressL3 = ""
                            recShipAddressCity = ""
                            recShipAddressState = ""
                            recShipAddressZIP = ""
                            recShipAddressCountry = ""
                            recIsPending = ""
                            recCheckNumber = ""
                            recPaymentMethod = ""
                            recDueDate = ""
                            recSalesRep = ""
                            recFOB = ""
                            recShipDate = ""
                            recShipMethod = ""
                            recSubtotal = ""
                            recSalesTaxItem = ""
                            recSalesTaxPercent = ""
                            recSalesTaxTotal = ""
                            recTotalAmount = ""
                            recMemo = ""
                            recMsg = ""
                            recToBePrinted = ""
                            recToBeEmailed = ""
                            recSalesTaxCode = ""
                            recDepositTo = ""
                            recOther = ""

                            txnRet = txnRetList.GetAt(index)

                            ' Each optional QBFC element is Nothing when the receipt lacks it, so
                            ' every read is guarded. GetValue results are converted to String on
                            ' assignment, so booleans and dates become their string forms.
                            If Not txnRet.TxnID Is Nothing Then
                                recQBID = txnRet.TxnID.GetValue
                            End If
                            If Not txnRet.TimeCreated Is Nothing Then
                                recTimeCreated = txnRet.TimeCreated.GetValue
                            End If
                            If Not txnRet.TimeModified Is Nothing Then
                                recTimeModified = txnRet.TimeModified.GetValue
                            End If
                            If Not txnRet.TxnNumber Is Nothing Then
                                recTxnNumber = txnRet.TxnNumber.GetValue
                            End If
                            ' Reference fields are read by FullName. The reference and its
                            ' FullName are each checked, since either may be absent.
                            If Not txnRet.CustomerRef Is Nothing Then
                                If Not txnRet.CustomerRef.FullName Is Nothing Then
                                    recCustomer = txnRet.CustomerRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.ClassRef Is Nothing Then
                                If Not txnRet.ClassRef.FullName Is Nothing Then
                                    recClass = txnRet.ClassRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.TemplateRef Is Nothing Then
                                If Not txnRet.TemplateRef.FullName Is Nothing Then
                                    recTemplate = txnRet.TemplateRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.TxnDate Is Nothing Then
                                recTxnDate = txnRet.TxnDate.GetValue
                            End If
                            If Not txnRet.RefNumber Is Nothing Then
                                recRefNumber = txnRet.RefNumber.GetValue
                            End If
                            ' The address lines are read only when the address block exists; each
                            ' part inside it is checked again.
                            If Not txnRet.BillAddress Is Nothing Then
                                If Not txnRet.BillAddress.Addr1 Is Nothing Then
                                    recBillAddressL1 = txnRet.BillAddress.Addr1.GetValue
                                End If
                                If Not txnRet.BillAddress.Addr2 Is Nothing Then
                                    recBillAddressL2 = txnRet.BillAddress.Addr2.GetValue
                                End If
                                If Not txnRet.BillAddress.Addr3 Is Nothing Then
                                    recBillAddressL3 = txnRet.BillAddress.Addr3.GetValue
                                End If
                                If Not txnRet.BillAddress.City Is Nothing Then
                                    recBillAddressCity = txnRet.BillAddress.City.GetValue
                                End If
                                If Not txnRet.BillAddress.State Is Nothing Then
                                    recBillAddressState = txnRet.BillAddress.State.GetValue
                                End If
                                If Not txnRet.BillAddress.PostalCode Is Nothing Then
                                    recBillAddressZIP = txnRet.BillAddress.PostalCode.GetValue
                                End If
                                If Not txnRet.BillAddress.Country Is Nothing Then
                                    recBillAddressCountry = txnRet.BillAddress.Country.GetValue
                                End If
                            End If
                            If Not txnRet.ShipAddress Is Nothing Then
                                If Not txnRet.ShipAddress.Addr1 Is Nothing Then
                                    recShipAddressL1 = txnRet.ShipAddress.Addr1.GetValue
                                End If
                                If Not txnRet.ShipAddress.Addr2 Is Nothing Then
                                    recShipAddressL2 = txnRet.ShipAddress.Addr2.GetValue
                                End If
                                If Not txnRet.ShipAddress.Addr3 Is Nothing Then
                                    recShipAddressL3 = txnRet.ShipAddress.Addr3.GetValue
                                End If
                                If Not txnRet.ShipAddress.City Is Nothing Then
                                    recShipAddressCity = txnRet.ShipAddress.City.GetValue
                                End If
                                If Not txnRet.ShipAddress.State Is Nothing Then
                                    recShipAddressState = txnRet.ShipAddress.State.GetValue
                                End If
                                If Not txnRet.ShipAddress.PostalCode Is Nothing Then
                                    recShipAddressZIP = txnRet.ShipAddress.PostalCode.GetValue
                                End If
                                If Not txnRet.ShipAddress.Country Is Nothing Then
                                    recShipAddressCountry = txnRet.ShipAddress.Country.GetValue
                                End If
                            End If
                            If Not txnRet.IsPending Is Nothing Then
                                recIsPending = txnRet.IsPending.GetValue
                            End If
                            If Not txnRet.CheckNumber Is Nothing Then
                                recCheckNumber = txnRet.CheckNumber.GetValue
                            End If
                            If Not txnRet.PaymentMethodRef Is Nothing Then
                                If Not txnRet.PaymentMethodRef.FullName Is Nothing Then
                                    recPaymentMethod = txnRet.PaymentMethodRef.FullName.GetValue
                                End If
                            End If

                            If Not txnRet.DueDate Is Nothing Then
                                recDueDate = txnRet.DueDate.GetValue
                            End If
                            If Not txnRet.SalesRepRef Is Nothing Then
                                If Not txnRet.SalesRepRef.FullName Is Nothing Then
                                    recSalesRep = txnRet.SalesRepRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.FOB Is Nothing Then
                                recFOB = txnRet.FOB.GetValue
                            End If
                            If Not txnRet.ShipDate Is Nothing Then
                                recShipDate = txnRet.ShipDate.GetValue
                            End If
                            If Not txnRet.ShipMethodRef Is Nothing Then
                                If Not txnRet.ShipMethodRef.FullName Is Nothing Then
                                    recShipMethod = txnRet.ShipMethodRef.FullName.GetValue
                                End If
                            End If
                            ' Amounts and percentages are read with GetAsString, so they are
                            ' stored as QuickBooks formats them rather than through a numeric
                            ' conversion.
                            If Not txnRet.Subtotal Is Nothing Then
                                recSubtotal = txnRet.Subtotal.GetAsString
                            End If
                            If Not txnRet.ItemSalesTaxRef Is Nothing Then
                                If Not txnRet.ItemSalesTaxRef.FullName Is Nothing Then
                                    recSalesTaxItem = txnRet.ItemSalesTaxRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.SalesTaxPercentage Is Nothing Then
                                recSalesTaxPercent = txnRet.SalesTaxPercentage.GetAsString
                            End If
                            If Not txnRet.SalesTaxTotal Is Nothing Then
                                recSalesTaxTotal = txnRet.SalesTaxTotal.GetAsString
                            End If
                            If Not txnRet.TotalAmount Is Nothing Then
                                recTotalAmount = txnRet.TotalAmount.GetAsString
                            End If
                            If Not txnRet.Memo Is Nothing Then
                                recMemo = txnRet.Memo.GetValue
                            End If
                            If Not txnRet.CustomerMsgRef Is Nothing Then
                                If Not txnRet.CustomerMsgRef.FullName Is Nothing Then
                                    recMsg = txnRet.CustomerMsgRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.IsToBePrinted Is Nothing Then
                                recToBePrinted = txnRet.IsToBePrinted.GetValue
                            End If
                            If Not txnRet.IsToBeEmailed Is Nothing Then
                                recToBeEmailed = txnRet.IsToBeEmailed.GetValue
                            End If
                            If Not txnRet.CustomerSalesTaxCodeRef Is Nothing Then
                                If Not txnRet.CustomerSalesTaxCodeRef.FullName Is Nothing Then
                                    recSalesTaxCode = txnRet.CustomerSalesTaxCodeRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.DepositToAccountRef Is Nothing Then
                                If Not txnRet.DepositToAccountRef.FullName Is Nothing Then
                                    recDepositTo = txnRet.DepositToAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not txnRet.Other Is Nothing Then
                                recOther = txnRet.Other.GetValue
                            End If

                            'put the result address fields together into the data row
                            tempRow = tempSet.Tables("temp").NewRow()
                            ' These column names must exist in the "temp" table built from Fields;
                            ' a missing one throws here.
                            tempRow("QuickbooksID") = recQBID
                            tempRow("DateCreated") = recTimeCreated
                            tempRow("LastModified") = recTimeModified
                            tempRow("TxnNumber") = recTxnNumber
                            tempRow("Customer") = recCustomer
                            tempRow("Class") = recClass
                            tempRow("Template") = recTemplate
                            tempRow("TxnDate") = recTxnDate
                            tempRow("ReferenceNumber") = recRefNumber
                            tempRow("BillAddress_L1") = recBillAddressL1
                            tempRow("BillAddress_L2") = recBillAddressL2
                            tempRow("BillAddress_L3") = recBillAddressL3
                            tempRow("BillAddress_City") = recBillAddressCity
                            tempRow("BillAddress_State") = recBillAddressState
                            tempRow("BillAddress_ZIP") = recBillAddressZIP
                            tempRow("BillAddress_Country") = recBillAddressCountry
                            tempRow("ShipAddress_L1") = recShipAddressL1
                            tempRow("ShipAddress_L2") = recShipAddressL2
                            tempRow("ShipAddress_L3") = recShipAddressL3
                            tempRow("ShipAddress_City") = recShipAddressCity
                            tempRow("ShipAddress_State") = recShipAddressState
                            tempRow("ShipAddress_ZIP") = recShipAddressZIP
                            tempRow("ShipAddress_Country") = recShipAddressCountry
                            tempRow("IsPending") = recIsPending
                            tempRow("CheckNumber") = recCheckNumber
                            tempRow("PaymentMethod") = recPaymentMethod
                            tempRow("DueDate") = recDueDate
                            tempRow("SalesRep") = recSalesRep
                            tempRow("FOB") = recFOB
                            tempRow("ShipDate") = recShipDate
                            tempRow("ShipMethod") = recShipMethod
                            tempRow("Subtotal") = recSubtotal
                            tempRow("SalesTaxItem") = recSalesTaxItem
                            tempRow("SalesTaxPercent") = recSalesTaxPercent
                            tempRow("SalesTaxTotal") = recSalesTaxTotal
                            tempRow("TotalAmount") = recTotalAmount
                            tempRow("Memo") = recMemo
                            tempRow("CustomerMsg") = recMsg
                            tempRow("ToBePrinted") = recToBePrinted
                            tempRow("ToBeEmailed") = recToBeEmailed
                            tempRow("SalesTaxCode") = recSalesTaxCode
                            tempRow("DepositToAccount") = recDepositTo
                            tempRow("Other") = recOther


                            ' Custom fields are added to the receipt row before the row joins the
                            ' table. Each field may add a column to both ExportResults and "temp".
                            If IncludeCustomItems = True Then
                                If Not txnRet.DataExtRetList Is Nothing Then
                                    ' \W matches every character other than a letter, a digit or
                                    ' an underscore.
                                    Dim rgx As New System.Text.RegularExpressions.Regex("\W", _
                                        System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For c = 0 To txnRet.DataExtRetList.Count - 1
                                        recTempTargetColumn = ""
                                        recTempTargetValue = ""
                                        Dim customField As Interop.QBFC10.IDataExtRet = txnRet.DataExtRetList.GetAt(c)
                                        If Not customField.DataExtName Is Nothing Then
                                            recTempTargetColumn = customField.DataExtName.GetValue()
                                            ' Every non-word character becomes "_", so the custom
                                            ' field name "Ship Via #" becomes "Ship_Via__", and
                                            ' then "CSTM_Ship_Via__" with the prefix.
                                            recTempTargetColumn = rgx.Replace(recTempTargetColumn, "_")
                                            recTempTargetColumn = "CSTM_" + recTempTargetColumn
                                        End If
                                        If Not customField.DataExtValue Is Nothing Then
                                            ' A value that is present but empty gives "", the same
                                            ' as a missing value.
                                            If customField.DataExtValue.IsEmpty Then
                                                recTempTargetValue = ""
                                            Else
                                                recTempTargetValue = customField.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' A custom field with no name leaves the column as "" and
                                        ' is skipped, so its value is dropped.
                                        If Not recTempTargetColumn Is Nothing Then
                                            If recTempTargetColumn <> "" Then
                                                ' The first receipt that carries a new custom name
                                                ' adds the column. Rows staged before it hold DBNull
                                                ' in that column, and later receipts with the same
                                                ' name just fill it in.
                                                If tempSet.Tables("temp").Columns.Contains(recTempTargetColumn) = False Then
                                                    ' The new column is added to the database table and
                                                    ' to the staging table under the same name, so the
                                                    ' column list built for the inserts stays valid for
                                                    ' ExportResults.
                                                    sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + recTempTargetColumn + " nvarchar(250)"
                                                    sqlCmd.ExecuteNonQuery()
                                                    tempSet.Tables("temp").Columns.Add(recTempTargetColumn)
                                                    tempRow(recTempTargetColumn) = recTempTargetValue
                                                Else
                                                    ' If a receipt carries two custom fields whose names
                                                    ' reduce to the same column, the later value
                                                    ' overwrites the earlier one.
                                                    tempRow(recTempTargetColumn) = recTempTargetValue
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            'add the row to the table
                            tempSet.Tables("temp").Rows.Add(tempRow)

                            'Now handle the line items.'
                            If IncludeLineItems = True Then
                                ' Every line of the receipt becomes one staged row, in QuickBooks'
                                ' order.
                                If Not txnRet.ORSalesReceiptLineRetList Is Nothing Then
                                    For Li = 0 To txnRet.ORSalesReceiptLineRetList.Count - 1
                                        Dim lineRow As Interop.QBFC10.IORSalesReceiptLineRet = txnRet.ORSalesReceiptLineRetList.GetAt(Li)
                                        recLIParentQBID = ""
                                        recLIItemType = ""
                                        recLIQBID = ""
                                        recLIName = ""
                                        recLIDesc = ""
                                        recLIQty = ""
                                        recLIUM = ""
                                        recLIRate = ""
                                        recLIRatePct = ""
                                        recLIClass = ""
                                        recLIAmount = ""
                                        recLIServiceDate = ""
                                        recLISTaxCode = ""
                                        recLICustom1 = ""
                                        recLICustom2 = ""

                                        ' A line is either a single item line or a group line. The
                                        ' two branches fill the same variables, and ItemType
                                        ' records which kind the line was.
                                        If Not lineRow.SalesReceiptLineRet Is Nothing Then
                                            If Not txnRet.TxnID Is Nothing Then
                                                ' ParentQBID carries the receipt's TxnID, which
                                                ' links each line item row to its ExportResults row
                                                ' through QuickbooksID.
                                                recLIParentQBID = txnRet.TxnID.GetValue
                                            End If
                                            recLIItemType = "LineItem"
                                            If Not lineRow.SalesReceiptLineRet.TxnLineID Is Nothing Then
                                                recLIQBID = lineRow.SalesReceiptLineRet.TxnLineID.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.ItemRef Is Nothing Then
                                                If Not lineRow.SalesReceiptLineRet.ItemRef.FullName Is Nothing Then
                                                    recLIName = lineRow.SalesReceiptLineRet.ItemRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.Desc Is Nothing Then
                                                recLIDesc = lineRow.SalesReceiptLineRet.Desc.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.Quantity Is Nothing Then
                                                recLIQty = lineRow.SalesReceiptLineRet.Quantity.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.UnitOfMeasure Is Nothing Then
                                                recLIUM = lineRow.SalesReceiptLineRet.UnitOfMeasure.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.ORRate Is Nothing Then
                                                If Not lineRow.SalesReceiptLineRet.ORRate.Rate Is Nothing Then
                                                    recLIRate = lineRow.SalesReceiptLineRet.ORRate.Rate.GetAsString
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.ORRate Is Nothing Then
                                                If Not lineRow.SalesReceiptLineRet.ORRate.RatePercent Is Nothing Then
                                                    recLIRatePct = lineRow.SalesReceiptLineRet.ORRate.RatePercent.GetAsString
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.ClassRef Is Nothing Then
                                                If Not lineRow.SalesReceiptLineRet.ClassRef.FullName Is Nothing Then
                                                    recLIClass = lineRow.SalesReceiptLineRet.ClassRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.Amount Is Nothing Then
                                                recLIAmount = lineRow.SalesReceiptLineRet.Amount.GetAsString
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.ServiceDate Is Nothing Then
                                                recLIServiceDate = lineRow.SalesReceiptLineRet.ServiceDate.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.SalesTaxCodeRef Is Nothing Then
                                                If Not lineRow.SalesReceiptLineRet.SalesTaxCodeRef.FullName Is Nothing Then
                                                    recLISTaxCode = lineRow.SalesReceiptLineRet.SalesTaxCodeRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.Other1 Is Nothing Then
                                                recLICustom1 = lineRow.SalesReceiptLineRet.Other1.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineRet.Other2 Is Nothing Then
                                                recLICustom2 = lineRow.SalesReceiptLineRet.Other2.GetValue
                                            End If

                                        ElseIf Not lineRow.SalesReceiptLineGroupRet Is Nothing Then
                                            If Not txnRet.TxnID Is Nothing Then
                                                recLIParentQBID = txnRet.TxnID.GetValue
                                            End If
                                            recLIItemType = "LineGroup"
                                            If Not lineRow.SalesReceiptLineGroupRet.TxnLineID Is Nothing Then
                                                recLIQBID = lineRow.SalesReceiptLineGroupRet.TxnLineID.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineGroupRet.ItemGroupRef Is Nothing Then
                                                If Not lineRow.SalesReceiptLineGroupRet.ItemGroupRef.FullName Is Nothing Then
                                                    recLIName = lineRow.SalesReceiptLineGroupRet.ItemGroupRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not lineRow.SalesReceiptLineGroupRet.Desc Is Nothing Then
                                                recLIDesc = lineRow.SalesReceiptLineGroupRet.Desc.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineGroupRet.Quantity Is Nothing Then
                                                recLIQty = lineRow.SalesReceiptLineGroupRet.Quantity.GetValue
                                            End If
                                            If Not lineRow.SalesReceiptLineGroupRet.UnitOfMeasure Is Nothing Then
                                                recLIUM = lineRow.SalesReceiptLineGroupRet.UnitOfMeasure.GetValue
                                            End If
                                            ' A group line fills the rate, class, service date,
                                            ' tax code and custom fields with this fixed text
                                            ' instead of values.
                                            recLIRate = "N/A - Grouped Item"
                                            recLIRatePct = "N/A - Grouped Item"
                                            recLIClass = "N/A - Grouped Item"
                                            If Not lineRow.SalesReceiptLineGroupRet.TotalAmount Is Nothing Then
                                                recLIAmount = lineRow.SalesReceiptLineGroupRet.TotalAmount.GetAsString
                                            End If
                                            recLIServiceDate = "N/A - Grouped Item"
                                            recLISTaxCode = "N/A - Grouped Item"
                                            recLICustom1 = "N/A - Grouped Item"
                                            recLICustom2 = "N/A - Grouped Item"
                                        End If

                                        ' A row is added even when a line is neither kind; it then
                                        ' holds "" in every column.
                                        tempRowLI = tempSet.Tables("tempLI").NewRow()
                                        tempRowLI("ParentQBID") = recLIParentQBID
                                        tempRowLI("ItemType") = recLIItemType
                                        tempRowLI("QuickbooksID") = recLIQBID
                                        tempRowLI("ItemName") = recLIName
                                        tempRowLI("Description") = recLIDesc
                                        tempRowLI("Quantity") = recLIQty
                                        tempRowLI("UnitOfMeasure") = recLIUM
                                        tempRowLI("Rate") = recLIRate
                                        tempRowLI("RatePercent") = recLIRatePct
                                        tempRowLI("Class") = recLIClass
                                        tempRowLI("Amount") = recLIAmount
                                        tempRowLI("ServiceDate") = recLIServiceDate
                                        tempRowLI("SalesTaxCode") = recLISTaxCode
                                        tempRowLI("Custom1") = recLICustom1
                                        tempRowLI("Custom2") = recLICustom2
                                        tempSet.Tables("tempLI").Rows.Add(tempRowLI)
                                    Next
                                End If
                            End If

                            ' Progress is skipped when there is only one receipt, because retCount
                            ' 0 made the percentage above a division by zero. The single receipt's
                            ' run is then reported only by the final 100.
                            If retCount > 0 Then
                                worker.ReportProgress(CInt(progress), statusString)
                            End If

                        Else
                            ' Once set, every remaining iteration does nothing but set this flag
                            ' again, so the loop runs to the end without staging more receipts.
                            IsSyncCancelled = True
                        End If

                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' The exception is raised into OnWorkComplete's e.Error path, so the QuickBooks
            ' message is shown after cleanup. Non-error statuses fall through with nothing staged.
            Throw New Exception(response.StatusMessage)
        End If

        ' Nothing is written to the tables until every receipt has been staged, so a cancelled run
        ' inserts no rows.
        If Not IsSyncCancelled Then
            'And now the real fun really begins .... INSERT time ...

            worker.ReportProgress(100, "Status: Finalizing ...")

            ' The QuickBooks response objects are released before the inserts, since nothing after
            ' this point reads them.
            reqTypeSpecific = Nothing
            msgSetRs = Nothing
            rs = Nothing
            response = Nothing
            responseType = Nothing
            txnRetList = Nothing
            txnRet = Nothing

            ' colIndex and colLIIndex are the last column indexes for the cleaning loops. Custom
            ' columns added during staging are included.
            Dim colIndex As Integer = tempSet.Tables("temp").Columns.Count - 1
            Dim rowIndex As Integer = tempSet.Tables("temp").Rows.Count
            Dim colLIIndex As Integer = tempSet.Tables("tempLI").Columns.Count - 1
            Dim rowLIIndex As Integer = tempSet.Tables("tempLI").Rows.Count

            ' The same control-character pattern cleans both staging tables.
            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, _
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            'open a for(next)loop to iterate through every row of data.
            For Each dataRow As DataRow In tempSet.Tables("temp").Rows()
                'within the above loop, open another loop that iterates through each column
                'at each iteration of the inner loop, replace the dirty data with the 
                'new clean data.

                For c = 0 To colIndex
                    ' DBNull cells, which occur in custom columns added after a row was staged,
                    ' are left untouched.
                    If dataRow(c) IsNot DBNull.Value Then
                        ' Control characters become ";", then commas, apostrophes and pipes are
                        ' removed, so "O'Neil, Inc|\t" becomes "ONeil Inc;".
                        dataRow(c) = rgx.Replace(dataRow(c), ";")
                        dataRow(c) = Replace(dataRow(c).ToString(), ",", "")
                        dataRow(c) = Replace(dataRow(c).ToString(), "'", "")
                        dataRow(c) = Replace(dataRow(c).ToString(), "|", "")
                    End If
                Next
            Next

            ' The line item cells go through the same cleaning, only when line items were staged.
            If IncludeLineItems Then
                For Each dataRow As DataRow In tempSet.Tables("tempLI").Rows()
                    'within the above loop, open another loop that iterates through each column
                    'at each iteration of the inner loop, replace the dirty data with the 
                    'new clean data.

                    For c = 0 To colLIIndex
                        If dataRow(c) IsNot DBNull.Value Then
                            dataRow(c) = rgx.Replace(dataRow(c), ";")
                            dataRow(c) = Replace(dataRow(c).ToString(), ",", "")
                            dataRow(c) = Replace(dataRow(c).ToString(), "'", "")
                            dataRow(c) = Replace(dataRow(c).ToString(), "|", "")
                        End If
                    Next
                Next
            End If


            Dim sqlInsertString As String = ""

            Dim colstring As New StringBuilder
            For Each dataColumn As DataColumn In tempSet.Tables("temp").Columns
                colstring.Append(dataColumn.ColumnName.ToString + ",")
            Next
            ' The column list follows "temp"'s column order, including any CSTM_ columns, and the
            ' trailing comma is trimmed. It is built once and reused for every row.
            sqlInsertString = colstring.ToString.TrimEnd(","c)

            ' One INSERT per staged row. Each value is quoted as a string literal, whatever the
            ' column's SQLType is.
            For Each dataRow As DataRow In tempSet.Tables("temp").Rows()
                Dim sqlValString As String = ""
                Dim valstring As New StringBuilder
                For Each dataColumn As DataColumn In tempSet.Tables("temp").Columns
                    ' DBNull cells give "" through ToString, so a receipt without a custom
                    ' column's value is inserted as ''. Because apostrophes were removed above, no
                    ' value can end its quoted literal early.
                    valstring.Append("'" + dataRow(dataColumn.ColumnName).ToString + "',")
                Next
                sqlValString = valstring.ToString.TrimEnd(","c)

                sqlCmd.CommandText = "INSERT INTO ExportResults (" + sqlInsertString + ") VALUES (" + sqlValString + ")"
                sqlCmd.ExecuteNonQuery()
            Next

            If IncludeLineItems Then
                'Now perform the inserts for the line items.'
                Dim LIsqlInsertString As String = ""
                Dim LIcolstring As New StringBuilder
                For Each dataColumn As DataColumn In tempSet.Tables("tempLI").Columns
                    LIcolstring.Append(dataColumn.ColumnName.ToString + ",")
                Next
                ' The line item column list is built the same way, from "tempLI"'s columns.
                LIsqlInsertString = LIcolstring.ToString.TrimEnd(","c)

                For Each dataRow As DataRow In tempSet.Tables("tempLI").Rows()
                    Dim sqlLIValString As String = ""
                    Dim LIvalstring As New StringBuilder
                    For Each dataColumn As DataColumn In tempSet.Tables("tempLI").Columns
                        LIvalstring.Append("'" + dataRow(dataColumn.ColumnName).ToString + "',")
                    Next
                    sqlLIValString = LIvalstring.ToString.TrimEnd(","c)

                    sqlCmd.CommandText = "INSERT INTO LineItemResults (" + LIsqlInsertString + ") VALUES (" + sqlLIValString + ")"
                    sqlCmd.ExecuteNonQuery()
                Next
            End If

            ' Every field is staged and inserted, and only then are the columns marked IsIncluded
            ' = 'False' dropped, so ExportResults ends with RowID, the included fields and any
            ' CSTM_ columns. LineItemResults is not pruned this way.
            sqlSchemaCmd = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "' AND IsIncluded = 'False'"
            sqlCmd.CommandText = sqlSchemaCmd
            sqlReader.Close()
            sqlReader = sqlCmd.ExecuteReader

            While sqlReader.Read
                If Not sqlReader.Item(0) Is DBNull.Value Then
                    sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + sqlReader.Item(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While

            ' The connection and session are actually closed afterwards by DisposeBW, from
            ' OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' On cancellation the tables were already rebuilt and emptied before the query, so
            ' they are left with the new columns and no rows.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The command, reader and staging DataSet are released here on the worker thread, while
        ' thread_conn stays open until DisposeBW runs.
        sqlCmd.Dispose()
        sqlReader.Dispose()
        tempSet.Tables.Clear()
        tempSet.Dispose()

    End Sub
End Module
