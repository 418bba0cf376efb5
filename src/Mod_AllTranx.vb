' Exports every QuickBooks transaction dated within a range picked on the Start form into the
' ExportResults table of a local SQL Server Compact data file, doing the work on a
' BackgroundWorker. InitializeBW reads the form's options, opens a QBFC session and then the
' database connection, and starts the worker only when both succeed; either failure shows a
' message and calls Start.ExportCancelled instead. OnWork rebuilds the result table's columns from
' the Fields table, sends one transaction query, and copies each returned record into an in-memory
' DataTable while reporting progress. It then writes the rows with INSERT statements and drops
' columns not marked as included. OnWorkComplete releases the connection, worker and session
' through DisposeBW and tells the form whether the export completed or was cancelled, with the
' module-level flags, dates, session manager and connection carrying state between these steps and
' threads.
Imports Interop

Module Mod_AllTranx

    ''' <summary>
    ''' Recreated by every successful InitializeBW; AbortBW and the progress reports in OnWork go
    ''' through whichever instance is current.
    ''' </summary>
    Dim worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True from the start of InitializeBW until the worker is created or a connection fails; while
    ''' set, AbortBW does nothing, so a cancel request that arrives before the worker exists is
    ''' ignored.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Each run starts with these flags reset by InitializeBW; the two connection flags decide
    ''' which failure message is shown and whether the worker is started at all.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when a cancellation is seen inside the record loop; OnWorkComplete reads it to
    ''' choose between Start.ExportComplete and Start.ExportCancelled, since OnWork never sets
    ''' e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' When true, OnWork also rebuilds and clears LineItemResults from the LineItemFields
    ''' definitions and builds a second in-memory table for it.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception message of the latest connection failure so it can be appended to the
    ''' message box text.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing
    ''' <summary>
    ''' Key matched against Fields.FieldType and LineItemFields.RecordType to pick which field
    ''' definitions make up the export's columns.
    ''' </summary>
    Private FieldType As String = "All Transactions"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; each match is replaced by a
    ''' semicolon so no stored value spans lines or holds a tab.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Rebuilt by InitializeBW on every run; OnWork appends the single transaction query to it and
    ''' DisposeBW clears its requests.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager lives for the module's lifetime and is reused across exports; its
    ''' session is begun in InitializeBW and ended in DisposeBW or on a failure path.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Opened in InitializeBW on the UI thread, used by OnWork on the worker thread, and closed in
    ''' DisposeBW; a closed connection can be opened again for the next export.
    ''' </summary>
    Private thread_conn As SqlServerCe.SqlCeConnection = New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

