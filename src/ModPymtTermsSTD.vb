' Exports QuickBooks standard payment terms into a local SQL Server Compact table. InitializeBW
' copies the form options into module flags, opens a QuickBooks session and the database
' connection, and then starts a BackgroundWorker. The worker's OnWork handler rebuilds the
' ExportResults columns (and LineItemResults when line items are chosen) from the Fields metadata,
' queries the terms, stages them in an in-memory DataSet, cleans the text and inserts one row per
' standard term. Progress reaches the Start form through ReportProgress and a marshalled delegate,
' and OnWorkComplete calls DisposeBW to tear down both connections before telling the form whether
' the export finished or was cancelled. The flags, session manager, request set and connection are
' module-level state shared by all of these steps, and InitializeBW must run first because it
' creates the worker the others use.
Imports Interop.QBFC10
Imports System.Text
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions

Module ModPymtTermsSTD

    ''' <summary>
    ''' A new worker is created on each successful InitializeBW call, and the three event handlers
    ''' are attached to that instance.
    ''' </summary>
    Dim worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is connecting, so AbortBW ignores a cancel request that arrives
    ''' before the worker exists or starts.
    ''' </summary>
    Dim isInitializing As Boolean = False
    ''' <summary>
    ''' Failure flags set by InitializeBW. The worker starts only when both stay False.
    ''' </summary>
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation. OnWorkComplete reads it to choose between
    ''' ExportComplete and ExportCancelled.
    ''' </summary>
    Dim IsSyncCancelled As Boolean = False
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    Dim conFailMsg As String = Nothing
    Dim StartDate As Date = Nothing
    Dim EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects this export's column definitions: it matches the FieldType column in Fields
    ''' and the RecordType column in LineItemFields.
    ''' </summary>
    Dim FieldType As String = "Payment Terms (Standard)"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each match is replaced by ";" during
    ''' cleaning so that every value stays on one line.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    'Stuff Needed for Quickbooks Connection
    Dim msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves the module. It is opened in InitializeBW and closed either on a
    ''' failure there or in DisposeBW.
    ''' </summary>
    Dim SessMgr As New QBSessionManager

    'Thread-specific Connection to SQL Database
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Runs on the caller's thread and must finish before any work starts. It resets every flag
    ''' from the previous run, connects, reports any failure to the user, and launches the worker
    ''' only when both connections succeed.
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

        ' The radio-button states are copied into module flags, so OnWork reads the flags rather
        ' than the form's controls.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        'Fetch Needed Quickbooks Parameters
        Dim QBFileName As String = My.Settings.QBAppName
        Dim C_QBFileMode As String = My.Settings.QBRelease
        Dim C_QBAppID As Short = CShort(My.Settings.QBImplementation)

        'Establish QB Connectivity
        Try
            ' The request set is built before the connection is opened. OnWork later appends the
            ' terms query to this same object.
            msgSetRq = SessMgr.CreateMsgSetRequest(C_QBFileMode, C_QBAppID, 0)
            SessMgr.OpenConnection("", QBFileName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failed connection is recorded in the saved settings as well as in the module
            ' flag.
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' Each cleanup call has its own Try, so a failing EndSession (for example, when no
            ' session was begun) still lets CloseConnection run.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
                'Ignore these errors
            End Try

        End Try

        'Open the database connection 
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        'Check for any failures
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' A database failure means the QuickBooks session did open, so that session is ended here
        ' before the user is told.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex As Exception
                'Ignore these errors
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        'Setup and run the background worker following a successful connection to Database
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
    ''' All five calls share one Try, so the first call that throws skips the rest. It runs after
    ''' OnWork returns, from OnWorkComplete, on both the error path and the normal path.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
            'Ignore the error
        End Try

    End Sub

    ''' <summary>
    ''' Only requests cancellation. OnWork checks CancellationPending once per record, so the stop
    ''' takes effect at the next record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            'Do Nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        ' An exception thrown in OnWork, including the QuickBooks status error, arrives here as
        ' e.Error. Cleanup runs before the message box in both branches.
        If Not e.Error Is Nothing Then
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

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Start.Invoke runs ChangeProgressBar on the form's thread and passes the percentage and
        ' status text.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        ' The value must lie within the bar's range. OnWork only sends values from 0 to 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub


    ''' <summary>
    ''' Runs on the worker thread and uses the connection that InitializeBW opened. The table
    ''' rebuild, query, staging, cleaning and insert steps must run in this order, because the
    ''' INSERTs name the columns that the rebuild created.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Create a temporary command
        Dim dbcmd As New SqlCeCommand
        dbcmd.Connection = thread_conn

        'Delete fields from existing table
        dbcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every column except RowID is dropped, so the table can be rebuilt from the current
        ' Fields rows.
        Dim dbread As SqlCeDataReader = dbcmd.ExecuteReader

        While dbread.Read
            If Not dbread(0) Is System.DBNull.Value Then
                If Not dbread(0).ToString = "RowID" Then
                    dbcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dbread(0).ToString
                    dbcmd.ExecuteNonQuery()
                End If
            End If
        End While

        'Create empty columns and set column properties
        dbcmd.CommandText = "SELECT FieldName, SQLType From Fields" & " Where FieldType = '" & FieldType & "'"
        dbread.Close()
        dbread = dbcmd.ExecuteReader
        While dbread.Read
            If Not dbread(0) Is System.DBNull.Value Then
                ' The column name and SQL type are used exactly as they are stored in Fields, so
                ' every field for this FieldType exists in the table, including fields not marked
                ' for inclusion.
                dbcmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dbread(0).ToString() & " " & dbread(1).ToString()
                dbcmd.ExecuteNonQuery()
            End If
        End While
        ' Removes rows left over from the previous export, because only the columns have been
        ' rebuilt so far.
        dbcmd.CommandText = "DELETE From ExportResults"
        dbcmd.ExecuteNonQuery()

        'Delete fields from existing line item table
        If IncludeLineItems = True Then

            ' The same drop-and-rebuild runs for LineItemResults, but only when line items were
            ' requested.
            dbcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            dbread.Close()
            dbread = dbcmd.ExecuteReader

            While dbread.Read
                If Not dbread(0) Is System.DBNull.Value Then
                    If Not dbread(0).ToString = "RowID" Then
                        dbcmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & dbread(0).ToString
                        dbcmd.ExecuteNonQuery()
                    End If
                End If
            End While

            'Create empty line item columns and set column properties
            dbcmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields" & " Where RecordType = '" & FieldType & "'"
            dbread.Close()
            dbread = dbcmd.ExecuteReader
            While dbread.Read
                If Not dbread(0) Is System.DBNull.Value Then
                    dbcmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & dbread(0).ToString() & " " & dbread(1).ToString()
                    dbcmd.ExecuteNonQuery()
                End If
            End While
            dbcmd.CommandText = "DELETE From LineItemResults"
            dbcmd.ExecuteNonQuery()

        End If


        'Declaration of variables needed for the QB Class to pull data and generate results
        Dim ItemQuery As ITermsQuery = Nothing
        Dim msgSetResponse As IMsgSetResponse = Nothing
        Dim respList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim respType As IResponseType = Nothing
        Dim termsRet As IORTermsRetList = Nothing 'Collection of ItemRets
        Dim ItemRet As IORTermsRet = Nothing 'Contains specific Item Data
        Dim callCount As Integer = 0
        Dim rCount As Integer = 0

        'Advise Quickbooks on how to handle potential errors and exceptions
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        'Fires up the message set container
        ItemQuery = msgSetRq.AppendTermsQueryRq() 'Append Item Query Request

        ' asAll makes the query return inactive terms as well as active ones.
        ItemQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        'Create data set for recparsing and manipulation of data as needed
        Dim IxbeBexResults As New DataSet
        ' The in-memory DataSet stages the rows. Its tables exist only for this run and are
        ' cleared at the end.
        IxbeBexResults.Tables.Add("temp")
        IxbeBexResults.Tables.Add("tempLI")
        Dim tableRow As DataRow = Nothing
        Dim tLIRow As DataRow = Nothing

        'Add the export field columns to the data set
        dbcmd.CommandText = "SELECT FieldName From Fields" & " Where FieldType = '" & FieldType & "'"
        dbread.Close()
        dbread = dbcmd.ExecuteReader
        While dbread.Read
            IxbeBexResults.Tables("temp").Columns.Add(dbread(0).ToString())
        End While

        If IncludeLineItems = True Then
            dbcmd.CommandText = "SELECT LineItemField From LineItemFields" & " Where RecordType = '" & FieldType & "'"
            dbread.Close()
            dbread = dbcmd.ExecuteReader
            While dbread.Read
                IxbeBexResults.Tables("tempLI").Columns.Add(dbread(0).ToString())
            End While
        End If

        'Initialize variables that will be used to populate the ExportResult database table with PARENT record data
        Dim qbID As String = Nothing
        Dim isActive As String = Nothing
        Dim dtCreated As String = Nothing
        Dim dtModified As String = Nothing
        Dim name As String = Nothing
        Dim dateDue As String = Nothing
        Dim discDate As String = Nothing
        Dim discRate As String = Nothing

        'Start Actual Call of Quickbooks
        'Call Quickbooks to process pending request
        msgSetResponse = SessMgr.DoRequests(msgSetRq)
        respList = msgSetResponse.ResponseList 'Creates a new response list to parse

        ' Only the first response is read, because exactly one request was appended.
        response = respList.GetAt(0)
        ' An error status ends the export with its message. Any other non-zero status leaves the
        ' dataset empty, and the export still finishes as complete with no rows.
        If response.StatusCode = 0 Then

            'Set values for response code * type
            respType = response.Type
            If respType.GetValue = ENResponseType.rtTermsQueryRs Then
                termsRet = response.Detail 'Assign items in response as links to ListIDs
                ' rCount holds the last index, not the count. For example, 5 terms give rCount 4,
                ' and the loop runs from 0 to 4.
                rCount = termsRet.Count - 1

                If rCount + 1 > 0 Then

                    Dim curProgress As Double = 0
                    Dim curStr As String = ""

                    'Loop through all records
                    For callCount = 0 To rCount
                        ' Once cancellation is pending, the loop keeps running through the
                        ' remaining indexes but only sets the flag again, so no further rows are
                        ' staged.
                        If Not worker.CancellationPending Then
                            ' Example: with 5 terms, record index 2 gives 2/4*100 = 50, and the
                            ' last record gives 100. With one term, rCount is 0, so 0/0 yields
                            ' NaN, and the check at the reporting step skips the report.
                            curProgress = (CDbl(callCount) / CDbl(rCount)) * 100
                            curStr = "Status: Exporting record # " & (callCount + 1).ToString & " of " & (rCount + 1).ToString
                            ' The values are reset for each record, so a field missing from one
                            ' term is written as an empty string rather than the previous term's
                            ' value.
                            qbID = ""
                            isActive = ""
                            dtCreated = ""
                            dtModified = ""
                            name = ""
                            dateDue = ""
                            discDate = ""
                            discRate = ""

                            ItemRet = termsRet.GetAt(callCount)
                            ' Each entry holds either standard terms or date-driven terms. Only
                            ' standard terms produce a row, but the other kind still advances the
                            ' progress count.
                            If Not ItemRet.StandardTermsRet Is Nothing Then
                                'Add record attributes to dataset
                                If Not ItemRet.StandardTermsRet.ListID Is Nothing Then qbID = ItemRet.StandardTermsRet.ListID.GetValue
                                If Not ItemRet.StandardTermsRet.IsActive Is Nothing Then isActive = ItemRet.StandardTermsRet.IsActive.GetValue
                                If Not ItemRet.StandardTermsRet.TimeCreated Is Nothing Then dtCreated = ItemRet.StandardTermsRet.TimeCreated.GetValue
                                If Not ItemRet.StandardTermsRet.TimeModified Is Nothing Then dtModified = ItemRet.StandardTermsRet.TimeModified.GetValue
                                If Not ItemRet.StandardTermsRet.Name Is Nothing Then name = ItemRet.StandardTermsRet.Name.GetValue
                                If Not ItemRet.StandardTermsRet.StdDueDays Is Nothing Then dateDue = ItemRet.StandardTermsRet.StdDueDays.GetValue
                                If Not ItemRet.StandardTermsRet.StdDiscountDays Is Nothing Then discDate = ItemRet.StandardTermsRet.StdDiscountDays.GetValue
                                ' The discount uses GetAsString. The other values are turned into
                                ' strings by Visual Basic's implicit conversion, so IsActive
                                ' becomes "True" or "False" and times follow the current culture.
                                If Not ItemRet.StandardTermsRet.DiscountPct Is Nothing Then discRate = ItemRet.StandardTermsRet.DiscountPct.GetAsString

                                'Write Data to Database
                                tableRow = IxbeBexResults.Tables("temp").NewRow
                                tableRow("QuickbooksID") = qbID
                                tableRow("IsActive") = isActive
                                tableRow("DateCreated") = dtCreated
                                tableRow("LastModified") = dtModified
                                tableRow("Name") = name
                                tableRow("DueInDays") = dateDue
                                tableRow("DiscInDays") = discDate
                                tableRow("DiscRate") = discRate
                                IxbeBexResults.Tables("temp").Rows.Add(tableRow)

                            End If

                            If rCount > 0 Then
                                worker.ReportProgress(CInt(curProgress), curStr)
                            End If

                        Else
                            'Operation was cancelled. Do NOT perform any operations with the results of the response message

                            IsSyncCancelled = True

                        End If
                    Next

                End If

            End If

        ElseIf response.StatusSeverity = "Error" Then
            ' This surfaces in OnWorkComplete as e.Error. A non-zero status that is not an error
            ' skips staging, and the export finishes with no rows.
            Throw New Exception(response.StatusMessage)
        End If

        'Check to see if sync as interrupted. 
        ' If it was, don't perform any cleanup.

        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")
            ItemQuery = Nothing
            msgSetResponse = Nothing
            respList = Nothing
            response = Nothing
            respType = Nothing
            termsRet = Nothing 'Collection of ItemRets
            ItemRet = Nothing 'Contains specific Item Data

            'Validate the data
            Dim x As Integer
            ' This is the last column index, used as the bound of the For loop below.
            Dim VendorColumns As Integer = IxbeBexResults.Tables("temp").Columns.Count - 1
            Dim VendorRows As Integer = IxbeBexResults.Tables("temp").Rows.Count
            Dim y As Integer
            Dim LIColumns As Integer = IxbeBexResults.Tables("tempLI").Columns.Count - 1
            Dim LIRows As Integer = IxbeBexResults.Tables("tempLI").Rows.Count

            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Example: "Net 30,\r\nEOM" becomes "Net 30;;EOM", because each control character
            ' turns into ";" and the comma is removed. Single quotes are stripped, which keeps
            ' each value from ending the quoted literal in the INSERT built below.
            For Each curRow As DataRow In IxbeBexResults.Tables("temp").Rows
                For x = 0 To VendorColumns
                    If Not curRow(x) Is System.DBNull.Value Then
                        curRow(x) = rgx.Replace(CStr(curRow(x)), ";")
                        curRow(x) = Replace(curRow(x).ToString, ",", "")
                        curRow(x) = Replace(curRow(x).ToString, "'", "")
                        curRow(x) = Replace(curRow(x).ToString, "|", "")
                    End If
                Next
            Next

            ' The line-item rows get the same cleaning as the parent rows when that option is set.
            If IncludeLineItems = True Then
                For Each curRow As DataRow In IxbeBexResults.Tables("tempLI").Rows
                    For y = 0 To LIColumns
                        If Not curRow(y) Is System.DBNull.Value Then
                            curRow(y) = rgx.Replace(CStr(curRow(y)), ";")
                            curRow(y) = Replace(curRow(y).ToString, ",", "")
                            curRow(y) = Replace(curRow(y).ToString, "'", "")
                            curRow(y) = Replace(curRow(y).ToString, "|", "")
                        End If
                    Next
                Next

            End If

            'Insert records into the ExportResults table through a bulky SQL command (each field is a column in the 1 table)

            Dim fieldList As String = ""
            Dim fieldArray As New StringBuilder
            ' The field list and each value list come from the same column collection in the same
            ' order, so the names and values line up position by position.
            For Each col As DataColumn In IxbeBexResults.Tables("temp").Columns
                fieldArray.Append(col.ColumnName.ToString & ",")
            Next
            fieldList = fieldArray.ToString.TrimEnd(",")

            For Each rows As DataRow In IxbeBexResults.Tables("temp").Rows
                Dim rowValue As String = ""
                Dim rowvalueArray As New StringBuilder
                For Each Col As DataColumn In IxbeBexResults.Tables("temp").Columns
                    ' Every value is written as a quoted string literal, whatever SQLType the
                    ' column was given.
                    rowvalueArray.Append("'" & CStr(rows(Col.ColumnName).ToString) & "',")
                Next
                rowValue = rowvalueArray.ToString.TrimEnd(",")
                ' One INSERT is executed per staged row, and each uses the RowID-free column list.
                dbcmd.CommandText = "INSERT INTO ExportResults (" & fieldList & ") VALUES (" & rowValue & ")"
                dbcmd.ExecuteNonQuery()
            Next

            'Add LineItems to Table
            If IncludeLineItems = True Then
                Dim fieldList2 As String = ""
                Dim fieldArray2 As New StringBuilder
                For Each col2 As DataColumn In IxbeBexResults.Tables("tempLI").Columns
                    fieldArray2.Append(col2.ColumnName.ToString & ",")
                Next
                fieldList2 = fieldArray2.ToString.TrimEnd(",")

                For Each rows2 As DataRow In IxbeBexResults.Tables("tempLI").Rows
                    Dim rowValue2 As String = ""
                    Dim rowvalueArray2 As New StringBuilder
                    For Each Col2 As DataColumn In IxbeBexResults.Tables("tempLI").Columns
                        rowvalueArray2.Append("'" & CStr(rows2(Col2.ColumnName).ToString) & "',")
                    Next
                    rowValue2 = rowvalueArray2.ToString.TrimEnd(",")
                    dbcmd.CommandText = "INSERT INTO LineItemResults (" & fieldList2 & ") VALUES (" & rowValue2 & ")"

                    dbcmd.ExecuteNonQuery()
                Next
            End If

            'Delete Unwanted Fields
            dbcmd.CommandText = "SELECT FieldName From Fields" & " Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            dbread.Close()
            dbread = dbcmd.ExecuteReader
            While dbread.Read
                If Not dbread(0) Is System.DBNull.Value Then
                    dbcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dbread(0).ToString()
                    dbcmd.ExecuteNonQuery()
                End If
            End While

            ' This is the last status sent before OnWorkComplete runs DisposeBW, which ends the
            ' QuickBooks session.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' On cancellation the inserts and the column drops are skipped, so ExportResults keeps
            ' its rebuilt columns and no rows.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        'Cleanup
        dbcmd.Dispose()
        ' Only the last reader is disposed here. Earlier ones were closed before dbread was
        ' reassigned.
        dbread.Dispose()
        ' Clearing the tables releases the staged rows before the DataSet is disposed.
        IxbeBexResults.Tables.Clear()
        IxbeBexResults.Dispose()


    End Sub


End Module
