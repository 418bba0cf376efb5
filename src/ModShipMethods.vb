' Exports every ship method record from QuickBooks, active or inactive, into the local SQL Server
' Compact table ExportResults, doing the work on a BackgroundWorker. InitializeBW copies options
' from the Start form, opens a QBFC session and then the module's shared database connection, and
' starts the worker only when both succeed; otherwise it shows a message and calls
' Start.ExportCancelled. OnWork rebuilds the result tables from the Fields and LineItemFields
' definitions, runs one ShipMethodQuery, stages the records in an in-memory DataSet, scrubs them
' and inserts them. Progress reaches the form through OnProgressChanged, and OnWorkComplete calls
' DisposeBW before telling Start whether the export completed or was cancelled. The session
' manager, request set, connection and worker are module-level state shared by these calls, and
' AbortBW ignores cancel requests while InitializeBW is still connecting.
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.ComponentModel
Imports System.Text
Imports Interop.QBFC10


Module ModShipMethods

    ''' <summary>
    ''' Created anew by each InitializeBW call that gets past both connections; OnWork, AbortBW and
    ''' DisposeBW all act on this instance.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is connecting; AbortBW checks it so a cancel request in that window
    ''' is ignored.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Outcome flags, all reset at the top of InitializeBW so one run's result does not carry into
    ''' the next; OnWorkComplete decides between complete and cancelled from IsSyncCancelled alone.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False

    ''' <summary>
    ''' When true, OnWork also rebuilds and clears LineItemResults and builds the tempLI staging
    ''' table.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Selects this record type's rows in Fields (by FieldType) and LineItemFields (by RecordType);
    ''' it is pasted into those queries as a quoted literal.
    ''' </summary>
    Private FieldType As String = "Ship Methods"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; during finalizing each match becomes
    ''' ";" so every value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Built per run in InitializeBW, given one ShipMethodQuery in OnWork, and cleared in
    ''' DisposeBW.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager for the life of the module; each run opens and closes its connection and
    ''' session on it.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' Opened in InitializeBW only after the QuickBooks session succeeds and closed in DisposeBW;
    ''' every command in OnWork runs on it.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
    ''' <summary>
    ''' Signature matches ChangeProgressBar so OnProgressChanged can hand it to Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Public Sub InitializeBW()
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        ' The radio-button states are copied into module fields here because OnWork runs on the
        ' worker thread and reads only these copies.
        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim AppName, QBCoFile, QBVersion As String
        Dim QBImplementation As Short

        QBCoFile = ""
        AppName = My.Settings.QBAppName
        QBVersion = My.Settings.QBRelease
        QBImplementation = My.Settings.QBImplementation
        Try
            ' The empty file name with omDontCare lets QBFC use whichever company file QuickBooks
            ' has open, in any open mode.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBVersion, QBImplementation, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            ' Any failure in the three steps lands here; the failure is persisted as QBConOK =
            ' False, and teardown is attempted with its own errors swallowed, since the session
            ' may never have begun.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch ex1 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex1 As Exception
                'err doesn't matter here.
            End Try
        End Try

        ' The database is tried only after QuickBooks succeeded, so at most one failure flag is
        ' set and only one message is shown.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' This path also ends the QuickBooks session and connection that did open, since DisposeBW
        ' never runs when the worker is not started.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex1 As Exception
                'err doesn't matter here.
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' isInitializing is cleared just before RunWorkerAsync, so AbortBW can cancel from then
        ' on.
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
    ''' Releases what a run holds in order: database connection, worker, queued requests, then the
    ''' QuickBooks session and connection. Both branches of OnWorkComplete call it before notifying
    ''' the form.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
            ''ignore - don't care about errors in class destructor.
        End Try
    End Sub

    ''' <summary>
    ''' Only requests cancellation; OnWork sees CancellationPending once per record and stops
    ''' staging rows.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then
            Return
        Else
            worker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' e.Error is set when OnWork throws, for example on an Error-severity QuickBooks response, and
    ''' that path always reports cancelled. Otherwise the flag set in OnWork picks between
    ''' ExportComplete and ExportCancelled.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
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

    ''' <summary>
    ''' The percentage and status text are marshalled through Start.Invoke so the progress bar and
    ''' label change on the form's thread.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and uses thread_conn and the session opened by InitializeBW. The
    ''' result tables are rebuilt before QuickBooks is queried, so they are empty even if the query
    ''' yields nothing or the run is cancelled.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''CREATE SQL COMMANDS''''''''''''''''''''''''''''''''''''''''''''''''''''''
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim thread_cmd_flush As New SqlCeCommand
        thread_cmd_flush.Connection = thread_conn

        ' Every ExportResults column except RowID is dropped, leaving RowID as the only column
        ' before this type's fields are re-added.
        thread_cmd_flush.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim thread_reader_flush As SqlCeDataReader = thread_cmd_flush.ExecuteReader()
        While thread_reader_flush.Read()
            If thread_reader_flush(0) IsNot DBNull.Value Then
                If (thread_reader_flush(0)).ToString() <> "RowID" Then
                    thread_cmd_flush.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + thread_reader_flush(0).ToString()
                    thread_cmd_flush.ExecuteNonQuery()
                End If

            End If
        End While

        ' Each Fields row gives a column name and its SQL type; for example FieldName Name with
        ' SQLType nvarchar(100) becomes "ALTER TABLE ExportResults ADD COLUMN Name nvarchar(100)".
        thread_cmd_flush.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        ' The open reader is closed before the command opens the next one.
        thread_reader_flush.Close()
        thread_reader_flush = thread_cmd_flush.ExecuteReader()
        While thread_reader_flush.Read()
            If thread_reader_flush(0) IsNot DBNull.Value Then
                thread_cmd_flush.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + thread_reader_flush(0).ToString() + " " + thread_reader_flush(1).ToString()
                thread_cmd_flush.ExecuteNonQuery()
            End If
        End While

        ' Removes any rows left from an earlier export.
        thread_cmd_flush.CommandText = "DELETE From ExportResults"
        thread_cmd_flush.ExecuteNonQuery()

        ' Same drop, re-add and clear sequence for LineItemResults, driven by LineItemFields.
        If IncludeLineItems = True Then
            thread_cmd_flush.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_reader_flush.Close()
            thread_reader_flush = thread_cmd_flush.ExecuteReader()
            While thread_reader_flush.Read()
                If thread_reader_flush(0) IsNot DBNull.Value Then
                    If (thread_reader_flush(0)).ToString() <> "RowID" Then
                        thread_cmd_flush.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + thread_reader_flush(0).ToString()
                        thread_cmd_flush.ExecuteNonQuery()
                    End If

                End If
            End While

            thread_cmd_flush.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader_flush.Close()
            thread_reader_flush = thread_cmd_flush.ExecuteReader()
            While thread_reader_flush.Read()
                If thread_reader_flush(0) IsNot DBNull.Value Then
                    thread_cmd_flush.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + thread_reader_flush(0).ToString() + " " + thread_reader_flush(1).ToString()
                    thread_cmd_flush.ExecuteNonQuery()
                End If
            End While

            thread_cmd_flush.CommandText = "DELETE From LineItemResults"
            thread_cmd_flush.ExecuteNonQuery()
        End If

        '''''''''END SQL COMMANDS ''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ShipMethodQueryRq As IShipMethodQuery = Nothing
        Dim rowSetList As IShipMethodRetList
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim rowSet As IShipMethodRet = Nothing
        Dim cnt As Integer = 0
        Dim i As Integer = 0

        'is there a series of transactions to run?
        '-------------------------------------
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        ShipMethodQueryRq = msgSetRq.AppendShipMethodQueryRq

        ' asAll includes inactive ship methods as well as active ones.
        ShipMethodQueryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)
        Dim temp As DataSet = New DataSet

        'create a temporary 'pass' table to manipulate data.
        temp.Tables.Add("temp")
        temp.Tables.Add("tempLI")
        Dim temp_rows As DataRow = Nothing
        Dim temp_rowsLI As DataRow = Nothing

        thread_cmd_flush.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_reader_flush.Close()
        thread_reader_flush = thread_cmd_flush.ExecuteReader()
        While thread_reader_flush.Read()
            temp.Tables("temp").Columns.Add(thread_reader_flush(0).ToString())
        End While

        If IncludeLineItems Then
            thread_cmd_flush.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader_flush.Close()
            thread_reader_flush = thread_cmd_flush.ExecuteReader()
            While thread_reader_flush.Read()
                temp.Tables("tempLI").Columns.Add(thread_reader_flush(0).ToString())
            End While
        End If

        Dim ListID As String = Nothing
        Dim IsActive As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim itemName As String = Nothing

        ' Only one request was appended, so its response is at index 0.
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        responseList = msgSetRs.ResponseList
        response = responseList.GetAt(0)

        ' An error status ends the run with its message. Any other non-zero status or an unexpected
        ' response type jumps past loading. Finalizing then runs with no rows, so the tables end up
        ' rebuilt and empty, and the export still reports complete.
        If response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If
        If response.StatusCode <> 0 Then
            GoTo temptableloadend
        End If


        'lets see response type is as scheduled
        responseType = response.Type
        If responseType.GetValue <> ENResponseType.rtShipMethodQueryRs Then
            GoTo temptableloadend
        End If

        rowSetList = response.Detail
        ' nrec is the last index; an empty list gives -1 and the loop is skipped.
        Dim nrec As Integer
        With rowSetList
            nrec = .Count - 1
        End With

        Dim total As Double = 0.0
        Dim msg As String = Nothing
        If (nrec + 1) > 0 Then
            For cnt = 0 To nrec

                ' Once cancellation is pending, each remaining iteration only sets the flag, so no
                ' more rows are staged or reported.
                If worker.CancellationPending = True Then
                    IsSyncCancelled = True
                    Continue For
                End If

                ' With 5 records nrec is 4: cnt 2 gives (2/4)*100 = 50, and the last record gives
                ' 100.
                total = (cnt / nrec) * 100

                msg = "Status: Exporting record # " & (cnt + 1).ToString & " of " & (nrec + 1).ToString()

                ListID = ""
                IsActive = ""
                TimeCreated = ""
                TimeModified = ""
                itemName = ""

                rowSet = rowSetList.GetAt(cnt)
                With rowSet
                    If .ListID IsNot Nothing Then
                        ListID = .ListID.GetValue()
                    End If

                    If rowSet.IsActive IsNot Nothing Then
                        IsActive = rowSet.IsActive.GetValue
                    End If

                    If rowSet.TimeCreated IsNot Nothing Then
                        TimeCreated = rowSet.TimeCreated.GetValue
                    End If

                    If rowSet.TimeModified IsNot Nothing Then
                        TimeModified = rowSet.TimeModified.GetValue
                    End If

                    If rowSet.Name IsNot Nothing Then
                        itemName = rowSet.Name.GetValue
                    End If

                End With
                ' These column names must be among this type's Fields names, since DataRow throws
                ' on an unknown column and that error would end the run through e.Error.
                temp_rows = temp.Tables("temp").NewRow()
                temp_rows("QuickbooksID") = ListID
                temp_rows("IsActive") = IsActive
                temp_rows("DateCreated") = TimeCreated 'from here on is dependent on the list being read
                temp_rows("LastModified") = TimeModified
                temp_rows("Name") = itemName

                temp.Tables("temp").Rows.Add(temp_rows)
                ' With a single record nrec is 0 and total is 0/0, so progress is reported only
                ' when there are at least two records.
                If nrec > 0 Then
                    worker.ReportProgress(CInt(total), msg)
                End If
            Next cnt
        End If