#Region "Background Worker"

    ''' <summary>
    ''' Starts an export: resets the per-run flags, captures the form's choices, opens QuickBooks
    ''' first and the database second, and only then creates and runs a fresh worker. Both failure
    ''' branches return the form to its idle state through Start.ExportCancelled.
    ''' </summary>
    Public Sub InitializeBW()

        ' Set initialization status.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The dates are copied here on the UI thread so OnWork never reads form controls from the
        ' worker thread.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        'Initialize Quickbooks object and open connection
        Dim conTypeVal As String = ""
        Dim apnm As String = My.Settings.QBAppName
        Dim country As String = My.Settings.QBRelease 'Get Release based on user selection
        Dim majversnum As Short = My.Settings.QBImplementation 'Get Released version
        Try
            ' The country string and major version come from settings and the minor version is
            ' fixed at 0; a value QBFC rejects throws and lands in the Catch below.
            msgSetRq = SessMgr.CreateMsgSetRequest(country, majversnum, 0)
            SessMgr.OpenConnection("", apnm.ToString)
            ' An empty file path asks QBFC to use the company file already open in QuickBooks, and
            ' omDontCare accepts whatever open mode that file already has.
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True

            ' The failure is persisted in the saved user settings, not just kept for this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try because the session or the connection may never
            ' have been opened, and one failing must not stop the other.
            Try
                SessMgr.EndSession()
            Catch excp As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch excp As Exception
                ' do nothing on purpose
            End Try

        End Try

        'Initialize SQL object and open connection
        If isQBConFailure = False Then
            ' The database is not touched when QuickBooks failed, so at most one of the two
            ' failure messages below is ever shown.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        'Scenario 1: Failures occured (QB or SQL)
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            'Send back to main form as incomplete
            Start.ExportCancelled()

        End If

        If isSQLConFailure Then
            isInitializing = False
            ' QuickBooks did connect in this case, so its session and connection are closed before
            ' the form is sent back.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch excp As Exception
                ' do nothing on purpose
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            'Send back to main form as incomplete
            Start.ExportCancelled()

        End If


        'Scenario 2: No failures occured, proceed with main operation
        If isQBConFailure = False And isSQLConFailure = False Then
            ' A new worker per run means the handlers are attached exactly once to each instance;
            ' the previous one was disposed in DisposeBW.
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared just before RunWorkerAsync so that from here on AbortBW can reach the
            ' worker.
            isInitializing = False
            worker.RunWorkerAsync()
        End If


    End Sub

    ''' <summary>
    ''' Releases everything InitializeBW opened. All steps share one Try, so if an earlier call
    ''' throws, the later ones in the list are skipped without notice.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
            'do nothing on purpose!
        End Try

    End Sub

    ''' <summary>
    ''' Requests cancellation only; OnWork notices it between records, and the export then ends
    ''' through OnWorkComplete with IsSyncCancelled set.
    ''' </summary>
    Public Sub AbortBW()

        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If

    End Sub

    ''' <summary>
    ''' Runs after OnWork ends. An exception thrown in OnWork, including a QuickBooks error status
    ''' or a column name absent from the Fields definitions, arrives here as e.Error; otherwise
    ''' IsSyncCancelled picks which form method is told the outcome.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' On an error the form gets the message box and is then sent back as incomplete.
        If Not (e.Error Is Nothing) Then
            ' Resources are released before the form is notified in both branches, so the
            ' connection and session are already closed when the form regains control.
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If

            If IsSyncCancelled = True Then
                Start.ExportCancelled()

            End If

        End If

    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the thread that owns the Start form and blocks until it
        ' finishes, so the controls are only changed from their own thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Delegate matching ChangeProgressBar's signature, needed to pass it to Control.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub


#End Region

