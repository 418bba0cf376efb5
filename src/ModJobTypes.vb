' Exports every job type from the open QuickBooks company file into the ExportResults table of the
' local SQL Server Compact data file, while reporting progress to the Start form. InitializeBW
' must run first, on the UI thread: it reads the options from Start, opens the QuickBooks session
' and then the database connection, and starts a BackgroundWorker only if both succeed. OnWork
' runs on the worker thread. It rebuilds the result tables from the Fields settings, queries
' QuickBooks, buffers the records in a DataSet, cleans and inserts them, and then drops the
' excluded columns. OnWorkComplete tears down the connections and tells Start how the run ended.
' All of this state lives in module fields and is shared across runs.
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports Interop
Module ModJobTypes
#Region "DECLARATIONS"
#Region "Misc Settings"
    ''' <summary>
    ''' Created anew by each successful InitializeBW and disposed in DisposeBW.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True only while InitializeBW is setting up, so AbortBW does not touch a worker that may not
    ''' exist yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set by the connection attempts in InitializeBW and reset at the start of each run.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation. OnWork then skips the inserts, and
    ''' OnWorkComplete reports the run as cancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception message from the last failed connection, which is shown to the user.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Filter value used against Fields.FieldType and LineItemFields.RecordType to pick the columns
    ''' for this record kind.
    ''' </summary>
    Private FieldType As String = "Job Types"
#End Region
#Region "Regex Patterns"
    ''' <summary>
    ''' Character class that matches newline, carriage return, tab and vertical tab. Each match is
    ''' replaced with a semicolon during sanitization.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
#End Region
#Region "QBFC Objects"
    ''' <summary>
    ''' Built in InitializeBW, filled with a single job type query in OnWork, and cleared in
    ''' DisposeBW.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is kept for the module's lifetime. Each run opens and closes its
    ''' connection and session.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
#End Region
#Region "SQL Objects"
    ''' <summary>
    ''' Create Connection Object
    ''' </summary>
    ''' <remarks></remarks>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
#End Region
#Region "Threading"
    ''' <summary>
    ''' Its signature matches ChangeProgressBar so that Start.Invoke can pass the percentage and
    ''' status text to it.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
