Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions

Module ModAccounts
#Region "Module Variables"
    ''' <summary>
    ''' The signature matches ChangeProgressBar, so it can be passed to Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private worker As System.ComponentModel.BackgroundWorker
    '##### INITIALIZATION VARIABLES (BEGIN)#####
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    '##### INITIALIZATION VARIABLES (END)#####
    '##### RESPONSE EVALUATION VARIABLES (BEGIN)#####
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False

    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    '##### RESPONSE EVALUATION VARIABLES (END)#####
#End Region

#Region "Quickbooks API Initialization Variables"
    ''' <summary>
    ''' This value selects the rows in Fields and LineItemFields that define the result columns.
    ''' </summary>
    Dim FieldType As String = "Accounts"
    ''' <summary>
    ''' These are the control characters that the cleaning pass turns into ";".
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"
    Private msgSetRq As IMsgSetRequest = Nothing
    Private SessMgr As New QBSessionManager
#End Region

#Region "Sql Thread Variables"
    ''' <summary>
    ''' A single module-level connection is shared by every export. It is opened in InitializeBW and
    ''' closed in DisposeBW.
    ''' </summary>
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = PASSWORD_PLACEHOLDER")
#End Region

#Region "Background Worker Controls"
    ''' <summary>
    ''' Initiates the background worker to begin the sync process and handles opening a connection with Quickbooks and ADO database connection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitializeBW()
        'reset all variables to original settings
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        'capture date range (if applicable)
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        'determine if line items are to be included / excluded
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        'determine if user-defined custom fields are to be requested
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True

        'begin quickbooks session
        Dim appName As String
        Dim comName As String = ""
        Dim countryCode As Short
        Dim QBRelease As String
        'set connection variables
        appName = My.Settings.QBAppName
        QBRelease = My.Settings.QBRelease
        countryCode = My.Settings.QBImplementation

        'CONNECT TO QUICKBOOKS AND OPEN A SESSION
        Try
            'Create the message set request object to hold our request
            msgSetRq = SessMgr.CreateMsgSetRequest(QBRelease, countryCode, 0)
            'Connect to QuickBooks and begin a session
            SessMgr.OpenConnection("", appName.ToString)
            ' omDontCare accepts the company file in whatever open mode it already has.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch EX As Exception
            ' conFailMsg carries this text into the message box shown below.
            conFailMsg = EX.Message.ToString
            isQBConFailure = True
            ' The failed connection state is saved to settings, so it persists beyond this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may never have opened, so errors from ending it are ignored.
            Try
                SessMgr.EndSession()
            Catch Ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch Ex2 As Exception
                ' Nothing to do
            End Try
        End Try

        'Estabolish database connection via ADO
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch EX As Exception
                conFailMsg = EX.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch Ex2 As Exception
                    ' Nothing to do
                End Try
            End Try
        End If

        'PERFORM POST-INITIALIZATION ACTIONS

        'IF QB CONNECTION FAILS...
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        'IF SQL ADO.NET CONNECTION FAILS...
        If isSQLConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        'IF CONNECTION (E.G. QB AND SQL CONNECTIONS) SUCCEEDS...
        If Not isQBConFailure And Not isSQLConFailure Then
            'initialize background worker
            worker = New System.ComponentModel.BackgroundWorker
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
    ''' Disposes of background worker instance
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisposeBW()
        ' All the calls share one Try, so the first one that throws skips the rest, and the error
        ' is discarded.
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch EX As Exception
            'do nothing
        End Try
    End Sub
    Public Sub AbortBW()
        ' While isInitializing is True, the worker for this run does not exist yet, or is the
        ' previous one, so no CancelAsync is sent.
        If isInitializing Then
            'do nothing handling is taken care of under the Start.vb Export Customers Button_Click handler
        Else
            worker.CancelAsync()
        End If
    End Sub
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' DisposeBW runs before any message is shown. On error, the message box is shown and
        ' ExportCancelled is called.
        If Not e.Error Is Nothing Then
            'work has generated a fault
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            'BW completed successfully
            DisposeBW()
            ' IsSyncCancelled is set only inside the record loop, so a run that ends before that
            ' loop is treated as complete.
            If Not IsSyncCancelled Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled Then
                Start.ExportCancelled()
            End If
        End If
    End Sub
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar through Start, so the controls are updated on the thread
        ' that owns them.
        Start.Invoke((New ChangeProgressBarHandler(AddressOf ChangeProgressBar)), e.ProgressPercentage, e.UserState)
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        'BEGIN WORK LOGIC
        Dim thread_cmd As New SqlCeCommand

        'assign connection
        thread_cmd.Connection = thread_conn

        'empty current ExportResults table structure
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim thread_reader As SqlCeDataReader = thread_cmd.ExecuteReader
        ' Every column except RowID is dropped, so the structure rebuilt below comes only from the
        ' Fields rows.
        While thread_reader.Read
            If thread_reader.Item(0) IsNot DBNull.Value Then
                If thread_reader.Item(0).ToString = "RowID" Then
                Else
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While

        thread_reader.Close()
        'build current ExportResults table structure
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_cmd.ExecuteReader
        While thread_reader.Read
            If thread_reader.Item(0) IsNot DBNull.Value Then
                ' The column name and SQL type are taken verbatim from the Fields table. Both must
                ' already be valid in SQL Server Compact for ALTER TABLE to succeed.
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While

        thread_reader.Close()
        'clear data from exportresults
        thread_cmd.CommandText = "DELETE From ExportResults"
        thread_cmd.ExecuteNonQuery()

        If IncludeLineItems Then

            'empty current LineItemResults table structure
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value Then
                    If thread_reader.Item(0).ToString = "RowID" Then
                    Else
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_reader.Item(0).ToString
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            thread_reader.Close()
            'build current LineItemResults table structure
            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            thread_reader.Close()
            'clear data from LineItemReulsts
            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()
        End If

        'declare query request dependencies
        Dim query As IAccountQuery = Nothing        'query request
        Dim queryRs As IAccountRetList              'result list
        Dim queryResponse As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim queryRetList As IAccountRetList = Nothing
        Dim queryRet As IAccountRet = Nothing
        Dim counter As Integer = 0
        'declare field variables
        Dim name As String
        Dim qbID As String
        Dim dateCreated As String
        Dim dateModified As String
        Dim shortName As String
        Dim fullName As String
        Dim Parent As String
        Dim Sublevel As String
        Dim type As String
        Dim acctSpecType As String
        Dim acctNumber As String
        Dim descr As String
        Dim totalBalance As String
        Dim Balance As String
        Dim taxLineInfoName As String
        Dim cashFlowClass As String
        Dim dataExtName As String
        Dim dataExtValue As String
        Dim isActive As String
        Dim rowCount As Integer = 0
        'declar datatable variables
        Dim thread_row As DataRow
        Dim thread_count As Integer

        '************** INITIALIZE QUERY **************'
        ''set error logic: STOP on ERROR
        msgSetRq.Attributes.OnError = ENRqOnError.roeStop
        'set query request
        query = msgSetRq.AppendAccountQueryRq()
        'set query filters
        query.ORAccountListQuery.AccountListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)
        'set included fields
        'by default all fields are returned so no need to really define here as thye are defined later
        'set filters
        If IncludeCustomItems Then query.OwnerIDList.Add("0")

        ''build datatables
        Dim thread_data As New DataSet
        thread_data.Tables.Add("temp")
        thread_data.Tables.Add("tempLI")
        Dim thread_temprow As DataRow = Nothing
        Dim thread_temprowLI As DataRow = Nothing

        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_cmd.ExecuteReader
        While thread_reader.Read
            thread_data.Tables("temp").Columns.Add(thread_reader.Item(0).ToString)
        End While
        thread_reader.Close()
        If IncludeLineItems Then
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                thread_data.Tables("tempLI").Columns.Add(thread_reader.Item(0).ToString)
            End While
        End If

        'assign values to variables
        name = Nothing
        qbID = Nothing
        dateCreated = Nothing
        dateModified = Nothing
        isActive = Nothing
        shortName = Nothing
        fullName = Nothing
        Parent = Nothing
        Sublevel = Nothing
        type = Nothing
        acctSpecType = Nothing
        acctNumber = Nothing
        descr = Nothing
        totalBalance = Nothing
        Balance = Nothing
        taxLineInfoName = Nothing
        cashFlowClass = Nothing
        dataExtName = Nothing
        dataExtValue = Nothing

        '************** RUN QUERY **************'
        queryResponse = SessMgr.DoRequests(msgSetRq)

        '************** EVALUATE RESPONSE **************'
        'get the response list
        responseList = queryResponse.ResponseList
        'get the first child in the response list
        response = responseList.GetAt(0)

        ' An error status raises an error, which OnWorkComplete then shows in a message box. Any
        ' other nonzero status, or the type check below failing, skips extraction without raising.
        ' The worker then still finalizes, and Start.ExportComplete runs with an empty
        ' ExportResults.
        If response.StatusCode = 0 Then     'step # 1: process response status code

            'get the response type
            responseType = response.Type
            If responseType.GetValue = ENResponseType.rtAccountQueryRs Then    'step # 2: get the response type.. confirm that it is a response to an AccountQuery request

                queryRetList = response.Detail  'step # 3: extract result list from detail
                ' counter is the last index, not the count. An empty result gives -1, so the loop
                ' below never runs and the export finishes with no rows.
                counter = queryRetList.Count - 1  'step # 4:determine number of items returned in the list...

                'BEGIN restructured retrieval logic
                Dim fraction As Double = 0
                Dim status As String = ""

                For i = 0 To counter
                    'check for cancellation pending
                    If Not worker.CancellationPending Then
                        'update progress
                        fraction = (i / counter) * 100
                        status = "Status: Exporting record # " & (i + 1).ToString & " of " & (counter + 1).ToString
                        'declare datarow objects
                        thread_row = Nothing

                        ' Every field is reset for each record, so a field missing from one
                        ' account cannot carry over the previous account's value.
                        thread_temprow = Nothing
                        thread_temprowLI = Nothing

                        'initialize variables to nothing / blanked
                        name = ""
                        qbID = ""
                        dateCreated = ""
                        dateModified = ""
                        isActive = ""
                        shortName = ""
                        fullName = ""
                        Parent = ""
                        Sublevel = ""
                        type = ""
                        acctSpecType = ""
                        acctNumber = ""
                        descr = ""
                        totalBalance = ""
                        Balance = ""
                        taxLineInfoName = ""
                        cashFlowClass = ""
                        dataExtName = ""
                        dataExtValue = ""

                        queryRet = queryRetList.GetAt(i)

                        ' Optional fields come back as Nothing when absent. Each such field is
                        ' then stored as "".
                        If queryRet.ListID IsNot Nothing Then
                            qbID = queryRet.ListID.GetValue
                        End If
                        If queryRet.IsActive IsNot Nothing Then
                            isActive = queryRet.IsActive.GetValue
                        End If
                        If queryRet.TimeCreated IsNot Nothing Then
                            dateCreated = queryRet.TimeCreated.GetValue
                        End If
                        If queryRet.TimeModified IsNot Nothing Then
                            dateModified = queryRet.TimeModified.GetValue
                        End If
                        If queryRet.Name IsNot Nothing Then
                            shortName = queryRet.Name.GetValue
                        End If
                        If queryRet.FullName IsNot Nothing Then
                            fullName = queryRet.FullName.GetValue
                        End If
                        If queryRet.ParentRef IsNot Nothing Then
                            If queryRet.ParentRef.FullName IsNot Nothing Then
                                Parent = queryRet.ParentRef.FullName.GetValue
                            End If
                        End If
                        If queryRet.Sublevel IsNot Nothing Then
                            Sublevel = queryRet.Sublevel.GetValue
                        End If
                        If queryRet.AccountType IsNot Nothing Then
                            type = queryRet.AccountType.GetAsString
                        End If
                        If queryRet.SpecialAccountType IsNot Nothing Then
                            acctSpecType = queryRet.SpecialAccountType.GetValue
                        End If
                        If queryRet.AccountNumber IsNot Nothing Then
                            acctNumber = queryRet.AccountNumber.GetValue
                        End If
                        If queryRet.Desc IsNot Nothing Then
                            descr = queryRet.Desc.GetValue
                        End If
                        If queryRet.Balance IsNot Nothing Then
                            Balance = queryRet.Balance.GetAsString
                        End If
                        If queryRet.TotalBalance IsNot Nothing Then
                            totalBalance = queryRet.TotalBalance.GetAsString
                        End If
                        If queryRet.TaxLineInfoRet IsNot Nothing Then
                            If queryRet.TaxLineInfoRet.TaxLineName IsNot Nothing Then
                                taxLineInfoName = queryRet.TaxLineInfoRet.TaxLineName.GetValue
                            End If
                        End If
                        If queryRet.CashFlowClassification IsNot Nothing Then
                            cashFlowClass = queryRet.CashFlowClassification.GetAsString
                        End If

                        thread_temprow = thread_data.Tables("temp").NewRow

                        ' Each of these names must exist as a FieldName in Fields for this
                        ' FieldType. Otherwise the DataRow indexer throws, and the error arrives
                        ' in OnWorkComplete.
                        thread_temprow("QuickbooksID") = qbID                           '1
                        thread_temprow("IsActive") = isActive                           '2
                        thread_temprow("DateCreated") = dateCreated                     '3
                        thread_temprow("LastModified") = dateModified                   '4
                        thread_temprow("ShortName") = shortName                         '5
                        thread_temprow("LongName") = fullName                           '6
                        thread_temprow("ParentName") = Parent                           '7
                        thread_temprow("Sublevel") = Sublevel                           '8
                        thread_temprow("AccountType") = type                            '9
                        thread_temprow("SpecialAcctType") = acctSpecType                '10
                        thread_temprow("AccountNumber") = acctNumber                    '11
                        thread_temprow("Description") = descr                           '12
                        thread_temprow("Balance") = Balance                             '13
                        thread_temprow("TotalBalance") = totalBalance                   '14
                        thread_temprow("TaxLineInfo") = taxLineInfoName                 '15
                        thread_temprow("CashFlowClass") = cashFlowClass                 '16
                        If IncludeCustomItems Then
                            If queryRet.DataExtRetList IsNot Nothing Then
                                'setup regex
                                Dim rgx As New System.Text.RegularExpressions.Regex("\W", RegexOptions.IgnoreCase)
                                'compare custom fields in the this current return against the array list
                                For j = 0 To queryRet.DataExtRetList.Count - 1
                                    ' Reset for each entry, so an entry without a value cannot
                                    ' reuse the previous entry's value.
                                    dataExtName = ""
                                    dataExtValue = ""
                                    Dim dataExtRet As IDataExtRet = queryRet.DataExtRetList.GetAt(j)

                                    If dataExtRet.DataExtName IsNot Nothing Then
                                        dataExtName = dataExtRet.DataExtName.GetValue
                                        ' "\W" turns every non-word character into "_". For
                                        ' example, "Due Date" becomes "CSTM_Due_Date". Names
                                        ' differing only in punctuation, such as "A-B" and "A B",
                                        ' map to the same column, and the later value overwrites
                                        ' the earlier one.
                                        dataExtName = rgx.Replace(dataExtName, "_")     'replace all non-alpha characters with underscores to protect against having an SQL incompatible field name such as a field with a - or space in it
                                        dataExtName = "CSTM_" & dataExtName
                                    End If
                                    If dataExtRet.DataExtValue IsNot Nothing Then
                                        ' An empty data extension value is stored as "" rather
                                        ' than read with GetValue.
                                        If dataExtRet.DataExtValue.IsEmpty Then
                                            dataExtValue = ""
                                        Else
                                            dataExtValue = dataExtRet.DataExtValue.GetValue
                                        End If
                                    End If
                                    ' dataExtName starts as "" for each entry. So it is empty, not
                                    ' Nothing, when the entry has no name, and such entries are
                                    ' skipped.
                                    If dataExtName IsNot Nothing Then
                                        If dataExtName = "" Then
                                            'do nothing
                                        Else
                                            ' The column is added both to ExportResults and to the
                                            ' in-memory table, so the later INSERT column list
                                            ' matches the table. Rows added before this point hold
                                            ' DBNull here, which the cleaning loop skips and which
                                            ' the INSERT writes as ''.
                                            If Not thread_data.Tables("temp").Columns.Contains(dataExtName) Then

                                                'logic to add a new column (don't have to worry since it will be blank for all previous records)
                                                'add field but DO NOT append it to the array (will have already all be accounted for since the reader picks up ALL UDFs including the empty ones
                                                'add new column to sql datatable

                                                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dataExtName & " nvarchar(250)"
                                                thread_cmd.ExecuteNonQuery()

                                                'add new column to thread_data datatable
                                                thread_data.Tables("temp").Columns.Add(dataExtName)
                                                thread_temprow(dataExtName) = dataExtValue
                                            Else
                                                thread_temprow(dataExtName) = dataExtValue
                                            End If

                                        End If
                                    End If
                                Next
                            End If
                        End If

                        thread_data.Tables("temp").Rows.Add(thread_temprow)

                        ' This is skipped when counter is 0, because fraction is NaN in that case.
                        ' The Double is converted to Integer when it is passed to ReportProgress.
                        If counter > 0 Then worker.ReportProgress(fraction, status)
                    Else
                        IsSyncCancelled = True
                    End If

                Next
            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If


        'IF SYNC NOT CANCELLED
        If Not IsSyncCancelled Then
            ' Progress is set to 100 before cleaning and insertion, which report no further steps.
            worker.ReportProgress(100, "Status: Finalizing ...")
            'PEFORM DATA CONVERSION :REMOVAL OF NEW LINE AND CR CHARACTERS FROM STRINGS 
            ''set null references to null for garbage collection
            query = Nothing
            queryRs = Nothing
            queryResponse = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            queryRetList = Nothing
            queryRet = Nothing

            ''set variables to avoid querying properties in for loops
            Dim colCount As Integer = thread_data.Tables("temp").Columns.Count - 1
            Dim rowCountDT As Integer = thread_data.Tables("temp").Rows.Count
            Dim colCountLI As Integer = thread_data.Tables("tempLI").Columns.Count - 1
            Dim rowCountDTLI As Integer = thread_data.Tables("tempLI").Rows.Count
            Dim rgxClean As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)
            For Each row As DataRow In thread_data.Tables("temp").Rows
                For i = 0 To colCount
                    If Not row.Item(i) Is DBNull.Value Then
                        ' Newline, carriage return, tab and vertical tab each become ";". For
                        ' example, "Line1\r\nLine2" becomes "Line1;;Line2".
                        row.Item(i) = rgxClean.Replace(row.Item(i), ";")    'remove carriage returns
                        row.Item(i) = Replace(row.Item(i).ToString, ",", "")   'remove commas
                        ' Apostrophes must be removed before the INSERT below, because each value
                        ' is wrapped in single quotes there. Commas and pipes are stripped as
                        ' well.
                        row.Item(i) = Replace(row.Item(i).ToString, "'", "")   'remove apostrophes
                        row.Item(i) = Replace(row.Item(i).ToString, "|", "")   'remove pipelines
                    End If
                Next
            Next
            If IncludeLineItems Then
                For Each row As DataRow In thread_data.Tables("tempLI").Rows
                    For i = 0 To colCountLI
                        If Not row.Item(i) Is DBNull.Value Then
                            row.Item(i) = rgxClean.Replace(row.Item(i), ";")    'remove carriage returns
                            row.Item(i) = Replace(row.Item(i).ToString, ",", "")   'remove commas
                            row.Item(i) = Replace(row.Item(i).ToString, "'", "")   'remove apostrophes
                            row.Item(i) = Replace(row.Item(i).ToString, "|", "")   'remove pipelines
                        End If
                    Next
                Next
            End If

            ''PERFORM DATA INSERTION OF FORMATTED RECORDS INTO SQL TABLE
            Dim colstring As String = ""
            Dim colbuilder As New System.Text.StringBuilder

            ' colstring and each value list both walk the same Columns collection in the same
            ' order, which keeps names and values aligned.
            For Each column As DataColumn In thread_data.Tables("temp").Columns
                colbuilder.Append(column.ColumnName.ToString & ",")
            Next
            colstring = colbuilder.ToString.TrimEnd(",")

            For Each row As DataRow In thread_data.Tables("temp").Rows
                Dim returnstring As String = ""
                Dim builder As New System.Text.StringBuilder
                For Each column As DataColumn In thread_data.Tables("temp").Columns
                    ' Every value is inserted as a quoted string, whatever SQLType the Fields
                    ' table gave the column. DBNull.ToString yields "", so missing values become
                    ' ''.
                    builder.Append("'" & row(column.ColumnName).ToString & "',")
                Next
                returnstring = builder.ToString.TrimEnd(",")

                thread_cmd.CommandText = "INSERT INTO ExportResults (" & colstring & ") VALUES (" & returnstring & ")"
                thread_cmd.ExecuteNonQuery()
            Next

            If IncludeLineItems Then
                Dim colstringLI As String = ""
                Dim colbuilderLI As New System.Text.StringBuilder

                For Each column As DataColumn In thread_data.Tables("tempLI").Columns
                    colbuilderLI.Append(column.ColumnName.ToString & ",")
                Next
                colstringLI = colbuilderLI.ToString.TrimEnd(",")


                For Each row As DataRow In thread_data.Tables("tempLI").Rows
                    Dim returnstringLI As String = ""
                    Dim builderLI As New System.Text.StringBuilder
                    For Each column As DataColumn In thread_data.Tables("tempLI").Columns
                        builderLI.Append("'" & row(column.ColumnName).ToString & "',")
                    Next
                    returnstringLI = builderLI.ToString.TrimEnd(",")

                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & colstringLI & ") VALUES (" & returnstringLI & ")"
                    thread_cmd.ExecuteNonQuery()
                Next
            End If

            thread_reader.Close()
            'delete all UDF columns from ExportResults database that have been given an "excluded" status
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            thread_reader = thread_cmd.ExecuteReader
            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value Then

                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()

                End If

            End While
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' On cancellation the bar is reset to 0. Start.ExportCancelled is called later, from
            ' OnWorkComplete.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        'CLEAN-UP : SET VARIABLES TO NOTHING
        'primary datatable variables
        thread_cmd.Dispose()
        thread_reader.Dispose()
        thread_data.Tables.Clear()
        thread_data.Dispose()
        '--------------------------------------------
    End Sub

#End Region

End Module