#Region "Module-Specific Worker"

    ''' <summary>
    ''' Runs on the worker thread. It first reshapes the result tables to match the configured field
    ''' lists, then queries QuickBooks once, buffers the results in a DataSet, and writes them out
    ''' only if no cancellation was seen.
    ''' </summary>
    Private Sub OnWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim cmd As New SqlServerCe.SqlCeCommand
        cmd.Connection = thread_conn
        ' Every existing column except RowID is dropped, so the table keeps only its key before
        ' the configured columns are added back below.
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim rdr As SqlServerCe.SqlCeDataReader = cmd.ExecuteReader

        While rdr.Read() = True
            If (rdr.Item(0) IsNot System.DBNull.Value) AndAlso (rdr.Item(0).ToString() <> "RowID") Then
                cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr.Item(0).ToString()
                cmd.ExecuteNonQuery()
            End If
        End While

        rdr.Close()
        ' Each Fields row for this FieldType becomes a column named by FieldName with SQLType as
        ' its type text, so the table's shape follows the Fields table on every run.
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        rdr = cmd.ExecuteReader

        While rdr.Read() = True
            If rdr.Item(0) IsNot System.DBNull.Value Then
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & rdr.Item(0).ToString & " " & rdr.Item(1).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

        rdr.Close()
        ' Rows from the previous export are removed so the table holds only this run's results.
        cmd.CommandText = "DELETE From ExportResults"
        cmd.ExecuteNonQuery()

        'Line items
        If IncludeLineItems = True Then
            ' Same drop, add and clear sequence as above, applied to LineItemResults with its
            ' definitions taken from LineItemFields.
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            rdr = cmd.ExecuteReader

            While rdr.Read() = True
                If (rdr.Item(0) IsNot System.DBNull.Value) AndAlso (rdr.Item(0).ToString() <> "RowID") Then
                    cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & rdr.Item(0).ToString()
                    cmd.ExecuteNonQuery()
                End If
            End While

            rdr.Close()
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr = cmd.ExecuteReader

            While rdr.Read() = True
                If rdr.Item(0) IsNot System.DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & rdr.Item(0).ToString & " " & rdr.Item(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            rdr.Close()
            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()

            'End of line items


        End If

        ' ************ QBFC CODE ************ 
        Dim TransactionQueryRq As QBFC10.ITransactionQuery = Nothing
        Dim TransactionQueryRs As QBFC10.IMsgSetResponse = Nothing
        Dim ResponseList As QBFC10.IResponseList = Nothing
        Dim response As QBFC10.IResponse = Nothing
        Dim respType As QBFC10.IResponseType = Nothing
        Dim TransactionRetList As QBFC10.ITransactionRetList = Nothing
        Dim entity As QBFC10.ITransactionRet = Nothing
        Dim requestID As Integer = 0
        Dim resultCtr As Integer = 0

        ' With roeContinue, a failed request does not stop QuickBooks from processing the rest of
        ' the set; here the set holds just this one query.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        TransactionQueryRq = msgSetRq.AppendTransactionQueryRq
        ' Converting the date to its short string and parsing it back drops the time of day, so a
        ' picker value of 3:45 PM becomes midnight of the same day before it is sent as the range
        ' bound.
        TransactionQueryRq.ORTransactionQuery.TransactionFilter.TransactionDateRangeFilter.ORTransactionDateRangeFilter.TxnDateRange.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        TransactionQueryRq.ORTransactionQuery.TransactionFilter.TransactionDateRangeFilter.ORTransactionDateRangeFilter.TxnDateRange.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        Dim rsNew As New DataSet
        rsNew.Tables.Add("temp")
        rsNew.Tables.Add("tempLI")
        Dim dbrow As DataRow = Nothing
        Dim dbrowLI As DataRow = Nothing

        ' The in-memory table gets one column per configured field, in the order the Fields query
        ' returns them; every column name assigned when filling rows below must be among them or
        ' that assignment throws.
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        rdr = cmd.ExecuteReader

        While rdr.Read() = True
            rsNew.Tables("temp").Columns.Add(rdr.Item(0).ToString)
        End While
        rdr.Close()

        If IncludeLineItems = True Then
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr = cmd.ExecuteReader

            While rdr.Read() = True
                rsNew.Tables("tempLI").Columns.Add(rdr.Item(0).ToString)
            End While
            rdr.Close()

        End If


        ' Declared outside the loop and reset to empty strings for every record, so a field
        ' missing from one transaction never carries over the previous record's value.
        Dim TxnType As String = Nothing
        Dim TxnID As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim EntityFullName As String = Nothing
        Dim AccountFullName As String = Nothing
        Dim TxnDate As String = Nothing
        Dim RefNumber As String = Nothing
        Dim Amount As String = Nothing
        Dim Memo As String = Nothing

        'Execute the TRANSACTION (ALL) query
        TransactionQueryRs = SessMgr.DoRequests(msgSetRq)
        ResponseList = TransactionQueryRs.ResponseList
        response = ResponseList.GetAt(0)
        ' Only the first response is read. An error status raises an error with the QuickBooks
        ' status message. Any other non-zero status or a different response type skips the loop but
        ' still runs the finalize step, so the export reports complete with no rows.
        If response.StatusCode = 0 Then
            respType = response.Type
            If respType.GetValue() = QBFC10.ENResponseType.rtTransactionQueryRs Then
                TransactionRetList = response.Detail
                ' Highest valid index; an empty list gives -1, the loop below is skipped, and no
                ' rows are inserted.
                resultCtr = TransactionRetList.Count - 1
                'If no error occured (statuscode = 0)
                If resultCtr >= 0 Then

                    Dim percentageValue As Double = 0
                    Dim currentStatus As String = ""

                    For requestID = 0 To resultCtr

                        If worker.CancellationPending = False Then
                            ' Worked example: with 5 records resultCtr is 4, so requestID 2 gives
                            ' 2 / 4 * 100 = 50 and the status reads record # 3 of 5. With a single
                            ' record this divides by zero, which is why the report below is
                            ' guarded by resultCtr > 0.
                            percentageValue = (requestID / resultCtr * 100)
                            currentStatus = "Status: Exporting record # " & (requestID + 1).ToString & " of " & (resultCtr + 1).ToString
                            'Initialize values in case no data is found in  QB (for that field)
                            TxnType = ""
                            TxnID = ""
                            TimeCreated = ""
                            TimeModified = ""
                            EntityFullName = ""
                            AccountFullName = ""
                            TxnDate = ""
                            RefNumber = ""
                            Amount = ""
                            Memo = ""


                            entity = TransactionRetList.GetAt(requestID)

                            ' QBFC returns Nothing for optional elements absent from a record, so
                            ' every read is guarded; EntityRef and AccountRef need two checks
                            ' because the reference and its FullName are each optional.
                            If Not entity.TxnType Is Nothing Then
                                TxnType = entity.TxnType.GetAsString()
                            End If
                            If Not entity.TxnID Is Nothing Then TxnID = entity.TxnID.GetValue()
                            If Not entity.TimeCreated Is Nothing Then TimeCreated = entity.TimeCreated.GetValue()
                            If Not entity.TimeModified Is Nothing Then TimeModified = entity.TimeModified.GetValue()
                            If Not entity.EntityRef Is Nothing Then
                                If Not entity.EntityRef.FullName Is Nothing Then
                                    EntityFullName = entity.EntityRef.FullName.GetValue
                                End If
                            End If
                            If Not entity.AccountRef Is Nothing Then
                                If Not entity.AccountRef.FullName Is Nothing Then
                                    AccountFullName = entity.AccountRef.FullName.GetValue
                                End If
                            End If
                            If Not entity.TxnDate Is Nothing Then TxnDate = entity.TxnDate.GetValue()
                            If Not entity.RefNumber Is Nothing Then RefNumber = entity.RefNumber.GetValue()
                            If Not entity.Amount Is Nothing Then Amount = entity.Amount.GetAsString()
                            If Not entity.Memo Is Nothing Then Memo = entity.Memo.GetValue()

                            dbrow = rsNew.Tables("temp").NewRow
                            dbrow("TxnType") = TxnType
                            dbrow("QuickBooksID") = TxnID
                            dbrow("DateCreated") = TimeCreated
                            dbrow("LastModified") = TimeModified
                            dbrow("Entity") = EntityFullName
                            dbrow("Account") = AccountFullName
                            dbrow("TxnDate") = TxnDate
                            dbrow("ReferenceNumber") = RefNumber
                            dbrow("Amount") = Amount
                            dbrow("Memo") = Memo

                            rsNew.Tables("temp").Rows.Add(dbrow)

                            If resultCtr > 0 Then
                                ' ReportProgress takes an Integer, so the Double percentage is
                                ' rounded on the way in.
                                worker.ReportProgress(percentageValue, currentStatus)
                            End If
                        Else
                            ' The loop is not exited; every remaining index lands here and only
                            ' sets the flag again, skipping the record work.
                            IsSyncCancelled = True
                        End If
                    Next

                End If

            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If


        'Finalize & save to database
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            TransactionQueryRq = Nothing
            TransactionQueryRs = Nothing
            ResponseList = Nothing
            response = Nothing
            respType = Nothing
            TransactionRetList = Nothing
            entity = Nothing

            ' Last column index, used as the inclusive upper bound of the cleaning loops below.
            Dim colCtr As Integer = rsNew.Tables("temp").Columns.Count - 1
            Dim rowCtr As Integer = rsNew.Tables("temp").Rows.Count
            Dim colCtrLI As Integer = rsNew.Tables("tempLI").Columns.Count - 1
            Dim rowCtrLI As Integer = rsNew.Tables("tempLI").Rows.Count

            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Each non-null cell is cleaned before the INSERT text is built: control characters
            ' become semicolons, and commas, apostrophes and pipes are removed. Removing
            ' apostrophes keeps a value from ending its quoted literal early.
            For Each r As DataRow In rsNew.Tables("temp").Rows
                For i As Integer = 0 To colCtr
                    If Not r(i) Is System.DBNull.Value Then
                        r(i) = rgx.Replace(r(i), ";")
                        r(i) = Replace(r(i).ToString, ",", "")
                        r(i) = Replace(r(i).ToString, "'", "")
                        r(i) = Replace(r(i).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each r As DataRow In rsNew.Tables("tempLI").Rows
                    For i As Integer = 0 To colCtrLI
                        If Not r(i) Is System.DBNull.Value Then
                            r(i) = rgx.Replace(r(i), ";")
                            r(i) = Replace(r(i).ToString, ",", "")
                            r(i) = Replace(r(i).ToString, "'", "")
                            r(i) = Replace(r(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Generate columns to insert
            Dim SQLCols As String = ""
            Dim sbCols As New System.Text.StringBuilder

            For Each c As DataColumn In rsNew.Tables("temp").Columns
                sbCols.Append(c.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the trailing comma left by the loop, for example
            ' "TxnType,QuickBooksID," becomes "TxnType,QuickBooksID".
            SQLCols = sbCols.ToString.TrimEnd(",")

            For Each r As DataRow In rsNew.Tables("temp").Rows
                Dim SQLRows As String = ""
                Dim sb As New System.Text.StringBuilder
                For Each c As DataColumn In rsNew.Tables("temp").Columns
                    ' Values are listed in the same column order as SQLCols, and every one is sent
                    ' as a quoted string whatever the column's SQLType; an empty field becomes ''.
                    sb.Append("'" & r(c.ColumnName).ToString & "',")
                Next
                SQLRows = sb.ToString.TrimEnd(",")

                'Insert into ExportResults
                cmd.CommandText = "INSERT INTO ExportResults (" & SQLCols & ") VALUES (" & SQLRows & ")"
                cmd.ExecuteNonQuery()
            Next

            If IncludeLineItems = True Then

                'Generate columns to insert into Line Items table
                Dim SQLColsLI As String = ""
                Dim sbColsLI As New System.Text.StringBuilder

                For Each c As DataColumn In rsNew.Tables("tempLI").Columns
                    sbColsLI.Append(c.ColumnName.ToString & ",")
                Next
                SQLColsLI = sbColsLI.ToString.TrimEnd(",")

                For Each r As DataRow In rsNew.Tables("tempLI").Rows
                    Dim SQLRowsLI As String = ""
                    Dim sbLI As New System.Text.StringBuilder
                    For Each c As DataColumn In rsNew.Tables("tempLI").Columns
                        sbLI.Append("'" & r(c.ColumnName).ToString & "',")
                    Next
                    SQLRowsLI = sbLI.ToString.TrimEnd(",")

                    'Insert into LineItemResults
                    cmd.CommandText = "INSERT INTO LineItemResults (" & SQLColsLI & ") VALUES (" & SQLRowsLI & ")"
                    cmd.ExecuteNonQuery()
                Next
            End If

            'Drop columns in ExportResults that are not included
            cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ' All fields are filled and inserted first, and columns marked as not included are
            ' removed only afterwards, so the finished table holds just the included fields.
            rdr = cmd.ExecuteReader

            While rdr.Read() = True
                If rdr.Item(0) IsNot System.DBNull.Value Then

                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr.Item(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            'Send MsSg to form that process was completed
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' In a cancelled run nothing is inserted; the tables keep the empty shape built at the
            ' start of OnWork.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        'Dispose associated variables
        cmd.Dispose()
        ' Only the command, reader and DataSet are released here; the connection stays open until
        ' DisposeBW closes it after the worker completes.
        rdr.Dispose()
        rsNew.Tables.Clear()
        rsNew.Dispose()


    End Sub

#End Region


End Module
