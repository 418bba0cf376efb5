' Exports to-do records, both active and inactive, from a QBFC session into the ExportResults
' table of a local SQL Server Compact file, on a BackgroundWorker that reports progress to the
' Start form. InitializeBW opens the QBFC session and the database connection on the calling
' thread and starts OnWork only when both succeed. OnWorkComplete then runs DisposeBW and tells
' Start whether the export completed or was cancelled. OnWork rebuilds the result table columns
' from the Fields metadata, stages the queried records in an in-memory DataSet, strips separator
' characters and inserts the rows. The flags, session manager, request set and connection are
' module-level state shared by all of these steps, so InitializeBW must run first.
Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Text
Module ModToDoList

#Region "Variable Declarations"
    ''' <summary>
    ''' Matches ChangeProgressBar so that Start.Invoke can run it with the percentage and status
    ''' text as its arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Created anew on every successful InitializeBW. It stays Nothing until the first successful
    ''' start.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is connecting. AbortBW checks it so a cancel request made before the
    ''' worker exists is ignored.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation. OnWorkComplete reads this flag, not
    ''' e.Cancelled, to pick between the complete and cancelled outcomes, because OnWork never sets
    ''' e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing
    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing
    ''' <summary>
    ''' Key that selects this export's rows in Fields (by FieldType) and in LineItemFields (by
    ''' RecordType). It is spliced into every metadata query.
    ''' </summary>
    Private FieldType As String = "To Do List"
    ''' <summary>
    ''' Matches one newline, carriage return, tab or vertical tab character. Each match is later
    ''' replaced by a semicolon.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Rebuilt by InitializeBW for each run and cleared by DisposeBW. OnWork appends exactly one
    ''' to-do query to it.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' A single session manager reused across runs. Each run opens a connection and begins a
    ''' session, and DisposeBW or a failure path ends and closes them.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' |DataDirectory| is resolved by ADO.NET to the application's data directory. The connection
    ''' is opened in InitializeBW and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
#End Region

#Region "Background Worker Procedures"
    ''' <summary>
    ''' Resets every run flag, connects to the QBFC session and then to the database, and launches
    ''' the worker only if both connections succeed. It reads Start controls, so it must be called
    ''' on the UI thread.
    ''' </summary>
    Public Sub InitializeBW()
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The dates are copied into fields so the worker thread never touches the form controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True

        Dim AppName As String
        Dim qbXMLVersion As String
        Dim qbXMLMajorVer As Short

        'SET VALUES FOR QB CONNECTIVITY
        AppName = My.Settings.QBAppName
        qbXMLVersion = My.Settings.QBRelease
        qbXMLMajorVer = CShort(My.Settings.QBImplementation)

        'CONNECT TO QB AND CATCH ANY CONNECTION ERRORS
        Try
            ' The request set is created before the connection is opened. A throw from any of the
            ' three calls lands in the same handler.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbXMLVersion, qbXMLMajorVer, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The saved setting records the failed connection. Persisting it right away keeps it
            ' even if the application exits afterwards.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try, so a failing EndSession (for example when no
            ' session was begun) does not skip CloseConnection.
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try
        ' The database is opened only after the QBFC session is up. A database failure then ends
        ' the session that was just begun.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch CEx As Exception
                conFailMsg = CEx.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch
                End Try
            End Try
        End If

        ' At most one of the two failure flags can be set, because the database open is skipped
        ' after a QBFC failure. Each path shows its details and hands control back to Start.
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isQBConFailure = False And isSQLConFailure = False Then
            ' Handlers are attached to a fresh worker each time, so a run never fires handlers
            ' twice from an earlier worker.
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared before RunWorkerAsync so that AbortBW can cancel as soon as the worker is
            ' running.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Releases the run's resources in order: database connection, worker, queued requests,
    ''' session, QBFC connection. All steps share one Try, so an exception stops the remaining steps
    ''' without any report.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Only signals cancellation. OnWork polls CancellationPending inside its record loop, so the
    ''' effect shows up between records.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' Raised after OnWork returns. An exception thrown in OnWork, such as a QBFC error status or a
    ''' failed SQL statement, arrives here as e.Error and is shown in a message box.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If Not IsSyncCancelled Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' ProgressPercentage and UserState come from worker.ReportProgress in OnWork. Invoke runs
        ' ChangeProgressBar on the thread that owns Start.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
