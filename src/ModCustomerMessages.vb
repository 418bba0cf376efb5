' Exports every customer message from QuickBooks into the local SQL Server Compact table
' ExportResults, optionally also rebuilding LineItemResults, on a background thread. InitializeBW
' reads the Start form's options and opens the QuickBooks session and the database connection.
' Only when both succeed does it start a BackgroundWorker. OnWork rebuilds the result tables'
' columns from the Fields setup, queries QuickBooks, stages rows in an in-memory DataSet, strips
' delimiter characters and inserts the rows. Progress flows back to the Start form through
' OnProgressChanged, and OnWorkComplete tears everything down via DisposeBW before telling the
' form whether the export completed or was cancelled. The session manager, message set, connection
' and status flags are module-level state shared by all these steps, and InitializeBW resets the
' flags at the start of each run.
Imports Interop.QBFC10
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports System.ComponentModel

Module ModCustomerMessages

#Region "Declarations"

    ''' <summary>
    ''' Created only after both connections open; until then AbortBW must not touch it, which is
    ''' what isInitializing guards.
    ''' </summary>
    Private worker As BackgroundWorker

    ''' <summary>
    ''' True from the start of InitializeBW until just before the worker starts or a connection
    ''' failure is reported; AbortBW ignores cancel requests while it is set.
    ''' </summary>
    Private isInitializing As New Boolean
    Private isQBConFailure As New Boolean
    Private isSQLConFailure As New Boolean
    Private IsSyncFailure As New Boolean
    Private IsSyncSuccess As New Boolean
    ''' <summary>
    ''' Set by OnWork when cancellation is seen mid-loop; OnWorkComplete reads it to choose
    ''' ExportCancelled over ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As New Boolean
    Private IncludeLineItems As New Boolean
    Private IncludeCustomItems As New Boolean

    ''' <summary>
    ''' Holds the exception text from whichever connection attempt failed, appended to the message
    ''' box shown to the user.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private StartDate As New Date
    Private EndDate As New Date
    ''' <summary>
    ''' Filter value for the Fields and LineItemFields setup tables, selecting which rows describe
    ''' this export's columns.
    ''' </summary>
    Private FieldType As String = "Customer Messages"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; OnWork replaces each with a
    ''' semicolon so a value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Built in InitializeBW, filled with the single customer message query in OnWork, and cleared
    ''' in DisposeBW.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' Shared session opened in InitializeBW, used by OnWork's DoRequests, and closed in DisposeBW
    ''' or on initialization failure.
    ''' </summary>
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' Opened in InitializeBW, used by the worker thread, closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
#End Region

    ''' <summary>
    ''' Captures the Start form's options, then connects to QuickBooks and the data file in that
    ''' order. The data file is opened only if QuickBooks connected, and the worker starts only when
    ''' neither step failed; each failure shows a message and calls ExportCancelled on the form
    ''' instead.
    ''' </summary>
    Sub InitializeBW()

        ' Module state persists between exports, so every flag is reset here before the new run
        ' reads or sets it.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        StartDate = My.Forms.Start.DTP_Start.Value
        EndDate = My.Forms.Start.DTP_End.Value

        If My.Forms.Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If My.Forms.Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim QBAppName As String
        Dim QBRelease As String
        Dim QBImplementation As Short
        Dim QBCountryCode As String = ""

        QBAppName = My.Settings.QBAppName
        QBRelease = My.Settings.QBRelease
        QBImplementation = My.Settings.QBImplementation

        Try
            ' The request set is created first and kept for OnWork; a failure in any of these
            ' three calls lands in the Catch.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBRelease, QBImplementation, 0)
            SessMgr.OpenConnection("", QBAppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Persisting QBConOK as False records the failure in user settings so it survives a
            ' restart.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Ending the session and closing the connection are tried separately with errors
            ' swallowed, since the failure may have happened before either was open.
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try

        If isQBConFailure = False Then

            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try

        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            My.Forms.Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            ' On a database failure the QuickBooks session, already open at this point, is ended
            ' and closed before reporting.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            My.Forms.Start.ExportCancelled()
        End If

        If isQBConFailure = False And isSQLConFailure = False Then

            ' A new worker is built for every run and its handlers attached here; isInitializing
            ' is cleared just before RunWorkerAsync so AbortBW can cancel from then on.
            worker = New BackgroundWorker()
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
    ''' Releases the run's resources in order: database connection, worker, queued requests, then
    ''' the QuickBooks session. All steps share one Try, so an exception in one skips the steps
    ''' after it and is discarded.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            Call thread_conn.Close()
            worker.Dispose()
            Call msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Requests cancellation only once the worker exists; calls during InitializeBW are ignored.
    ''' OnWork polls CancellationPending once per record, so cancellation takes effect between
    ''' records, not during the QuickBooks request.
    ''' </summary>
    Sub AbortBW()
        If isInitializing = True Then
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs after OnWork ends, whether it returned or threw. Cleanup happens first, so the session
    ''' and connection are closed by the time ExportComplete or ExportCancelled runs.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' On a worker error, the message is shown and the export is treated as cancelled.
        If (Not (e.Error) Is Nothing) Then
            Call DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            My.Forms.Start.ExportCancelled()
        Else
            DisposeBW()
            If IsSyncCancelled = False Then
                My.Forms.Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                My.Forms.Start.ExportCancelled()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards the percent and status text to ChangeProgressBar through the Start form's Invoke,
    ''' so the progress bar and label are updated on the form's thread.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Dim cpb As New ChangeProgressBarHandler(AddressOf ChangeProgressBar)
        My.Forms.Start.Invoke(cpb, New Object() {e.ProgressPercentage, e.UserState})
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' Percentage must lie within the progress bar's Minimum to Maximum range, or setting Value
        ' throws.
        My.Forms.Start.ProgressBar1.Value = percentage
        My.Forms.Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It rebuilds the result table columns from setup and clears their
    ''' rows, then queries QuickBooks once for all customer messages. Each record is staged in
    ''' memory, its text cleaned, and inserted row by row, after which columns marked not included
    ''' are dropped. Any exception escapes to OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim cmd As New SqlCeCommand
        cmd.Connection = thread_conn

        ' Remove existing columns from ExportResults table
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every column except RowID is dropped; the same command object is reused for each ALTER
        ' while the reader walks the column list.
        Dim SQLReader As SqlCeDataReader = cmd.ExecuteReader
        While SQLReader.Read
            If SQLReader(0) IsNot DBNull.Value Then
                If SQLReader(0).ToString <> "RowID" Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + SQLReader(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End If
        End While

        ' Add columns to ExportResults table based on fields selected from setup window
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" + FieldType + "'"
        ' The reader must be closed before the command opens a new one.
        SQLReader.Close()
        SQLReader = cmd.ExecuteReader
        While SQLReader.Read
            If SQLReader(0) IsNot DBNull.Value Then
                ' Column name and SQL type come straight from the Fields row, so FieldName Name
                ' with SQLType nvarchar(100) gives ALTER TABLE ExportResults ADD COLUMN Name
                ' nvarchar(100).
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + SQLReader(0).ToString + " " + SQLReader(1).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

        ' Clear all rows from ExportResults table
        cmd.CommandText = "DELETE From ExportResults"
        ' Emptying the table here means a cancelled or failed run leaves ExportResults with the
        ' new columns but no rows.
        cmd.ExecuteNonQuery()

        If IncludeLineItems = True Then
            ' Remove existing columns from LineItemResults table
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            SQLReader.Close()
            SQLReader = cmd.ExecuteReader
            While SQLReader.Read
                If SQLReader(0) IsNot DBNull.Value Then
                    If SQLReader(0).ToString <> "RowID" Then
                        cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + SQLReader(0).ToString
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            ' Add columns to LineItemResults table based on fields selected from setup window
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" + FieldType + "'"
            SQLReader.Close()
            SQLReader = cmd.ExecuteReader
            While SQLReader.Read
                If SQLReader(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + SQLReader(0).ToString + " " + SQLReader(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            ' Clear all rows from LineItemResults table
            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()
        End If

        Dim CustomerMsgQuery As ICustomerMsgQuery = Nothing
        Dim Msgset_Resp As IMsgSetResponse = Nothing
        Dim resp_list As IResponseList = Nothing
        Dim resp As IResponse = Nothing
        Dim resp_type As IResponseType = Nothing
        Dim CustLst As ICustomerMsgRetList = Nothing
        Dim Cust As ICustomerMsgRet = Nothing
        Dim i As Integer = Nothing
        Dim CustCount As Integer = 0
        Dim percent As Double

        ' Tells the SDK to keep processing later requests in the set after an error; here the set
        ' holds only the customer message query.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        CustomerMsgQuery = msgSetRq.AppendCustomerMsgQueryRq()
        ' asAll returns inactive messages as well as active ones.
        CustomerMsgQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        ' Define export temporary table structure based on fields selected from setup window
        Dim exprt_temp As New DataSet
        exprt_temp.Tables.Add("temp")
        exprt_temp.Tables.Add("tempLI")
        Dim exprt_row, exprtLI_row As DataRow
        exprt_row = Nothing
        exprtLI_row = Nothing

        ' The staging table gets a column for every Fields row of this type, included or not;
        ' excluded ones are dropped from ExportResults only after insertion.
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "'"
        SQLReader.Close()
        SQLReader = cmd.ExecuteReader
        While SQLReader.Read
            exprt_temp.Tables("temp").Columns.Add(SQLReader(0).ToString)
        End While

        If IncludeLineItems = True Then
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" + FieldType + "'"
            SQLReader.Close()
            SQLReader = cmd.ExecuteReader
            While SQLReader.Read
                exprt_temp.Tables("tempLI").Columns.Add(SQLReader(0).ToString)
            End While
        End If

        Dim QBID As String = Nothing
        Dim IsActive As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim Name As String = Nothing
        Dim InsertString As String
        Dim InsertStringLI As String

        MsgSet_Resp = SessMgr.DoRequests(msgSetRq)         ' Execute the Quickbooks query
        resp_list = MsgSet_Resp.ResponseList
        ' One request was appended, so its response is at index 0.
        resp = resp_list.GetAt(0)

        ' An error status ends the run with its message. Any other non-zero status adds no rows
        ' either. The run still finishes as a completed export with an empty table.
        If resp.StatusCode = 0 Then
            resp_type = resp.Type
            If resp_type.GetValue = ENResponseType.rtCustomerMsgQueryRs Then
                CustLst = resp.Detail
                ' i is the last index, so 5 messages give i = 4 and the loop runs 0 to 4; an empty
                ' list gives i = -1 and the loop is skipped.
                i = CustLst.Count - 1
                If (i + 1) > 0 Then
                    percent = 0.0
                    Dim progressString = ""
                    For CustCount = 0 To i
                        ' Once cancellation is requested the loop still runs to its end, but each
                        ' remaining pass only sets IsSyncCancelled, so no more rows are staged.
                        If (worker.CancellationPending = False) Then
                            ' Percent is based on the last index: with 5 records (i = 4), index 2
                            ' gives 2 / 4 * 100 = 50, and the final record reports 100.
                            percent = (CustCount / i) * 100
                            progressString = "Status: Exporting record # " + (CustCount + 1).ToString + " of " + (i + 1).ToString
                            ' Each field resets to empty so a value missing on this record does
                            ' not carry over from the previous one.
                            QBID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            Name = ""
                            Cust = CustLst.GetAt(CustCount)
                            If Cust.ListID IsNot Nothing Then QBID = Cust.ListID.GetValue()
                            If Cust.IsActive IsNot Nothing Then IsActive = Cust.IsActive.GetValue()
                            If Cust.TimeCreated IsNot Nothing Then TimeCreated = Cust.TimeCreated.GetValue()
                            If Cust.TimeModified IsNot Nothing Then TimeModified = Cust.TimeModified.GetValue()
                            If Cust.Name IsNot Nothing Then Name = Cust.Name.GetValue()
                            exprt_row = exprt_temp.Tables("temp").NewRow()
                            ' These five column names must exist among the Fields rows for this
                            ' type, otherwise the assignment throws and the run ends through
                            ' e.Error.
                            exprt_row("QuickbooksID") = QBID
                            exprt_row("IsActive") = IsActive
                            exprt_row("DateCreated") = TimeCreated
                            exprt_row("LastModified") = TimeModified
                            exprt_row("Name") = Name
                            exprt_temp.Tables("temp").Rows.Add(exprt_row)
                            ' With a single record i is 0 and 0 / 0 gives NaN, so reporting is
                            ' skipped rather than passing that value on.
                            If i > 0 Then
                                worker.ReportProgress(percent, progressString)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf resp.StatusSeverity = "Error" Then
            Throw New Exception(resp.StatusMessage)
        End If

        ' Cleanup and inserts run only when no cancellation was seen; a cancelled run leaves the
        ' result tables emptied.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            Cust = Nothing
            resp_type = Nothing
            CustLst = Nothing
            CustomerMsgQuery = Nothing
            MsgSet_Resp = Nothing
            resp_list = Nothing
            resp = Nothing

            Dim L As Integer = 0
            Dim LC As Integer = 0
            Dim LI As Integer = 0
            Dim LIC As Integer = 0
            Dim Replacer As Regex
            Dim row As DataRow
            Dim rowLI As DataRow

            ' L and LI are last column indexes, so the For loops below cover every column.
            L = exprt_temp.Tables("temp").Columns.Count - 1
            LC = exprt_temp.Tables("temp").Rows.Count
            LI = exprt_temp.Tables("tempLI").Columns.Count - 1
            LIC = exprt_temp.Tables("tempLI").Rows.Count
            Dim M As Integer = 0
            Replacer = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Replace problem characters from temporary export table
            For Each row In exprt_temp.Tables("temp").Rows
                For M = 0 To L
                    If row(M) IsNot DBNull.Value Then
                        ' For example "Thank you,\r\nit's paid" becomes "Thank you,;;it's paid",
                        ' then "Thank you;;it's paid", then "Thank you;;its paid". Removing
                        ' apostrophes also keeps the quoted literals in the INSERT below well
                        ' formed.
                        row(M) = Replacer.Replace(row(M), ";")
                        row(M) = Replace(row(M).ToString, ",", "")
                        row(M) = Replace(row(M).ToString, "'", "")
                        row(M) = Replace(row(M).ToString, "|", "")
                    End If
                Next
            Next

            ' Replace problem characters from temporary export table
            If IncludeLineItems = True Then
                For Each rowLI In exprt_temp.Tables("tempLI").Rows
                    For M = 0 To LI
                        If rowLI(M) IsNot DBNull.Value Then
                            rowLI(M) = Replacer.Replace(rowLI(M), ";")
                            rowLI(M) = Replace(rowLI(M).ToString, ",", "")
                            rowLI(M) = Replace(rowLI(M).ToString, "'", "")
                            rowLI(M) = Replace(rowLI(M).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim col As DataColumn
            Dim InsertString_Columns As String = ""
            Dim ColumnBuilder As New System.Text.StringBuilder

            For Each col In exprt_temp.Tables("temp").Columns
                ColumnBuilder.Append(col.ColumnName.ToString + ",")
            Next
            ' TrimEnd drops the trailing comma left by the loop, giving for example
            ' QuickbooksID,IsActive,Name.
            InsertString_Columns = ColumnBuilder.ToString.TrimEnd(",")

            For Each row In exprt_temp.Tables("temp").Rows
                InsertString = ""
                Dim ValueBuilder As New System.Text.StringBuilder
                For Each col In exprt_temp.Tables("temp").Columns
                    ' Every value is quoted as text: a row with Name Thanks and IsActive True
                    ' yields 'Thanks','True'.
                    ValueBuilder.Append("'" + row(col.ColumnName).ToString + "',")
                Next
                InsertString = ValueBuilder.ToString.TrimEnd(",")

                ' Insert Items into ExportResults table
                cmd.CommandText = "INSERT INTO ExportResults (" + InsertString_Columns + ") VALUES (" + InsertString + ")"
                cmd.ExecuteNonQuery()
            Next

            ' Insert LineItems into LineItemResults table
            If IncludeLineItems = True Then
                Dim InsertString_Columns_LI As String = ""
                Dim ColumnBuilder_LI As New System.Text.StringBuilder

                For Each col In exprt_temp.Tables("tempLI").Columns
                    ColumnBuilder_LI.Append(col.ColumnName.ToString + ",")
                Next
                InsertString_Columns_LI = ColumnBuilder_LI.ToString.TrimEnd(",")

                For Each rowLI In exprt_temp.Tables("tempLI").Rows
                    InsertStringLI = ""
                    Dim ValueBuilder_LI As New System.Text.StringBuilder
                    For Each col In exprt_temp.Tables("tempLI").Columns
                        ValueBuilder_LI.Append("'" + rowLI(col.ColumnName).ToString + "',")
                    Next
                    InsertStringLI = ValueBuilder_LI.ToString.TrimEnd(",")
                    cmd.CommandText = "INSERT INTO LineItemResults (" + InsertString_Columns_LI + ") VALUES (" + InsertStringLI + ")"
                    cmd.ExecuteNonQuery()
                Next
            End If

            ' Columns whose field is not marked included are dropped only now, after every row was
            ' inserted with all columns.
            cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "' AND IsIncluded = 'False'"
            SQLReader.Close()
            SQLReader = cmd.ExecuteReader
            While SQLReader.Read
                If SQLReader(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + SQLReader(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            ' Final status only; the session itself is closed later by DisposeBW from
            ' OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Disposes the command and reader; the connection stays open for DisposeBW to close.
        cmd.Dispose()
        SQLReader.Dispose()
        exprt_temp.Tables.Clear()
        exprt_temp.Dispose()

    End Sub

End Module
