' Exports QuickBooks time-tracking transactions for a chosen date range into the ExportResults
' table of a local SQL Server Compact data file, doing the work on a BackgroundWorker.
' InitializeBW copies the Start form's choices into module fields and opens the QuickBooks session
' and the data file connection, and it starts the worker only when both open. OnWork rebuilds the
' result table's columns from the Fields table and sends a single TimeTrackingQuery. It copies
' each returned transaction into an in-memory DataTable, cleans the values and inserts them one
' row at a time, reporting progress that OnProgressChanged passes to the form. OnWorkComplete then
' calls DisposeBW to release the connection, worker, request set and session, and tells the form
' whether the export finished or was cancelled.
Imports System.ComponentModel
Imports Interop.QBFC10
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Data.SqlServerCe

Module ModTimeTracking
    ''' <summary>
    ''' InitializeBW creates a new worker on every successful start and attaches the three handlers
    ''' to it; AbortBW and OnWork both reach the worker through this field.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' One session manager serves the whole module: InitializeBW opens its connection and session,
    ''' OnWork sends the request through it, and DisposeBW or the failure paths end it.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' InitializeBW opens this connection, OnWork runs every command on it from the worker thread,
    ''' and DisposeBW closes it.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <password>")
    ''' <summary>
    ''' InitializeBW creates the request set and OnWork appends the query to it; DisposeBW clears
    ''' its requests.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' True while InitializeBW is still setting up, so that AbortBW does not try to cancel a worker
    ''' that has not been started.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue; InitializeBW sets the real range
    ''' from the form before the worker runs.
    ''' </summary>
    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing
    ''' <summary>
    ''' Used as a filter literal in every query against Fields and LineItemFields, so it picks which
    ''' field definitions shape the result tables.
    ''' </summary>
    Private FieldType As String = "Time Tracking"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab characters; OnWork replaces each
    ''' match with a semicolon so a cleaned value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    Public Sub InitializeBW()
        ' All flags are reset on every call because the module keeps them from the previous
        ' export.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The dates and options are read here on the UI thread, so the worker later uses only
        ' these module copies.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        'establish connection to QB
        Dim QBCompanyFile As String = ""
        Dim QBAppName As String = My.Settings.QBAppName
        Dim QBRelease As String = My.Settings.QBRelease
        Dim QBImplementation As Int16 = My.Settings.QBImplementation
        Try
            ' The request set is built before the connection opens; any exception in these three
            ' calls sends control to the same failure handling.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBRelease, QBImplementation, 0)
            SessMgr.OpenConnection("", QBAppName.ToString)
            ' An empty file path asks QuickBooks for the company file that is open at the moment,
            ' and omDontCare accepts either single-user or multi-user mode.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Recording the failed connection in saved settings keeps the flag across restarts.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try, so closing the connection is still attempted when
            ' ending the session throws, which can happen if the session never began.
            Try
                SessMgr.EndSession()
            Catch exp As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exp As Exception
            End Try
        End Try
        'connect to the datafile
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If
        'error-handling code that prevents the backgroundworker from running if there is a QB or SQL connection issues
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' The QuickBooks session is already open at this point, so it is ended here before the
        ' user is told and the form is reset.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exp As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' The worker is created and started only when both connections succeeded; isInitializing
        ' is cleared just before RunWorkerAsync so AbortBW can cancel from then on.
        If isQBConFailure = False And isSQLConFailure = False Then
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
    ''' A single Try wraps every step, so an exception from any step silently skips all the steps
    ''' after it.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            ' Clearing the appended requests empties the module-level request set, so a later
            ' DoRequests on it would not send this query again.
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' While InitializeBW is still running the worker may not exist or be started yet, so the call
    ''' does nothing; otherwise it only sets CancellationPending, which OnWork checks for each
    ''' record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Return
        Else
            worker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' In both branches DisposeBW runs before any dialog or form call. After an error, the message
    ''' is shown and ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' IsSyncCancelled is set only by the record loop in OnWork, so a run that ended
            ' normally, or with a warning status, reports completion.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the Start form's thread and waits for it; UserState
        ' carries the status text that goes into the label.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The value must be within the progress bar's Minimum and Maximum; OnWork only reports
        ' values between 0 and 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim thread_cmd As SqlCeCommand = New SqlCeCommand
        thread_cmd.Connection = thread_conn
        ' Every column of ExportResults except RowID is dropped, so the table's layout is rebuilt
        ' from scratch on each run.
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim thread_dr As SqlCeDataReader = thread_cmd.ExecuteReader
        While thread_dr.Read
            If Not thread_dr(0) Is DBNull.Value Then
                If thread_dr(0).ToString <> "RowID" Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_dr(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While
        ' Each field defined for this FieldType is added back as a column using the SQL type
        ' stored next to it in Fields.
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_dr.Dispose()
        thread_dr = thread_cmd.ExecuteReader
        While thread_dr.Read
            If Not thread_dr(0) Is DBNull.Value Then
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_dr(0).ToString & " " & thread_dr(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While
        ' Old rows from the previous export are removed before new ones are inserted.
        thread_cmd.CommandText = "DELETE From ExportResults"
        thread_cmd.ExecuteNonQuery()
        ' The same drop, rebuild and clear steps are applied to LineItemResults, but only when the
        ' line-item option was chosen.
        If IncludeLineItems = True Then
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_dr.Dispose()
            thread_dr = thread_cmd.ExecuteReader
            While thread_dr.Read
                If Not thread_dr(0) Is DBNull.Value Then
                    If thread_dr(0).ToString <> "RowID" Then
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_dr(0).ToString
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While
            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_dr.Dispose()
            thread_dr = thread_cmd.ExecuteReader
            While thread_dr.Read
                If Not thread_dr(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_dr(0).ToString & " " & thread_dr(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While
            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()
        End If

        'query build
        Dim Query As ITimeTrackingQuery = Nothing
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim rsList As IResponseList = Nothing
        Dim rs As IResponse = Nothing
        Dim rsType As IResponseType = Nothing
        Dim timetrackRetList As ITimeTrackingRetList = Nothing
        Dim timetrackRet As ITimeTrackingRet = Nothing
        Dim rsCount As Integer = 0
        Dim i As Integer = 0
        Dim retCount As Integer = 0
        Dim message As String = Nothing
        ' With roeContinue QuickBooks goes on with later requests after an error; this set carries
        ' just the one query.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        Query = msgSetRq.AppendTimeTrackingQueryRq
        'maxreturned not used in this query
        'begin request by date if necessary
        Query.ORTimeTrackingTxnQuery.TimeTrackingTxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        Query.ORTimeTrackingTxnQuery.TimeTrackingTxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))
        'begin preparation of results table.  this is done by adding the enabled fields to the temp table which is in a dataset and is used 
        'to build the strings that will be used to insert the results into SQL
        Dim exportDS As DataSet = New DataSet

        ' temp holds the header records, and tempLI holds line items when that option is on; their
        ' columns come from the same field lists used for the SQL tables, so each DataTable
        ' matches its table.
        exportDS.Tables.Add("temp")
        exportDS.Tables.Add("tempLI")

        Dim row As DataRow = Nothing
        Dim rowLI As DataRow = Nothing
        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_dr.Dispose()
        thread_dr = thread_cmd.ExecuteReader
        While thread_dr.Read
            ' The names added here must include every name assigned in the record loop below, such
            ' as QuickbooksID and Duration_Hours, or the row assignment throws.
            exportDS.Tables("temp").Columns.Add(thread_dr(0).ToString)

        End While

        If IncludeLineItems = True Then
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_dr.Dispose()
            thread_dr = thread_cmd.ExecuteReader
            While thread_dr.Read
                exportDS.Tables("tempLI").Columns.Add(thread_dr(0).ToString)
            End While
        End If


        'initialize all of the variables
        Dim QuickbooksID As String = Nothing
        Dim LastModified As String = Nothing
        Dim DateCreated As String = Nothing
        Dim TxnNumber As String = Nothing
        Dim TxnDate As String = Nothing
        Dim EntityOrEmployee As String = Nothing
        Dim CustomerOrJob As String = Nothing
        Dim ServiceItem As String = Nothing
        Dim Duration_Hours As String = Nothing
        Dim Duration_Minutes As String = Nothing
        Dim Duration_Seconds As String = Nothing
        Dim Duration_IsNegative As String = Nothing
        Dim ClassName As String = Nothing
        Dim PayrollItem As String = Nothing
        Dim Notes As String = Nothing
        Dim Billable As String = Nothing
        Dim IsBillable As String = Nothing
        Dim IsBilled As String = Nothing
        Dim DurHr As Integer = 0
        Dim DurMn As Integer = 0
        Dim DurSec As Integer = 0
        Dim isNeg As Boolean = False
        Dim rowCount As Integer = 0
        Dim colCount As Integer = 0
        Dim rowCountLI As Integer = 0
        Dim colCountLI As Integer = 0


            ' DoRequests sends the whole request set and waits for QuickBooks to answer; an
            ' exception here ends the worker and reaches OnWorkComplete as e.Error.
            msgSetRs = SessMgr.DoRequests(msgSetRq)

            rsList = msgSetRs.ResponseList
            rs = rsList.GetAt(0)
            'Each item in the response list represents a response to a specific request; but since we only sent a single request
            'we should receive a response list of only one response
            'The response includes a status code, a status message, and a status severity
            'The detail contains the record list of returned objects (a return list)
            '        Return list          StatusCode
            'Success Yes                          0
            'Error       No Non-zero error code specific to error encountered
            'Warning  Yes Non-zero warning code specific to the warning encountered
            If rs.StatusCode = 0 Then
                'At this point the request was successfully processed
                rsType = rs.Type
                If rsType.GetValue = ENResponseType.rtTimeTrackingQueryRs Then
                    'Check to make sure that we've received a return list: 
                    timetrackRetList = rs.Detail
                    ' rsCount holds the last index and not the count. With three returned records
                    ' it is 2, the loop runs for i = 0, 1 and 2, and the status shows "of 3".
                    rsCount = timetrackRetList.Count - 1
                    If rsCount + 1 > 0 Then
                        'This will tell us how many objects are returned.
                        'enter counter for status bar
                        Dim statusCount As Double = 0
                        Dim curStatus As String = ""
                        For i = 0 To rsCount

                            ' Once cancellation is pending, each remaining pass only sets the flag
                            ' and builds no row, so the loop runs to its end with nothing more
                            ' added.
                            If worker.CancellationPending Then
                                IsSyncCancelled = True
                            Else

                                'we can then take our results and perform a loop on them
                                statusCount = ((i / rsCount) * 100)
                                curStatus = "Status: Exporting record # " & (i + 1).ToString & " of " & (rsCount + 1).ToString
                                ' Every field is reset for each record, so a value missing from
                                ' one transaction never carries over from the one before.
                                QuickbooksID = ""
                                LastModified = ""
                                DateCreated = ""
                                TxnNumber = ""
                                TxnDate = ""
                                EntityOrEmployee = ""
                                CustomerOrJob = ""
                                ServiceItem = ""
                                Duration_Hours = "0"
                                Duration_Minutes = "0"
                                Duration_Seconds = "0"
                                Duration_IsNegative = "FALSE"
                                ClassName = ""
                                PayrollItem = ""
                                Notes = ""
                                Billable = ""
                                IsBillable = ""
                                IsBilled = ""
                                DurHr = 0
                                DurMn = 0
                                DurSec = 0
                                isNeg = False
                                ' Each optional part of the transaction is read only when
                                ' QuickBooks returned it, and a missing part leaves the empty
                                ' default set above.
                                timetrackRet = timetrackRetList.GetAt(i)
                                If Not timetrackRet.TxnID Is Nothing Then QuickbooksID = timetrackRet.TxnID.GetValue
                                If Not timetrackRet.TimeCreated Is Nothing Then DateCreated = timetrackRet.TimeCreated.GetValue
                                If Not timetrackRet.TimeModified Is Nothing Then LastModified = timetrackRet.TimeModified.GetValue
                                If Not timetrackRet.TxnNumber Is Nothing Then TxnNumber = timetrackRet.TxnNumber.GetValue
                                If Not timetrackRet.TxnDate Is Nothing Then TxnDate = timetrackRet.TxnDate.GetValue
                                If Not timetrackRet.EntityRef Is Nothing Then
                                    If Not timetrackRet.EntityRef.FullName Is Nothing Then
                                        EntityOrEmployee = timetrackRet.EntityRef.FullName.GetValue
                                    End If
                                End If
                                If Not timetrackRet.CustomerRef Is Nothing Then
                                    If Not timetrackRet.CustomerRef.FullName Is Nothing Then
                                        CustomerOrJob = timetrackRet.CustomerRef.FullName.GetValue
                                    End If
                                End If
                                If Not timetrackRet.ItemServiceRef Is Nothing Then
                                    If Not timetrackRet.ItemServiceRef.FullName Is Nothing Then
                                        ServiceItem = timetrackRet.ItemServiceRef.FullName.GetValue
                                    End If
                                End If
                                If Not timetrackRet.Duration Is Nothing Then
                                    ' GetValue fills hours, minutes, seconds and the sign through
                                    ' its ByRef arguments. When Duration is absent, the strings
                                    ' stay "0" and "FALSE".
                                    timetrackRet.Duration.GetValue(DurHr, DurMn, DurSec, isNeg)
                                    If IsNumeric(DurHr = -1) = True Then
                                        Duration_Hours = DurHr.ToString
                                    End If
                                    If IsNumeric(DurMn = -1) = True Then
                                        Duration_Minutes = DurMn.ToString
                                    End If
                                    If IsNumeric(DurSec = -1) = True Then
                                        Duration_Seconds = DurSec.ToString
                                    End If
                                    If isNeg = True Then
                                        Duration_IsNegative = "TRUE"
                                    End If
                                End If

                                If Not timetrackRet.ClassRef Is Nothing Then
                                    If Not timetrackRet.ClassRef.FullName Is Nothing Then
                                        ClassName = timetrackRet.ClassRef.FullName.GetValue
                                    End If
                                End If
                                If Not timetrackRet.PayrollItemWageRef Is Nothing Then
                                    If Not timetrackRet.PayrollItemWageRef.FullName Is Nothing Then
                                        PayrollItem = timetrackRet.PayrollItemWageRef.FullName.GetValue
                                    End If
                                End If
                                If Not timetrackRet.Notes Is Nothing Then Notes = timetrackRet.Notes.GetValue
                                ' BillableStatus is stored by its enum name through GetAsString,
                                ' while IsBillable and IsBilled are stored as the text form of
                                ' their Boolean values.
                                If Not timetrackRet.BillableStatus Is Nothing Then Billable = timetrackRet.BillableStatus.GetAsString
                                If Not timetrackRet.IsBillable Is Nothing Then IsBillable = timetrackRet.IsBillable.GetValue
                                If Not timetrackRet.IsBilled Is Nothing Then IsBilled = timetrackRet.IsBilled.GetValue

                                row = exportDS.Tables("temp").NewRow
                                row("QuickbooksID") = QuickbooksID
                                row("DateCreated") = DateCreated
                                row("LastModified") = LastModified
                                row("TxnNumber") = TxnNumber
                                row("TxnDate") = TxnDate
                                row("EntityOrEmployee") = EntityOrEmployee
                                row("CustomerOrJob") = CustomerOrJob
                                row("ServiceItem") = ServiceItem
                                row("Duration_Hours") = Duration_Hours
                                row("Duration_Minutes") = Duration_Minutes
                                row("Duration_Seconds") = Duration_Seconds
                                row("Duration_IsNegative") = Duration_IsNegative
                                row("Class") = ClassName
                                row("PayrollItem") = PayrollItem
                                row("Notes") = Notes
                                row("BillableStatus") = Billable
                                row("IsBillable") = IsBillable
                                row("IsBilled") = IsBilled

                                exportDS.Tables("temp").Rows.Add(row)


                                ' With a single record rsCount is 0 and i/rsCount would be 0/0, so
                                ' progress is reported only when there is more than one record.
                                If rsCount > 0 Then
                                    worker.ReportProgress(statusCount, curStatus)
                                End If

                            End If

                        Next


                    End If
                End If

            ElseIf rs.StatusSeverity = "Error" Then
                Throw New Exception(rs.StatusMessage)
            End If
            'begin the insertion process unless the cancel button was pressed
            'by this time the temp dataset should be populated and ready to go.  the next step is to prepare the strings that will be sent to SQL
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            'close connections to QB
            Query = Nothing
            msgSetRs = Nothing
            rsList = Nothing
            rs = Nothing
            rsType = Nothing
            timetrackRetList = Nothing
            timetrackRet = Nothing
                ' rowCount holds the last column index of temp and is used as the upper bound of
                ' the column loop below; colCount holds the row count.
                rowCount = exportDS.Tables("temp").Columns.Count - 1
                colCount = exportDS.Tables("temp").Rows.Count
                rowCountLI = exportDS.Tables("tempLI").Columns.Count - 1
                colCountLI = exportDS.Tables("tempLI").Rows.Count


            'compile regular expression object
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            'loop thru datarows and perform regex on all values
            For Each dataR As DataRow In exportDS.Tables("temp").Rows
                For dc As Integer = 0 To rowCount
                    If Not dataR(dc) Is DBNull.Value Then
                        ' After line breaks and tabs become semicolons, commas, apostrophes and
                        ' pipes are removed. Removing apostrophes keeps each value from closing
                        ' its quoted literal early in the INSERT built below; for example "O'Neil,
                        ' Pat" becomes "ONeil Pat".
                        dataR(dc) = rgx.Replace(dataR(dc), ";")
                        dataR(dc) = Replace(dataR(dc).ToString, ",", "")
                        dataR(dc) = Replace(dataR(dc).ToString, "'", "")
                        dataR(dc) = Replace(dataR(dc).ToString, "|", "")
                    End If
                Next
            Next
            ' The same cleaning is applied to tempLI rows when line items are included.
            If IncludeLineItems = True Then
                For Each dataR As DataRow In exportDS.Tables("tempLI").Rows
                    For dc As Integer = 0 To rowCountLI
                        If Not dataR(dc) Is DBNull.Value Then
                            dataR(dc) = rgx.Replace(dataR(dc), ";")
                            dataR(dc) = Replace(dataR(dc).ToString, ",", "")
                            dataR(dc) = Replace(dataR(dc).ToString, "'", "")
                            dataR(dc) = Replace(dataR(dc).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim colStr As String = ""
            Dim mysbr As StringBuilder = New StringBuilder
            For Each column As DataColumn In exportDS.Tables("temp").Columns
                mysbr.Append(column.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the trailing comma, so columns A and B give "A,B".
            colStr = mysbr.ToString.TrimEnd(",")
            For Each RW As DataRow In exportDS.Tables("temp").Rows
                Dim RwStr As String = ""
                Dim mysbr2 As StringBuilder = New StringBuilder
                For Each column As DataColumn In exportDS.Tables("temp").Columns
                    ' Every value, including the numeric duration parts, goes into the statement
                    ' as a quoted text literal, so one row gives something like VALUES
                    ' ('80-123','2','30').
                    mysbr2.Append("'" & RW(column.ColumnName).ToString & "',")
                Next
                RwStr = mysbr2.ToString.TrimEnd(",")
                thread_cmd.CommandText = "INSERT INTO ExportResults (" & colStr & ") VALUES (" & RwStr & ")"
                thread_cmd.ExecuteNonQuery()
            Next
            If IncludeLineItems = True Then
                Dim colStr2 As String = ""
                Dim mysbr3 As StringBuilder = New StringBuilder
                For Each column As DataColumn In exportDS.Tables("tempLI").Columns
                    mysbr3.Append(column.ColumnName.ToString & ",")
                Next
                colStr2 = mysbr3.ToString.TrimEnd(",")
                For Each RW As DataRow In exportDS.Tables("tempLI").Rows
                    Dim RwStr As String = ""
                    Dim mysbr4 As StringBuilder = New StringBuilder
                    For Each column As DataColumn In exportDS.Tables("tempLI").Columns
                        mysbr4.Append("'" & RW(column.ColumnName).ToString & "',")
                    Next
                    RwStr = mysbr4.ToString.TrimEnd(",")
                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & colStr2 & ") VALUES (" & RwStr & ")"
                    thread_cmd.ExecuteNonQuery()
                Next
            End If
            ' The fields marked as not included are dropped only after the insert, so every column
            ' is filled first and ExportResults keeps just the included fields.
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            thread_dr.Dispose()
            thread_dr = thread_cmd.ExecuteReader
            While thread_dr.Read
                If Not thread_dr(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_dr(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While
            ' The QuickBooks session is actually ended later, when OnWorkComplete calls DisposeBW.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' After a cancel, no rows are inserted and ExportResults is left with its rebuilt
            ' columns and no rows.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Only the command, reader and DataSet are released here; the connection stays open until
        ' DisposeBW closes it.
        thread_cmd.Dispose()
        thread_dr.Dispose()
        exportDS.Tables.Clear()
        exportDS.Dispose()
    End Sub
End Module
