' Exports the QuickBooks chart of accounts into the local SQL Server Compact tables on a
' BackgroundWorker thread. InitializeBW reads the export options from the Start form and opens the
' QuickBooks session and the database connection. It starts the worker only when both succeed.
' OnWork rebuilds the result table columns from the Fields tables, runs one account query,
' collects the accounts in an in-memory DataSet, scrubs the values and inserts them row by row,
' reporting progress through OnProgressChanged to the form. OnWorkComplete releases the shared
' session, connection and worker through DisposeBW and tells Start whether the export finished or
' was cancelled. All state lives in module-level fields shared by every call, so InitializeBW
' resets the flags at the start of each run.
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports Interop.QBFC10

Module Mod_AllAccounts

#Region " BW Variable declaration "

    ''' <summary>
    ''' A new worker is created by each InitializeBW whose connections succeed. AbortBW and OnWork
    ''' use it, and DisposeBW disposes it once the run has completed.
    ''' </summary>
    Private worker As BackgroundWorker

#End Region

#Region " Variables "

    'Export Options
    Private StartDate As Date
    Private EndDate As Date


    'Error handling & validation
    Private conFailMsg As String
    ''' <summary>
    ''' True while InitializeBW is preparing a run. AbortBW ignores cancel requests during that time
    ''' because worker may still be Nothing or left over from an earlier run.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set by the QuickBooks connection attempt and the database open. The two flags are checked in
    ''' order, so at most one failure message is shown and Start.ExportCancelled is called once.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False

    'Status Tracking (to add to archive log table and inform user)
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation. OnWorkComplete reads it to choose between
    ''' ExportComplete and ExportCancelled, and OnWork reads it to skip the insert phase.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False

    'Export Options
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Copied from the Start form's radio buttons. When IncludeCustomItems is set, OnWork asks
    ''' QuickBooks for custom field data and adds a CSTM_ column for each custom field name it
    ''' meets.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False

    ''AccountRet Variables
    Private FieldType As String = "All Accounts"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. OnWork replaces each match with a
    ''' semicolon in every exported value before building the INSERT text.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    'Quickbooks Variables
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is reused across runs. InitializeBW opens its connection and session,
    ''' and DisposeBW or the failure paths end and close them.
    ''' </summary>
    Private SessMgr As New QBSessionManager

    'SQL Variables
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

#End Region

#Region " InitializeBW "

    ''' <summary>
    ''' Prepares one export run. It resets the module flags, reads the options, opens QuickBooks and
    ''' then the database. Only if neither fails does it create the worker and start OnWork. On any
    ''' failure it shows a message and calls Start.ExportCancelled itself, because the worker never
    ''' starts and OnWorkComplete will not run.
    ''' </summary>
    Public Sub InitializeBW()

        ''initializing boolean variables
        isInitializing = True
        ' The module fields keep their values between exports, so every flag is cleared here.
        ' Without this, a failure or cancellation from the previous run would carry over.
        isQBConFailure = False
        isSQLConFailure = False

        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False

        IncludeLineItems = False
        IncludeCustomItems = False

        ''export variables
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        ' Each option is only ever set to True here. It relies on the reset above for the False
        ' case.
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True

        ''QB Connection validation
        Dim appName As String
        Dim qbXMLMajorVer As Short
        Dim QBfileName As String = ""

        appName = My.Settings.QBAppName
        Dim qbRelease As String = My.Settings.QBRelease
        qbXMLMajorVer = CShort(My.Settings.QBImplementation)

        Try
            ' The request set is created before the connection opens. OnWork later appends the
            ' account query to this same object.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbRelease, qbXMLMajorVer, 0)
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch exception As Exception
            conFailMsg = exception.Message.ToString()
            isQBConFailure = True
            ' The failed state is written to the user settings and saved at once, not at
            ' application exit.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each teardown call has its own Try with an empty Catch. The session may never have
            ' begun, and a failure in EndSession must not stop CloseConnection from being tried.
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
        End Try

        ' The database is opened only after QuickBooks succeeds, so a QuickBooks failure never
        ' also reports a database failure.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch exception As Exception
                conFailMsg = exception.Message.ToString()
                isSQLConFailure = True
            End Try
        End If

        ''BW preparation
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Unlike the QuickBooks branch, the session did open here, so it is ended and closed
        ' before the user is told.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & _
                                   "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Handlers are attached to a newly created worker on each run, so no run receives a
        ' handler twice.
        If Not isQBConFailure And Not isSQLConFailure Then
            worker = New BackgroundWorker()

            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, New DoWorkEventHandler(AddressOf OnWork)
            AddHandler worker.ProgressChanged, New ProgressChangedEventHandler(AddressOf OnProgressChanged)
            AddHandler worker.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf OnWorkComplete)

            ' Cleared just before the worker starts. From here on, AbortBW can call CancelAsync on
            ' this worker.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

