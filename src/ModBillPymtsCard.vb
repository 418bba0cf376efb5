' Exports credit-card bill payments in a chosen date range from QuickBooks into the local SQL
' Server CE tables ExportResults and, optionally, LineItemResults. InitializeBW runs on the form's
' thread. It copies the Start form's dates and options, opens the QBFC session and then the
' database connection, and starts a BackgroundWorker only if both succeed. OnWork rebuilds the
' result tables' columns from the Fields and LineItemFields configuration, sends a single query,
' builds rows in an in-memory DataSet, scrubs them and inserts them as SQL text. OnProgressChanged
' relays status to the form, and OnWorkComplete releases the shared session, connection and worker
' through DisposeBW before telling Start whether the export completed or was cancelled.
Imports Interop

Module ModBillPymtsCard

#Region "Local Class variables 'n stuff"

    ''' <summary>
    ''' Matches ChangeProgressBar's signature, so Start.Invoke can pass the percentage and status
    ''' text through as an object array.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' A new worker is created by each InitializeBW that gets both connections open. It stays
    ''' Nothing until the first successful start.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker


    ''' <summary>
    ''' True while InitializeBW is preparing, when the worker may not exist yet. AbortBW ignores
    ''' calls while this is set, and every exit path of InitializeBW clears it.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when QBFC request creation, connection or session start throws. It prevents the database
    ''' open and the worker start.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when the database connection fails to open. The worker is then never started.
    ''' </summary>
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set inside OnWork's record loop once CancellationPending is seen. OnWork then skips writing
    ''' results, and OnWorkComplete calls ExportCancelled instead of ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from RB_IncludeItems. It decides both whether LineItemResults is rebuilt and filled
    ''' and whether the query asks QuickBooks for applied-to transactions.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Copied from RB_IncludeCustom. It adds owner ID "0" to the query and enables the CSTM_
    ''' columns that OnWork creates as data extensions appear.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the message of the last failed connection step, which is appended to the message box
    ''' text.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' StartDate and EndDate are read from the form in InitializeBW, so OnWork builds its date
    ''' filter from these copies rather than from the controls.
    ''' </summary>
    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing

    ''' <summary>
    ''' Selects rows from Fields (by FieldType) and LineItemFields (by RecordType). The database
    ''' column rebuild and the DataTable layout both query with this same value, so they stay
    ''' aligned.
    ''' </summary>
    Private FieldType As String = "Bill Payments By Card"  'Setting the Field Type for Export
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. During cleanup each match becomes
    ''' ";", so "a\r\nb" turns into "a;;b".
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Created in InitializeBW with the configured release and implementation. OnWork appends its
    ''' one query to it and sets the error mode, and DisposeBW clears it.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' A single session manager for the module's lifetime. It is opened in InitializeBW, used by
    ''' OnWork's DoRequests, and closed either on a connect failure or in DisposeBW.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Shared connection opened on the form's thread in InitializeBW, then used by OnWork's command
    ''' on the worker thread and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
