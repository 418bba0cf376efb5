' Exports the customer-type list from QuickBooks into a local SQL Server Compact file on a
' background thread, with progress shown on the Start form. InitializeBW opens the QuickBooks
' session and the database connection and starts the worker only if both succeed. OnWork rebuilds
' the ExportResults table to match the configured fields, queries every customer type and cleans
' each value. It then inserts the rows and drops the excluded columns. The session manager,
' request set, connection and flags are module-level state shared by these steps, and
' OnWorkComplete calls DisposeBW to release them before telling Start how the run ended.
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports Interop

Module ModCustomerTypes

    ''' <summary>
    ''' Created fresh by each successful InitializeBW call; AbortBW and OnWork both reach it through
    ''' this module-level field.
    ''' </summary>
    Dim worker As BackgroundWorker


    'Global Variables
    Dim isInitializing As Boolean = False
    ''' <summary>
    ''' These flags are reset at the start of every InitializeBW call. Only IsSyncCancelled is read
    ''' after the worker finishes, in OnWorkComplete.
    ''' </summary>
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    Dim IsSyncCancelled As Boolean = False
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the message of the most recent connection exception so the failure dialog can append
    ''' it as details.
    ''' </summary>
    Dim conFailMsg As String = Nothing
    Dim StartDate As DateTime = Nothing
    Dim EndDate As DateTime = Nothing
    ''' <summary>
    ''' The key used to select this record type's rows from both the Fields and LineItemFields
    ''' configuration tables.
    ''' </summary>
    Dim FieldType As String = "Customer Types"

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; OnWork replaces each match with a
    ''' semicolon before inserting values.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    'Quickbooks Variables
    Dim msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is shared by InitializeBW (open), OnWork (DoRequests) and DisposeBW (end
    ''' and close), so the session stays open for the whole run.
    ''' </summary>
    Dim SessMgr As New QBFC10.QBSessionManager


    'Variables for the SQL Compact connection

    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <db-password>")

    ''' <summary>
    ''' Resets state and captures the form's choices. It then connects to QuickBooks before the
    ''' database. The background worker is started only when neither step failed; otherwise a
    ''' message is shown and Start.ExportCancelled is called.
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

        'Quickbooks session information
        Dim appName As String
        Dim qbVersion As String
        Dim qbImp As Short

        Dim appID As String = ""
        appName = My.Settings.QBAppName
        qbVersion = My.Settings.QBRelease
        ' The implementation setting is stored as text or another type and narrowed to Short,
        ' because CreateMsgSetRequest takes the country/implementation as a Short.
        qbImp = CShort(My.Settings.QBImplementation)

        Try
            ' The request set is created before the connection opens; OnWork later appends its
            ' query to this same object.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbVersion, qbImp, 0)
            SessMgr.OpenConnection(appID, appName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failure is written to user settings and saved immediately so it persists even if
            ' the application closes.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try so that a failing EndSession (for example when no
            ' session was begun) still lets CloseConnection run.
            Try
                SessMgr.EndSession()
            Catch ex1 As Exception

            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex1 As Exception

            End Try
        End Try

        ' The database is opened only after QuickBooks succeeded, so at most one of the two
        ' failure flags can be set and only one dialog is shown.
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure Then
            isInitializing = False
            ' The QuickBooks session was opened successfully on this path, so it must be ended and
            ' closed here because the worker, and thus DisposeBW, will never run.
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared just before starting so that AbortBW from this point on calls CancelAsync on
            ' the new worker instead of ignoring the request.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    'Method to wrap up background task.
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
    ''' While InitializeBW is still running, the worker field may be Nothing or belong to an earlier
    ''' run, so the cancel request is ignored.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then

        Else
            ' CancelAsync only sets CancellationPending; OnWork checks it once per record and
            ' records the outcome in IsSyncCancelled.
            worker.CancelAsync()
        End If
    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' When the worker throws, the message is shown and ExportCancelled is called on Start.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            ' Resources are released before Start is notified, so Start can begin a new export
            ' immediately. Cancellation is judged from IsSyncCancelled because OnWork never sets
            ' e.Cancel.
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
        ' Invoke runs ChangeProgressBar synchronously on Start's UI thread, passing the percentage
        ' and the status text carried in UserState.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' ProgressBar.Value throws outside Minimum..Maximum; OnWork only reports values from 0 to
        ' 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It rebuilds the result tables' schemas, queries QuickBooks and
    ''' collects rows into a DataSet. When not cancelled, it sanitizes and inserts the rows and then
    ''' removes the excluded columns. An exception anywhere reaches OnWorkComplete through e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Adds new fields to existing ExportResults table. Surely another crappy way to do this but seems to work.
        Dim prepCMD As New SqlCeCommand
        prepCMD.Connection = thread_conn
        prepCMD.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
            ' Every column except RowID is dropped, so the ADD loop below can recreate the table's
            ' columns exactly from the current Fields configuration, each using the SQL type
            ' stored in its SQLType column.
            Dim ColdrMain As SqlCeDataReader = prepCMD.ExecuteReader()
            While ColdrMain.Read
                If Not ColdrMain.Item(0) Is DBNull.Value Then
                    If Not ColdrMain.Item(0).ToString = "RowID" Then
                        prepCMD.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & ColdrMain.Item(0).ToString
                        prepCMD.ExecuteNonQuery()
                    End If

                End If
            End While

            prepCMD.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
            ColdrMain.Close()
            ColdrMain = prepCMD.ExecuteReader()
            While ColdrMain.Read
                If Not ColdrMain.Item(0) Is DBNull.Value Then
                    prepCMD.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & ColdrMain.Item(0).ToString & " " & ColdrMain.Item(1).ToString
                    prepCMD.ExecuteNonQuery()
                End If
            End While
            'Delete any existing data from the ExportResults table
            prepCMD.CommandText = "DELETE From ExportResults"
            ' Clears rows left from the previous export; this happens before QuickBooks is
            ' queried, so a cancelled or failed run also leaves the table empty.
            prepCMD.ExecuteNonQuery()

            ' The LineItemResults table is rebuilt the same way, from LineItemFields rows whose
            ' RecordType matches FieldType.
            If IncludeLineItems = True Then
                'Adds new fields to existing LineItemResults table. Surely another crappy way to do this but seems to work.
                prepCMD.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
                ColdrMain.Close()
                ColdrMain = prepCMD.ExecuteReader()

                While ColdrMain.Read
                    If Not ColdrMain.Item(0) Is DBNull.Value Then
                        If Not ColdrMain.Item(0).ToString = "RowID" Then
                            prepCMD.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & ColdrMain.Item(0).ToString
                            prepCMD.ExecuteNonQuery()
                        End If
                    End If
                End While

                prepCMD.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
                ColdrMain.Close()
                ColdrMain = prepCMD.ExecuteReader()
                While ColdrMain.Read

                    If Not ColdrMain.Item(0) Is DBNull.Value Then
                        prepCMD.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & ColdrMain.Item(0).ToString & " " & ColdrMain.Item(1).ToString
                        prepCMD.ExecuteNonQuery()
                    End If

                End While
                'Delete any existing data from the LineItemResults table
                prepCMD.CommandText = "DELETE From LineItemResults"
                prepCMD.ExecuteNonQuery()
            End If


        Dim query As QBFC10.ICustomerTypeQuery = Nothing

            Dim responseSet As QBFC10.IMsgSetResponse = Nothing
            Dim responseList As QBFC10.IResponseList = Nothing
            Dim response As QBFC10.IResponse = Nothing
            Dim responseType As QBFC10.IResponseType = Nothing
            Dim retList As QBFC10.ICustomerTypeRetList = Nothing
            Dim ret As QBFC10.ICustomerTypeRet = Nothing
            Dim retLoop As Integer = 0
            Dim wholeCount As Integer = 0

            'Populate specifics into the query object
            Dim newMsgSetRq As QBFC10.IMsgSetRequest

            ' This is a second reference to the same request set object created in InitializeBW,
            ' not a copy; DisposeBW later clears it with ClearRequests.
            newMsgSetRq = msgSetRq
            ' With roeContinue, QuickBooks keeps processing remaining requests in the set after
            ' one fails, and the error is returned in that request's response.
            newMsgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue

            query = newMsgSetRq.AppendCustomerTypeQueryRq
            ' Requests both active and inactive customer types, so the export includes the
            ' IsActive value for each.
            query.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)

            Dim ds As New DataSet
            ds.Tables.Add("temp")
            ds.Tables.Add("tempLI")
            Dim tempDR As DataRow = Nothing
            Dim tempDRLI As DataRow = Nothing

            'Build datatable based on user-chosen fields
        prepCMD.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        ColdrMain.Close()
        ColdrMain = prepCMD.ExecuteReader()
        While ColdrMain.Read
            ' Columns added by name alone default to String type. The names must include
            ' QuickbooksID, IsActive, DateCreated, LastModified, ShortName, LongName, ParentName
            ' and Sublevel, because the loop below assigns those by name. A missing one throws and
            ' ends the run through OnWorkComplete's error branch.
            ds.Tables("temp").Columns.Add(ColdrMain.Item(0).ToString)
        End While

        'If line items are to be included, populate line item results table
        If IncludeLineItems = True Then
            prepCMD.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            ColdrMain.Close()
            ColdrMain = prepCMD.ExecuteReader()
            While ColdrMain.Read
                ds.Tables("tempLI").Columns.Add(ColdrMain.Item(0).ToString)
            End While
        End If


            Dim tempListID As String = Nothing
            Dim tempIsActive As String = Nothing
            Dim tempTimeCreated As String = Nothing
            Dim tempTimeModified As String = Nothing
            Dim tempShortName As String = Nothing
            Dim tempLongName As String = Nothing
            Dim tempParentName As String = Nothing
            Dim tempSublevel As String = Nothing

            'Submit request to Quickbooks and receive response
            responseSet = SessMgr.DoRequests(newMsgSetRq)
            responseList = responseSet.ResponseList
            ' Only one query was appended to the set, so its response is at index 0.
            response = responseList.GetAt(0)

            ' An error status ends the run through OnWorkComplete's error branch. Any other non-zero
            ' status skips collection, but IsSyncCancelled stays False. The run still finalizes with
            ' zero rows and reports ExportComplete.
            If response.StatusSeverity = "Error" Then
                Throw New Exception(response.StatusMessage)
            End If
            If response.StatusCode = 0 Then
                responseType = response.Type()
                If responseType.GetValue = QBFC10.ENResponseType.rtCustomerTypeQueryRs Then
                    retList = response.Detail()
                    ' wholeCount holds the last index, not the count; for 5 returned types it is
                    ' 4, and the loop runs retLoop 0 through 4.
                    wholeCount = retList.Count - 1
                    If wholeCount + 1 > 0 Then
                        Dim progress As Double = 0
                        Dim pct As String = ""

                    For retLoop = 0 To wholeCount
                        ' After cancellation is requested, each remaining iteration only sets
                        ' IsSyncCancelled, so no further rows are added.
                        If worker.CancellationPending <> True Then

                            ' For 5 records (wholeCount 4), retLoop 2 gives 2/4*100 = 50 percent
                            ' with status "Exporting record # 3 of 5".
                            progress = (retLoop / wholeCount) * 100
                            pct = "Status: Exporting record # " & (retLoop + 1).ToString & " of " & (wholeCount + 1).ToString

                            ' All values are reset to empty each pass so a field missing from this
                            ' record never carries over the previous record's value.
                            tempListID = ""
                            tempIsActive = ""
                            tempTimeCreated = ""
                            tempTimeModified = ""
                            tempShortName = ""
                            tempLongName = ""
                            tempParentName = ""
                            tempSublevel = ""

                            ret = retList.GetAt(retLoop)

                            If Not ret.ListID Is Nothing Then
                                tempListID = ret.ListID.GetValue()
                            End If

                            If Not ret.IsActive Is Nothing Then
                                tempIsActive = ret.IsActive.GetValue()
                            End If

                            If Not ret.TimeCreated Is Nothing Then
                                tempTimeCreated = ret.TimeCreated.GetValue()
                            End If

                            If Not ret.TimeModified Is Nothing Then
                                tempTimeModified = ret.TimeModified.GetValue()
                            End If

                            If Not ret.Name Is Nothing Then
                                tempShortName = ret.Name.GetValue()
                            End If

                            If Not ret.FullName Is Nothing Then
                                tempLongName = ret.FullName.GetValue()
                            End If

                            ' The parent name is read only when both the reference and its
                            ' FullName are present; top-level types keep an empty ParentName.
                            If Not ret.ParentRef Is Nothing Then
                                If Not ret.ParentRef.FullName Is Nothing Then
                                    tempParentName = ret.ParentRef.FullName.GetValue()
                                End If
                            End If

                            If Not ret.Sublevel Is Nothing Then
                                tempSublevel = ret.Sublevel.GetValue()
                            End If

                            tempDR = ds.Tables("temp").NewRow

                            tempDR("QuickbooksID") = tempListID
                            tempDR("IsActive") = tempIsActive
                            tempDR("DateCreated") = tempTimeCreated
                            tempDR("LastModified") = tempTimeModified
                            tempDR("ShortName") = tempShortName
                            tempDR("LongName") = tempLongName
                            tempDR("ParentName") = tempParentName
                            tempDR("Sublevel") = tempSublevel

                            'Add return to datatable
                            ds.Tables("temp").Rows.Add(tempDR)
                            ' With a single record wholeCount is 0 and the division above has a
                            ' zero divisor, so no progress is reported in that case.
                            If wholeCount > 0 Then
                                worker.ReportProgress(CType(progress, Integer), pct)
                            End If

                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
            End If

        ' Everything below runs only when no record was skipped for cancellation; otherwise only a
        ' cancelled status is reported.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            'Dispose query objects, response objects
            query = Nothing
            responseSet = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            retList = Nothing
            ret = Nothing

            'Iterate through datatable to remove any inappropriate characters or bad values
            'First set the number of columns and rows for both tables
            Dim rc As Integer = ds.Tables("temp").Columns.Count - 1
            ' The row counts tr and trLI are computed here alongside the column counts; the
            ' cleaning loops below use the column bounds rc and rcLI.
            Dim tr As Integer = ds.Tables("temp").Rows.Count
            Dim rcLI As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim trLI As Integer = ds.Tables("tempLI").Rows.Count

            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each row As DataRow In ds.Tables("temp").Rows
                For i As Integer = 0 To rc
                    If Not row(i) Is System.DBNull.Value Then
                        ' Control characters become semicolons, then commas, apostrophes and pipes
                        ' are removed, because values are later wrapped in single quotes in the
                        ' INSERT text. For example "Retail,<tab>West's" becomes "Retail,;West's",
                        ' then "Retail;West's", then "Retail;Wests".
                        row(i) = rgx.Replace(CType(row(i), String), ";")
                        row(i) = Replace(row(i).ToString, ",", "")
                        row(i) = Replace(row(i).ToString, "'", "")
                        row(i) = Replace(row(i).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each row As DataRow In ds.Tables("tempLI").Rows
                    For i As Integer = 0 To rcLI
                        If Not row(i) Is System.DBNull.Value Then
                            row(i) = rgx.Replace(CType(row(i), String), ";")
                            row(i) = Replace(row(i).ToString, ",", "")
                            row(i) = Replace(row(i).ToString, "'", "")
                            row(i) = Replace(row(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Create original fields list
            Dim fieldOriginalList As String = ""
            Dim sbO As New System.Text.StringBuilder
            For Each coldr As DataColumn In ds.Tables("temp").Columns
                sbO.Append(coldr.ColumnName.ToString & ",")
            Next
            ' Removes the trailing separator; "QuickbooksID,IsActive," becomes
            ' "QuickbooksID,IsActive".
            fieldOriginalList = sbO.ToString.TrimEnd(",")


            'Here is where we insert the data into the database file

            For Each row As DataRow In ds.Tables("temp").Rows

                Dim fieldValueList As String = ""
                Dim sb As New System.Text.StringBuilder
                For Each coldr As DataColumn In ds.Tables("temp").Columns
                    ' Values are built by walking the same Columns collection as the name list, so
                    ' each value lines up with its column name in the INSERT.
                    sb.Append("'" & row(coldr.ColumnName).ToString & "',")
                Next
                fieldValueList = sb.ToString.TrimEnd(",")

                ' One INSERT is executed per row; every value is sent as a quoted string, and the
                ' database converts it to the column's SQL type.
                prepCMD.CommandText = "INSERT INTO ExportResults (" & fieldOriginalList & ") VALUES (" & fieldValueList & ")"
                prepCMD.ExecuteNonQuery()

            Next


            'Line Items

            If IncludeLineItems = True Then
                'Create original fields list
                Dim fieldOriginalListLI As String = ""
                Dim sbOLI As New System.Text.StringBuilder
                For Each coldr As DataColumn In ds.Tables("tempLI").Columns
                    sbOLI.Append(coldr.ColumnName.ToString & ",")
                Next
                fieldOriginalListLI = sbOLI.ToString.TrimEnd(",")


                'Here is where we insert the data into the database file

                For Each row As DataRow In ds.Tables("tempLI").Rows

                    Dim fieldValueListLI As String = ""
                    Dim sbLI As New System.Text.StringBuilder
                    For Each coldr As DataColumn In ds.Tables("tempLI").Columns
                        sbLI.Append("'" & row(coldr.ColumnName).ToString & "',")
                    Next
                    fieldValueListLI = sbLI.ToString.TrimEnd(",")

                    prepCMD.CommandText = "INSERT INTO LineItemResults (" & fieldOriginalListLI & ") VALUES (" & fieldValueListLI & ")"
                    prepCMD.ExecuteNonQuery()
                Next
            End If

            'If the user opted to leave out specific fields, remove those columns from the ExportedResults table now

            prepCMD.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ColdrMain.Close()
            ColdrMain = prepCMD.ExecuteReader
            While ColdrMain.Read
                If Not ColdrMain.Item(0) Is DBNull.Value Then
                    prepCMD.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & ColdrMain.Item(0).ToString
                    prepCMD.ExecuteNonQuery()
                End If
            End While

            ' The actual disconnect happens afterwards in DisposeBW, which OnWorkComplete calls.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            ' Nothing was inserted on this path, but ExportResults was already emptied and rebuilt
            ' at the start of this method.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

            ' Runs on both the completed and cancelled paths; the connection itself stays open
            ' until DisposeBW closes it.
            prepCMD.Dispose()
            ColdrMain.Dispose()
            ds.Tables.Clear()
            ds.Dispose()
    End Sub


    ''' <summary>
    ''' Matches ChangeProgressBar's signature so OnProgressChanged can pass it to Start.Invoke with
    ''' the percentage and status text.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)


End Module