#End Region

#Region "DisposeBW "

    ''' <summary>
    ''' Releases the database connection, the worker, the queued requests and the QuickBooks session
    ''' in that order, inside one Try. An exception from any call skips the calls after it, and
    ''' nothing is reported.
    ''' </summary>
    Private Sub DisposeBW()

        ''closing all connection objects
        Try

            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch exception As Exception

        End Try

    End Sub

#End Region

#Region " AbortBW "

    ''' <summary>
    ''' Only requests cancellation. OnWork checks CancellationPending once per account record, so
    ''' the stop takes effect at the next record. The run still ends through OnWorkComplete.
    ''' </summary>
    Public Sub AbortBW()

        If isInitializing = True Then Exit Sub

        worker.CancelAsync()

    End Sub

#End Region

#Region " OnWorkComplete "

    ''' <summary>
    ''' Runs after OnWork returns or throws. Both branches call DisposeBW first, so the connection
    ''' and session are released before the Start form is notified.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        ' When the worker throws, the message is shown and ExportCancelled is called.
        If e.Error IsNot Nothing Then

            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()

        Else

            DisposeBW()

            ' The module flag decides the outcome rather than e.Cancelled, because OnWork records
            ' cancellation in IsSyncCancelled and never sets e.Cancel.
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled Then Start.ExportCancelled()

        End If

    End Sub

#End Region

#Region " OnProgressChanged "

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

        ' Invoke runs ChangeProgressBar on the Start form's thread and waits for it. The
        ' percentage and the status text travel as the delegate's two arguments.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})

    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        ' The percentage values OnWork reports stay between 0 and 100, which keeps the assignment
        ' within the bar's default range.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

#End Region

