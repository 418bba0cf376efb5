' Exports QuickBooks received-payment transactions for a chosen date range into a local SQL Server
' CE database, optionally with the transactions each payment was applied to and with custom
' data-extension fields. InitializeBW copies the options from the Start form, opens the QBFC
' session and then the database connection, and starts a BackgroundWorker only when both succeed.
' OnWork rebuilds the ExportResults and LineItemResults columns from the Fields and LineItemFields
' tables, sends one ReceivePaymentQuery, and collects rows in memory. It then strips separator
' characters and inserts the rows. Progress reaches the form through OnProgressChanged, and
' OnWorkComplete tears down the session and connection through DisposeBW before reporting
' completion or cancellation. Module-level flags, the session manager, the request set and the
' connection carry state between these steps, so InitializeBW must run before OnWork, AbortBW or
' DisposeBW.
Imports Interop.QBFC10

Module ModCustomerPayments

    ''' <summary>
    ''' A new worker is created on every successful InitializeBW; AbortBW and OnWork both go through
    ''' this field, so it holds whichever export was started last.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' AbortBW returns without doing anything while this is True, because the worker may not exist
    ''' yet or may still be the one from a previous run.
    ''' </summary>
    Private isInitializing As Boolean = False '--flag for when bgw is initializing
    ''' <summary>
    ''' Set by InitializeBW when opening the QuickBooks connection or session throws; it selects the
    ''' QuickBooks error dialog and keeps the worker from starting.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when the database connection cannot be opened; this is only attempted after QuickBooks
    ''' succeeded.
    ''' </summary>
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set inside the OnWork record loop once cancellation is seen; OnWorkComplete uses it to
    ''' choose between ExportComplete and ExportCancelled, and only InitializeBW resets it.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' These two flags and the dates below are copied from the form on the UI thread so that OnWork
    ''' never reads form controls from the background thread.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the message of the last connection exception, which is appended to the dialog text.
    ''' </summary>
    Private conFailMsg As String = Nothing


    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Filters Fields.FieldType and LineItemFields.RecordType, so only rows configured for payments
    ''' shape the result tables.
    ''' </summary>
    Private FieldType As String = "Customer Payments"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; the finalize step in OnWork replaces
    ''' each match with ";".
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Recreated by every InitializeBW; OnWork appends the single payment query to it, and
    ''' DisposeBW clears it.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is shared by every run; DisposeBW ends its session and closes its
    ''' connection after each export.
    ''' </summary>
    Private SessMgr As New QBSessionManager

    ''' <summary>
    ''' Opened in InitializeBW, used for every command in OnWork, and closed only in DisposeBW, so
    ''' it stays open across the whole background run.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    '---------------------Initiate BW---------------------
    Public Sub InitializeBW()
        ' Every flag is reset first, so a failure or cancellation left over from an earlier export
        ' cannot change how this one is reported.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The date pickers and radio buttons are read here, on the form's thread, before the
        ' worker exists.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim AppName As String
        Dim AppID As String = ""
        Dim Implementation As Short

        '-------------------Initiate Connection to Quickbooks-------------------
        AppName = My.Settings.QBAppName
        AppID = My.Settings.QBRelease
        Implementation = My.Settings.QBImplementation

        Try
            ' The two settings feed the first two arguments of CreateMsgSetRequest, which QBFC
            ' takes as the country code and the major qbXML version; the minor version is fixed at
            ' 0.
            msgSetRq = SessMgr.CreateMsgSetRequest(AppID, Implementation, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            ' An empty file name with omDontCare attaches to whichever company file QuickBooks
            ' currently has open.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            ' The failure is also saved to settings through QBConOK, so it persists beyond this
            ' run.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each get their own Try, so a failure in ending a
            ' session that never began still lets the connection close.
            Try
                SessMgr.EndSession()
            Catch ex1 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex1 As Exception
                'nothing to do here
            End Try
        End Try

        ' The database is opened only after QuickBooks succeeded; if it fails, the QuickBooks
        ' session is closed again so it is not left open without a worker to use it.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex1 As Exception
                    'nothing to do here
                End Try
            End Try
        End If

        '-------------------Check for conn errors-------------------
        If isQBConFailure = True Then
            ' isInitializing is cleared before the dialog so a cancel request made afterwards is
            ' not swallowed by AbortBW's early exit.
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' ExportCancelled returns the form to its idle state; no worker was started, so
            ' OnWorkComplete will not run for this attempt.
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The worker starts only when both connections opened; otherwise one of the two dialogs
        ' above has already been shown.
        If isQBConFailure = False And isSQLConFailure = False Then
            'initiate background worker
            worker = New System.ComponentModel.BackgroundWorker
            ' Progress reporting feeds OnProgressChanged, and cancellation support lets AbortBW
            ' call CancelAsync.
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            ' The handlers are attached to the freshly created worker each run, so no earlier
            ' worker's events reach these methods.
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' The flag is cleared just before RunWorkerAsync, so from here on AbortBW may cancel
            ' the worker.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub
    '---------------------Dispose BW---------------------
    Private Sub DisposeBW()
        ' All teardown runs in one Try; if a step throws, the steps after it are skipped and the
        ' exception is discarded.
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            ' QBFC expects the session to end before the connection closes, which is why
            ' EndSession comes first.
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try
    End Sub


    '------------------Cancels Export-----------------
    Public Sub AbortBW()
        '--a check on bw completion will be done
        If isInitializing = True Then
            ' While InitializeBW is still running, the worker field may be Nothing or may point to
            ' a finished worker, so the request is ignored.
            Exit Sub
        End If
        ' CancelAsync only sets CancellationPending; OnWork checks it once per record, and the
        ' wait inside DoRequests cannot be interrupted.
        worker.CancelAsync()
    End Sub
    ''' <summary>
    ''' On error, the message is shown and ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' e.Error is set when OnWork throws, which includes the exception raised for a QuickBooks
        ' response with Error severity.
        If e.Error IsNot Nothing Then
            '--added to catch mem leaks by disposing the bw. otherwise bw keeps running memleak
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else

            ' Resources are released before the form is notified in both branches, so the form may
            ' start a new export straight away.
            DisposeBW()

            ' IsSyncCancelled decides which of the two form callbacks runs; exactly one of them is
            ' called.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Delegate used to marshal the progress update onto the thread that owns the Start form.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the form's thread and waits for it; the percentage and
        ' the status text are passed as an object array.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The bar receives the percentage OnWork reported, which is 0 to 100 in every call OnWork
        ' makes.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    '---------------------DoWork---------------------
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' The first status is shown before any database work, so the user sees activity during the
        ' schema rebuild and the QuickBooks wait.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim SQLcmd As New System.Data.SqlServerCe.SqlCeCommand
        SQLcmd.Connection = thread_conn
        ' Lists the current columns of ExportResults; the loop below reuses the same command for
        ' each DROP while the reader is still open.
        SQLcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'" 'This deletes all ExportResult fields and prepares the For new field names
        Dim SQLread As System.Data.SqlServerCe.SqlCeDataReader = SQLcmd.ExecuteReader()
        Do While SQLread.Read()
            If SQLread.Item(0) IsNot DBNull.Value Then
                ' RowID is never dropped, so the table keeps at least one column while all others
                ' are removed.
                If SQLread.Item(0).ToString <> "RowID" Then
                    SQLcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & SQLread.Item(0).ToString
                    SQLcmd.ExecuteNonQuery()
                End If
            End If
        Loop

        SQLread.Close()
        ' Each configured field row supplies a column name and SQL type text that are joined into
        ' an ADD COLUMN statement, so ExportResults ends up as RowID plus the configured payment
        ' fields.
        SQLcmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        SQLread = SQLcmd.ExecuteReader()
        Do While SQLread.Read()
            If SQLread.Item(0) IsNot DBNull.Value Then
                SQLcmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & SQLread.Item(0).ToString & " " & SQLread.Item(1).ToString
                SQLcmd.ExecuteNonQuery()
            End If
        Loop

        ' Old rows are deleted only after the schema rebuild, so a cancelled export leaves the
        ' table with the new columns and no rows.
        SQLcmd.CommandText = "DELETE From ExportResults" 'This deletes all Export Results
        SQLcmd.ExecuteNonQuery()


        ' LineItemResults is rebuilt only when line items are requested; otherwise it keeps its
        ' previous columns and rows.
        If IncludeLineItems = True Then 'This deletes all Line Item fields and prepares the For new fields
            SQLread.Close()
            SQLcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            SQLread = SQLcmd.ExecuteReader()
            Do While SQLread.Read()
                If SQLread.Item(0) IsNot DBNull.Value Then
                    If SQLread.Item(0).ToString <> "RowID" Then
                        SQLcmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & SQLread.Item(0).ToString
                        SQLcmd.ExecuteNonQuery()
                    End If
                End If
            Loop

            SQLread.Close()
            ' Line-item columns come from LineItemFields, matched on RecordType rather than
            ' FieldType.
            SQLcmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            SQLread = SQLcmd.ExecuteReader()
            Do While SQLread.Read()
                If SQLread.Item(0) IsNot DBNull.Value Then
                    SQLcmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & SQLread.Item(0).ToString & " " & SQLread.Item(1).ToString
                    SQLcmd.ExecuteNonQuery()
                End If
            Loop

            SQLcmd.CommandText = "DELETE From LineItemResults" 'This deletes all LineItem Results
            SQLcmd.ExecuteNonQuery()
        End If


        '-------------------Send QBFC Request to Quickbooks-------------------

        Dim ReceivePaymentQueryRq As IReceivePaymentQuery = Nothing


        '-------------------Wait for Return-------------------

        Dim ReceivePaymentRetList As IReceivePaymentRetList = Nothing
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim j As Integer = Nothing
        Dim ReceivePaymentRet As IReceivePaymentRet = Nothing
        ' Holds the last valid index of the returned list, not the count; the loop and the
        ' progress formula both depend on this.
        Dim CustRetLastIndex As Integer = 0

        '-------------------Set request-------------------
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        ReceivePaymentQueryRq = msgSetRq.AppendReceivePaymentQueryRq()

        If IncludeCustomItems = True Then
            ' Adding owner ID "0" asks QuickBooks to return public custom fields as DataExtRet
            ' entries on each payment.
            ReceivePaymentQueryRq.OwnerIDList.Add("0")
        End If

        If IncludeLineItems = True Then
            ' When line items are included, each payment carries its AppliedToTxnRet list, which
            ' fills tempLI below.
            ReceivePaymentQueryRq.IncludeLineItems.SetValue(True)
        Else
            ReceivePaymentQueryRq.IncludeLineItems.SetValue(False)
        End If

        ' Round-tripping through ToShortDateString and Date.Parse drops the time of day, so a
        ' picker value of 2:30 PM filters from midnight of that date; both conversions use the
        ' current culture.
        ReceivePaymentQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        ReceivePaymentQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        ' "temp" collects payment rows and "tempLI" collects applied-transaction rows; columns
        ' added by name only are string columns.
        Dim rs As New DataSet
        rs.Tables.Add("temp")
        rs.Tables.Add("tempLI")
        Dim drrs As DataRow = Nothing
        Dim drrsLI As DataRow = Nothing


        SQLread.Close()
        SQLcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        SQLread = SQLcmd.ExecuteReader() 'Add dsFields columns To dsResults

        Do While SQLread.Read()
            ' The column names set for each record below, such as QuickbooksID and AR_Account,
            ' must exist among these Fields rows, or the assignments throw and the export fails
            ' through e.Error.
            rs.Tables("temp").Columns.Add(SQLread.Item(0).ToString)
        Loop

        If IncludeLineItems = True Then
            SQLread.Close()
            SQLcmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            SQLread = SQLcmd.ExecuteReader() 'Add dsFields columns To dsResults
            Do While SQLread.Read()
                ' Likewise, the line-item assignments need ParentID, TxnQBID, TxnType, TxnDate,
                ' RefNumber, BalRemaining, Amount, DiscAmt and DiscAcct among the LineItemFields
                ' rows.
                rs.Tables("tempLI").Columns.Add(SQLread.Item(0).ToString)
            Loop
        End If

        Dim QuickBooksID As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim LastModified As String = Nothing
        Dim TxnNumber As String = Nothing
        Dim Customer As String = Nothing
        Dim ARAccount As String = Nothing
        Dim TxnDate As String = Nothing
        Dim RefNumber As String = Nothing
        Dim TotalAmount As String = Nothing
        Dim PaymentMethod As String = Nothing
        Dim PaymentRef As String = Nothing
        Dim DepositToAcct As String = Nothing
        Dim UnusedPayment As String = Nothing
        Dim UnusedCredits As String = Nothing


        Dim ParentID As String = Nothing
        Dim TxnQBID As String = Nothing
        Dim TxnType As String = Nothing
        Dim TxnDate_LI As String = Nothing
        Dim RefNumber_LI As String = Nothing
        Dim BalRemaining As String = Nothing
        Dim Amount_LI As String = Nothing
        Dim DiscAmt As String = Nothing
        Dim DiscAcct As String = Nothing

        'Custom_Fields (all fields need to come from QB the same way)

        Dim CF_FieldName As String = Nothing
        Dim CF_value As String = Nothing
        ' DoRequests sends the single query and blocks this worker thread until QuickBooks
        ' answers; cancellation is not checked during the wait.
        msgSetRs = SessMgr.DoRequests(msgSetRq)

        '-------------------Wait for Return-------------------
        '-------------------Interrupt Process as Server Responds-------------------

        responseList = msgSetRs.ResponseList
        ' Only the first response is read because only one request was appended.
        response = responseList.GetAt(0)

        'check the status code of the response, 0=ok, >0 is warning

        If response.StatusCode = 0 Then
            responseType = response.Type
            If responseType.GetValue = ENResponseType.rtReceivePaymentQueryRs Then
                ReceivePaymentRetList = response.Detail
                ' With 5 payments this is 4; the check below skips the loop when the list is
                ' empty.
                CustRetLastIndex = (ReceivePaymentRetList.Count) - 1
                If CustRetLastIndex + 1 > 0 Then
                    Dim percent As Double = 0
                    Dim txt As String = ""
                    For j = 0 To CustRetLastIndex
                        ' Once cancellation is pending, the remaining iterations do no work and
                        ' only set IsSyncCancelled, so the loop runs to its end quickly.
                        If worker.CancellationPending <> True Then
                            ' With 5 records (last index 4), record j=2 gives 2/4*100 = 50 and the
                            ' last gives 100; with a single record this is 0/0, which is why
                            ' reporting is guarded below.
                            percent = (j / CustRetLastIndex) * 100
                            txt = "Status: Exporting record # " & (j + 1).ToString & " of " & (CustRetLastIndex + 1).ToString
                            ' Every field is reset per record, so a value missing from this
                            ' payment cannot carry over from the previous one.
                            QuickBooksID = ""
                            TimeCreated = ""
                            LastModified = ""
                            TxnNumber = ""
                            Customer = ""
                            ARAccount = ""
                            TxnDate = ""
                            RefNumber = ""
                            TotalAmount = ""
                            PaymentMethod = ""
                            PaymentRef = ""
                            DepositToAcct = ""
                            UnusedPayment = ""
                            UnusedCredits = ""
                            ReceivePaymentRet = ReceivePaymentRetList.GetAt(j)
                            ' QBFC returns Nothing for elements absent from the response, so each
                            ' value is read only after its own check and otherwise stays an empty
                            ' string.
                            If ReceivePaymentRet.TxnID IsNot Nothing Then
                                QuickBooksID = ReceivePaymentRet.TxnID.GetValue
                            End If
                            If ReceivePaymentRet.TimeCreated IsNot Nothing Then
                                TimeCreated = ReceivePaymentRet.TimeCreated.GetValue()
                            End If
                            If ReceivePaymentRet.TimeModified IsNot Nothing Then
                                LastModified = ReceivePaymentRet.TimeModified.GetValue()
                            End If
                            If ReceivePaymentRet.TxnNumber IsNot Nothing Then
                                TxnNumber = ReceivePaymentRet.TxnNumber.GetValue()
                            End If
                            If ReceivePaymentRet.CustomerRef IsNot Nothing Then
                                If ReceivePaymentRet.CustomerRef.FullName IsNot Nothing Then
                                    Customer = ReceivePaymentRet.CustomerRef.FullName.GetValue()
                                End If
                            End If
                            If ReceivePaymentRet.ARAccountRef IsNot Nothing Then
                                If ReceivePaymentRet.ARAccountRef.FullName IsNot Nothing Then
                                    ARAccount = ReceivePaymentRet.ARAccountRef.FullName.GetValue()
                                End If
                            End If
                            If ReceivePaymentRet.TxnDate IsNot Nothing Then
                                TxnDate = ReceivePaymentRet.TxnDate.GetValue()
                            End If
                            If ReceivePaymentRet.RefNumber IsNot Nothing Then
                                RefNumber = ReceivePaymentRet.RefNumber.GetValue()
                            End If
                            If ReceivePaymentRet.TotalAmount IsNot Nothing Then
                                TotalAmount = ReceivePaymentRet.TotalAmount.GetAsString()
                            End If
                            If ReceivePaymentRet.PaymentMethodRef IsNot Nothing Then
                                If ReceivePaymentRet.PaymentMethodRef.FullName IsNot Nothing Then
                                    PaymentMethod = ReceivePaymentRet.PaymentMethodRef.FullName.GetValue()
                                End If
                            End If
                            ' The payment memo is kept in PaymentRef and stored in the Memo
                            ' column.
                            If ReceivePaymentRet.Memo IsNot Nothing Then
                                PaymentRef = ReceivePaymentRet.Memo.GetValue()
                            End If
                            If ReceivePaymentRet.DepositToAccountRef IsNot Nothing Then
                                If ReceivePaymentRet.DepositToAccountRef.FullName IsNot Nothing Then
                                    DepositToAcct = ReceivePaymentRet.DepositToAccountRef.FullName.GetValue()
                                End If
                            End If
                            If ReceivePaymentRet.UnusedPayment IsNot Nothing Then
                                UnusedPayment = ReceivePaymentRet.UnusedPayment.GetAsString()
                            End If
                            If ReceivePaymentRet.UnusedCredits IsNot Nothing Then
                                UnusedCredits = ReceivePaymentRet.UnusedCredits.GetAsString()
                            End If

                            ' The row is filled here but added to the table only after its custom
                            ' fields are set.
                            drrs = rs.Tables("temp").NewRow
                            drrs("QuickbooksID") = QuickBooksID
                            drrs("DateCreated") = TimeCreated
                            drrs("LastModified") = LastModified
                            drrs("TxnNumber") = TxnNumber
                            drrs("Customer") = Customer
                            drrs("AR_Account") = ARAccount
                            drrs("TxnDate") = TxnDate
                            drrs("ReferenceNumber") = RefNumber
                            drrs("TotalAmount") = TotalAmount
                            drrs("PaymentMethod") = PaymentMethod
                            drrs("Memo") = PaymentRef
                            drrs("DepositToAcct") = DepositToAcct
                            drrs("UnusedPayments") = UnusedPayment
                            drrs("UnusedCredits") = UnusedCredits

                            If IncludeCustomItems = True Then
                                'Custom Fields encompass OwnerID name and Custom fields
                                If ReceivePaymentRet.DataExtRetList IsNot Nothing Then
                                    ' \W matches any non-word character, so a field named "Sales
                                    ' Rep #" becomes "Sales_Rep__" and then "CSTM_Sales_Rep__".
                                    Dim rgx As New System.Text.RegularExpressions.Regex("\W", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                                    For k As Integer = 0 To ReceivePaymentRet.DataExtRetList.Count - 1
                                        CF_FieldName = ""
                                        CF_value = ""
                                        Dim dataextRet As IDataExtRet = ReceivePaymentRet.DataExtRetList.GetAt(k)

                                        If dataextRet.DataExtName IsNot Nothing Then
                                            CF_FieldName = dataextRet.DataExtName.GetValue()
                                            CF_FieldName = rgx.Replace(CF_FieldName, "_") 'remove special chars
                                            CF_FieldName = "CSTM_" & CF_FieldName
                                        End If

                                        If dataextRet.DataExtValue IsNot Nothing Then
                                            ' An empty custom value is stored as an empty string
                                            ' rather than being read.
                                            If dataextRet.DataExtValue.IsEmpty Then
                                                CF_value = ""
                                            Else
                                                CF_value = dataextRet.DataExtValue.GetValue()
                                            End If
                                        End If
                                        If CF_FieldName IsNot Nothing Then
                                            If CF_FieldName <> "" Then
                                                ' The first time a custom field name appears, it is
                                                ' added both to ExportResults as nvarchar(250) and
                                                ' to the DataTable; rows created earlier hold DBNull
                                                ' in that column.
                                                If rs.Tables("temp").Columns.Contains(CF_FieldName) = False Then
                                                    SQLcmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CF_FieldName _
                                                    & " nvarchar(250)"
                                                    SQLcmd.ExecuteNonQuery()
                                                    rs.Tables("temp").Columns.Add(CF_FieldName)
                                                    drrs(CF_FieldName) = CF_value
                                                Else
                                                    drrs(CF_FieldName) = CF_value
                                                End If
                                            End If
                                        End If
                                    Next

                                End If

                            End If

                            ' Rows are added in response order, which is the order they are
                            ' inserted later.
                            rs.Tables("temp").Rows.Add(drrs)

                            If IncludeLineItems = True Then
                                If ReceivePaymentRet.AppliedToTxnRetList IsNot Nothing Then
                                    Dim At_Current As IAppliedToTxnRet = Nothing
                                    ' Each applied-to transaction becomes one tempLI row whose
                                    ' ParentID is the payment's TxnID, linking it back to the
                                    ' payment row.
                                    For m As Integer = 0 To (ReceivePaymentRet.AppliedToTxnRetList.Count - 1)
                                        At_Current = ReceivePaymentRet.AppliedToTxnRetList.GetAt(m)
                                        ParentID = ""
                                        TxnQBID = ""
                                        TxnType = ""
                                        TxnDate_LI = ""
                                        RefNumber_LI = ""
                                        BalRemaining = ""
                                        Amount_LI = ""
                                        DiscAmt = ""
                                        DiscAcct = ""

                                        ' If the list entry itself is Nothing, a row of empty
                                        ' strings is still added.
                                        If At_Current IsNot Nothing Then
                                            If ReceivePaymentRet.TxnID IsNot Nothing Then
                                                ParentID = ReceivePaymentRet.TxnID.GetValue
                                            End If
                                            If At_Current.TxnID IsNot Nothing Then
                                                TxnQBID = At_Current.TxnID.GetValue
                                            End If
                                            If At_Current.TxnType IsNot Nothing Then
                                                TxnType = At_Current.TxnType.GetAsString
                                            End If
                                            If At_Current.TxnDate IsNot Nothing Then
                                                TxnDate_LI = At_Current.TxnDate.GetValue
                                            End If
                                            If At_Current.RefNumber IsNot Nothing Then
                                                RefNumber_LI = At_Current.RefNumber.GetValue
                                            End If
                                            If At_Current.BalanceRemaining IsNot Nothing Then
                                                BalRemaining = At_Current.BalanceRemaining.GetAsString
                                            End If
                                            If At_Current.Amount IsNot Nothing Then
                                                Amount_LI = At_Current.Amount.GetAsString
                                            End If
                                            If At_Current.DiscountAmount IsNot Nothing Then
                                                DiscAmt = At_Current.DiscountAmount.GetAsString
                                            End If
                                            If At_Current.DiscountAccountRef IsNot Nothing Then
                                                If At_Current.DiscountAccountRef.FullName IsNot Nothing Then
                                                    DiscAcct = At_Current.DiscountAccountRef.FullName.GetValue
                                                End If
                                            End If
                                        End If

                                        drrsLI = rs.Tables("tempLI").NewRow
                                        drrsLI("ParentID") = ParentID
                                        drrsLI("TxnQBID") = TxnQBID
                                        drrsLI("TxnType") = TxnType
                                        drrsLI("TxnDate") = TxnDate_LI
                                        drrsLI("RefNumber") = RefNumber_LI
                                        drrsLI("BalRemaining") = BalRemaining
                                        drrsLI("Amount") = Amount_LI
                                        drrsLI("DiscAmt") = DiscAmt
                                        drrsLI("DiscAcct") = DiscAcct
                                        rs.Tables("tempLI").Rows.Add(drrsLI)

                                    Next
                                End If
                            End If

                            ' Skipping the report when there is only one record avoids passing the
                            ' 0/0 result to ReportProgress.
                            If CustRetLastIndex > 0 Then
                                worker.ReportProgress(percent, txt)
                            End If
                        Else
                            ' The flag stays True for the rest of the run, which skips the
                            ' finalize step and makes OnWorkComplete call ExportCancelled.
                            IsSyncCancelled = True
                        End If
                    Next

                End If 'If CustRetLastIndex + 1 > 0 Then
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' The exception ends OnWork; the worker passes it to OnWorkComplete as e.Error, which
            ' shows its message.
            Throw New Exception(response.StatusMessage)
        End If 'If response.StatusCode = 0 Then

        '-------------------process data-------------------------
        If IsSyncCancelled <> True Then
            ' Everything from here on runs only for an export that was not cancelled.
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' The QBFC response objects are released before the database work; the session itself
            ' stays open until DisposeBW.
            ReceivePaymentQueryRq = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            ReceivePaymentRetList = Nothing
            ReceivePaymentRet = Nothing

            Dim rsColumnLastIndex As Integer = rs.Tables("temp").Columns.Count - 1
            Dim rsRowsCount As Integer = rs.Tables("temp").Rows.Count

            Dim rsLI_ColumnLastIndex As Integer = rs.Tables("tempLI").Columns.Count - 1
            Dim rsLI_RowsCount As Integer = rs.Tables("tempLI").Rows.Count

            ' Every non-null cell is cleaned the same way: control characters become ";" and
            ' commas, apostrophes and pipes are removed, so "Net 30, O'Brien" becomes "Net 30
            ' OBrien".
            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each row As DataRow In rs.Tables("temp").Rows 'check for special chars on rs
                For CLI As Integer = 0 To rsColumnLastIndex
                    ' DBNull cells, such as custom columns that did not exist when an earlier row
                    ' was made, are left as they are.
                    If row(CLI) IsNot DBNull.Value Then
                        row(CLI) = rgx.Replace(row(CLI), ";")
                        row(CLI) = Replace(row(CLI).ToString, ",", "")
                        row(CLI) = Replace(row(CLI).ToString, "'", "")
                        row(CLI) = Replace(row(CLI).ToString, "|", "")
                    End If
                Next
            Next

            ' tempLI has rows only when line items were requested, and this cleaning matches the
            ' one applied to the payment rows.
            If IncludeLineItems = True Then
                For Each row As DataRow In rs.Tables("tempLI").Rows 'check for special chars on rs
                    For CLI As Integer = 0 To rsLI_ColumnLastIndex
                        If row(CLI) IsNot DBNull.Value Then
                            row(CLI) = rgx.Replace(row(CLI), ";")
                            row(CLI) = Replace(row(CLI).ToString, ",", "")
                            row(CLI) = Replace(row(CLI).ToString, "'", "")
                            row(CLI) = Replace(row(CLI).ToString, "|", "")
                        End If
                    Next
                Next
            End If


            ' The column list follows the DataTable's column order, including any CSTM_ columns
            ' added during the loop.
            Dim var_strings As String = ""
            Dim ColumnsSB As New System.Text.StringBuilder
            For Each column As DataColumn In rs.Tables("temp").Columns
                ColumnsSB.Append(column.ColumnName.ToString & ",")
            Next
            var_strings = ColumnsSB.ToString.TrimEnd(",")

            For Each row As DataRow In rs.Tables("temp").Rows
                Dim ValuesStr As String = ""
                Dim ValuesSB As New System.Text.StringBuilder
                ' Parameters are cleared per row and named by position, so three columns give
                ' "INSERT INTO ExportResults (A,B,C) VALUES (@p0,@p1,@p2)".
                SQLcmd.Parameters.Clear()
                Dim pIndex As Integer = 0
                For Each column As DataColumn In rs.Tables("temp").Columns
                    Dim pName As String = "@p" & pIndex.ToString
                    ValuesSB.Append(pName & ",")
                    ' ToString turns a DBNull cell into an empty string, so every column receives
                    ' a string value.
                    SQLcmd.Parameters.AddWithValue(pName, row(column.ColumnName).ToString)
                    pIndex += 1
                Next
                ValuesStr = ValuesSB.ToString.TrimEnd(",")
                SQLcmd.CommandText = "INSERT INTO ExportResults (" & var_strings & ") VALUES (" & ValuesStr & ")"
                SQLcmd.ExecuteNonQuery()
            Next
            SQLcmd.Parameters.Clear()

            If IncludeLineItems = True Then
                Dim var_strings_LI As String = ""
                Dim ColumnsSB_LI As New System.Text.StringBuilder
                For Each column As DataColumn In rs.Tables("tempLI").Columns
                    ColumnsSB_LI.Append(column.ColumnName.ToString & ",")
                Next
                var_strings_LI = ColumnsSB_LI.ToString.TrimEnd(",")

                ' Line-item rows are inserted the same way, with their own column list built from
                ' tempLI.
                For Each row As DataRow In rs.Tables("tempLI").Rows
                    Dim ValuesStr_LI As String = ""
                    Dim ValuesSB_LI As New System.Text.StringBuilder
                    SQLcmd.Parameters.Clear()
                    Dim pIndex_LI As Integer = 0
                    For Each column As DataColumn In rs.Tables("tempLI").Columns
                        Dim pName_LI As String = "@p" & pIndex_LI.ToString
                        ValuesSB_LI.Append(pName_LI & ",")
                        SQLcmd.Parameters.AddWithValue(pName_LI, row(column.ColumnName).ToString)
                        pIndex_LI += 1
                    Next
                    ValuesStr_LI = ValuesSB_LI.ToString.TrimEnd(",")
                    SQLcmd.CommandText = "INSERT INTO LineItemResults (" & var_strings_LI & ") VALUES (" & ValuesStr_LI & ")"
                    SQLcmd.ExecuteNonQuery()
                Next
                SQLcmd.Parameters.Clear()
            End If

            SQLread.Close()
            ' Fields marked not included are dropped only after the inserts, because the insert
            ' column list covers every DataTable column; CSTM_ columns are not in Fields and
            ' therefore remain.
            SQLcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'" 'This deletes only those columns that are marked 'not included' on export fields
            SQLread = SQLcmd.ExecuteReader()
            Do While SQLread.Read()
                If SQLread.Item(0) IsNot DBNull.Value Then
                    SQLcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & SQLread.Item(0).ToString
                    SQLcmd.ExecuteNonQuery()
                End If
            Loop

            ' This is the last status of a successful run; DisposeBW disconnects after the worker
            ' completes.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' A cancelled run reports 0 percent and leaves ExportResults without rows.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Only the command, reader and DataSet are disposed here; the connection stays open until
        ' DisposeBW. If OnWork throws, these lines are skipped.
        SQLcmd.Dispose()
        SQLread.Dispose()
        rs.Tables.Clear()
        rs.Dispose()

    End Sub

End Module