temptableloadend:
        ' On cancellation nothing is inserted; the result tables were already emptied at the start
        ' of OnWork.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            ShipMethodQueryRq = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            rowSetList = Nothing
            rowSet = Nothing

            ' Columncount is the last column index, used as the loop bound below.
            Dim Columncount As Integer = temp.Tables("temp").Columns.Count - 1
            Dim rowcount As Integer = temp.Tables("temp").Rows.Count

            Dim Columncount_LI As Integer = temp.Tables("tempLI").Columns.Count - 1
            Dim rowcount_LI As Integer = temp.Tables("tempLI").Rows.Count

            'search and replace troublesome characters
            Dim rbt As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Every non-null value is scrubbed; for example "Ground, Next|Day" followed by a
            ' newline becomes "Ground NextDay;".
            For Each row As DataRow In temp.Tables("temp").Rows
                For i = 0 To Columncount
                    If Not row.Item(i) Is DBNull.Value Then
                        row.Item(i) = rbt.Replace(row.Item(i), ";")
                        row.Item(i) = Replace(row.Item(i).ToString, ",", "")
                        row.Item(i) = Replace(row.Item(i).ToString, "'", "")
                        row.Item(i) = Replace(row.Item(i).ToString, "|", "")
                    End If

                Next i
            Next

            If IncludeLineItems Then
                For Each row As DataRow In temp.Tables("tempLI").Rows
                    For i = 0 To Columncount_LI
                        If Not row.Item(i) Is DBNull.Value Then
                            row.Item(i) = rbt.Replace(row.Item(i), ";")
                            row.Item(i) = Replace(row.Item(i).ToString, ",", "")
                            row.Item(i) = Replace(row.Item(i).ToString, "'", "")
                            row.Item(i) = Replace(row.Item(i).ToString, "|", "")
                        End If

                    Next i
                Next
            End If

            Dim insertstring As String = ""

            ''CREAT THE SQL INSERT STATEMENTS
            Dim firstline As String = ""
            ' Column names are joined in DataTable order and the trailing comma trimmed, e.g.
            ' "QuickbooksID,IsActive,DateCreated,LastModified,Name".
            Dim fields As New StringBuilder
            For Each column As DataColumn In temp.Tables("temp").Columns
                fields.Append(column.ColumnName.ToString & ",")
            Next
            firstline = fields.ToString.TrimEnd(",")

            ' Each value is wrapped in single quotes; the scrub above has already removed single
            ' quotes from every value, so each stays inside its own literal, and a DBNull value
            ' becomes ''.
            For Each row As DataRow In temp.Tables("temp").Rows
                Dim StringRow As String = ""
                Dim fieldvalues As New StringBuilder
                For Each column As DataColumn In temp.Tables("temp").Columns
                    fieldvalues.Append("'" + row.Item(column.ColumnName).ToString + "',")
                Next
                StringRow = fieldvalues.ToString.TrimEnd(",")
                thread_cmd_flush.CommandText = "INSERT INTO ExportResults (" + firstline + ") VALUES (" + StringRow + ")"
                thread_cmd_flush.ExecuteNonQuery()
            Next

            If IncludeLineItems Then
                Dim firstlineLI As String = ""
                Dim fieldsLI As New StringBuilder
                For Each column As DataColumn In temp.Tables("tempLI").Columns
                    fieldsLI.Append(column.ColumnName.ToString & ",")
                Next
                firstlineLI = fieldsLI.ToString.TrimEnd(",")

                For Each row As DataRow In temp.Tables("tempLI").Rows
                    Dim StringRowLI As String = ""
                    Dim fieldvaluesLI As New StringBuilder
                    For Each column As DataColumn In temp.Tables("tempLI").Columns
                        fieldvaluesLI.Append("'" + row.Item(column.ColumnName).ToString + "',")
                    Next
                    StringRowLI = fieldvaluesLI.ToString.TrimEnd(",")
                    thread_cmd_flush.CommandText = "INSERT INTO LineItemResults (" + firstlineLI + ") VALUES (" + StringRowLI + ")"
                    thread_cmd_flush.ExecuteNonQuery()
                Next
            End If

            ''THE CODE BELOW DELETES ALL 'EXCLUDED' COLUMNS FROM THE SQL TABLE....NOTE THAT FOR NOT IT WILL NOT DELETE THE COLUMN FROM ANY OTHER FIELDTYPES
            thread_cmd_flush.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = '" & False & "'"
            thread_reader_flush.Close()
            thread_reader_flush = thread_cmd_flush.ExecuteReader()
            While thread_reader_flush.Read()
                If thread_reader_flush(0) IsNot DBNull.Value Then
                    thread_cmd_flush.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + thread_reader_flush(0).ToString()
                    thread_cmd_flush.ExecuteNonQuery()
                End If
            End While

            ' The session itself is closed later by DisposeBW, which OnWorkComplete calls.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Only per-run objects are released here; the connection, worker and session are left for
        ' DisposeBW.
        thread_cmd_flush.Dispose()
        thread_reader_flush.Dispose()
        temp.Tables.Clear()
        temp.Dispose()
        ''END EXPORT RECORDS SECTION    
        '''''   END BACKGROUND WORKER'''''''''''''''''''''

    End Sub


End Module