#Region " Worker "

    ''' <summary>
    ''' Runs on the worker thread. It rebuilds the SQL result tables, queries all accounts, fills
    ''' the temp DataTable and inserts each row into ExportResults, then drops the excluded columns.
    ''' It works through the connection that InitializeBW opened and leaves that connection open for
    ''' DisposeBW to close. An exception thrown here reaches OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ''Preparing backend SQL tables for export
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim thread_command As New SqlCeCommand
        thread_command.Connection = thread_conn

        ''removing all fields from result table to cycle through and add only included fields
        thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim thread_reader As SqlCeDataReader = thread_command.ExecuteReader

        ' Every column except RowID is dropped, so ExportResults is rebuilt from scratch each run.
        ' The same command object runs each ALTER while the reader is still positioned on the
        ' schema rows.
        While thread_reader.Read = True
            If Not (thread_reader.Item(0) Is DBNull.Value) Then
                If Not thread_reader.Item(0).ToString = "RowID" Then
                    thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End If
        End While

        ''creating export table columns for user-selected record fields
        thread_reader.Close()
        ' FieldType selects the rows for this record kind. Each FieldName becomes a column whose
        ' SQL type is taken as written in SQLType.
        thread_command.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_command.ExecuteReader

        While thread_reader.Read
            If Not thread_reader.Item(0) Is DBNull.Value Then
                thread_command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                thread_command.ExecuteNonQuery()
            End If
        End While

        ' The old rows are removed after the schema rebuild, so only this run's accounts remain.
        thread_command.CommandText = "DELETE From ExportResults"
        thread_command.ExecuteNonQuery()

        ''repeat procedure for line item fields if included in export
        If IncludeLineItems = True Then

            ' LineItemResults gets the same drop, re-add and empty sequence, driven by the
            ' LineItemFields table.
            thread_reader.Close()
            thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_reader = thread_command.ExecuteReader

            'removing old fields from db table
            While thread_reader.Read = True
                If Not (thread_reader.Item(0) Is DBNull.Value) Then
                    If Not thread_reader.Item(0).ToString = "RowID" Then
                        thread_command.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_reader.Item(0).ToString
                        thread_command.ExecuteNonQuery()
                    End If
                End If
            End While

            'adding new fields back into db table
            thread_reader.Close()
            thread_command.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_command.ExecuteReader

            While thread_reader.Read
                If Not thread_reader.Item(0) Is DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While

            thread_command.CommandText = "DELETE From LineItemResults"
            thread_command.ExecuteNonQuery()

        End If


        ''adding Quickbooks field lists to account query request and attempting to execute request
        Dim AccountRq As IAccountQuery = Nothing
        Dim AccountMsgSetRs As IMsgSetResponse = Nothing
        Dim ResponseList As IResponseList = Nothing
        Dim AccountQueryRs As IResponse = Nothing
        Dim TheResponseType As IResponseType = Nothing
        Dim AccountRetList As IAccountRetList = Nothing
        Dim ActualRet As IAccountRet = Nothing
        Dim idx As Integer = 0
        Dim ListID As String
        Dim IsActive As String
        Dim DateCreated As String
        Dim LastModified As String
        Dim ShortName As String
        Dim LongName As String
        Dim ParentName As String
        Dim AcctSublevel As String
        Dim AcctType As String
        Dim SpecialAcctType As String
        Dim AcctNum As String
        Dim AcctDesc As String
        Dim Bal As String
        Dim TotalBal As String
        Dim TaxLiInfo As String
        Dim CshFlowClass As String
        Dim CstmName As String
        Dim CstmVal As String

        Dim ResponsesCount As Integer = 0

        ' Tells QuickBooks to keep processing the request set if a request fails. The status of
        ' the one account query is checked below.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        AccountRq = msgSetRq.AppendAccountQueryRq()
        ' asAll returns inactive accounts as well as active ones.
        AccountRq.ORAccountListQuery.AccountListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        ' Adding owner ID "0" asks QuickBooks to return each account's custom field values in
        ' DataExtRetList.
        If IncludeCustomItems = True Then AccountRq.OwnerIDList.Add("0")

        ' "temp" receives one row per account. "tempLI" gets columns only when line items are
        ' included.
        Dim qbData As New DataSet()
        qbData.Tables.Add("temp")
        qbData.Tables.Add("tempLI")
        Dim qbDataROW As DataRow = Nothing
        Dim qbLIDataROW As DataRow = Nothing

        ''creating working dataset columns for user-selected record fields only
        thread_reader.Close()
        thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_command.ExecuteReader

        ' The fixed column names written for each account further down, such as QuickbooksID or
        ' Balance, must all come back from this query. Otherwise the row assignment throws and the
        ' worker ends with that error.
        While thread_reader.Read
            qbData.Tables("temp").Columns.Add(thread_reader.Item(0).ToString)
        End While

        ''repeat above step 'FieldNames' db table for user-selected line item fields
        If IncludeLineItems = True Then

            thread_reader.Close()
            thread_command.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_command.ExecuteReader

            While thread_reader.Read

                qbData.Tables("tempLI").Columns.Add(thread_reader.Item(0).ToString)

            End While

        End If

        ''reset variables
        ListID = Nothing
        DateCreated = Nothing
        LastModified = Nothing
        ShortName = Nothing
        LongName = Nothing
        IsActive = Nothing
        ParentName = Nothing
        AcctSublevel = Nothing
        AcctType = Nothing
        SpecialAcctType = Nothing
        AcctNum = Nothing
        AcctDesc = Nothing
        Bal = Nothing
        TotalBal = Nothing
        TaxLiInfo = Nothing
        CshFlowClass = Nothing
        CstmName = Nothing
        CstmVal = Nothing

        ' This is the one call that contacts QuickBooks. It blocks the worker thread until all
        ' accounts are returned.
        AccountMsgSetRs = SessMgr.DoRequests(msgSetRq)
        ResponseList = AccountMsgSetRs.ResponseList
        ' Only one request was appended to the set, so the response at index 0 belongs to the
        ' account query.
        AccountQueryRs = ResponseList.GetAt(0)

        ' An error status stops the export with its message. Any other nonzero status adds no rows
        ' and IsSyncCancelled stays False, so the export still finishes with the result tables
        ' emptied.
        If AccountQueryRs.StatusCode = 0 Then

            ' this is the response type
            TheResponseType = AccountQueryRs.Type
            If TheResponseType.GetValue() = ENResponseType.rtAccountQueryRs Then

                ' get the list in the message
                AccountRetList = AccountQueryRs.Detail
                ' ResponsesCount holds the last index, not the count. With no accounts it is -1
                ' and the loop below does not run.
                ResponsesCount = AccountRetList.Count - 1

                Dim percentage As Double = 0
                Dim curStat As String = ""

                For idx = 0 To ResponsesCount

                    If Not worker.CancellationPending Then

                        ' For example, with 5 accounts ResponsesCount is 4, so idx 2 gives 2 / 4 *
                        ' 100 = 50. With a single account the divisor is 0, and the check before
                        ' ReportProgress skips that report.
                        percentage = (idx / ResponsesCount) * 100
                        curStat = "Status: Exporting record # " & (idx + 1).ToString & " of " & (ResponsesCount + 1).ToString

                        ' The values are reset for each record, so a field that QuickBooks omits
                        ' becomes an empty string rather than the previous account's value.
                        ListID = ""
                        IsActive = ""
                        DateCreated = ""
                        LastModified = ""
                        ShortName = ""
                        LongName = ""
                        ParentName = ""
                        AcctSublevel = ""
                        AcctType = ""
                        SpecialAcctType = ""
                        AcctNum = ""
                        AcctDesc = ""
                        Bal = ""
                        TotalBal = ""
                        TaxLiInfo = ""
                        CshFlowClass = ""

                        ActualRet = AccountRetList.GetAt(idx)

                        ' Each field object is Nothing when QuickBooks did not return that
                        ' element, so every read is guarded.
                        If ActualRet.ListID IsNot Nothing Then ListID = ActualRet.ListID.GetValue
                        If ActualRet.IsActive IsNot Nothing Then IsActive = ActualRet.IsActive.GetValue
                        If ActualRet.TimeCreated IsNot Nothing Then DateCreated = ActualRet.TimeCreated.GetValue
                        If ActualRet.TimeModified IsNot Nothing Then LastModified = ActualRet.TimeModified.GetValue
                        If ActualRet.Name IsNot Nothing Then ShortName = ActualRet.Name.GetValue

                        If ActualRet.FullName IsNot Nothing Then LongName = ActualRet.FullName.GetValue

                        If Not ActualRet.ParentRef Is Nothing Then
                            If ActualRet.ParentRef.FullName IsNot Nothing Then ParentName = ActualRet.ParentRef.FullName.GetValue
                        End If

                        If ActualRet.Sublevel IsNot Nothing Then AcctSublevel = ActualRet.Sublevel.GetValue

                        ' GetAsString converts the enum and amount values to text, because every
                        ' column in the working table holds text.
                        If ActualRet.AccountType IsNot Nothing Then AcctType = ActualRet.AccountType.GetAsString
                        If ActualRet.SpecialAccountType IsNot Nothing Then SpecialAcctType = ActualRet.SpecialAccountType.GetValue()


                        If ActualRet.AccountNumber IsNot Nothing Then AcctNum = ActualRet.AccountNumber.GetValue
                        If ActualRet.Desc IsNot Nothing Then AcctDesc = ActualRet.Desc.GetValue

                        If ActualRet.Balance IsNot Nothing Then Bal = ActualRet.Balance.GetAsString
                        If ActualRet.TotalBalance IsNot Nothing Then TotalBal = ActualRet.TotalBalance.GetAsString

                        If ActualRet.TaxLineInfoRet IsNot Nothing Then
                            If ActualRet.TaxLineInfoRet.TaxLineName IsNot Nothing Then TaxLiInfo = ActualRet.TaxLineInfoRet.TaxLineName.GetValue
                        End If

                        If ActualRet.CashFlowClassification IsNot Nothing Then
                            CshFlowClass = ActualRet.CashFlowClassification.GetAsString
                        End If

                        ''adding information into row
                        qbDataROW = qbData.Tables("temp").NewRow()

                        ''each row item is applied based on db FieldNames column records (SQLFieldID)
                        qbDataROW("QuickbooksID") = ListID
                        qbDataROW("IsActive") = IsActive
                        qbDataROW("DateCreated") = DateCreated
                        qbDataROW("LastModified") = LastModified
                        qbDataROW("ShortName") = ShortName
                        qbDataROW("LongName") = LongName
                        qbDataROW("ParentName") = ParentName
                        qbDataROW("Sublevel") = AcctSublevel
                        qbDataROW("AccountType") = AcctType
                        qbDataROW("SpecialAcctType") = SpecialAcctType
                        qbDataROW("AccountNumber") = AcctNum
                        qbDataROW("Description") = AcctDesc
                        qbDataROW("Balance") = Bal
                        qbDataROW("TotalBalance") = TotalBal
                        qbDataROW("TaxLineInfo") = TaxLiInfo
                        qbDataROW("CashFlowClass") = CshFlowClass

                        If IncludeCustomItems = True Then

                            If Not ActualRet.DataExtRetList Is Nothing Then

                                ' \W matches any character that is not a letter, digit or
                                ' underscore. For example, a custom field named "Due Date" becomes
                                ' column CSTM_Due_Date.
                                Dim rgx As New System.Text.RegularExpressions.Regex("\W", RegexOptions.IgnoreCase)
                                Dim thisNum As Integer

                                For thisNum = 0 To (ActualRet.DataExtRetList.Count - 1)

                                    CstmName = ""
                                    CstmVal = ""

                                    Dim DataExtRet As IDataExtRet
                                    DataExtRet = ActualRet.DataExtRetList.GetAt(thisNum)

                                    If Not DataExtRet.DataExtName Is Nothing Then
                                        CstmName = DataExtRet.DataExtName.GetValue

                                        CstmName = rgx.Replace(CstmName, "_")
                                        CstmName = "CSTM_" & CstmName

                                    End If
                                    If Not DataExtRet.DataExtValue Is Nothing Then

                                        If DataExtRet.DataExtValue.IsEmpty = True Then
                                            CstmVal = ""
                                        Else
                                            CstmVal = DataExtRet.DataExtValue.GetValue
                                        End If

                                    End If

                                    ' A custom field name seen for the first time is added both to
                                    ' ExportResults as nvarchar(250) and to the DataTable. Rows
                                    ' built earlier hold DBNull in that column, which the insert
                                    ' writes as an empty quoted string.
                                    If CstmName IsNot Nothing Then
                                        If Not CstmName = "" Then

                                            If qbData.Tables("temp").Columns.Contains(CstmName) = False Then
                                                thread_command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CstmName & " nvarchar(250)"
                                                thread_command.ExecuteNonQuery()
                                                qbData.Tables("temp").Columns.Add(CstmName)
                                                qbDataROW(CstmName) = CstmVal
                                            Else
                                                qbDataROW(CstmName) = CstmVal
                                            End If


                                        End If
                                    End If

                                Next

                            End If

                        End If

                        ''adding row to dataset table
                        qbData.Tables("temp").Rows.Add(qbDataROW)

                        ' percentage is a Double passed to an Integer parameter, so it is
                        ' converted when reported.
                        If Not ResponsesCount <= 0 Then worker.ReportProgress(percentage, curStat)

                    Else

                        ' Once cancellation is pending, the remaining iterations only set this
                        ' flag. The rows already collected are never inserted, because the
                        ' finalize block below is skipped.
                        IsSyncCancelled = True

                    End If
                Next

            End If

        ElseIf AccountQueryRs.StatusSeverity = "Error" Then
            ' Only Error severity stops the export. It reaches OnWorkComplete as e.Error and is
            ' shown to the user.
            Throw New Exception(AccountQueryRs.StatusMessage)
        End If

        ''insert a progress update for 100% completion and completion message for user
        ''continue by parsing working table and then inserting all rows record-after-record into export table
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            ''parse each row in dataset so that all form-feed, commas and apostrophes are removed/replaced before SQL insert
            AccountRq = Nothing
            AccountMsgSetRs = Nothing
            ResponseList = Nothing
            AccountQueryRs = Nothing
            TheResponseType = Nothing
            AccountRetList = Nothing
            ActualRet = Nothing

            ' The column counts are last indexes for the For loops below. They are read after the
            ' account loop, so they include any CSTM_ columns added there.
            Dim NoOfColTemp As Integer = qbData.Tables("temp").Columns.Count - 1
            Dim NoOfRowTemp As Integer = qbData.Tables("temp").Rows.Count
            Dim NoOfColLI As Integer = qbData.Tables("tempLI").Columns.Count - 1
            Dim NoOfRowLI As Integer = qbData.Tables("tempLI").Rows.Count

            Dim j As Integer

            ''replacing Form-Feed characters with semicolons for all records before SQL insert
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each rows As DataRow In qbData.Tables("temp").Rows

                For j = 0 To NoOfColTemp

                    ' DBNull cells come from custom columns added after a row was built. They are
                    ' left as DBNull.
                    If Not rows.Item(j) Is DBNull.Value Then

                        ' For example, "Line1" CR LF "Line2" becomes "Line1;;Line2". Then commas,
                        ' apostrophes and pipes are removed, so "O'Brien, Inc." becomes "OBrien
                        ' Inc.". Apostrophes must go because every value is wrapped in single
                        ' quotes in the INSERT text.
                        rows(j) = rgx.Replace(rows(j), ";")

                        rows(j) = Replace(rows(j).ToString(), ",", "")
                        rows(j) = Replace(rows(j).ToString(), "'", "")
                        rows(j) = Replace(rows(j).ToString(), "|", "")

                    End If

                Next

            Next

            'replacing Form-Feed characters with semicolons for all LINE ITEM records before SQL insert
            If IncludeLineItems = True Then

                For Each rows As DataRow In qbData.Tables("tempLI").Rows

                    For j = 0 To NoOfColLI

                        If Not rows.Item(j) Is DBNull.Value Then

                            rows(j) = rgx.Replace(rows(j), ";")

                            rows(j) = Replace(rows(j).ToString(), ",", "")
                            rows(j) = Replace(rows(j).ToString(), "'", "")
                            rows(j) = Replace(rows(j).ToString(), "|", "")

                        End If

                    Next

                Next

            End If

            Dim ColListFin As String = ""
            Dim ColListFinSB As New System.Text.StringBuilder

            For Each cols As DataColumn In qbData.Tables("temp").Columns
                ColListFinSB.Append(cols.ColumnName.ToString & ",")
            Next

            ' The column list and each row's value list come from the same Columns collection in
            ' the same order. That keeps every value aligned with its column, including CSTM_
            ' columns.
            ColListFin = ColListFinSB.ToString.TrimEnd(",")

            For Each rows As DataRow In qbData.Tables("temp").Rows

                Dim RowItems As String = ""
                Dim RowItemsSB As New System.Text.StringBuilder

                For Each dCol As DataColumn In qbData.Tables("temp").Columns
                    ' ToString turns a DBNull cell into an empty string, so such a value is
                    ' inserted as ''.
                    RowItemsSB.Append("'" & rows.Item(dCol.ColumnName).ToString & "',")
                Next

                RowItems = RowItemsSB.ToString.TrimEnd(",")

                thread_command.CommandText = ("INSERT INTO ExportResults (" & ColListFin & ") VALUES (" & RowItems & ")")
                thread_command.ExecuteNonQuery()

            Next

            'inserting each row of the dataset table (LI fields) onto export table
            If IncludeLineItems = True Then

                Dim LIColListFin As String = ""
                Dim LIColListFinSB As New System.Text.StringBuilder

                For Each cols As DataColumn In qbData.Tables("tempLI").Columns
                    LIColListFinSB.Append(cols.ColumnName.ToString & ",")
                Next

                LIColListFin = LIColListFinSB.ToString.TrimEnd(",")

                For Each rows As DataRow In qbData.Tables("tempLI").Rows

                    Dim LIRowItems As String = ""
                    Dim LIRowItemsSB As New System.Text.StringBuilder

                    For Each dCol As DataColumn In qbData.Tables("tempLI").Columns
                        LIRowItemsSB.Append("'" & rows.Item(dCol.ColumnName).ToString & "',")
                    Next

                    LIRowItems = LIRowItemsSB.ToString.TrimEnd(",")
                    thread_command.CommandText = ("INSERT INTO LineItemResults (" & LIColListFin & ") VALUES (" & LIRowItems & ")")
                    thread_command.ExecuteNonQuery()

                Next

            End If

            ''removing all fields from result table which are excluded from export
            thread_reader.Close()
            ' Every field was created and filled above. Only now are columns whose IsIncluded
            ' value is 'False' dropped, leaving ExportResults with the user-selected fields.
            thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            thread_reader = thread_command.ExecuteReader

            While thread_reader.Read = True
                If Not thread_reader.Item(0) Is DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While

            ''completion message for user
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            ''completion message for user
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If


        ''clearing all objects used for worker thread
        thread_command.Dispose()
        ' Only the command, the reader and the DataSet are released here. The connection stays
        ' open until DisposeBW runs from OnWorkComplete.
        thread_reader.Dispose()
        qbData.Tables.Clear()
        qbData.Dispose()


    End Sub

#End Region

End Module
