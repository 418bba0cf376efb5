Imports Interop

''' <summary>
''' Holds the state of one sales tax code export. All fields are module-level and reused between
''' runs, so only one export can run at a time, and InitializeBW must reset them before each run.
''' </summary>
Module ModSalesTaxCodes

#Region "Declarations"

    'object for sql connection
    Dim thread_conn As New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    'background worker
    Dim worker As System.ComponentModel.BackgroundWorker

    'Progress Bar Updater
    'Delegate and delegate sub allow other threads to update the progress bar and main form status
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    'indicates that the background worker startup is configuring necessary variables
    Dim isInitializing As Boolean = False
    'declares failure of the operation
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    Dim IsSyncCancelled As Boolean = False

    'declares whether to include custom fields or line items
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False

    'declares message in the event of a connection failure to provide guidance to the user
    Dim conFailMsg As String = Nothing

    'Sets the From Date
    Dim StartDate As Date = Nothing
    'Sets the Thru Date
    Dim EndDate As Date = Nothing

    'control variable used to declare name of record
    Dim FieldType As String = "Sales Tax Codes"
    ''' <summary>
    ''' Matches line feed, carriage return, tab and vertical tab. The sanitizing step replaces each
    ''' match with ";".
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    'quickbooks application connection declaration
    Dim msgSetRq As QBFC10.IMsgSetRequest = Nothing
    Dim SessMgr As New QBFC10.QBSessionManager

#End Region

#Region "Initialization"

    Public Sub InitializeBW()

        'Sets the initializing status
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False

        IncludeLineItems = False
        IncludeCustomItems = False

        'Initializes the beginning and ending dates
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        'initializes whether to find use line items or custom description fields
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim AppName As String
        Dim Release As String
        Dim Implementation As Short
        Dim url As String = ""

        'loads settings from the configuration file
        AppName = My.Settings.QBAppName
        'pulls the release version selection from settings
        Release = My.Settings.QBRelease

        'pulls the implementation version selection from settings
        Implementation = My.Settings.QBImplementation

        'Connects to Quickbooks to retrieve data.

        Try
            msgSetRq = SessMgr.CreateMsgSetRequest(Release, Implementation, 0)
            SessMgr.OpenConnection(url, AppName.ToString())
            ' An empty url with omDontCare opens whichever company file QuickBooks currently has
            ' open, in any mode.
            SessMgr.BeginSession(url, QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            'Displays error in the event of Quickbooks connection problem
            conFailMsg = ex.Message.ToString()
            ' QBConOK is saved as False, so the failed connection is still recorded after the
            ' program restarts.
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may have been half opened when the error happened. Errors from closing
            ' it are ignored so the original message is still shown.
            Try
                'tries to close the messy connection from the Quickbooks Session Manager in case an error occurs midsession
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
        End Try

        'Connects to data

        If isQBConFailure = False Then
            ' The data file is opened only after QuickBooks connects. Otherwise the QuickBooks
            ' message is shown alone.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString()
                isSQLConFailure = True
                ' The QuickBooks session is already open, so it is closed here. Errors from
                ' closing it are ignored so the original message is still shown.
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch exx As Exception
                End Try
            End Try
        End If


        ' On either failure the worker is never created, and the main form is reset through
        ' ExportCancelled.
        If isQBConFailure = True Then
            'if there was a connection failure, display an error message to the user
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            'and force the program to reset
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            'if there was a connection failure, display an error message to the user
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbCrLf + vbCrLf + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            'and force the program to reset
            Start.ExportCancelled()
        End If

        'if there was not a connection failure...
        If isQBConFailure = False And isSQLConFailure = False Then
            'start the background worker
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            'start the BW Export!
            isInitializing = False
            ' isInitializing is cleared before the worker starts, so AbortBW can reach CancelAsync
            ' once the worker exists.
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' All steps share one Try, so if one throws, the steps after it are skipped. The SQL
    ''' connection is closed first so that it is released even if the QuickBooks cleanup fails.
    ''' </summary>
    Private Sub DisposeBW()

        Try
            'closes the sql connection
            thread_conn.Close()
            'closes the worker and request message
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try

    End Sub

    Sub AbortBW()

        'Kills the background worker if possible
        If isInitializing = True Then
            ' While initializing, the worker may not exist yet, so cancelling is skipped.
            Exit Sub
        Else
            worker.CancelAsync()
        End If

    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' When the worker throws, the error text is shown and the main form is reset through
        ' ExportCancelled.
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
            Exit Sub
        End If

        DisposeBW()

        'Tells the main application that the background worker has completed
        If IsSyncCancelled = False Then
            Start.ExportComplete()
        End If

        If IsSyncCancelled = True Then
            Start.ExportCancelled()
        End If

    End Sub

#End Region

#Region "Progress Changes"

    'Handles Progress Change Calls from Background Worker
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        'Call Safe Invoke on the main form (Start)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    'Changes progress bar according to percentage parameter on the Start form
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        'Sets the progress bar value to percentage
        Start.ProgressBar1.Value = percentage

        'Sets the text of the status bar to the user state (curStat)
        Start.LBL_Status.Text = curStat

    End Sub

#End Region

#Region "Background Worker Work"

    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        'Connecting
        worker.ReportProgress(0, "Status: " + "Awaiting response from Quickbooks ... ")

        Dim comm As New SqlServerCe.SqlCeCommand
        comm.Connection = thread_conn


        'Drops columns from the active field list in ExportResults
        comm.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim CurColumn As SqlServerCe.SqlCeDataReader = comm.ExecuteReader()

        ' Every column except RowID is dropped, so the table is left holding only RowID before the
        ' configured fields are added back.
        While CurColumn.Read
            If Not CurColumn.Item(0) Is DBNull.Value Then
                If CurColumn.Item(0).ToString <> "RowID" Then
                    comm.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + CurColumn.Item(0).ToString
                    comm.ExecuteNonQuery()
                End If
            End If
        End While

        'Adds columns into list based on active fields in Program
        comm.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" + FieldType + "'"
        CurColumn.Close()
        CurColumn = comm.ExecuteReader()

        While CurColumn.Read
            If Not CurColumn.Item(0) Is DBNull.Value Then
                ' The column name and SQL type come from the Fields table unchanged, so each
                ' stored SQLType must be valid SQL Server Compact type syntax.
                comm.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + CurColumn(0).ToString + " " + CurColumn.Item(1).ToString
                comm.ExecuteNonQuery()
            End If
        End While

        'clear temp table in database
        comm.CommandText = "DELETE From ExportResults"
        comm.ExecuteNonQuery()

        If IncludeLineItems = True Then

            'Drops columns from the active field list in LineItemResults
            comm.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            CurColumn.Close()
            CurColumn = comm.ExecuteReader()

            While CurColumn.Read
                If Not CurColumn.Item(0) Is DBNull.Value Then
                    If CurColumn.Item(0).ToString <> "RowID" Then
                        comm.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + CurColumn.Item(0).ToString
                        comm.ExecuteNonQuery()
                    End If
                End If
            End While

            'Adds columns into list based on active line item fields in Program
            comm.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" + FieldType + "'"
            CurColumn.Close()
            CurColumn = comm.ExecuteReader()

            While CurColumn.Read
                If Not CurColumn.Item(0) Is DBNull.Value Then
                    comm.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + CurColumn(0).ToString + " " + CurColumn.Item(1).ToString
                    comm.ExecuteNonQuery()
                End If
            End While

            'clear line item results table in database
            comm.CommandText = "DELETE From LineItemResults"
            comm.ExecuteNonQuery()

        End If

        'Grabs data from QB

        'get data
        Dim queryObj As QBFC10.ISalesTaxCodeQuery = Nothing

        Dim responseSetObj As QBFC10.IMsgSetResponse = Nothing
        Dim responseObj As QBFC10.IResponseList = Nothing
        Dim response As QBFC10.IResponse = Nothing
        Dim returnType As QBFC10.IResponseType = Nothing
        Dim SalesTaxCodeList As QBFC10.ISalesTaxCodeRetList = Nothing
        Dim SalesTaxCode As QBFC10.ISalesTaxCodeRet = Nothing

        Dim recordcount As Integer = 0

        Dim returnedCount As Integer = 0

        ' The message set holds a single query, so the response at index 0 is the only one
        ' checked.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        queryObj = msgSetRq.AppendSalesTaxCodeQueryRq()

        ' Requests both active and inactive codes. The IsActive column records which is which.
        queryObj.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)

        Dim OutputData As New DataSet

        OutputData.Tables.Add("temp")
        OutputData.Tables.Add("tempLI")
        Dim row As DataRow = Nothing
        Dim rowLI As DataRow = Nothing
        comm.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "'"
        CurColumn.Close()
        CurColumn = comm.ExecuteReader()

        While CurColumn.Read
            OutputData.Tables("temp").Columns.Add(CurColumn.Item(0).ToString)
        End While

        If IncludeLineItems = True Then
            comm.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" + FieldType + "'"
            CurColumn.Close()
            CurColumn = comm.ExecuteReader()

            While CurColumn.Read
                OutputData.Tables("tempLI").Columns.Add(CurColumn.Item(0).ToString)
            End While
        End If

        Dim QBFCID As String = Nothing

        'Declare variables
        Dim IsActive As String = Nothing
        Dim QBFCTC As String = Nothing
        Dim QBFCTM As String = Nothing
        Dim QBFCName As String = Nothing
        Dim QBFCDesc As String = Nothing
        Dim QBFCTX As String = Nothing


        responseSetObj = SessMgr.DoRequests(msgSetRq)
        responseObj = responseSetObj.ResponseList
        response = responseObj.GetAt(0)

        ' Only a status of 0 is processed. An error status ends the run with its message. Any other
        ' status leaves "temp" empty, and the run still ends through ExportComplete with an empty
        ' ExportResults table.
        If response.StatusCode = 0 Then
            returnType = response.Type
            If returnType.GetValue = QBFC10.ENResponseType.rtSalesTaxCodeQueryRs Then
                'query request, query the returned records
                SalesTaxCodeList = response.Detail
                'get the number of records returned
                returnedCount = SalesTaxCodeList.Count - 1
                'check to make sure the list has > 0 record inside
                If returnedCount + 1 > 0 Then
                    Dim percentage As Double = 0
                    Dim CurStat As String = ""
                    For recordcount = 0 To returnedCount
                        ' After cancellation is requested, the loop keeps going to the end but
                        ' only sets IsSyncCancelled. Rows already built are then discarded,
                        ' because the insert step below runs only when not cancelled.
                        If Not worker.CancellationPending Then
                            percentage = (recordcount / returnedCount) * 100
                            CurStat = "Status: " + "Exporting record # " + (recordcount + 1).ToString + " of " + (returnedCount + 1).ToString

                            'Clear the variables between use
                            QBFCID = ""
                            IsActive = ""
                            QBFCTC = ""
                            QBFCTM = ""
                            QBFCName = ""
                            QBFCDesc = ""
                            QBFCTX = ""

                            SalesTaxCode = SalesTaxCodeList.GetAt(recordcount)
                            'grab data
                            If SalesTaxCode.ListID IsNot Nothing Then QBFCID = SalesTaxCode.ListID.GetValue
                            If SalesTaxCode.IsActive IsNot Nothing Then IsActive = SalesTaxCode.IsActive.GetValue
                            If SalesTaxCode.TimeCreated IsNot Nothing Then QBFCTC = SalesTaxCode.TimeCreated.GetValue
                            If SalesTaxCode.TimeModified IsNot Nothing Then QBFCTM = SalesTaxCode.TimeModified.GetValue
                            If SalesTaxCode.Name IsNot Nothing Then QBFCName = SalesTaxCode.Name.GetValue
                            If SalesTaxCode.Desc IsNot Nothing Then QBFCDesc = SalesTaxCode.Desc.GetValue
                            If SalesTaxCode.IsTaxable IsNot Nothing Then QBFCTX = SalesTaxCode.IsTaxable.GetValue

                            row = OutputData.Tables("temp").NewRow()

                            ' These column names must exist in Fields for this FieldType. "temp"
                            ' is built only from that table, and the DataRow indexer throws for an
                            ' unknown column name.
                            row("QuickbooksID") = QBFCID
                            row("IsActive") = IsActive
                            row("DateCreated") = QBFCTC
                            row("LastModified") = QBFCTM
                            row("Name") = QBFCName
                            row("Description") = QBFCDesc
                            row("IsTaxable") = QBFCTX

                            OutputData.Tables("temp").Rows.Add(row)

                            ' With exactly one code, returnedCount is 0 and the percentage above
                            ' is 0/0 (NaN), so progress is only reported when there are at least
                            ' two records.
                            If returnedCount > 0 Then
                                worker.ReportProgress(percentage, (CurStat))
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

        'Cleaning data

        If IsSyncCancelled = False Then
            ' 100 is reported before the sanitize and insert steps, so the bar stays full while
            ' "Finalizing" runs.
            worker.ReportProgress(100, "Status: " + "Finalizing ...")

            'removes null variables and clears memory
            queryObj = Nothing
            responseSetObj = Nothing
            responseObj = Nothing
            response = Nothing
            returnType = Nothing
            SalesTaxCodeList = Nothing
            SalesTaxCode = Nothing

            'sanitizes data

            'finds column, row, and field count
            Dim field As Integer
            Dim row_count As Integer
            Dim col_count As Integer
            Dim rowStenLI_count As Integer
            Dim col_countStenLI As Integer
            ' This is the last column index, not the count, because the loops below run 0 To
            ' col_count inclusive.
            col_count = OutputData.Tables("temp").Columns.Count() - 1
            row_count = OutputData.Tables("temp").Rows.Count()
            col_countStenLI = OutputData.Tables("tempLI").Columns.Count() - 1
            rowStenLI_count = OutputData.Tables("tempLI").Rows.Count()

            'applies the regex to the data
            Dim re As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            'sanitizes the data 
            For Each r As DataRow In OutputData.Tables("temp").Rows
                For field = 0 To col_count
                    If r.Item(field) IsNot DBNull.Value Then
                        'Finds Line Feeds (Char(10)), Carriage Returns (Char(13)), TAB Keys (Char(9)), Vertical Tab (Char(11))
                        r.Item(field) = re.Replace(r.Item(field), ";")
                        'Strips supervisory characters
                        r.Item(field) = Replace(r.Item(field).ToString, ",", "")
                        r.Item(field) = Replace(r.Item(field).ToString, "'", "")
                        r.Item(field) = Replace(r.Item(field).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each rLineItem As DataRow In OutputData.Tables("tempLI").Rows
                    For field = 0 To col_countStenLI
                        If rLineItem.Item(field) IsNot DBNull.Value Then
                            'Finds Line Feeds (Char(10)), Carriage Returns (Char(13)), TAB Keys (Char(9)), Vertical Tab (Char(11))
                            rLineItem.Item(field) = re.Replace(rLineItem.Item(field), ";")
                            'Strips supervisory characters
                            rLineItem.Item(field) = Replace(rLineItem.Item(field).ToString, ",", "")
                            rLineItem.Item(field) = Replace(rLineItem.Item(field).ToString, "'", "")
                            rLineItem.Item(field) = Replace(rLineItem.Item(field).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim InsColumns As String = ""
            Dim InsValues As String = ""
            Dim uppInsColumns As String = ""

            Dim currentRow As DataRow
            Dim currentCol As DataColumn

            'Calculates the Insert Query for main data

            'generates column names from OutputData.Tables("temp")
            Dim sbIC As New Text.StringBuilder
            For Each currentCol In OutputData.Tables("temp").Columns
                sbIC.Append(currentCol.ColumnName.ToString + ",")
            Next
            ' Drops the trailing separator, e.g. "Name,IsActive," becomes "Name,IsActive".
            InsColumns = sbIC.ToString.TrimEnd(","c)

            For Each currentRow In OutputData.Tables("temp").Rows
                'Part one "INSERT INTO table ("
                'Part two column names
                'Part three ") VALUES ('"
                'Part four value list 'val1','val2'....
                'Part five "')"

                InsValues = ""
                Dim sbIV As New Text.StringBuilder
                For Each currentCol In OutputData.Tables("temp").Columns
                    'generates value list
                    sbIV.Append("'" + currentRow.Item(currentCol.ColumnName).ToString + "',")
                Next

                InsValues = sbIV.ToString.TrimEnd(","c)
                comm.CommandText = "INSERT INTO ExportResults (" + InsColumns + ") VALUES (" + InsValues + ")"

                comm.ExecuteNonQuery()
            Next

            'Calculates the Insert Query for Line Item Results

            If IncludeLineItems = True Then
                uppInsColumns = ""

                'generates column names from OutputData.Tables("tempLI")
                Dim sbuIC As New Text.StringBuilder
                For Each currentCol In OutputData.Tables("tempLI").Columns
                    sbuIC.Append(currentCol.ColumnName.ToString + ",")
                Next
                uppInsColumns = sbuIC.ToString.TrimEnd(","c)

                Dim uppInsValues As String

                For Each currentRow In OutputData.Tables("tempLI").Rows
                    'Part one "INSERT INTO table ("
                    'Part two column names
                    'Part three ") VALUES ('"
                    'Part four value list 'val1','val2'....
                    'Part five "')"

                    uppInsValues = ""
                    Dim sbuIV As New Text.StringBuilder
                    For Each currentCol In OutputData.Tables("tempLI").Columns
                        'generates value list
                        sbuIV.Append("'" + currentRow.Item(currentCol.ColumnName).ToString + "',")
                    Next

                    'set iteration commands
                    uppInsValues = sbuIV.ToString.TrimEnd(","c)
                    comm.CommandText = "INSERT INTO LineItemResults (" + uppInsColumns + ") VALUES (" + uppInsValues + ")"

                    comm.ExecuteNonQuery()
                Next
            End If

            'truncates extra columns from the ExportResults table
            comm.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "' AND IsIncluded = 'False'"
            CurColumn.Close()
            CurColumn = comm.ExecuteReader()

            While CurColumn.Read
                If Not CurColumn.Item(0) Is DBNull.Value Then
                    comm.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + CurColumn.Item(0).ToString
                    comm.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: " + "Disconnecting from Quickbooks ...")

        Else
            worker.ReportProgress(0, "Status: " + "Export Cancelled ...")
        End If

        comm.Dispose()
        CurColumn.Dispose()
        OutputData.Tables.Clear()
        OutputData.Dispose()

    End Sub
#End Region

End Module