#End Region

#Region "BACKGROUND WORKER CODE"
    ''' <summary>
    ''' Runs on the worker thread. It resets the result tables, runs one to-do query, stages the
    ''' results, then writes them unless the run was cancelled.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim thread_cmd As SqlCeCommand = New SqlCeCommand
        thread_cmd.Connection = thread_conn
        ' Remove export results table for previous sync job
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim thread_reader As SqlCeDataReader = thread_cmd.ExecuteReader
        While thread_reader.Read
            If Not thread_reader.Item(0) Is DBNull.Value Then
                If thread_reader.Item(0).ToString <> "RowID" Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While

        '********************************************************************************

        ' Add export results table for current sync job
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_reader.Close()
        ' Re-adds one column per Fields row, using FieldName as the column name and SQLType as its
        ' type, so the table schema follows the metadata on each run.
        thread_reader = thread_cmd.ExecuteReader
        While thread_reader.Read
            If Not thread_reader.Item(0) Is DBNull.Value Then
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While

        '********************************************************************************

        ' Delete all the data from the last run if it hadn't been done yet.
        thread_cmd.CommandText = "DELETE From ExportResults"
        ' Clears rows left behind by any earlier run before this run's rows are inserted.
        thread_cmd.ExecuteNonQuery()

        '********************************************************************************

        If IncludeLineItems Then
            ' Remove export results table for previous sync job
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_reader.Close()
            ' LineItemResults gets the same drop, rebuild and clear sequence, driven by
            ' LineItemFields, and only when line items were selected.
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If Not thread_reader.Item(0) Is DBNull.Value Then
                    If thread_reader.Item(0).ToString <> "RowID" Then
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_reader.Item(0).ToString
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            '********************************************************************************

            ' Add export results table for current sync job
            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader.Close()
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If Not thread_reader.Item(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            '********************************************************************************

            ' Delete all the data from the last run if it hadn't been done yet.
            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()
        End If

        Dim ToDoQuery As IToDoQuery = Nothing

        '********************************************************************************
        'DECLARE ALL VARIABLES FOR QB REQUEST
        Dim msgSetResponse As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim ToDoRetList As IToDoRetList = Nothing
        Dim ToDoRet As IToDoRet = Nothing
        Dim cnt As Integer = 0
        Dim cnt2 As Integer = 0

        '********************************************************************************
        ' Set the request processor to continue on errors.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        ' Create ToDoQueryRq object
        ToDoQuery = msgSetRq.AppendToDoQueryRq
        ' asAll returns both active and inactive to-dos. No other filter is set, so every to-do in
        ' the session is queried.
        ToDoQuery.ORToDoListQuery.ToDoListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        ' Staging tables. temp gets one column per Fields row for this FieldType, with default
        ' column types, so every value written here is converted to a string.
        Dim objDS As DataSet = New DataSet
        objDS.Tables.Add("temp")
        objDS.Tables.Add("tempLI")
        Dim objDR As DataRow = Nothing
        Dim objDRLI As DataRow = Nothing

        ' Add all columns for ExportResultsTable
        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_reader.Close()
        thread_reader = thread_cmd.ExecuteReader
        While thread_reader.Read
            objDS.Tables("temp").Columns.Add(thread_reader.Item(0).ToString)
        End While

        If IncludeLineItems Then
            ' Add all columns for LineItemsResultsTable
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader.Close()
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                objDS.Tables("tempLI").Columns.Add(thread_reader.Item(0).ToString)
            End While
        End If

        Dim ListID As String = Nothing, IsActive As String = Nothing
        Dim TimeCreated As String = Nothing, TimeModified As String = Nothing
        Dim Notes As String = Nothing, IsDone As String = Nothing
        Dim ReminderDate As String = Nothing
        Dim percent As Double, curStat As String

        ' Submit the request and get the response.
        msgSetResponse = SessMgr.DoRequests(msgSetRq)
        ' Only one request was appended, so the first response is the to-do query's.
        responseList = msgSetResponse.ResponseList
        response = responseList.GetAt(0)

        ' An error status ends the run with its message. Any other nonzero status or an unexpected
        ' response type leaves temp empty. Finalizing still runs and writes no rows, with no
        ' message.
        If response.StatusCode = 0 Then
            responseType = response.Type
            If responseType.GetValue = ENResponseType.rtToDoQueryRs Then
                ToDoRetList = response.Detail
                ' cnt is the last index, not the count. With 0 records it is -1 and the loop is
                ' skipped.
                cnt = ToDoRetList.Count - 1
                If cnt + 1 > 0 Then
                    percent = 0
                    curStat = ""
                    For cnt2 = 0 To cnt
                        ' Once cancellation is pending, each remaining iteration only sets the
                        ' flag, so no further rows are staged.
                        If Not worker.CancellationPending Then
                            ' Integer / gives a Double here. For example, with 5 records cnt = 4
                            ' and record index 2 gives 2 / 4 * 100 = 50.
                            percent = (cnt2 / cnt) * 100
                            curStat = "Status: Exporting record # " & (cnt2 + 1).ToString & " of " & (cnt + 1).ToString
                            ' Fields are reset to empty strings so a value missing from one record
                            ' does not carry over from the previous one.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            Notes = ""
                            IsDone = ""
                            ReminderDate = ""
                            ToDoRet = ToDoRetList.GetAt(cnt2)
                            If Not [ToDoRet].ListID Is Nothing Then ListID = [ToDoRet].ListID.GetValue
                            If Not [ToDoRet].IsActive Is Nothing Then IsActive = [ToDoRet].IsActive.GetValue
                            If Not [ToDoRet].TimeCreated Is Nothing Then TimeCreated = [ToDoRet].TimeCreated.GetValue
                            If Not [ToDoRet].TimeModified Is Nothing Then TimeModified = [ToDoRet].TimeModified.GetValue
                            If Not [ToDoRet].Notes Is Nothing Then Notes = [ToDoRet].Notes.GetValue
                            If Not [ToDoRet].IsDone Is Nothing Then IsDone = [ToDoRet].IsDone.GetValue
                            If Not [ToDoRet].ReminderDate Is Nothing Then ReminderDate = [ToDoRet].ReminderDate.GetValue
                            ' These seven names must exist among the Fields rows for this
                            ' FieldType. Otherwise the row indexer throws, and the run ends
                            ' through e.Error.
                            objDR = objDS.Tables("temp").NewRow
                            objDR("QuickbooksID") = ListID
                            objDR("IsActive") = IsActive
                            objDR("DateCreated") = TimeCreated
                            objDR("LastModified") = TimeModified
                            objDR("Notes") = Notes
                            objDR("IsDone") = IsDone
                            objDR("ReminderDate") = ReminderDate
                            objDS.Tables("temp").Rows.Add(objDR)
                            ' With a single record cnt is 0, so no per-record progress is
                            ' reported. The finalizing report then moves the bar to 100.
                            If cnt > 0 Then worker.ReportProgress(percent, curStat)

                        Else

                            IsSyncCancelled = True

                        End If

                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' Only an error severity aborts. The exception reaches OnWorkComplete as e.Error.
            Throw New Exception(response.StatusMessage)
        End If

        ' Finalizing runs only when the loop saw no cancellation. It writes everything staged in
        ' temp, including zero rows if the response had no records.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ToDoQuery = Nothing
            msgSetResponse = Nothing : responseList = Nothing : response = Nothing : responseType = Nothing : ToDoRetList = Nothing : ToDoRet = Nothing
            ' Last column index, used as an inclusive loop bound.
            Dim itmRtnCnt As Integer = objDS.Tables("temp").Columns.Count - 1
            Dim itmRowCnt As Integer = objDS.Tables("temp").Rows.Count

            Dim itmLIRtnCnt As Integer = objDS.Tables("tempLI").Columns.Count - 1
            Dim itmLIRowCnt As Integer = objDS.Tables("tempLI").Rows.Count

            ' Created once and reused for every cell of both staging tables.
            Dim rgx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each itmRtnRow As DataRow In objDS.Tables("temp").Rows
                For itmRtnIndex As Integer = 0 To itmRtnCnt
                    If Not itmRtnRow(itmRtnIndex) Is DBNull.Value Then
                        ' Values end up inside single-quoted SQL literals and are joined with
                        ' commas. For example, "Call back,<CR><LF>re: 'Q3'" first becomes "Call
                        ' back,;;re: 'Q3'" and then "Call back;;re: Q3".
                        itmRtnRow(itmRtnIndex) = rgx.Replace(itmRtnRow(itmRtnIndex), ";")
                        itmRtnRow(itmRtnIndex) = Replace(itmRtnRow(itmRtnIndex).ToString, ",", "")
                        itmRtnRow(itmRtnIndex) = Replace(itmRtnRow(itmRtnIndex).ToString, "'", "")
                        itmRtnRow(itmRtnIndex) = Replace(itmRtnRow(itmRtnIndex).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems Then
                For Each itmLIRtnRow As DataRow In objDS.Tables("tempLI").Rows
                    For itmLIRtnIndex As Integer = 0 To itmLIRtnCnt
                        If Not itmLIRtnRow(itmLIRtnIndex) Is DBNull.Value Then
                            itmLIRtnRow(itmLIRtnIndex) = rgx.Replace(itmLIRtnRow(itmLIRtnIndex), ";")
                            itmLIRtnRow(itmLIRtnIndex) = Replace(itmLIRtnRow(itmLIRtnIndex).ToString, ",", "")
                            itmLIRtnRow(itmLIRtnIndex) = Replace(itmLIRtnRow(itmLIRtnIndex).ToString, "'", "")
                            itmLIRtnRow(itmLIRtnIndex) = Replace(itmLIRtnRow(itmLIRtnIndex).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim strCols As String = ""
            Dim bldCols As StringBuilder = New StringBuilder
            For Each itmRtnCol As DataColumn In objDS.Tables("temp").Columns
                ' The column list is taken from temp itself, so it matches ExportResults as
                ' rebuilt from the same Fields rows.
                bldCols.Append(itmRtnCol.ColumnName.ToString & ",")
            Next
            strCols = bldCols.ToString.TrimEnd(","c)
            For Each itmRtnRow As DataRow In objDS.Tables("temp").Rows
                Dim strVal As String = ""
                Dim bldVals As StringBuilder = New StringBuilder
                For Each itmRtnCol As DataColumn In objDS.Tables("temp").Columns
                    ' Every value is written as a quoted string literal whatever the column's
                    ' SQLType. The database converts it to the column type, or the insert fails.
                    bldVals.Append("'" & itmRtnRow(itmRtnCol.ColumnName).ToString & "',")
                Next
                strVal = bldVals.ToString.TrimEnd(","c)
                ' One INSERT per staged row, in the order the records came back from the query.
                thread_cmd.CommandText = "INSERT INTO ExportResults (" & strCols & ") VALUES (" & strVal & ")"
                thread_cmd.ExecuteNonQuery()
            Next

            If IncludeLineItems Then
                Dim strLICols As String = ""
                Dim bldLICols As StringBuilder = New StringBuilder
                For Each itmLIRtnCol As DataColumn In objDS.Tables("tempLI").Columns
                    bldLICols.Append(itmLIRtnCol.ColumnName.ToString & ",")
                Next
                strLICols = bldLICols.ToString.TrimEnd(","c)
                For Each itmLIRtnRow As DataRow In objDS.Tables("tempLI").Rows
                    Dim strLIVal As String = ""
                    Dim bldLIVals As StringBuilder = New StringBuilder
                    For Each itmLIRtnCol As DataColumn In objDS.Tables("tempLI").Columns
                        bldLIVals.Append("'" & itmLIRtnRow(itmLIRtnCol.ColumnName).ToString & "',")
                    Next
                    strLIVal = bldLIVals.ToString.TrimEnd(","c)
                    ' Same quoted-value INSERT, but built from tempLI's columns and rows.
                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & strLICols & ") VALUES (" & strLIVal & ")"
                    thread_cmd.ExecuteNonQuery()
                Next
            End If

            'Remove Columns Not Selected (IsIncluded = False)
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ' Runs after the inserts, so excluded columns are filled and then removed. The next
            ' run drops and re-adds them anyway.
            thread_reader.Close()
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If Not thread_reader.Item(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' The status is reported at 0, so the progress bar is reset when the run is cancelled.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If


        ' Reached on both the finished and cancelled paths. An exception earlier in OnWork skips
        ' this cleanup, and DisposeBW still closes the connection.
        thread_cmd.Dispose()
        thread_reader.Dispose()
        objDS.Tables.Clear()
        objDS.Dispose()

    End Sub
#End Region

End Module