#End Region
    Public Sub InitializeBW()
        'code placed here is excuted before the syncing thread starts.  It is blocking.
        'Any preperation that is supposed to take place before the syncing starts goes here.
        isInitializing = True
        ' Clears the previous run's outcome so that an earlier cancel or failure does not leak
        ' into this run's checks.
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        ' Both option buttons are read independently, so line items and custom fields can each be
        ' on or off.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim QuickbooksVersion As String = ""
        Dim AppName As String
        Dim Release As String
        Dim Implementation As Short

        AppName = My.Settings.QBAppName
        Release = My.Settings.QBRelease
        Implementation = CShort(My.Settings.QBImplementation)

        Try
            ' The request set is created before the connection opens. omDontCare lets QuickBooks
            ' keep whatever single- or multi-user mode the open company file is in.
            msgSetRq = SessMgr.CreateMsgSetRequest(Release, Implementation, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' The failure is recorded in the saved settings as QBConOK = False. EndSession and
            ' CloseConnection each get their own Try, so CloseConnection still runs when
            ' EndSession throws because no session was begun.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
        End Try

        ' The database is tried only after QuickBooks succeeded. If it fails, the QuickBooks
        ' session is closed here, because the worker never starts and so DisposeBW never runs for
        ' this attempt.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex2 As Exception
                End Try
            End Try
        End If


        ' At most one of the two failure branches can run, since the database open is attempted
        ' only after QuickBooks succeeded. Each branch shows its message and calls
        ' Start.ExportCancelled so the form leaves its export state.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If


        If isQBConFailure = False And isSQLConFailure = False Then
            ' The handlers are attached to this new instance. OnWorkComplete's DisposeBW disposes
            ' it at the end of the run.
            worker = New System.ComponentModel.BackgroundWorker

            'setting some properties
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            'Subscribing to events
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete


            ' Cleared just before RunWorkerAsync, so from this point AbortBW calls CancelAsync on
            ' this worker rather than returning.
            isInitializing = False
            'calling the worker to start working 
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Releases the database connection, the worker, the queued requests and the QuickBooks session
    ''' after a run. Every step is in one Try, so the first step that throws is swallowed and the
    ''' steps after it are skipped.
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
    ''' Only requests cancellation. OnWork checks CancellationPending once per payment record, so
    ''' the record in progress finishes first and nothing from the run is written to the tables.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Return
        Else
            'abort the sync going on in the background
            worker.CancelAsync()
        End If
    End Sub

    'Occurs when RunasyncWorker is completed, canceled, or raises an exception.
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        'resetting the UI elements
        If e.Error IsNot Nothing Then
            ' Any exception thrown in OnWork arrives here as e.Error, including the error-severity
            ' QuickBooks status it rethrows. Resources are released before the message shows.
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' Cancellation is read from IsSyncCancelled rather than e.Cancelled, because OnWork
            ' never sets e.Cancel.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If

    End Sub

    'Used to update the progress of RunasyncWorker (goes on the main thread so you can update the GUI from here)
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' The status string travels as the ReportProgress UserState and is handed to
        ' ChangeProgressBar together with the percentage.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub

    'Handler to update the GUI using above progresschanged event.
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' OnWork only reports 0 to 100. Progress over a loop running from 0 to Count covers
        ' exactly that range.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub


    ''' <summary>
    ''' Runs on the worker thread in this order: rebuild the table schemas, build and send the
    ''' query, map the records to DataTable rows, scrub them, insert them, then drop the excluded
    ''' columns. An exception at any step ends the run through OnWorkComplete's error branch.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        'all the tasks goes here.

        'To access the UI from here use "invoke" (see the OnProgressChange function)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Clear previous lists
        Dim FieldCheck_comm As New System.Data.SqlServerCe.SqlCeCommand
        ' One command serves every statement in OnWork, with CommandText switched between reads,
        ' ALTERs, DELETEs and INSERTs.
        FieldCheck_comm.Connection = thread_conn

        'Drop all the custom Fields
        FieldCheck_comm.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim reader As System.Data.SqlServerCe.SqlCeDataReader = FieldCheck_comm.ExecuteReader
        Dim ColName As String
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                ColName = reader.Item(0).ToString
                If ColName <> "RowID" Then
                    FieldCheck_comm.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    FieldCheck_comm.ExecuteNonQuery()
                End If
            End If
        End While

        'Add All the Fields
        FieldCheck_comm.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = FieldCheck_comm.ExecuteReader
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                FieldCheck_comm.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                FieldCheck_comm.ExecuteNonQuery()
            End If
        End While

        'Then clear the Results table
        FieldCheck_comm.CommandText = "DELETE From ExportResults"
        FieldCheck_comm.ExecuteNonQuery()

        ' When line items are off, LineItemResults is left exactly as the last run that included
        ' them left it.
        If IncludeLineItems = True Then
            '-------Do Same for Line Items-------'
            'Drop all the custom Fields
            FieldCheck_comm.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader.Close()
            reader = FieldCheck_comm.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    ColName = reader.Item(0).ToString
                    If ColName <> "RowID" Then
                        FieldCheck_comm.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader.Item(0).ToString
                        FieldCheck_comm.ExecuteNonQuery()
                    End If
                End If
            End While

            'Add All the Fields
            FieldCheck_comm.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = FieldCheck_comm.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    FieldCheck_comm.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                    FieldCheck_comm.ExecuteNonQuery()
                End If
            End While

            'Then clear the Line Items Results table
            FieldCheck_comm.CommandText = "DELETE From LineItemResults"
            FieldCheck_comm.ExecuteNonQuery()

            '------------------------------------'
        End If


        Dim BPCQuery As QBFC10.IBillPaymentCreditCardQuery = Nothing
        Dim BPCRet As QBFC10.IBillPaymentCreditCardRet
        Dim BPCRetList As QBFC10.IBillPaymentCreditCardRetList
        Dim msgSetRs As QBFC10.IMsgSetResponse = Nothing
        Dim ResponseList As QBFC10.IResponseList = Nothing
        Dim RetResponse As QBFC10.IResponse = Nothing

        Dim Response As QBFC10.IResponseType = Nothing

        Dim i As Integer = 0
        Dim Count As Integer = 0

        ' Asks QuickBooks to keep processing after an error. With only one request appended, the
        ' outcome is decided by that response's status.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        ' The only request in the set, which is why the response is later read with GetAt(0).
        BPCQuery = msgSetRq.AppendBillPaymentCreditCardQueryRq()

        If IncludeCustomItems = True Then
            BPCQuery.OwnerIDList.Add("0")
        End If


        If IncludeLineItems = True Then
            ' IncludeLineItems is set explicitly in both cases, so QuickBooks returns
            ' AppliedToTxnRet entries only when line items were chosen.
            BPCQuery.IncludeLineItems.SetValue(True)
        Else
            BPCQuery.IncludeLineItems.SetValue(False)
        End If

        ' The round trip through ToShortDateString drops the time of day, so the filter is built
        ' from calendar dates only, parsed under the current culture.
        BPCQuery.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        BPCQuery.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString()))

        ' temp mirrors the ExportResults columns and tempLI the LineItemResults columns. Rows are
        ' built here and written only after the loop, so a cancelled run writes no rows.
        Dim resultSet As New DataSet
        resultSet.Tables.Add("temp")
        resultSet.Tables.Add("tempLI")
        Dim NewRow As DataRow = Nothing
        Dim NewRowLI As DataRow = Nothing

        'Define columns in datatable from custom fields
        FieldCheck_comm.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = FieldCheck_comm.ExecuteReader
        While reader.Read
            resultSet.Tables("temp").Columns.Add(reader.Item(0).ToString)
        End While

        If IncludeLineItems = True Then
            FieldCheck_comm.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = FieldCheck_comm.ExecuteReader
            While reader.Read
                resultSet.Tables("tempLI").Columns.Add(reader.Item(0).ToString)
            End While
        End If

        'Defining local variables    
        Dim BPC_ID As String = Nothing
        Dim BPC_CreationDate As String = Nothing
        Dim BPC_LastModified As String = Nothing
        Dim BPC_TxnNumber As String = Nothing
        Dim BPC_PayeeName As String = Nothing
        Dim BPC_APAcct As String = Nothing
        Dim BPC_TxnDate As String = Nothing
        Dim BPC_BankAcct As String = Nothing
        Dim BPC_Amount As String = Nothing
        Dim BPC_RefNumber As String = Nothing
        Dim BPC_Memo As String = Nothing

        Dim ParentTxnID As String = Nothing
        Dim LineItemTxnID As String = Nothing
        Dim LineItemTxnType As String = Nothing
        Dim LineItemTxnDate As String = Nothing
        Dim LineItemOrigRefNum As String = Nothing
        Dim LineItemRemAmount As String = Nothing
        Dim LineItemApplyAmount As String = Nothing
        Dim LineItemDiscAmt As String = Nothing
        Dim LineItemDiscAcct As String = Nothing

        Dim DataExtName As String = Nothing
        Dim DataExtVal As String = Nothing


        ' DoRequests sends the request set and blocks the worker thread until QuickBooks answers,
        ' which is the wait the first status message describes.
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        ResponseList = msgSetRs.ResponseList
        RetResponse = ResponseList.GetAt(0)

        ' An error status ends the run with its message. On any other non-zero status, or a response
        ' of another type, no rows are built. The run still finishes and reports completion with
        ' empty tables.
        If RetResponse.StatusCode = 0 Then
            Response = RetResponse.Type
            If Response.GetValue = QBFC10.ENResponseType.rtBillPaymentCreditCardQueryRs Then
                BPCRetList = RetResponse.Detail
                ' Count holds the last index, not the number of records. With 3 payments Count is
                ' 2, the loop runs i = 0..2, and the status reads "record # 1 of 3" through
                ' "record # 3 of 3".
                Count = BPCRetList.Count - 1

                If Count + 1 > 0 Then
                    'prepare to start -- Do some initialization here.
                    Dim Progress As Double = 0D
                    Dim newText As String = ""
                    For i = 0 To Count Step 1
                        If worker.CancellationPending = False Then
                            'prepare to start -- calculate progress
                            Progress = (i / Count) * 100D
                            newText = ""
                            newText = "Status: Exporting record # " + (i + 1).ToString + " of " + (Count + 1).ToString

                            ' Reset for each record, so a field missing from this payment does not
                            ' inherit the previous payment's value.
                            BPC_ID = ""
                            BPC_CreationDate = ""
                            BPC_LastModified = ""
                            BPC_TxnNumber = ""
                            BPC_PayeeName = ""
                            BPC_APAcct = ""
                            BPC_TxnDate = ""
                            BPC_BankAcct = ""
                            BPC_Amount = ""
                            BPC_RefNumber = ""
                            BPC_Memo = ""


                            BPCRet = BPCRetList.GetAt(i)
                            ' A QBFC field object is Nothing when it is absent from the response,
                            ' so each one is checked before GetValue. Absent fields stay "".
                            If BPCRet.TxnID IsNot Nothing Then BPC_ID = BPCRet.TxnID.GetValue
                            ' The DateTime values are turned into strings by the implicit
                            ' conversion, which follows the current culture's format.
                            If BPCRet.TimeCreated IsNot Nothing Then BPC_CreationDate = BPCRet.TimeCreated.GetValue
                            If BPCRet.TimeModified IsNot Nothing Then BPC_LastModified = BPCRet.TimeModified.GetValue
                            If BPCRet.TxnNumber IsNot Nothing Then BPC_TxnNumber = BPCRet.TxnNumber.GetValue
                            If BPCRet.PayeeEntityRef IsNot Nothing Then
                                If BPCRet.PayeeEntityRef.FullName IsNot Nothing Then
                                    BPC_PayeeName = BPCRet.PayeeEntityRef.FullName.GetValue
                                End If
                            End If
                            If BPCRet.APAccountRef IsNot Nothing Then
                                If BPCRet.APAccountRef.FullName IsNot Nothing Then
                                    BPC_APAcct = BPCRet.APAccountRef.FullName.GetValue
                                End If
                            End If
                            If BPCRet.TxnDate IsNot Nothing Then BPC_TxnDate = BPCRet.TxnDate.GetValue
                            If BPCRet.CreditCardAccountRef IsNot Nothing Then
                                If BPCRet.CreditCardAccountRef.FullName IsNot Nothing Then
                                    BPC_BankAcct = BPCRet.CreditCardAccountRef.FullName.GetValue
                                End If
                            End If

                            ' GetAsString keeps the amount in the text form QuickBooks returned
                            ' instead of converting it to a number.
                            If BPCRet.Amount IsNot Nothing Then BPC_Amount = BPCRet.Amount.GetAsString
                            If BPCRet.RefNumber IsNot Nothing Then BPC_RefNumber = BPCRet.RefNumber.GetValue
                            If BPCRet.Memo IsNot Nothing Then BPC_Memo = BPCRet.Memo.GetValue

                            'Add record
                            NewRow = Nothing
                            ' The row stays detached until Rows.Add, so custom columns found on
                            ' this record can still be added to the table beforehand.
                            NewRow = resultSet.Tables("temp").NewRow

                            NewRow.Item("QuickbooksID") = BPC_ID
                            NewRow.Item("DateCreated") = BPC_CreationDate
                            NewRow.Item("LastModified") = BPC_LastModified
                            NewRow.Item("TxnNumber") = BPC_TxnNumber
                            NewRow.Item("Payee") = BPC_PayeeName
                            NewRow.Item("AP_Account") = BPC_APAcct
                            NewRow.Item("TxnDate") = BPC_TxnDate
                            NewRow.Item("CardAccount") = BPC_BankAcct
                            NewRow.Item("Amount") = BPC_Amount
                            NewRow.Item("ReferenceNumber") = BPC_RefNumber
                            NewRow.Item("Memo") = BPC_Memo

                            If IncludeCustomItems = True Then
                                If BPCRet.DataExtRetList IsNot Nothing Then
                                    ' Every non-word character becomes "_" and the name gets a
                                    ' CSTM_ prefix. A field named "Job #" becomes the column
                                    ' CSTM_Job__.
                                    Dim ColNameRegex As New System.Text.RegularExpressions.Regex("\W", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    Dim y As Integer = 0

                                    For y = 0 To BPCRet.DataExtRetList.Count - 1 Step 1
                                        DataExtName = ""
                                        DataExtVal = ""
                                        Dim DataExtRet As QBFC10.IDataExtRet = BPCRet.DataExtRetList.GetAt(y)
                                        If DataExtRet.DataExtName IsNot Nothing Then
                                            DataExtName = DataExtRet.DataExtName.GetValue
                                            DataExtName = ColNameRegex.Replace(DataExtName, "_")
                                            DataExtName = "CSTM_" & DataExtName
                                        End If
                                        If DataExtRet.DataExtValue IsNot Nothing Then
                                            ' An empty data extension value is stored as "" rather
                                            ' than read.
                                            If DataExtRet.DataExtValue.IsEmpty = True Then
                                                DataExtVal = ""
                                            Else
                                                DataExtVal = DataExtRet.DataExtValue.GetValue
                                            End If

                                        End If

                                        ' A data extension without a name is dropped together with
                                        ' its value.
                                        If DataExtName IsNot Nothing AndAlso DataExtName <> "" Then
                                            ' The first record carrying a given custom field adds
                                            ' an nvarchar(250) column to both ExportResults and
                                            ' temp, and later records reuse it. Records without
                                            ' that field keep DBNull there, which cleanup skips
                                            ' and the insert writes as ''.
                                            If resultSet.Tables("temp").Columns.Contains(DataExtName) = False Then
                                                'Add the column to the database table
                                                FieldCheck_comm.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & DataExtName & " nvarchar(250)"
                                                FieldCheck_comm.ExecuteNonQuery()
                                                'Add the column to the datatable 
                                                resultSet.Tables("temp").Columns.Add(DataExtName)
                                                NewRow.Item(DataExtName) = DataExtVal
                                            Else
                                                NewRow.Item(DataExtName) = DataExtVal
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            resultSet.Tables("temp").Rows.Add(NewRow)

                            If IncludeLineItems = True Then
                                ' Each applied-to transaction becomes one tempLI row, tied to its
                                ' payment through ParentID, which holds the payment's TxnID.
                                If BPCRet.AppliedToTxnRetList IsNot Nothing Then
                                    Dim y As Integer = 0
                                    For y = 0 To BPCRet.AppliedToTxnRetList.Count - 1 Step 1
                                        Dim LineItemRetList As QBFC10.IAppliedToTxnRet = BPCRet.AppliedToTxnRetList.GetAt(y)
                                        ParentTxnID = ""
                                        LineItemTxnID = ""
                                        LineItemTxnType = ""
                                        LineItemTxnDate = ""
                                        LineItemOrigRefNum = ""
                                        LineItemRemAmount = ""
                                        LineItemApplyAmount = ""
                                        LineItemDiscAmt = ""
                                        LineItemDiscAcct = ""

                                        ' A Nothing entry still produces a tempLI row, with every
                                        ' field left empty.
                                        If LineItemRetList IsNot Nothing Then
                                            If BPCRet.TxnID IsNot Nothing Then ParentTxnID = BPCRet.TxnID.GetValue
                                            If LineItemRetList.TxnID IsNot Nothing Then LineItemTxnID = LineItemRetList.TxnID.GetValue
                                            If LineItemRetList.TxnType IsNot Nothing Then LineItemTxnType = LineItemRetList.TxnType.GetAsString
                                            If LineItemRetList.TxnDate IsNot Nothing Then LineItemTxnDate = LineItemRetList.TxnDate.GetValue
                                            If LineItemRetList.RefNumber IsNot Nothing Then LineItemOrigRefNum = LineItemRetList.RefNumber.GetValue
                                            If LineItemRetList.BalanceRemaining IsNot Nothing Then LineItemRemAmount = LineItemRetList.BalanceRemaining.GetAsString
                                            If LineItemRetList.Amount IsNot Nothing Then LineItemApplyAmount = LineItemRetList.Amount.GetAsString
                                            If LineItemRetList.DiscountAmount IsNot Nothing Then LineItemDiscAmt = LineItemRetList.DiscountAmount.GetAsString
                                            If LineItemRetList.DiscountAccountRef IsNot Nothing Then
                                                If LineItemRetList.DiscountAccountRef.FullName IsNot Nothing Then
                                                    LineItemDiscAcct = LineItemRetList.DiscountAccountRef.FullName.GetValue
                                                End If
                                            End If
                                        End If

                                        NewRowLI = Nothing
                                        NewRowLI = resultSet.Tables("tempLI").NewRow

                                        NewRowLI.Item("ParentID") = ParentTxnID
                                        NewRowLI.Item("TxnQBID") = LineItemTxnID
                                        NewRowLI.Item("TxnType") = LineItemTxnType
                                        NewRowLI.Item("TxnDate") = LineItemTxnDate
                                        NewRowLI.Item("RefNumber") = LineItemOrigRefNum
                                        NewRowLI.Item("BalRemaining") = LineItemRemAmount
                                        NewRowLI.Item("Amount") = LineItemApplyAmount
                                        NewRowLI.Item("DiscAmt") = LineItemDiscAmt
                                        NewRowLI.Item("DiscAcct") = LineItemDiscAcct

                                        resultSet.Tables("tempLI").Rows.Add(NewRowLI)

                                    Next
                                End If
                            End If


                            ' Reporting is skipped for a single-record run, where Count is 0.
                            If Count > 0 Then
                                'reporting progress
                                worker.ReportProgress(CInt(Progress), newText)
                            End If

                            'check for cancellation 
                        Else
                            'cancel the operation 
                            IsSyncCancelled = True  'Most likely user initiated.
                        End If
                    Next i


                End If

            End If
        ElseIf RetResponse.StatusSeverity = "Error" Then
            ' Thrown on the worker thread, so it reaches OnWorkComplete as e.Error and QuickBooks'
            ' status message is what the user sees.
            Throw New Exception(RetResponse.StatusMessage)
        End If

        ' On cancellation nothing is inserted: ExportResults keeps its rebuilt columns with no
        ' rows.
        If IsSyncCancelled = False Then
            'do the finalization, dispose of used resources 
            worker.ReportProgress(100, "Status: Finalizing ...")

            'Dispose of variables
            BPCQuery = Nothing

            msgSetRs = Nothing

            ResponseList = Nothing

            RetResponse = Nothing

            Response = Nothing
            BPCRetList = Nothing

            BPCRet = Nothing


            ' ColCount is the last column index, matching the inclusive For loops below.
            Dim ColCount As Integer = resultSet.Tables("temp").Columns.Count - 1
            Dim RowCount As Integer = resultSet.Tables("temp").Rows.Count

            Dim ColCountLI As Integer = resultSet.Tables("tempLI").Columns.Count - 1
            Dim RowCountLI As Integer = resultSet.Tables("tempLI").Rows.Count

            'Clean results for data entry in database
            'Setup regular expression for cleaning fields (for tabs, line feeds, etc.)
            Dim CleanRegex As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            'clean values in the first result table
            For Each objRow As DataRow In resultSet.Tables("temp").Rows
                ' Each non-null value goes through four passes: control characters become ";",
                ' then commas, single quotes and pipes are removed. "A, B's|x<tab>y" becomes "A
                ' Bsx;y". Removing quotes keeps the values from breaking the quoted literals in
                ' the INSERTs below.
                For CleanCnt As Integer = 0 To ColCount
                    If objRow(CleanCnt) IsNot DBNull.Value Then
                        objRow(CleanCnt) = CleanRegex.Replace(CStr(objRow(CleanCnt)), ";")
                        objRow(CleanCnt) = Replace(objRow(CleanCnt).ToString, ",", "")
                        objRow(CleanCnt) = Replace(objRow(CleanCnt).ToString, "'", "")
                        objRow(CleanCnt) = Replace(objRow(CleanCnt).ToString, "|", "")
                    End If
                Next
            Next
            'clean values in the second result table
            If IncludeLineItems = True Then
                For Each objRowLI As DataRow In resultSet.Tables("tempLI").Rows
                    For CleanCnt As Integer = 0 To ColCountLI
                        If objRowLI(CleanCnt) IsNot DBNull.Value Then
                            objRowLI(CleanCnt) = CleanRegex.Replace(CStr(objRowLI(CleanCnt)), ";")
                            objRowLI(CleanCnt) = Replace(objRowLI(CleanCnt).ToString, ",", "")
                            objRowLI(CleanCnt) = Replace(objRowLI(CleanCnt).ToString, "'", "")
                            objRowLI(CleanCnt) = Replace(objRowLI(CleanCnt).ToString, "|", "")
                        End If
                    Next
                Next

            End If

            Dim ColNames As String = ""
            Dim builder As New System.Text.StringBuilder
            ' The column list and each VALUES list walk the same Columns collection, so names and
            ' values stay in the same order.
            For Each objCol As DataColumn In resultSet.Tables("temp").Columns
                builder.Append(objCol.ColumnName.ToString & ",")
            Next
            ColNames = builder.ToString.TrimEnd(","c)

            Dim RowValues As String = ""
            Dim builder2 As System.Text.StringBuilder
            For Each objRow As DataRow In resultSet.Tables("temp").Rows
                RowValues = ""
                builder2 = New System.Text.StringBuilder
                For Each objCol As DataColumn In resultSet.Tables("temp").Columns
                    ' Every value, whatever its column type, is written as a quoted string. DBNull
                    ' turns into ''.
                    builder2.Append("'" & objRow(objCol.ColumnName).ToString & "',")
                Next
                RowValues = builder2.ToString.TrimEnd(","c)
                FieldCheck_comm.CommandText = "INSERT INTO ExportResults (" & ColNames & ") VALUES (" & RowValues & ")"
                FieldCheck_comm.ExecuteNonQuery()
            Next

            ' The same insertion is repeated for line items, using tempLI's column order.
            If IncludeLineItems = True Then
                Dim ColNamesLI As String = ""
                Dim builderLI As New System.Text.StringBuilder
                For Each objCol As DataColumn In resultSet.Tables("tempLI").Columns
                    builderLI.Append(objCol.ColumnName.ToString & ",")
                Next
                ColNamesLI = builderLI.ToString.TrimEnd(","c)

                Dim RowValuesLI As String = ""
                Dim builder2LI As System.Text.StringBuilder
                For Each objRow As DataRow In resultSet.Tables("tempLI").Rows
                    RowValuesLI = ""
                    builder2LI = New System.Text.StringBuilder
                    For Each objCol As DataColumn In resultSet.Tables("tempLI").Columns
                        builder2LI.Append("'" & objRow(objCol.ColumnName).ToString & "',")
                    Next
                    RowValuesLI = builder2LI.ToString.TrimEnd(","c)
                    FieldCheck_comm.CommandText = "INSERT INTO LineItemResults (" & ColNamesLI & ") VALUES (" & RowValuesLI & ")"
                    FieldCheck_comm.ExecuteNonQuery()
                Next
            End If

            'Remove all the excess columns that aren't to be included
            FieldCheck_comm.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader.Close()
            reader = FieldCheck_comm.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    FieldCheck_comm.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    FieldCheck_comm.ExecuteNonQuery()
                End If
            End While


            ' Reports 100 again with the disconnect status. The actual disconnect happens in
            ' DisposeBW, called from OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            'Sync was Cancelled
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Runs after both the finished and the cancelled paths. The reader closed here is the last
        ' one opened by OnWork.
        FieldCheck_comm.Dispose()
        reader.Dispose()
        resultSet.Tables.Clear()
        resultSet.Dispose()

    End Sub

End Module
