' Exports every class list record from the accounting company file into a local SQL Server Compact
' table, driven from the Start form. InitializeBW copies the form's options into module flags,
' opens a QBFC session and then the data file connection, and starts a BackgroundWorker running
' OnWork only when both succeed. OnWork rebuilds the ExportResults table (and optionally
' LineItemResults) from the Fields metadata, runs one class query, stages the rows in an in-memory
' DataSet, cleans and inserts them, then drops the columns marked not included. Progress reaches
' the form through Invoke, and OnWorkComplete releases the shared session, request set and
' connection through DisposeBW before telling the form whether the export finished or was
' cancelled.
Imports System
Imports System.IO
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Module ModClasses

    Private worker As BackgroundWorker
    ''' <summary>
    ''' Created once with the module and reused for every export; InitializeBW opens its connection
    ''' and session and DisposeBW ends them, so a later export reopens the same manager.
    ''' </summary>
    Private SessMgr As Interop.QBFC10.QBSessionManager = New Interop.QBFC10.QBSessionManager
    ''' <summary>
    ''' Built in InitializeBW, filled with the class query by OnWork, and cleared by DisposeBW.
    ''' </summary>
    Private msgSetRq As Interop.QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' Shared connection, opened in InitializeBW, used only by OnWork's command on the worker
    ''' thread, and closed by DisposeBW.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; " & "password = <password>")
    ''' <summary>
    ''' True while InitializeBW runs; AbortBW checks it so a cancel request that arrives before the
    ''' worker exists does nothing.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private conFailMsg As String = Nothing
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' When true, OnWork also drops, re-adds, clears and fills LineItemResults from the tempLI
    ''' staging table.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As New Date
    Private EndDate As New Date
    ''' <summary>
    ''' Key into the Fields and LineItemFields metadata tables that decides which columns the export
    ''' tables get.
    ''' </summary>
    Private FieldType As String = "Classes"
    ''' <summary>
    ''' Each match (newline, carriage return, tab or vertical tab) in a staged value becomes a
    ''' semicolon before insertion.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"


    ''' <summary>
    ''' Entry point from the form. Resets every run flag so nothing from a previous export carries
    ''' over, then connects in a fixed order: QBFC first, data file second.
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

        ' Radio button states are copied into module flags here on the calling thread, so OnWork
        ' reads the flags instead of form controls.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If



        Dim appName As String
        Dim connPort As Short

        Dim inString As String = ""

        appName = My.Settings.QBAppName
        Dim Release As String = My.Settings.QBRelease
        connPort = My.Settings.QBImplementation

        Try
            msgSetRq = SessMgr.CreateMsgSetRequest(Release, connPort, 0)

            SessMgr.OpenConnection("", appName.ToString())
            SessMgr.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare)

        Catch ex As Exception
            ' A failure keeps the message for the dialog, saves QBConOK = False, and ends whatever
            ' part of the session was opened; each teardown call has its own Try so a failing
            ' EndSession still lets CloseConnection run.
            conFailMsg = ex.Message.ToString()
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch eex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch eex As Exception
            End Try
        End Try

        
        ' The data file is opened only after QBFC succeeded; a failure here sets isSQLConFailure,
        ' which then also closes the QBFC session below.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch sex As Exception
                conFailMsg = sex.Message.ToString()
                isSQLConFailure = True
            End Try
        End If
        

        ' Both failure branches clear isInitializing and report through ExportCancelled; neither
        ' starts the worker.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with QuickBooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch eex As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' A new worker with fresh handlers is made for each run. isInitializing is cleared just
        ' before RunWorkerAsync so AbortBW can call CancelAsync from then on.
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
    ''' Releases the data connection, worker, queued requests, session and connection in that order.
    ''' One Try covers all steps, so an exception in an early step skips the later ones.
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
    ''' Only requests cancellation; OnWork polls CancellationPending once per record, and
    ''' OnWorkComplete decides which form callback to make.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
        Else
            worker.CancelAsync()
        End If
    End Sub


    ''' <summary>
    ''' Runs after OnWork returns or throws. An exception from OnWork, such as the error-severity
    ''' status it raises, arrives as e.Error and is shown before ExportCancelled; otherwise
    ''' IsSyncCancelled picks ExportComplete or ExportCancelled. DisposeBW runs first in both paths.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If (e.Error IsNot Nothing) Then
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


    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Passes the percentage and the status text carried in UserState to ChangeProgressBar on
        ' the form's thread through Invoke.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' OnWork only reports values from 0 to 100, which this assignment relies on staying inside
        ' the progress bar's range.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Rebuilds the export schema from metadata, empties the table,
    ''' issues one class query, stages all returned rows in memory, and writes them only if no
    ''' cancellation was seen.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from QuickBooks ... ")

        Dim thread_cmd As New SqlCeCommand()
        thread_cmd.Connection = thread_conn

        'Clear Any Extra Column Data
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every column except RowID is dropped, so the table keeps only its key before the
        ' configured columns are added back.
        Dim check_reader As SqlCeDataReader = thread_cmd.ExecuteReader
        While check_reader.Read
            If check_reader.Item(0) IsNot System.DBNull.Value Then
                If check_reader.Item(0).ToString() <> "RowID" Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & check_reader.Item(0).ToString()
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While

  
        ' Each Fields row for this FieldType becomes a column, using its SQLType text as the
        ' column type.
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        check_reader.Close()
        check_reader = thread_cmd.ExecuteReader
        While check_reader.Read
            If check_reader.Item(0) IsNot System.DBNull.Value Then
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & check_reader.Item(0).ToString & " " & check_reader.Item(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While

        ' Rows are removed after the schema change, so rows from a previous export never remain.
        thread_cmd.CommandText = "DELETE From ExportResults"
        thread_cmd.ExecuteNonQuery()

        ' Same drop, re-add and clear sequence for LineItemResults, driven by LineItemFields and
        ' RecordType.
        If IncludeLineItems = True Then
            'Clear Any Extra Column Data
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            check_reader.Close()
            check_reader = thread_cmd.ExecuteReader
            While check_reader.Read
                If check_reader.Item(0) IsNot System.DBNull.Value Then
                    If check_reader.Item(0).ToString() <> "RowID" Then
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & check_reader.Item(0).ToString()
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            check_reader.Close()
            check_reader = thread_cmd.ExecuteReader
            While check_reader.Read
                If check_reader.Item(0) IsNot System.DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & check_reader.Item(0).ToString & " " & check_reader.Item(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()
        End If


        Dim msgSetResponse As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim respList As Interop.QBFC10.IResponseList = Nothing
        Dim response As Interop.QBFC10.IResponse = Nothing
        Dim respType As Interop.QBFC10.IResponseType = Nothing

        Dim classList As Interop.QBFC10.IClassRetList = Nothing
        Dim clsRetItem As Interop.QBFC10.IClassRet = Nothing

        Dim queryRq As Interop.QBFC10.IClassQuery = Nothing

        Dim curRecord As Integer = 0
        Dim maxRecords As Integer = 0

 
        'Single Entire Record
        Dim quickbooksID As String = Nothing
        Dim LastModified As String = Nothing
        Dim DateCreated As String = Nothing
        Dim LongName As String = Nothing
        Dim ParentName As String = Nothing
        Dim Name As String = Nothing
        Dim IsActive As String = Nothing

        Dim Sublevel As String = Nothing

        ' roeContinue lets later requests in the set run after an error; here only one query is
        ' appended.
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeContinue
        queryRq = msgSetRq.AppendClassQueryRq
        ' asAll returns inactive classes as well as active ones, which is why IsActive is exported
        ' per row.
        queryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(Interop.QBFC10.ENActiveStatus.asAll)


        Dim ResultDS As New DataSet
        ResultDS.Tables.Add("temp")
        ResultDS.Tables.Add("tempLI")
        Dim dRow As DataRow = Nothing
        Dim dRowLI As DataRow = Nothing

        ' Staging columns take the exact names from Fields, so the names assigned through
        ' dRow.Item below must exist there for this FieldType or Item throws.
        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        check_reader.Close()
        check_reader = thread_cmd.ExecuteReader
        While check_reader.Read
            ResultDS.Tables("temp").Columns.Add(check_reader.Item(0).ToString())
        End While

        If IncludeLineItems = True Then
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            check_reader.Close()
            check_reader = thread_cmd.ExecuteReader
            While check_reader.Read
                ResultDS.Tables("tempLI").Columns.Add(check_reader.Item(0).ToString())
            End While
        End If


        msgSetResponse = sessMgr.DoRequests(msgSetRq)
        respList = msgSetResponse.ResponseList
        ' Only the first response is read because the request set holds a single query.
        response = respList.GetAt(0)

        ' An error status ends the run with its message. Any other nonzero status skips the loop.
        ' The temp table stays empty, and finalizing still runs and inserts nothing.
        If response.StatusCode = 0 Then
            respType = response.Type

            If respType.GetValue = Interop.QBFC10.ENResponseType.rtClassQueryRs Then
                classList = response.Detail
                ' maxRecords is the last index: for 5 classes it is 4 and exportCount is 5; an
                ' empty list gives -1 and 0, so the loop is skipped.
                maxRecords = classList.Count - 1
                Dim exportCount As Integer = maxRecords + 1
                If exportCount > 0 Then
                    Dim currentProgress As Double = 0
                    Dim StatusStr As String = ""

                    For i = 0 To maxRecords
                        If worker.CancellationPending = False Then
                            ' Progress is the index over the last index: with 5 classes, i = 2
                            ' gives 2 / 4 * 100 = 50 and the final record gives 100. With one
                            ' class the value is never reported because of the maxRecords > 0
                            ' check below.
                            currentProgress = (i / maxRecords) * 100
                            StatusStr = "Status: Exporting record # " & (i + 1).ToString() & " of " & (maxRecords + 1).ToString()
                            ' Every field is reset each pass so a value missing from one record
                            ' does not carry over from the previous record.
                            quickbooksID = ""
                            LastModified = ""
                            DateCreated = ""
                            LongName = ""
                            ParentName = ""
                            Name = ""
                            IsActive = ""

                            Sublevel = ""

                            clsRetItem = classList.GetAt(i)
                            ' Each optional field object is Nothing when the record lacks it;
                            ' GetValue is called only on present ones, leaving the empty string
                            ' otherwise.
                            If clsRetItem.ListID IsNot Nothing Then
                                quickbooksID = clsRetItem.ListID.GetValue
                            End If

                            ' The Boolean, date and sublevel values are stored in String
                            ' variables, so they reach the staging table as their string forms.
                            If clsRetItem.IsActive IsNot Nothing Then
                                IsActive = clsRetItem.IsActive.GetValue
                            End If

                            If clsRetItem.TimeCreated IsNot Nothing Then
                                DateCreated = clsRetItem.TimeCreated.GetValue
                            End If

                            If clsRetItem.TimeModified IsNot Nothing Then
                                LastModified = clsRetItem.TimeModified.GetValue
                            End If


                            If clsRetItem.Name IsNot Nothing Then
                                Name = clsRetItem.Name.GetValue
                            End If

                            If clsRetItem.FullName IsNot Nothing Then
                                LongName = clsRetItem.FullName.GetValue
                            End If


                            ' ParentRef and its FullName are checked separately because either can
                            ' be Nothing.
                            If clsRetItem.ParentRef IsNot Nothing Then
                                If clsRetItem.ParentRef.FullName IsNot Nothing Then
                                    ParentName = clsRetItem.ParentRef.FullName.GetValue
                                End If
                            End If


                            If clsRetItem.Sublevel IsNot Nothing Then
                                Sublevel = clsRetItem.Sublevel.GetValue
                            End If


                            dRow = ResultDS.Tables("temp").NewRow

                            dRow.Item("QuickbooksID") = quickbooksID
                            dRow.Item("IsActive") = IsActive
                            dRow.Item("DateCreated") = DateCreated
                            dRow.Item("LastModified") = LastModified
                            dRow.Item("ShortName") = Name
                            dRow.Item("LongName") = LongName
                            dRow.Item("ParentName") = ParentName
                            dRow.Item("Sublevel") = Sublevel

                            ResultDS.Tables("temp").Rows.Add(dRow)

                            If maxRecords > 0 Then

                                worker.ReportProgress(currentProgress, StatusStr)

                            End If

                        Else
                            ' The loop is not exited; each remaining pass only sets the flag
                            ' again, and the staged rows are never inserted because finalizing is
                            ' skipped.
                            IsSyncCancelled = True
                        End If
                    Next i

                    
                End If

            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If


        ' Only an uncancelled run writes to the database; a cancelled run's staged rows are
        ' discarded with the DataSet.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            queryRq = Nothing
            msgSetResponse = Nothing
            respList = Nothing
            response = Nothing
            respType = Nothing
            classList = Nothing
            clsRetItem = Nothing

            ' remCtr and remCtrLI are last column indexes, used as upper bounds in the cleaning
            ' loops.
            Dim remCtr As Integer = ResultDS.Tables("temp").Columns.Count - 1
            Dim rowCnt As Integer = ResultDS.Tables("temp").Rows.Count

            Dim remCtrLI As Integer = ResultDS.Tables("tempLI").Columns.Count - 1
            Dim rowCntLI As Integer = ResultDS.Tables("tempLI").Rows.Count

            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            For Each dRowCleanCheck As DataRow In ResultDS.Tables("temp").Rows
                For s = 0 To remCtr
                    If dRowCleanCheck(s) IsNot System.DBNull.Value Then
                        ' For example, "A,B|C" followed by a carriage return, a line feed and "D"
                        ' becomes "ABC;;D": each control character turns into a semicolon, then
                        ' commas, apostrophes and pipes are removed.
                        dRowCleanCheck(s) = rgx.Replace(dRowCleanCheck(s), ";")
                        dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), ",", "")
                        dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), "'", "")
                        dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each dRowCleanCheck As DataRow In ResultDS.Tables("tempLI").Rows
                    For s = 0 To remCtrLI
                        If dRowCleanCheck(s) IsNot System.DBNull.Value Then
                            dRowCleanCheck(s) = rgx.Replace(dRowCleanCheck(s), ";")
                            dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), ",", "")
                            dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), "'", "")
                            dRowCleanCheck(s) = Replace(dRowCleanCheck(s).ToString(), "|", "")
                        End If
                    Next
                Next
            End If


            Dim scriptColumn As String = ""
            Dim sb As New System.Text.StringBuilder()

            For Each dcol As DataColumn In ResultDS.Tables("temp").Columns
                sb.Append(dcol.ColumnName.ToString() & ",")
            Next

            ' Column names are joined once, in the same order as the parameters built per row, so
            ' @p0 binds to the first column, @p1 to the second, and so on.
            scriptColumn = sb.ToString().TrimEnd(",")


            For Each dRowQue As DataRow In ResultDS.Tables("temp").Rows
                Dim scriptValue As String = ""
                Dim sb2 As New System.Text.StringBuilder()
                Dim paramIndex As Integer = 0
                ' Parameters are cleared for each row because one command object is reused for
                ' every insert and for the later queries.
                thread_cmd.Parameters.Clear()

                For Each dcol As DataColumn In ResultDS.Tables("temp").Columns
                    sb2.Append("@p" & paramIndex.ToString() & ",")
                    ' Every value is bound as a string, so the database converts it to the
                    ' column's SQLType on insert; an empty field goes in as an empty string rather
                    ' than NULL.
                    thread_cmd.Parameters.AddWithValue("@p" & paramIndex.ToString(), dRowQue.Item(dcol.ColumnName).ToString)
                    paramIndex += 1
                Next
                scriptValue = sb2.ToString().TrimEnd(",")


                thread_cmd.CommandText = "INSERT INTO ExportResults (" & scriptColumn & ") VALUES (" & scriptValue & ")"
                thread_cmd.ExecuteNonQuery()
            Next
            thread_cmd.Parameters.Clear()

            If IncludeLineItems = True Then
                Dim scriptColumnLI As String = ""
                Dim sbLI As New System.Text.StringBuilder()

                For Each dcol As DataColumn In ResultDS.Tables("tempLI").Columns
                    sbLI.Append(dcol.ColumnName.ToString() & ",")
                Next

                scriptColumnLI = sbLI.ToString().TrimEnd(",")

                For Each dRowQueLI As DataRow In ResultDS.Tables("tempLI").Rows
                    Dim scriptValueLI As String = ""
                    Dim sb2LI As New System.Text.StringBuilder()
                    Dim paramIndexLI As Integer = 0
                    thread_cmd.Parameters.Clear()

                    For Each dcol As DataColumn In ResultDS.Tables("tempLI").Columns
                        sb2LI.Append("@p" & paramIndexLI.ToString() & ",")
                        thread_cmd.Parameters.AddWithValue("@p" & paramIndexLI.ToString(), dRowQueLI.Item(dcol.ColumnName).ToString)
                        paramIndexLI += 1
                    Next
                    scriptValueLI = sb2LI.ToString().TrimEnd(",")


                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & scriptColumnLI & ") VALUES (" & scriptValueLI & ")"
                    thread_cmd.ExecuteNonQuery()
                Next
                thread_cmd.Parameters.Clear()
            End If

            ' Columns whose Fields row has IsIncluded = 'False' are dropped only after loading,
            ' because the inserts above write every staged column; the table ends with only the
            ' chosen fields.
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            check_reader.Close()
            check_reader = thread_cmd.ExecuteReader
            While check_reader.Read
                If check_reader.Item(0) IsNot System.DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & check_reader.Item(0).ToString()
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from QuickBooks ...")

        Else
            ' After a cancel, the form gets this status while ExportResults keeps its rebuilt but
            ' empty columns.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The command and reader are released here; the connection stays open until DisposeBW
        ' closes it in the completion handler.
        thread_cmd.Dispose()
        check_reader.Dispose()
        ResultDS.Tables.Clear()
        ResultDS.Dispose()

    End Sub


End Module