#End Region
#End Region
#Region "BackgroundWorker Event Handlers"
    ''' <summary>
    ''' Resets every run flag and copies the form options before any connection is tried, so that a
    ''' previous run's results cannot leak into this one.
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
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If
        'Establish Initial QB Connection (On Main Thread)
        Dim QBFileName As String = ""
        Dim QBAppName As String = My.Settings.QBAppName
        Dim QBAppRelease As String = My.Settings.QBRelease
        Dim QBAppImplementation As Short = My.Settings.QBImplementation
        Try
            ' Order matters here: the request set is created first, then the connection is opened
            ' under the configured app name, then the session is begun. An empty file name is
            ' passed, so the session uses whichever company file QuickBooks has open.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBAppRelease, QBAppImplementation, 0)
            SessMgr.OpenConnection("", QBAppName.ToString)
            SessMgr.BeginSession(QBFileName, QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failure is saved to user settings so that it persists after this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session or connection may never have been opened, so errors from tearing them
            ' down are ignored.
            Try
                SessMgr.EndSession()
            Catch exC As Exception

            End Try
            Try
                SessMgr.CloseConnection()
            Catch exC As Exception

            End Try
        End Try
        ' The database is only opened when QuickBooks connected, so at most one of the two failure
        ' flags can be set in a run.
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
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            ' QuickBooks connected but the data file did not, so the QuickBooks session is closed
            ' before the user is told.
            Try
                SessMgr.EndSession()
            Catch exC As Exception

            End Try
            Try
                SessMgr.CloseConnection()
            Catch exC As Exception

            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' Only when both connections are up is a worker wired to OnWork, OnProgressChanged and
        ' OnWorkComplete. The isInitializing flag is cleared before the worker starts so that
        ' AbortBW can cancel it.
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
    ''' Closes the database connection, the worker and the QuickBooks session in one Try block. If
    ''' any step throws, the steps after it do not run, and the error is discarded.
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
    Public Sub AbortBW()
        If isInitializing = True Then
        Else
            ' CancelAsync only sets CancellationPending. OnWork checks that flag once per record.
            worker.CancelAsync()
        End If
    End Sub
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        ' An exception thrown inside OnWork, such as a QuickBooks error status, arrives here as
        ' e.Error. Its message is shown and the run is reported as cancelled.
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            ' Connections are released before Start is notified, whether the run finished or was
            ' cancelled.
            DisposeBW()
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If

    End Sub
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' The progress update is carried out through Start.Invoke, so the controls are changed on
        ' the thread that owns the form.
        Dim callback As New ChangeProgressBarHandler(AddressOf ChangeProgressBar)
        Start.Invoke(callback, New Object() {e.ProgressPercentage, e.UserState})
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ''' <summary>
        ''' Change the Progress Bar Value
        ''' </summary>
        ''' <remarks></remarks>
        Start.ProgressBar1.Value = percentage
        ' The percentage goes straight into the progress bar, so values from OnWork must lie
        ' within the bar's range, which are 0 to 100 here.
        Start.LBL_Status.Text = curStat
    End Sub
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' The status is shown at 0 percent before the database rebuild and the QuickBooks request,
        ' which can both take a while.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
#Region "SQL Clean up"
        '********************************************************************************
        ' SQL CLEAN UP SECTION - DROPS FIELDS IN RESULTS TABLE NOT REFLECTING CURRENT 
        ' QUERY FIELDS AS SELECTED IN SETTINGS, INSERTS FIELDS INTO RESULTS TABLE THAT DO
        ' NOT EXIST, AND DELETES ALL RECORDS IN RESULTS TABLE AND LINE ITEM TABLES
        '********************************************************************************
        'Create Command Object
        Dim thread_command As New SqlCeCommand
        thread_command.Connection = thread_conn

        ' PERFORM CLEANUP ON EXPORT_RESULTS TABLE
        thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' The first pass drops every existing column except RowID, so that the table only holds
        ' the columns that Fields now lists.
        Dim thread_dr As SqlCeDataReader = thread_command.ExecuteReader
        While thread_dr.Read
            If thread_dr(0) IsNot System.DBNull.Value AndAlso thread_dr(0).ToString <> "RowID" Then
                thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_dr(0).ToString
                thread_command.ExecuteNonQuery()
            End If
        End While
        thread_dr.Close()
        thread_command.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_dr = thread_command.ExecuteReader
        While thread_dr.Read
            If Not thread_dr(0) Is System.DBNull.Value Then

                ' Each column is re-created with the SQL type text stored beside it in Fields, for
                ' example "Name nvarchar(100)".
                thread_command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_dr(0).ToString & " " & thread_dr(1).ToString
                thread_command.ExecuteNonQuery()
            End If
        End While
        thread_dr.Close()
        ' Removes all rows left from the previous export. A run that is cancelled later therefore
        ' leaves ExportResults empty.
        thread_command.CommandText = "DELETE From ExportResults"
        thread_command.ExecuteNonQuery()

        ' LineItemResults is rebuilt the same way, but only when the line item option was chosen.
        If IncludeLineItems = True Then
            ' PERFORM CLEANUP ON LINEITEMRESULTS TABLE
            thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_dr = thread_command.ExecuteReader
            While thread_dr.Read
                If thread_dr(0) IsNot System.DBNull.Value AndAlso thread_dr(0).ToString <> "RowID" Then
                    thread_command.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_dr(0).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While
            thread_dr.Close()
            thread_command.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_dr = thread_command.ExecuteReader
            While thread_dr.Read
                If Not thread_dr(0) Is System.DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_dr(0).ToString & " " & thread_dr(1).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While
            thread_dr.Close()
            thread_command.CommandText = "DELETE From LineItemResults"
            thread_command.ExecuteNonQuery()

        End If
#End Region
        Dim queryRq As QBFC10.IJobTypeQuery = Nothing
        Dim queryRs As QBFC10.IMsgSetResponse = Nothing
        Dim responseList As QBFC10.IResponseList = Nothing
        Dim response As QBFC10.IResponse = Nothing
        Dim responseType As QBFC10.IResponseType = Nothing
        Dim listRet As QBFC10.IJobTypeRetList = Nothing
        Dim listRet_Item As QBFC10.IJobTypeRet = Nothing
        Dim listRet_Item_Cnt As Integer = 0
        Dim listRet_Item_Max As Integer = 0
        Dim DataTemp As System.Data.DataSet
        'Define Field Path Variables
        Dim A_QuickbooksID As String = Nothing
        Dim A_IsActive As String = Nothing
        Dim A_TimeCreated As String = Nothing
        Dim A_TimeModified As String = Nothing
        Dim A_Name As String = Nothing
        Dim A_FullName As String = Nothing
        Dim A_ParentName As String = Nothing
        Dim A_Sublevel As String = Nothing
        ' With roeContinue, QuickBooks keeps processing the set if a request fails. Here the set
        ' holds only this one query.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        queryRq = msgSetRq.AppendJobTypeQueryRq()
        ' Asks for active and inactive job types alike.
        queryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)
        DataTemp = New DataSet
        DataTemp.Tables.Add("temp")
        DataTemp.Tables.Add("tempLI")
        Dim Row As DataRow = Nothing
        Dim RowLI As DataRow = Nothing
        ' The buffer table takes its columns from Fields in the same way the result table does.
        ' The names assigned below, such as QuickbooksID and Sublevel, must be among them,
        ' otherwise the row indexer throws and the run ends through e.Error.
        thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_dr = thread_command.ExecuteReader
        While thread_dr.Read
            DataTemp.Tables("temp").Columns.Add(thread_dr(0).ToString)
        End While
        thread_dr.Close()
        If IncludeLineItems = True Then
            thread_command.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_dr = thread_command.ExecuteReader
            While thread_dr.Read
                DataTemp.Tables("tempLI").Columns.Add(thread_dr(0).ToString)
            End While
            thread_dr.Close()
        End If
        A_QuickbooksID = Nothing
        A_IsActive = Nothing
        A_TimeCreated = Nothing
        A_TimeModified = Nothing
        A_Name = Nothing
        A_FullName = Nothing
        A_ParentName = Nothing
        A_Sublevel = Nothing
        queryRs = SessMgr.DoRequests(msgSetRq)
        responseList = queryRs.ResponseList
        ' Only one request was appended, so its response is the first and only entry.
        response = responseList.GetAt(0)
        ' An error status ends the export with its message. Any other nonzero status skips the loop.
        ' The export then continues with an empty table and still reports completion.
        If response.StatusCode = 0 Then     'Successful Response is returned
            responseType = response.Type
            If responseType.GetValue = QBFC10.ENResponseType.rtJobTypeQueryRs Then
                listRet = response.Detail
                ' Holds the last index, not the count. For example, 5 returned records give 4.
                listRet_Item_Max = listRet.Count - 1
                ' When there are zero records, the loop is skipped, nothing is inserted, and the
                ' export still finishes as complete.
                If listRet_Item_Max + 1 > 0 Then    'Don't start export if there are no records returned
                    Dim myProgress As Double = 0
                    Dim Msg As String = ""
                    For listRet_Item_Cnt = 0 To listRet_Item_Max
                        ' Once cancellation is pending, each remaining iteration only sets the
                        ' cancelled flag and adds no row.
                        If worker.CancellationPending <> True Then
                            ' Progress is the share of the last index reached. With 5 records,
                            ' record index 2 gives 2 / 4 * 100 = 50, and the last record gives
                            ' 100.
                            myProgress = (listRet_Item_Cnt / listRet_Item_Max) * 100
                            Msg = "Status: Exporting record # " & (listRet_Item_Cnt + 1).ToString & " of " & (listRet_Item_Max + 1).ToString
                            'Clear Results Variables from last loop iteration
                            A_QuickbooksID = ""
                            A_IsActive = ""
                            A_TimeCreated = ""
                            A_TimeModified = ""
                            A_Name = ""
                            A_FullName = ""
                            A_ParentName = ""
                            A_Sublevel = ""
                            listRet_Item = listRet.GetAt(listRet_Item_Cnt)
                            ' QuickBooks leaves absent fields as Nothing, so each one is read only
                            ' when present. Boolean and date values are turned into their string
                            ' forms when stored.
                            If Not listRet_Item.ListID Is Nothing Then A_QuickbooksID = listRet_Item.ListID.GetValue
                            If Not listRet_Item.IsActive Is Nothing Then A_IsActive = listRet_Item.IsActive.GetValue
                            If Not listRet_Item.TimeCreated Is Nothing Then A_TimeCreated = listRet_Item.TimeCreated.GetValue
                            If Not listRet_Item.TimeModified Is Nothing Then A_TimeModified = listRet_Item.TimeModified.GetValue
                            If Not listRet_Item.Name Is Nothing Then A_Name = listRet_Item.Name.GetValue
                            If Not listRet_Item.FullName Is Nothing Then A_FullName = listRet_Item.FullName.GetValue
                            ' The parent name needs two checks: the reference may be absent, and
                            ' so may its full name.
                            If Not listRet_Item.ParentRef Is Nothing Then
                                If Not listRet_Item.ParentRef.FullName Is Nothing Then A_ParentName = listRet_Item.ParentRef.FullName.GetValue
                            End If
                            If Not listRet_Item.Sublevel Is Nothing Then A_Sublevel = listRet_Item.Sublevel.GetValue
                            Row = DataTemp.Tables("temp").NewRow
                            Row("QuickbooksID") = A_QuickbooksID
                            Row("IsActive") = A_IsActive
                            Row("DateCreated") = A_TimeCreated
                            Row("LastModified") = A_TimeModified
                            Row("Name") = A_Name
                            Row("FullName") = A_FullName
                            Row("ParentName") = A_ParentName
                            Row("Sublevel") = A_Sublevel
                            DataTemp.Tables("temp").Rows.Add(Row)
                            ' With a single record the last index is 0, so the ratio would divide
                            ' by zero. Progress is therefore only reported when there are two or
                            ' more records.
                            If listRet_Item_Max > 0 Then
                                worker.ReportProgress(myProgress, Msg)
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
        'Perform string sanitization (remove commas, apostraphes)
        ''' <summary>
        ''' Build SQL Statement
        ''' </summary>
        ''' <remarks></remarks>
        If IsSyncCancelled <> True Then
            ' Buffered rows are only written when the run was not cancelled.
            worker.ReportProgress(100, "Status: Finalizing ...")
            'Nullify Field Objects
            queryRq = Nothing
            queryRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            listRet = Nothing
            listRet_Item = Nothing
            ' This is the last column index, used as the inclusive bound of the loop below.
            Dim numResults As Integer = DataTemp.Tables("temp").Columns.Count - 1
            Dim numRows As Integer = DataTemp.Tables("temp").Rows.Count
            Dim numLIResults As Integer = DataTemp.Tables("tempLI").Columns.Count - 1
            Dim numLIRows As Integer = DataTemp.Tables("tempLI").Rows.Count
            ' Sanitization: control characters become semicolons, for example "A" CR LF "B"
            ' becomes "A;;B". Commas, apostrophes and pipes are then removed. Stripping
            ' apostrophes means no value can end the quoted literal in the INSERT early, so
            ' "Bob's" becomes "Bobs".
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            For Each dr As DataRow In DataTemp.Tables("temp").Rows
                For f As Integer = 0 To numResults
                    If Not dr(f) Is System.DBNull.Value Then
                        dr(f) = rgx.Replace(dr(f), ";")
                        dr(f) = Replace(dr(f).ToString, ",", "")
                        dr(f) = Replace(dr(f).ToString, "'", "")
                        dr(f) = Replace(dr(f).ToString, "|", "")  'Used for LineItem field writes
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each drLI As DataRow In DataTemp.Tables("tempLI").Rows
                    For f As Integer = 0 To numLIResults
                        If Not drLI(f) Is System.DBNull.Value Then
                            drLI(f) = rgx.Replace(drLI(f), ";")
                            drLI(f) = Replace(drLI(f).ToString, ",", "")
                            drLI(f) = Replace(drLI(f).ToString, "'", "")
                            drLI(f) = Replace(drLI(f).ToString, "|", "")  'Used for LineItem field writes
                        End If
                    Next
                Next
            End If
            Dim columnName As String = ""
            Dim objStringBuilder As New System.Text.StringBuilder
            For Each dc As DataColumn In DataTemp.Tables("temp").Columns
                objStringBuilder.Append(dc.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the single trailing comma left by the loop, so "QuickbooksID,Name,"
            ' becomes "QuickbooksID,Name".
            columnName = objStringBuilder.ToString.TrimEnd(",")
            For Each dr As DataRow In DataTemp.Tables("temp").Rows
                Dim columnValue As String = ""
                Dim columnValueSSV As New System.Text.StringBuilder
                For Each dc As DataColumn In DataTemp.Tables("temp").Columns
                    ' Every value is written as a quoted text literal, whatever the column's SQL
                    ' type. The database converts it to the column's type.
                    columnValueSSV.Append("'" & dr.Item(dc.ColumnName).ToString & "',")
                Next
                columnValue = columnValueSSV.ToString.TrimEnd(",")
                ' One INSERT is executed per buffered row, with the columns listed in buffer-table
                ' order.
                thread_command.CommandText = "INSERT INTO ExportResults (" & columnName & ") VALUES (" & columnValue & ")"
                thread_command.ExecuteNonQuery()
            Next
            ' The line item rows are written in the same way as the main rows, into
            ' LineItemResults.
            If IncludeLineItems = True Then
                Dim columnNameLI As String = ""
                Dim objStringBuilderLI As New System.Text.StringBuilder
                For Each dc As DataColumn In DataTemp.Tables("tempLI").Columns
                    objStringBuilderLI.Append(dc.ColumnName.ToString & ",")
                Next
                columnNameLI = objStringBuilderLI.ToString.TrimEnd(",")
                For Each dr As DataRow In DataTemp.Tables("tempLI").Rows
                    Dim columnValueLI As String = ""
                    Dim columnValueSSVLI As New System.Text.StringBuilder
                    For Each dc As DataColumn In DataTemp.Tables("tempLI").Columns
                        columnValueSSVLI.Append("'" & dr.Item(dc.ColumnName).ToString & "',")
                    Next
                    columnValueLI = columnValueSSVLI.ToString.TrimEnd(",")
                    thread_command.CommandText = "INSERT INTO LineItemResults (" & columnNameLI & ") VALUES (" & columnValueLI & ")"
                    thread_command.ExecuteNonQuery()
                Next
            End If

            ' UPDATE THE MAIN TABLE STRUCTURE SO THAT ANY FIELDS THE USER DECIDES NOT TO INCLUDE (IE: UNCHECKS) IS DROPPED
            thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            thread_dr = thread_command.ExecuteReader
            While thread_dr.Read
                If Not thread_dr(0) Is System.DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_dr(0).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While
            ' The worker does not disconnect here. The session is closed by DisposeBW when
            ' OnWorkComplete runs.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
#Region "Cleanup"
        ' Releases the worker-thread objects. The connection and the session stay open until
        ' DisposeBW.
        thread_command.Dispose()
        ' thread_dr refers only to the last reader opened. The earlier readers were closed
        ' after their loops.
        thread_dr.Dispose()
        DataTemp.Tables.Clear()
        DataTemp.Dispose()
#End Region
    End Sub
#End Region
End Module
