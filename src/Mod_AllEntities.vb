' Exports every customer, employee, vendor and other-name record from QuickBooks into the local
' SQL Server Compact tables ExportResults and, optionally, LineItemResults. InitializeBW reads the
' options from the Start form and opens the QuickBooks session and the database connection held in
' module fields. Only if both succeed does it start a BackgroundWorker, whose OnWork rebuilds the
' result tables' columns from the Fields and LineItemFields rows, runs one entity query, stages
' the records in an in-memory DataSet and inserts them. Progress flows back through
' OnProgressChanged to the form's progress bar and status label. OnWorkComplete calls DisposeBW to
' close everything, then tells the form whether the export completed or was cancelled, and AbortBW
' requests a cancellation that OnWork checks once per record.
Imports System.Text
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports Interop.QBFC10

Module Mod_AllEntities

    ''' <summary>
    ''' Created anew by InitializeBW for each export and disposed by DisposeBW; AbortBW and OnWork
    ''' reach the running worker through this field.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' Database connection owned by this module: opened in InitializeBW, used by every command in
    ''' OnWork on the worker thread, and closed in DisposeBW. ADO.NET resolves |DataDirectory| to
    ''' the application's data directory.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <password>")

    ''' <summary>
    ''' Request set built in InitializeBW from the release and implementation in settings; OnWork
    ''' appends the single entity query to it, and DisposeBW clears its requests after the run.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every export; each run opens a connection and a session on it in
    ''' InitializeBW and ends both in DisposeBW or in the failure paths there.
    ''' </summary>
    Private SessMgr As New QBSessionManager

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; OnWork replaces each match with a
    ''' semicolon so every exported value stays on one line.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' True while InitializeBW is connecting; AbortBW ignores cancellation requests during that
    ''' window because the new worker is not yet running.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' isQBConFailure and isSQLConFailure record which connection step failed in InitializeBW. The
    ''' database step is only attempted when the QuickBooks step succeeded, so at most one of them
    ''' is True per run.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; it decides both whether OnWork writes its
    ''' results and which form callback OnWorkComplete makes.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' IncludeLineItems is copied from a Start form radio button in InitializeBW; OnWork reads only
    ''' this copy to decide whether LineItemResults is rebuilt and filled.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception text from whichever connection step failed; it is appended to the
    ''' message shown to the user.
    ''' </summary>
    Private conFailMsg As String = Nothing

    ''' <summary>
    ''' Captured from the Start form's two date pickers at the start of each run.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects this export's rows in Fields (column FieldType) and LineItemFields (column
    ''' RecordType); those rows define the columns of the result tables.
    ''' </summary>
    Private FieldType As String = "All Entities"

    ''' <summary>
    ''' Resets the per-run flags, snapshots the form options, then connects to QuickBooks and to the
    ''' database in that order. A failure at either step shows a message and calls
    ''' Start.ExportCancelled instead of starting the worker.
    ''' </summary>
    Public Sub InitializeBW()
        ' Set before anything else so an AbortBW call arriving during the connection attempts does
        ' nothing; each of the three exit paths below clears it again.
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

        ' Each flag stays False unless its radio button is checked, since both were reset just
        ' above.
        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim AppName As String
        Dim QBRel As String
        Dim QBImp As Short
        Dim conError As String = ""

        ' Connection parameters come from application settings, so a change there takes effect at
        ' the next export.
        AppName = My.Settings.QBAppName
        QBRel = My.Settings.QBRelease
        QBImp = My.Settings.QBImplementation


        Try
            ' The request set is created before the connection is opened; if any of these three
            ' calls throws, the catch below records the message and tears down whatever part of
            ' the session may have opened.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBRel, QBImp, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            ' An empty company file path asks QuickBooks for the company file it currently has
            ' open, and omDontCare accepts whatever open mode it is in.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True

            ' QBConOK is saved as False at once, so the failed state persists in settings beyond
            ' this run.
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' EndSession and CloseConnection each get their own Try, so a failure to end a session
            ' that never began does not stop the connection from being closed.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception

            End Try
        End Try

        If isQBConFailure = False Then
            Try
                ' Opened only after QuickBooks connected; a QuickBooks failure never reaches the
                ' database.
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True

                ' The QuickBooks session opened above is ended here because the worker will not
                ' run, so DisposeBW is never called for this attempt.
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex2 As Exception

                End Try
            End Try
        End If

        ' Both failure branches finish through Start.ExportCancelled, the same callback
        ' OnWorkComplete uses for a cancelled run.
        If isQBConFailure Then
            isInitializing = False

            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure Then
            isInitializing = False

            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' A new worker is built for every export, with progress reporting and cancellation enabled
        ' and handlers wired to this module's OnWork, OnProgressChanged and OnWorkComplete.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' isInitializing is cleared just before RunWorkerAsync, so from here on AbortBW
            ' forwards cancellation to this worker.
            isInitializing = False
            ' Returns at once; OnWork runs on a thread-pool thread using thread_conn, SessMgr and
            ' msgSetRq as opened above.
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Releases what InitializeBW opened: database connection, worker, pending requests, QuickBooks
    ''' session and connection. It is called only from OnWorkComplete, on both the error and the
    ''' normal path; all steps share one Try, so an exception ends the sequence there and is
    ''' discarded, letting OnWorkComplete go on to notify the form.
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
    ''' Requests cancellation of a running export. While InitializeBW is still connecting the call
    ''' is ignored, so a cancel in that window has no effect and the export proceeds if both
    ''' connections succeed.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then

        Else
            ' CancelAsync only raises CancellationPending; OnWork notices it at its next record,
            ' after ExportResults has already been emptied, and then writes nothing.
            worker.CancelAsync()
        End If

    End Sub

    ''' <summary>
    ''' When OnWork throws, e.Error is set, the message is shown and ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' e.Error is set when OnWork throws, including the exception it raises for a QuickBooks
        ' error status; resources are released before the message box so the session is closed
        ' while the user reads it.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            ' With no error, IsSyncCancelled alone decides the callback: ExportComplete for a
            ' finished run, ExportCancelled when OnWork saw a cancellation request.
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
    ''' Runs for each ReportProgress call from OnWork and passes the percentage and the status text
    ''' carried in UserState to ChangeProgressBar through Start.Invoke, so the controls are updated
    ''' on the thread that owns the form.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Delegate with the same signature as ChangeProgressBar, so it can be passed to Invoke
    ''' together with its two arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' Percentages reaching here lie between 0 and 100, as OnWork's calculation and fixed values
    ''' show; ProgressBar.Value throws for a value outside the bar's Minimum and Maximum.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Does the export on the worker thread. It rebuilds ExportResults, and LineItemResults when
    ''' requested, so their columns match the rows for this FieldType, and empties them. It then
    ''' sends one entity query, stages each returned record as a row of the in-memory temp table,
    ''' replaces line breaks and strips some punctuation, inserts the rows, and finally drops the
    ''' columns marked as not included.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' Shown at 0 percent while QuickBooks processes the query; DoRequests below blocks until
        ' it answers.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")


        '################################################################################
        '#### Prepare SQL Command and Clear ExportResults Table of Custom Fields ...
        '################################################################################

        Dim sqlcmd As New SqlCeCommand
        sqlcmd.Connection = thread_conn

        ' Lists the current columns of ExportResults; every column except RowID is dropped, so
        ' after this loop the table holds RowID only and the columns can be re-added from the
        ' Fields rows.
        sqlcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim sqlReader As SqlCeDataReader = sqlcmd.ExecuteReader()

        Do While sqlReader.Read()
            If Not sqlReader(0) Is DBNull.Value Then
                If sqlReader(0).ToString = "RowID" Then

                Else
                    sqlcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sqlReader(0).ToString
                    sqlcmd.ExecuteNonQuery()
                End If
            End If
        Loop
        sqlReader.Close()

        '################################################################################
        '#### Identify Included Print-Ready Fields Read from the Database ... 
        '################################################################################

        sqlcmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        ' Each Fields row gives a column name and its SQL type, both pasted into ALTER TABLE as
        ' they stand, so SQLType must be a valid SQL Server Compact type expression such as
        ' nvarchar(100).
        sqlReader = sqlcmd.ExecuteReader()

        Do While sqlReader.Read()
            If Not sqlReader(0) Is DBNull.Value Then

                sqlcmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & sqlReader(0).ToString & " " & sqlReader(1).ToString
                sqlcmd.ExecuteNonQuery()

            End If
        Loop
        sqlReader.Close()

        ' Rows from the previous export are removed before QuickBooks is queried, so a failed or
        ' cancelled run leaves ExportResults empty rather than holding old data.
        sqlcmd.CommandText = "DELETE From ExportResults"
        sqlcmd.ExecuteNonQuery()

        '################################################################################

        If IncludeLineItems = True Then

            ' Same rebuild as for ExportResults, applied to LineItemResults with names and types
            ' from LineItemFields, where the export key sits in RecordType.
            sqlcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            sqlReader = sqlcmd.ExecuteReader()

            Do While sqlReader.Read()
                If Not sqlReader(0) Is DBNull.Value Then
                    If sqlReader(0).ToString = "RowID" Then

                    Else
                        sqlcmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & sqlReader(0).ToString
                        sqlcmd.ExecuteNonQuery()
                    End If
                End If
            Loop
            sqlReader.Close()

            sqlcmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            sqlReader = sqlcmd.ExecuteReader()

            Do While sqlReader.Read()
                If Not sqlReader(0) Is DBNull.Value Then

                    sqlcmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & sqlReader(0).ToString & " " & sqlReader(1).ToString
                    sqlcmd.ExecuteNonQuery()

                End If
            Loop
            sqlReader.Close()

            sqlcmd.CommandText = "DELETE From LineItemResults"
            sqlcmd.ExecuteNonQuery()

        End If

        '################################################################################
        '################################################################################

        Dim ItemQ As IEntityQuery = Nothing
        Dim msgSetResp As IMsgSetResponse = Nothing
        Dim respList As IResponseList = Nothing
        Dim resp As IResponse = Nothing
        Dim respType As IResponseType = Nothing
        Dim itemRetList As IOREntityRetList = Nothing
        Dim itemRet As IOREntityRet = Nothing

        Dim i As Integer = 0
        ' recCount is set to the last index of the returned list, one less than the number of
        ' records.
        Dim recCount As Integer = 0

        ' roeContinue lets QuickBooks go on with later requests in the set if one fails; each
        ' request's outcome is then read from its own response.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        ' One entity query with no filters set, asking for customer, employee, vendor and
        ' other-name records together.
        ItemQ = msgSetRq.AppendEntityQueryRq()

        '################################################################################
        '#### Create Land in data set temp ... 
        '################################################################################

        Dim theDSet As New DataSet

        ' temp mirrors the ExportResults columns and tempLI the LineItemResults columns. Columns
        ' are added by name only, so each has the default String type and every value is staged as
        ' text.
        theDSet.Tables.Add("temp")
        theDSet.Tables.Add("tempLI")

        '################################################################################

        Dim tempRow As DataRow = Nothing
        Dim tempRowLI As DataRow = Nothing

        ' Only FieldName is read here; the fixed names assigned to each row further down
        ' (EntityType, QuickBooksID, FullName and the rest) must therefore exist as Fields rows
        ' for this FieldType.
        sqlcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        sqlReader = sqlcmd.ExecuteReader()
        Do While sqlReader.Read()

            theDSet.Tables("temp").Columns.Add(sqlReader(0).ToString)

        Loop
        sqlReader.Close()

        If IncludeLineItems = True Then

            ' tempLI gets one column per LineItemFields row for this RecordType, in the order the
            ' reader returns them.
            sqlcmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            sqlReader = sqlcmd.ExecuteReader()

            Do While sqlReader.Read()

                theDSet.Tables("tempLI").Columns.Add(sqlReader(0).ToString)

            Loop
            sqlReader.Close()

        End If
        '################################################################################
        '#### Assign Printing Variables and Nullify ... 
        '################################################################################

        Dim rEnType As String = Nothing
        Dim rName As String = Nothing
        Dim rActive As String = Nothing
        Dim rSelectiveSales As String = Nothing
        Dim rCOGSAccount As String = Nothing
        Dim rIncomeAccount As String = Nothing
        Dim rCode As String = Nothing
        Dim rCreated As String = Nothing
        Dim rModified As String = Nothing
        Dim rLink As String = Nothing

        Dim rDocNum As String = Nothing
        Dim rItemQuantity As String = Nothing
        Dim rBoxQuantity As String = Nothing
        Dim rPhone As String = Nothing
        Dim rAltPhone As String = Nothing
        Dim rFax As String = Nothing
        Dim rEmail As String = Nothing
        Dim rNotes As String = Nothing

        '################################################################################
        '#### Submit Query Request to Quickbooks ... 
        '################################################################################

        msgSetResp = SessMgr.DoRequests(msgSetRq)
        respList = msgSetResp.ResponseList
        ' Only the first response is read, matching the one query appended. Status code 0 means
        ' success; a nonzero code with severity Error is raised as an exception for OnWorkComplete
        ' to show, and any other nonzero status leaves temp empty, so the run still finishes and
        ' writes no rows.
        resp = respList.GetAt(0)

        '################################################################################
        '#### Process Found Records ... 
        '################################################################################

        If resp.StatusCode = 0 Then
            ' The response type is checked before Detail is treated as an entity list.
            respType = resp.Type

            If respType.GetValue = ENResponseType.rtEntityQueryRs Then
                itemRetList = resp.Detail
                ' Example: with 5 records recCount becomes 4 and the loop below runs i = 0 to 4.
                recCount = itemRetList.Count - 1

                ' recCount + 1 is the real count, so an empty list skips the loop entirely.
                If recCount + 1 > 0 Then

                    Dim percentDone As Double = 0
                    Dim curStatus As String = ""

                    For i = 0 To recCount
                        ' Once cancellation is pending, each remaining iteration only sets
                        ' IsSyncCancelled again; no further records are read and the loop runs out
                        ' its count.
                        If worker.CancellationPending Then
                            IsSyncCancelled = True
                        Else

                            ' Progress runs from 0 at the first record to 100 at the last: with 5
                            ' records, i = 2 gives 2 / 4 * 100 = 50. With a single record recCount
                            ' is 0, the division yields NaN, and the guard further down skips that
                            ' report.
                            percentDone = CDbl(i) / CDbl(recCount) * 100
                            ' The status uses 1-based numbers: i = 2 of 5 records reads record # 3
                            ' of 5.
                            curStatus = "Status: Exporting record # " & (i + 1).ToString & " of " & (recCount + 1).ToString

                            ' All fields are reset per record, so a property absent from this
                            ' record is written as an empty string instead of keeping the previous
                            ' record's value.
                            rEnType = ""
                            rName = ""
                            rActive = ""
                            rSelectiveSales = ""
                            rCode = ""
                            rCreated = ""
                            rModified = ""
                            rCOGSAccount = ""
                            rIncomeAccount = ""
                            rLink = ""

                            rDocNum = ""
                            rItemQuantity = ""
                            rBoxQuantity = ""
                            rPhone = ""
                            rAltPhone = ""
                            rFax = ""
                            rEmail = ""
                            rNotes = ""

                            ' The ElseIf chain below takes the first of CustomerRet, EmployeeRet,
                            ' OtherNameRet and VendorRet that is not Nothing; a record matching
                            ' none keeps every field empty, EntityType included.
                            itemRet = itemRetList.GetAt(i)

                            If Not itemRet.CustomerRet Is Nothing Then

                                rEnType = "Customer"

                                ' Every optional field is checked for Nothing before GetValue, and
                                ' an absent one keeps the empty string. GetValue results are
                                ' converted to String on assignment, so IsActive becomes True or
                                ' False and the times take the current culture's text form.
                                If Not itemRet.CustomerRet.ListID Is Nothing Then
                                    rLink = itemRet.CustomerRet.ListID.GetValue
                                End If

                                If Not itemRet.CustomerRet.IsActive Is Nothing Then
                                    rActive = itemRet.CustomerRet.IsActive.GetValue
                                End If

                                If Not itemRet.CustomerRet.TimeCreated Is Nothing Then
                                    rCreated = itemRet.CustomerRet.TimeCreated.GetValue
                                End If

                                If Not itemRet.CustomerRet.TimeModified Is Nothing Then
                                    rModified = itemRet.CustomerRet.TimeModified.GetValue
                                End If

                                If Not itemRet.CustomerRet.FullName Is Nothing Then
                                    rName = itemRet.CustomerRet.FullName.GetValue
                                End If

                                ' Customers export their billing address; the other three kinds
                                ' read their own address object, mapped into the same seven
                                ' columns in the same way.
                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.Addr1 Is Nothing Then
                                        rDocNum = itemRet.CustomerRet.BillAddress.Addr1.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.Addr2 Is Nothing Then
                                        rBoxQuantity = itemRet.CustomerRet.BillAddress.Addr2.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.Addr3 Is Nothing Then
                                        rItemQuantity = itemRet.CustomerRet.BillAddress.Addr3.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.City Is Nothing Then
                                        rIncomeAccount = itemRet.CustomerRet.BillAddress.City.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.State Is Nothing Then
                                        rCOGSAccount = itemRet.CustomerRet.BillAddress.State.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.PostalCode Is Nothing Then
                                        rCode = itemRet.CustomerRet.BillAddress.PostalCode.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.BillAddress Is Nothing Then
                                    If Not itemRet.CustomerRet.BillAddress.Country Is Nothing Then
                                        rSelectiveSales = itemRet.CustomerRet.BillAddress.Country.GetValue
                                    End If
                                End If

                                If Not itemRet.CustomerRet.Phone Is Nothing Then
                                    rPhone = itemRet.CustomerRet.Phone.GetValue
                                End If

                                If Not itemRet.CustomerRet.AltPhone Is Nothing Then
                                    rAltPhone = itemRet.CustomerRet.AltPhone.GetValue
                                End If

                                If Not itemRet.CustomerRet.Fax Is Nothing Then
                                    rFax = itemRet.CustomerRet.Fax.GetValue
                                End If

                                If Not itemRet.CustomerRet.Email Is Nothing Then
                                    rEmail = itemRet.CustomerRet.Email.GetValue
                                End If

                                If Not itemRet.CustomerRet.Notes Is Nothing Then
                                    rNotes = itemRet.CustomerRet.Notes.GetValue
                                End If

                            ElseIf Not itemRet.EmployeeRet Is Nothing Then

                                ' Same mapping as for customers, but taking Name instead of
                                ' FullName and EmployeeAddress instead of BillAddress.
                                rEnType = "Employee"

                                If Not itemRet.EmployeeRet.ListID Is Nothing Then
                                    rLink = itemRet.EmployeeRet.ListID.GetValue
                                End If

                                If Not itemRet.EmployeeRet.IsActive Is Nothing Then
                                    rActive = itemRet.EmployeeRet.IsActive.GetValue
                                End If

                                If Not itemRet.EmployeeRet.TimeCreated Is Nothing Then
                                    rCreated = itemRet.EmployeeRet.TimeCreated.GetValue
                                End If

                                If Not itemRet.EmployeeRet.TimeModified Is Nothing Then
                                    rModified = itemRet.EmployeeRet.TimeModified.GetValue
                                End If

                                If Not itemRet.EmployeeRet.Name Is Nothing Then
                                    rName = itemRet.EmployeeRet.Name.GetValue
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.Addr1 Is Nothing Then
                                        rDocNum = itemRet.EmployeeRet.EmployeeAddress.Addr1.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.Addr2 Is Nothing Then
                                        rBoxQuantity = itemRet.EmployeeRet.EmployeeAddress.Addr2.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.Addr3 Is Nothing Then
                                        rItemQuantity = itemRet.EmployeeRet.EmployeeAddress.Addr3.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.City Is Nothing Then
                                        rIncomeAccount = itemRet.EmployeeRet.EmployeeAddress.City.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.State Is Nothing Then
                                        rCOGSAccount = itemRet.EmployeeRet.EmployeeAddress.State.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.PostalCode Is Nothing Then
                                        rCode = itemRet.EmployeeRet.EmployeeAddress.PostalCode.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.EmployeeAddress Is Nothing Then
                                    If Not itemRet.EmployeeRet.EmployeeAddress.Country Is Nothing Then
                                        rSelectiveSales = itemRet.EmployeeRet.EmployeeAddress.Country.GetValue
                                    End If
                                End If

                                If Not itemRet.EmployeeRet.Phone Is Nothing Then
                                    rPhone = itemRet.EmployeeRet.Phone.GetValue
                                End If

                                If Not itemRet.EmployeeRet.AltPhone Is Nothing Then
                                    rAltPhone = itemRet.EmployeeRet.AltPhone.GetValue
                                End If

                                If Not itemRet.EmployeeRet.Fax Is Nothing Then
                                    rFax = itemRet.EmployeeRet.Fax.GetValue
                                End If

                                If Not itemRet.EmployeeRet.Email Is Nothing Then
                                    rEmail = itemRet.EmployeeRet.Email.GetValue
                                End If

                                If Not itemRet.EmployeeRet.Notes Is Nothing Then
                                    rNotes = itemRet.EmployeeRet.Notes.GetValue
                                End If

                            ElseIf Not itemRet.OtherNameRet Is Nothing Then

                                ' Other names are labelled Other in EntityType and read Name and
                                ' OtherNameAddress.
                                rEnType = "Other"

                                If Not itemRet.OtherNameRet.ListID Is Nothing Then
                                    rLink = itemRet.OtherNameRet.ListID.GetValue
                                End If

                                If Not itemRet.OtherNameRet.IsActive Is Nothing Then
                                    rActive = itemRet.OtherNameRet.IsActive.GetValue
                                End If

                                If Not itemRet.OtherNameRet.TimeCreated Is Nothing Then
                                    rCreated = itemRet.OtherNameRet.TimeCreated.GetValue
                                End If

                                If Not itemRet.OtherNameRet.TimeModified Is Nothing Then
                                    rModified = itemRet.OtherNameRet.TimeModified.GetValue
                                End If

                                If Not itemRet.OtherNameRet.Name Is Nothing Then
                                    rName = itemRet.OtherNameRet.Name.GetValue
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.Addr1 Is Nothing Then
                                        rDocNum = itemRet.OtherNameRet.OtherNameAddress.Addr1.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.Addr2 Is Nothing Then
                                        rBoxQuantity = itemRet.OtherNameRet.OtherNameAddress.Addr2.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.Addr3 Is Nothing Then
                                        rItemQuantity = itemRet.OtherNameRet.OtherNameAddress.Addr3.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.City Is Nothing Then
                                        rIncomeAccount = itemRet.OtherNameRet.OtherNameAddress.City.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.State Is Nothing Then
                                        rCOGSAccount = itemRet.OtherNameRet.OtherNameAddress.State.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.PostalCode Is Nothing Then
                                        rCode = itemRet.OtherNameRet.OtherNameAddress.PostalCode.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.OtherNameAddress Is Nothing Then
                                    If Not itemRet.OtherNameRet.OtherNameAddress.Country Is Nothing Then
                                        rSelectiveSales = itemRet.OtherNameRet.OtherNameAddress.Country.GetValue
                                    End If
                                End If

                                If Not itemRet.OtherNameRet.Phone Is Nothing Then
                                    rPhone = itemRet.OtherNameRet.Phone.GetValue
                                End If

                                If Not itemRet.OtherNameRet.AltPhone Is Nothing Then
                                    rAltPhone = itemRet.OtherNameRet.AltPhone.GetValue
                                End If

                                If Not itemRet.OtherNameRet.Fax Is Nothing Then
                                    rFax = itemRet.OtherNameRet.Fax.GetValue
                                End If

                                If Not itemRet.OtherNameRet.Email Is Nothing Then
                                    rEmail = itemRet.OtherNameRet.Email.GetValue
                                End If

                                If Not itemRet.OtherNameRet.Notes Is Nothing Then
                                    rNotes = itemRet.OtherNameRet.Notes.GetValue
                                End If

                            ElseIf Not itemRet.VendorRet Is Nothing Then

                                ' Vendors read Name and VendorAddress, with the same column
                                ' mapping as the other branches.
                                rEnType = "Vendor"

                                If Not itemRet.VendorRet.ListID Is Nothing Then
                                    rLink = itemRet.VendorRet.ListID.GetValue
                                End If

                                If Not itemRet.VendorRet.IsActive Is Nothing Then
                                    rActive = itemRet.VendorRet.IsActive.GetValue
                                End If

                                If Not itemRet.VendorRet.TimeCreated Is Nothing Then
                                    rCreated = itemRet.VendorRet.TimeCreated.GetValue
                                End If

                                If Not itemRet.VendorRet.TimeModified Is Nothing Then
                                    rModified = itemRet.VendorRet.TimeModified.GetValue
                                End If

                                If Not itemRet.VendorRet.Name Is Nothing Then
                                    rName = itemRet.VendorRet.Name.GetValue
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.Addr1 Is Nothing Then
                                        rDocNum = itemRet.VendorRet.VendorAddress.Addr1.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.Addr2 Is Nothing Then
                                        rBoxQuantity = itemRet.VendorRet.VendorAddress.Addr2.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.Addr3 Is Nothing Then
                                        rItemQuantity = itemRet.VendorRet.VendorAddress.Addr3.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.City Is Nothing Then
                                        rIncomeAccount = itemRet.VendorRet.VendorAddress.City.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.State Is Nothing Then
                                        rCOGSAccount = itemRet.VendorRet.VendorAddress.State.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.PostalCode Is Nothing Then
                                        rCode = itemRet.VendorRet.VendorAddress.PostalCode.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.VendorAddress Is Nothing Then
                                    If Not itemRet.VendorRet.VendorAddress.Country Is Nothing Then
                                        rSelectiveSales = itemRet.VendorRet.VendorAddress.Country.GetValue
                                    End If
                                End If

                                If Not itemRet.VendorRet.Phone Is Nothing Then
                                    rPhone = itemRet.VendorRet.Phone.GetValue
                                End If

                                If Not itemRet.VendorRet.AltPhone Is Nothing Then
                                    rAltPhone = itemRet.VendorRet.AltPhone.GetValue
                                End If

                                If Not itemRet.VendorRet.Fax Is Nothing Then
                                    rFax = itemRet.VendorRet.Fax.GetValue
                                End If

                                If Not itemRet.VendorRet.Email Is Nothing Then
                                    rEmail = itemRet.VendorRet.Email.GetValue
                                End If

                                If Not itemRet.VendorRet.Notes Is Nothing Then
                                    rNotes = itemRet.VendorRet.Notes.GetValue
                                End If

                            End If

                            'Create and Add Row To Temp Dataset ... 

                            tempRow = theDSet.Tables("temp").NewRow
                            ' Each fixed column name here must match a FieldName row for this
                            ' FieldType; otherwise the indexer throws and the export ends through
                            ' OnWorkComplete's error path.
                            tempRow("EntityType") = rEnType
                            tempRow("QuickBooksID") = rLink
                            tempRow("IsActive") = rActive
                            tempRow("DateCreated") = rCreated
                            tempRow("LastModified") = rModified
                            tempRow("FullName") = rName
                            tempRow("Address_L1") = rDocNum
                            tempRow("Address_L2") = rBoxQuantity
                            tempRow("Address_L3") = rItemQuantity
                            tempRow("Address_City") = rIncomeAccount
                            tempRow("Address_State") = rCOGSAccount
                            tempRow("Address_Postal") = rCode
                            tempRow("Address_Country") = rSelectiveSales
                            tempRow("Phone") = rPhone
                            tempRow("AltPhone") = rAltPhone
                            tempRow("Fax") = rFax
                            tempRow("Email") = rEmail
                            tempRow("Notes") = rNotes

                            ' Rows accumulate in memory for the whole result; nothing reaches the
                            ' database until the loop ends.
                            theDSet.Tables("temp").Rows.Add(tempRow)

                            If recCount > 0 Then
                                worker.ReportProgress(CInt(percentDone), curStatus)
                            End If

                        End If
                    Next i
                End If
            End If
        ElseIf resp.StatusSeverity = "Error" Then
            ' Ends OnWork early; OnWorkComplete receives this exception in e.Error, and
            ' ExportResults stays as emptied above.
            Throw New Exception(resp.StatusMessage)
        End If

        ' A cancelled run writes nothing: the staged rows go with the DataSet at the end, and
        ' ExportResults stays empty with every Fields column still present.
        If IsSyncCancelled = False Then

            ' Reported at 100 so the bar is full while the rows are cleaned and written.
            worker.ReportProgress(100, "Status: Finalizing ...")

            ItemQ = Nothing
            msgSetResp = Nothing
            respList = Nothing
            resp = Nothing
            respType = Nothing
            itemRetList = Nothing
            itemRet = Nothing

            Dim r As DataRow, c As Integer
            Dim cc, rc As Integer
            Dim crrc, rrc As Integer

            ' cc and crrc are last column indexes, not counts, to suit the 0-based For loops
            ' below; rc and rrc hold row counts.
            cc = theDSet.Tables("temp").Columns.Count - 1
            rc = theDSet.Tables("temp").Rows.Count

            crrc = theDSet.Tables("tempLI").Columns.Count - 1
            rrc = theDSet.Tables("tempLI").Rows.Count

            ' Built once and reused for every cell of both tables.
            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            For Each r In theDSet.Tables("temp").Rows
                For c = 0 To cc
                    If Not r(c) Is DBNull.Value Then
                        ' Example: a note "Line one", a CR LF pair and "Line two" becomes "Line
                        ' one;;Line two", because CR and LF are matched separately.
                        r(c) = rgx.Replace(r(c), ";")

                        ' Commas, apostrophes and pipes are then removed outright; without
                        ' apostrophes, no value can close the single-quoted literal it is placed
                        ' in by the INSERT below.
                        r(c) = Replace(r(c).ToString, ",", "")
                        r(c) = Replace(r(c).ToString, "'", "")
                        r(c) = Replace(r(c).ToString, "|", "")

                    End If
                Next
            Next

            ' The line-item rows are cleaned the same way.
            If IncludeLineItems = True Then

                For Each r In theDSet.Tables("tempLI").Rows
                    For c = 0 To crrc
                        If Not r(c) Is DBNull.Value Then
                            r(c) = rgx.Replace(r(c), ";")

                            r(c) = Replace(r(c).ToString, ",", "")
                            r(c) = Replace(r(c).ToString, "'", "")
                            r(c) = Replace(r(c).ToString, "|", "")

                        End If
                    Next
                Next

            End If

            '################################################################################

            Dim colString As String = ""
            Dim f As DataColumn = Nothing
            Dim sb As New StringBuilder

            ' colString becomes the comma-separated list of temp's column names, for example
            ' EntityType,QuickBooksID,...; TrimEnd removes the trailing comma the loop leaves.
            For Each f In theDSet.Tables("temp").Columns
                sb.Append(f.ColumnName.ToString & ",")
            Next

            colString = sb.ToString.TrimEnd(",")

            '================================================================================

            Dim r2 As DataRow = Nothing


            ' One INSERT per staged row; names and values are listed in the same column order, so
            ' the n-th value lands in the n-th named column.
            For Each r2 In theDSet.Tables("temp").Rows

                Dim valString As String = ""
                Dim u As DataColumn = Nothing
                Dim sb2 As New StringBuilder

                For Each u In theDSet.Tables("temp").Columns
                    ' Each value goes in as a quoted literal, an empty string as '', and the
                    ' database converts it to the column's SQLType.
                    sb2.Append("'" & r2(u.ColumnName).ToString & "',")
                Next

                valString = sb2.ToString.TrimEnd(",")

                sqlcmd.CommandText = "INSERT INTO ExportResults (" & colString & ") VALUES (" & valString & ")"
                sqlcmd.ExecuteNonQuery()

            Next

            '################################################################################
            '################################################################################

            If IncludeLineItems = True Then
                ' Line items are written the same way into LineItemResults, using tempLI's
                ' columns.
                Dim colStringLI As String = ""
                Dim fLI As DataColumn = Nothing
                Dim sbLI As New StringBuilder

                For Each fLI In theDSet.Tables("tempLI").Columns
                    sbLI.Append(fLI.ColumnName.ToString & ",")
                Next

                colStringLI = sbLI.ToString.TrimEnd(",")

                '================================================================================

                Dim r2LI As DataRow = Nothing

                For Each r2LI In theDSet.Tables("tempLI").Rows

                    Dim valStringLI As String = ""
                    Dim uLI As DataColumn = Nothing
                    Dim sb2LI As New StringBuilder

                    For Each uLI In theDSet.Tables("tempLI").Columns
                        sb2LI.Append("'" & r2LI(uLI.ColumnName).ToString & "',")
                    Next

                    valStringLI = sb2LI.ToString.TrimEnd(",")

                    sqlcmd.CommandText = "INSERT INTO LineItemResults (" & colStringLI & ") VALUES (" & valStringLI & ")"
                    sqlcmd.ExecuteNonQuery()

                Next
            End If

            '################################################################################

            sqlcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"

            ' Once the rows are in, columns whose Fields row has IsIncluded = 'False' are dropped,
            ' leaving RowID plus the included fields. They exist up to this point because the
            ' fixed assignments and the INSERTs above need every column present.
            sqlReader = sqlcmd.ExecuteReader()

            Do While sqlReader.Read()
                If Not sqlReader(0) Is DBNull.Value Then

                    sqlcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sqlReader(0).ToString
                    sqlcmd.ExecuteNonQuery()

                End If
            Loop

            ' Shown while OnWorkComplete's call to DisposeBW ends the QuickBooks session.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' Percent 0 resets the bar for a cancelled run.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Reached on both the finished and the cancelled path, but not after an exception thrown
        ' earlier in OnWork.
        sqlcmd.Dispose()
        sqlReader.Dispose()

        theDSet.Tables.Clear()
        theDSet.Dispose()
    End Sub


End Module
