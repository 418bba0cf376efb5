' Exports QuickBooks bills from a chosen date range into a local SQL Server Compact database on a
' BackgroundWorker. InitializeBW copies the Start form's dates and options into module fields,
' opens a QBFC session and then the database connection, and starts the worker only when both
' open. OnWork rebuilds ExportResults (and LineItemResults when line items are chosen) from the
' Fields and LineItemFields tables, runs one bill query, and collects each bill into in-memory
' DataTables. It then scrubs the rows, inserts them, and drops the columns marked as not included.
' Progress goes through ReportProgress to OnProgressChanged, which hands it to the form.
' OnWorkComplete calls DisposeBW and then tells the form whether the export completed or was
' cancelled, and because all of this shares module fields, InitializeBW must run first on each
' export.
Imports Interop

Module ModBills

    ''' <summary>
    ''' True from the start of InitializeBW until the worker is about to start or setup fails;
    ''' AbortBW checks it so a cancel request made during setup never touches a worker that may not
    ''' exist yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when creating the request set or opening the QuickBooks session throws. The database is
    ''' only opened when this stays False, so at most one of the two failure flags is True per run.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation, and read by OnWorkComplete to choose
    ''' between ExportComplete and ExportCancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False

    ''' <summary>
    ''' Copied from the form's option; it controls the LineItemResults rebuild, the query's
    ''' IncludeLineItems flag, the line-item row building and the LineItemResults insert.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' When True, the query asks for owner ID "0" data extensions and each returned custom field
    ''' becomes a CSTM_ column in ExportResults.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False

    ''' <summary>
    ''' Holds the exception text of the last connection failure so InitializeBW can append it to the
    ''' dialog it shows.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Only the date part is used, because OnWork strips the time before setting the query's date
    ''' filter.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    ''' <summary>
    ''' Selects the rows in Fields (by FieldType) and LineItemFields (by RecordType) that define the
    ''' export columns; it is concatenated into those queries.
    ''' </summary>
    Private FieldType As String = "Bills"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; during finalizing each match in a
    ''' cell is replaced with a semicolon.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Created in InitializeBW, given its single bill query in OnWork, and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every run; InitializeBW opens its connection and session, and
    ''' DisposeBW or the failure paths end them.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Opened in InitializeBW, used by OnWork on the worker thread, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    ''' <summary>
    ''' A new worker is created for each successful InitializeBW call and disposed in DisposeBW.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Entry point for one export. It resets every flag so nothing from the previous run carries
    ''' over, then connects to QuickBooks, then the database, and starts the worker only if both
    ''' succeed; on either failure it shows a dialog and calls Start.ExportCancelled.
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

        ' Form values are copied into fields here so OnWork, on the worker thread, reads these
        ' fields and not the controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim LocalApp As String
        Dim Release As String
        Dim Implementation As Short
        Dim connection As String = ""

        ' The empty connection string serves as the application ID for OpenConnection and as the
        ' company file for BeginSession; in QBFC an empty file name means the company file
        ' currently open in QuickBooks.
        LocalApp = My.Settings.QBAppName
        Release = My.Settings.QBRelease
        Implementation = CShort(My.Settings.QBImplementation)

        Try
            ' The request set is created inside the same Try as the connection, so a failure there
            ' is also reported as a QuickBooks connection failure.
            msgSetRq = SessMgr.CreateMsgSetRequest(Release, Implementation, 0)
            SessMgr.OpenConnection(connection, LocalApp.ToString)
            SessMgr.BeginSession(connection, QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' Persisting QBConOK as False records the failed connection in the user settings.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may never have begun, so ending it and closing the connection each get
            ' their own Try; a failure in one does not skip the other.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
        End Try

        ' The database is only opened after QuickBooks connected, so a QuickBooks failure leaves
        ' thread_conn closed.
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If


        ' Clearing isInitializing before the dialog means AbortBW will no longer return early; no
        ' worker is created on this path.
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Here the QuickBooks session did open, so it is ended and closed before the failure is
        ' reported.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The handlers are attached to this new worker instance only, so handlers from workers of
        ' earlier runs are not involved.
        If Not isQBConFailure And Not isSQLConFailure Then

            worker = New System.ComponentModel.BackgroundWorker

            ' Both flags are required: without them ReportProgress in OnWork and CancelAsync in
            ' AbortBW throw InvalidOperationException.
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' isInitializing is cleared just before RunWorkerAsync, so from now on AbortBW calls
            ' CancelAsync on a worker that exists.
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    Private Sub DisposeBW()
        'This sub cleans up our connections to Quickbooks and SQL before terminating our background worker thread
        Try
            ' All steps share one Try, so an exception at one step skips the ones after it; the
            ' database connection is closed first, then the worker, the request set and the
            ' QuickBooks session.
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only requests cancellation. OnWork checks it once per bill, and OnWorkComplete decides from
    ''' IsSyncCancelled which result the form receives.
    ''' </summary>
    Public Sub AbortBW()

        'While the worker is still being initialized there is nothing to cancel yet, so we simply return.
        If isInitializing Then
            Exit Sub
        End If

        ' CancelAsync just sets CancellationPending; the worker keeps running until OnWork
        ' returns.
        worker.CancelAsync()

    End Sub

    ''' <summary>
    ''' Runs when OnWork returns or throws. e.Error is set when OnWork throws, which includes the
    ''' exception raised for an Error status from QuickBooks.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' On error, the message is shown and the form receives ExportCancelled.
        If e.Error IsNot Nothing Then
            ' Connections are released before the form is notified in both branches, so the form
            ' never gets its result while the session is still open.
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else

            DisposeBW()

            ' A cancelled run still reaches this branch without an error, because OnWork returns
            ' normally after setting IsSyncCancelled.
            If Not IsSyncCancelled Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled Then
                Start.ExportCancelled()
            End If


        End If

    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        ' The update goes through Start.Invoke, so the controls are changed on the form's thread.
        ' UserState is always a status string in this module, which matches the delegate's curStat
        ' parameter.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        ' OnWork only reports values from 0 through 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and does all the export work in order: it rebuilds the result
    ''' tables' columns, sends the bill query, collects bills and lines into DataTables, scrubs the
    ''' text, inserts the rows and drops the excluded columns. Any exception it throws reaches
    ''' OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' A single command object on thread_conn is reused for every statement in this method;
        ' each step overwrites its CommandText and, for the inserts, its Parameters.
        Dim SQLCMD_GetColumnNames As New SqlServerCe.SqlCeCommand
        SQLCMD_GetColumnNames.Connection = thread_conn
        SQLCMD_GetColumnNames.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim SQLDR_GetColumnNames As SqlServerCe.SqlCeDataReader = SQLCMD_GetColumnNames.ExecuteReader()

        'IxbeBex must have a consistent data set to work with moving forward. First, we purge the ExportResults table of any previously-existing columns.
        While SQLDR_GetColumnNames.Read()

            ' Every column except RowID is dropped. For example, a table with RowID, Vendor and
            ' Memo is left with only RowID.
            If SQLDR_GetColumnNames(0) IsNot DBNull.Value Then

                If Not SQLDR_GetColumnNames(0).ToString = "RowID" Then

                    SQLCMD_GetColumnNames.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & SQLDR_GetColumnNames(0).ToString
                    SQLCMD_GetColumnNames.ExecuteNonQuery()

                End If

            End If

        End While

        'Now that the ExportResults table is empty, we can add all of the column fields for only the selected information.
        SQLCMD_GetColumnNames.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        SQLDR_GetColumnNames.Close()
        ' Each Fields row for this FieldType gives a column name and an SQL type. For example, a
        ' row of Memo and nvarchar(250) becomes "ALTER TABLE ExportResults ADD COLUMN Memo
        ' nvarchar(250)". All rows are added here, including ones marked as not included, which
        ' are dropped only after the insert.
        SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

        While SQLDR_GetColumnNames.Read()

            If SQLDR_GetColumnNames(0) IsNot DBNull.Value Then

                SQLCMD_GetColumnNames.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & SQLDR_GetColumnNames(0).ToString & " " & SQLDR_GetColumnNames(1).ToString
                SQLCMD_GetColumnNames.ExecuteNonQuery()

            End If

        End While

        'We've added all of our column fields, now we clear any old rows before requesting the bills.
        SQLCMD_GetColumnNames.CommandText = "DELETE From ExportResults"
        ' Old rows go after the schema rebuild, so the new columns and the new rows always come
        ' from the same run.
        SQLCMD_GetColumnNames.ExecuteNonQuery()

        If IncludeLineItems Then

            'Now the same table purging and adding for lineitems
            SQLCMD_GetColumnNames.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            ' Same drop-all-but-RowID, add-from-definitions and delete sequence, using
            ' LineItemFields rows keyed by RecordType instead of Fields rows keyed by FieldType.
            SQLDR_GetColumnNames.Close()
            SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

            While SQLDR_GetColumnNames.Read()

                If SQLDR_GetColumnNames(0) IsNot DBNull.Value Then

                    If Not SQLDR_GetColumnNames(0).ToString = "RowID" Then

                        SQLCMD_GetColumnNames.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & SQLDR_GetColumnNames(0).ToString
                        SQLCMD_GetColumnNames.ExecuteNonQuery()

                    End If

                End If

            End While

            'Now that the LineItemResults table is empty, we can add all of the column fields for only the selected information.
            SQLCMD_GetColumnNames.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            SQLDR_GetColumnNames.Close()
            SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

            While SQLDR_GetColumnNames.Read()

                If SQLDR_GetColumnNames(0) IsNot DBNull.Value Then

                    SQLCMD_GetColumnNames.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & SQLDR_GetColumnNames(0).ToString & " " & SQLDR_GetColumnNames(1).ToString
                    SQLCMD_GetColumnNames.ExecuteNonQuery()

                End If

            End While

            'We've added all of our column fields, now we clear any old line item rows.
            SQLCMD_GetColumnNames.CommandText = "DELETE From LineItemResults"
            SQLCMD_GetColumnNames.ExecuteNonQuery()

        End If

        Dim BillRq As QBFC10.IBillQuery = Nothing
        Dim msgSetRs As QBFC10.IMsgSetResponse = Nothing
        Dim rsList As QBFC10.IResponseList = Nothing
        Dim rs As QBFC10.IResponse = Nothing
        Dim rsType As QBFC10.IResponseType = Nothing
        Dim billRetList As QBFC10.IBillRetList = Nothing
        Dim billRet As QBFC10.IBillRet = Nothing
        Dim i As Integer = 0
        Dim lNO As Integer = 0

        ' With roeContinue, QuickBooks continues processing after an error rather than stopping
        ' the request set; this set holds only the one bill query.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        BillRq = msgSetRq.AppendBillQueryRq()
        ' Linked transactions are not requested, so only the bill itself, plus line items or
        ' custom data when chosen, comes back.
        BillRq.IncludeLinkedTxns.SetValue(False)


        'If we're retrieving custom data from Quickbooks, they will be owner defined fields implemented by a third party. We must pass 0 within the owner ID field for these fields to be returned.
        If IncludeCustomItems Then
            ' The owner ID "0" is only added when custom items are chosen, so otherwise no data
            ' extensions are returned and the custom-field branch below finds nothing.
            BillRq.OwnerIDList.Add("0")
        End If

        If IncludeLineItems Then
            BillRq.IncludeLineItems.SetValue(True)
        Else
            BillRq.IncludeLineItems.SetValue(False)
        End If

        ' Formatting as a short date and parsing it back drops the time of day. For example, a
        ' picker value of 3:45 PM on a day becomes midnight of that same day, and both steps use
        ' the current culture.
        BillRq.ORBillQuery.BillFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        BillRq.ORBillQuery.BillFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        ' "temp" mirrors the ExportResults columns and "tempLI" mirrors the LineItemResults
        ' columns. The columns are added by name only, so every cell holds text.
        Dim DS As New DataSet
        DS.Tables.Add("temp")
        DS.Tables.Add("tempLI")
        Dim NewRow As DataRow = Nothing
        Dim NewRowLI As DataRow = Nothing

        SQLCMD_GetColumnNames.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        SQLDR_GetColumnNames.Close()
        ' These are the same Fields rows used for the ALTER statements above, so each DataTable
        ' column matches a database column. Every name assigned below, such as QuickbooksID or
        ' Memo, must be among them, or setting the cell throws.
        SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

        While SQLDR_GetColumnNames.Read()

            DS.Tables("temp").Columns.Add(SQLDR_GetColumnNames(0).ToString)
        End While

        If IncludeLineItems Then
            'If lineitems are to be included in our queries, your "DataSets" must be configured.
            SQLCMD_GetColumnNames.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            ' tempLI only gets columns when line items are chosen; otherwise it stays empty and is
            ' never filled or inserted.
            SQLDR_GetColumnNames.Close()
            SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

            While SQLDR_GetColumnNames.Read()
                DS.Tables("tempLI").Columns.Add(SQLDR_GetColumnNames(0).ToString)
            End While
        End If

        Dim strBillNum As String = Nothing
        Dim strBillDate As String = Nothing
        Dim strobjVendorRef As String = Nothing
        Dim strobjAPAccountRef As String = Nothing
        Dim strTimeCreated As String = Nothing
        Dim strTimeModified As String = Nothing
        Dim strDueDate As String = Nothing
        Dim strAmountDue As String = Nothing
        Dim strRefNumber As String = Nothing
        Dim strTerms As String = Nothing
        Dim strMemo As String = Nothing
        Dim strIsPaid As String = Nothing
        Dim strOpenAmount As String = Nothing
        Dim strID As String = Nothing

        Dim strParentQBID As String = Nothing
        Dim strItemType As String = Nothing
        Dim strLineItemQBID As String = Nothing
        Dim strItemName As String = Nothing
        Dim strItemDesc As String = Nothing
        Dim strItemQty As String = Nothing
        Dim strItemUOM As String = Nothing
        Dim strItemCost As String = Nothing
        Dim strItemAmount As String = Nothing
        Dim strItemCustomer As String = Nothing
        Dim strItemClass As String = Nothing
        Dim strItemBillable As String = Nothing

        Dim StrCustFieldName As String = Nothing
        Dim StrCustFieldVal As String = Nothing

        ' Only one request was appended to the set, so the response at index 0 is the bill query's
        ' response.
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        rsList = msgSetRs.ResponseList
        rs = rsList.GetAt(0)

        ' An error status ends the export with its message. Any other nonzero status skips the whole
        ' loop, so the export finishes with empty result tables rather than an error.
        If rs.StatusCode = 0 Then
            rsType = rs.Type
            If rsType.GetValue = QBFC10.ENResponseType.rtBillQueryRs Then
                billRetList = rs.Detail
                ' lNO is the last index, not the count: three bills give lNO 2, and an empty
                ' result gives -1, which skips the loop.
                lNO = billRetList.Count - 1

                If lNO >= 0 Then

                    Dim BWProgress As Double = 0.0
                    Dim BWstatus As String = ""

                    For i = 0 To lNO

                        ' Cancellation is checked before each bill. Bills already gathered stay in
                        ' the DataTables but are never inserted, because finalizing is skipped
                        ' when IsSyncCancelled is set.
                        If Not worker.CancellationPending Then

                            ' Worked example with 5 bills: lNO is 4, so i = 2 gives (2 / 4) * 100
                            ' = 50 and the status "Exporting record # 3 of 5"; the last bill gives
                            ' 100.
                            BWProgress = (i / lNO) * 100.0
                            BWstatus = "Status: Exporting record # " & (i + 1).ToString & " of " & (lNO + 1).ToString
                            ' Every value is reset per bill, so a field QuickBooks omits for this
                            ' bill is written as empty text and not as the previous bill's value.
                            strID = ""
                            strTimeCreated = ""
                            strTimeModified = ""
                            strBillNum = ""
                            strobjVendorRef = ""
                            strobjAPAccountRef = ""
                            strBillDate = ""
                            strDueDate = ""
                            strAmountDue = ""
                            strRefNumber = ""
                            strTerms = ""
                            strMemo = ""
                            strIsPaid = ""
                            strOpenAmount = ""
                            billRet = billRetList.GetAt(i)

                            ' Each element is Nothing when QuickBooks omits it, so it is checked
                            ' before GetValue is called.
                            If Not billRet.TxnID Is Nothing Then
                                strID = billRet.TxnID.GetValue
                            End If

                            If Not billRet.TimeCreated Is Nothing Then
                                strTimeCreated = billRet.TimeCreated.GetValue
                            End If

                            If Not billRet.TimeModified Is Nothing Then
                                strTimeModified = billRet.TimeModified.GetValue
                            End If

                            If Not billRet.TxnNumber Is Nothing Then
                                strBillNum = billRet.TxnNumber.GetValue
                            End If

                            ' References need two checks: the reference itself and its FullName
                            ' can each be Nothing.
                            If Not billRet.VendorRef Is Nothing Then
                                If Not billRet.VendorRef.FullName Is Nothing Then
                                    strobjVendorRef = billRet.VendorRef.FullName.GetValue
                                End If
                            End If

                            If Not billRet.APAccountRef Is Nothing Then
                                If Not billRet.APAccountRef.FullName Is Nothing Then
                                    strobjAPAccountRef = billRet.APAccountRef.FullName.GetValue
                                End If
                            End If

                            If Not billRet.TxnDate Is Nothing Then
                                ' Date values are converted to text implicitly here, in the
                                ' current culture's format.
                                strBillDate = billRet.TxnDate.GetValue
                            End If

                            If Not billRet.DueDate Is Nothing Then
                                strDueDate = billRet.DueDate.GetValue
                            End If

                            ' GetAsString is used for amounts, so the cell keeps the SDK's text
                            ' form of the amount.
                            If Not billRet.AmountDue Is Nothing Then
                                strAmountDue = billRet.AmountDue.GetAsString
                            End If

                            If Not billRet.RefNumber Is Nothing Then
                                strRefNumber = billRet.RefNumber.GetValue
                            End If

                            If Not billRet.TermsRef Is Nothing Then
                                If Not billRet.TermsRef.FullName Is Nothing Then
                                    strTerms = billRet.TermsRef.FullName.GetValue
                                End If
                            End If

                            If Not billRet.Memo Is Nothing Then
                                strMemo = billRet.Memo.GetValue
                            End If

                            If Not billRet.IsPaid Is Nothing Then
                                strIsPaid = billRet.IsPaid.GetValue
                            End If

                            If Not billRet.OpenAmount Is Nothing Then
                                strOpenAmount = billRet.OpenAmount.GetAsString
                            End If

                            ' The row's column names must exist in "temp", which was built from
                            ' Fields for this FieldType.
                            NewRow = DS.Tables("temp").NewRow

                            NewRow("QuickbooksID") = strID
                            NewRow("DateCreated") = strTimeCreated
                            NewRow("LastModified") = strTimeModified
                            NewRow("TxnNumber") = strBillNum
                            NewRow("Vendor") = strobjVendorRef
                            NewRow("AP_Account") = strobjAPAccountRef
                            NewRow("TxnDate") = strBillDate
                            NewRow("DueDate") = strDueDate
                            NewRow("AmountDue") = strAmountDue
                            NewRow("ReferenceNumber") = strRefNumber
                            NewRow("PaymentTerms") = strTerms
                            NewRow("Memo") = strMemo
                            NewRow("IsPaid") = strIsPaid
                            NewRow("OpenAmount") = strOpenAmount

                            If IncludeCustomItems Then
                                'Custom fields have a similar looping structure within their class. There may be more than one in each return.
                                If Not billRet.DataExtRetList Is Nothing Then
                                    ' \W matches every non-word character. For example, the custom
                                    ' field name " Job Site #" becomes "_Job_Site__" and then the
                                    ' column "CSTM__Job_Site__".
                                    Dim r As New Text.RegularExpressions.Regex("\W", Text.RegularExpressions.RegexOptions.IgnoreCase)

                                    ' A bill may carry several custom fields, and each becomes its
                                    ' own cell in the same row.
                                    For c = 0 To billRet.DataExtRetList.Count - 1

                                        StrCustFieldName = ""
                                        StrCustFieldVal = ""
                                        Dim CustRet As QBFC10.IDataExtRet = billRet.DataExtRetList.GetAt(c)
                                        'Quickbooks allows for user-defined fields to include SPACES at the beginning and end of the field name, as well as spaces or special characters within the name.
                                        'This could cause command terminator errors when a user is exporting into a SQL table, to resolve this issue, we simply convert all non word characters to underscores for the CSTM tagged column names.

                                        If Not CustRet.DataExtName Is Nothing Then
                                            ' If two custom field names clean up to the same text,
                                            ' both map to one column, and the later value
                                            ' overwrites the earlier one in this row.
                                            StrCustFieldName = CustRet.DataExtName.GetValue
                                            StrCustFieldName = r.Replace(StrCustFieldName, "_")
                                            StrCustFieldName = "CSTM_" & StrCustFieldName
                                        End If

                                        If Not CustRet.DataExtValue Is Nothing Then
                                            ' An empty data extension value is stored as empty
                                            ' text without calling GetValue.
                                            If CustRet.DataExtValue.IsEmpty Then
                                                StrCustFieldVal = ""
                                            Else
                                                StrCustFieldVal = CustRet.DataExtValue.GetValue
                                            End If

                                        End If

                                        ' A custom field with no name is skipped, so its value is
                                        ' discarded.
                                        If Not StrCustFieldName Is Nothing AndAlso Not StrCustFieldName = "" Then

                                            ' The first time a name is seen in this run, the
                                            ' column is added to both ExportResults (as
                                            ' nvarchar(250)) and "temp", and later bills reuse it.
                                            ' Bills without that field leave DBNull in the column.
                                            ' These CSTM_ columns are not in Fields, so the final
                                            ' drop pass never removes them.
                                            If Not DS.Tables("temp").Columns.Contains(StrCustFieldName) Then
                                                'If this particular column isn't found within the currently configured column headers we add it using the ALTER command and fill the data.
                                                SQLCMD_GetColumnNames.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & StrCustFieldName & " nvarchar(250)"
                                                SQLCMD_GetColumnNames.ExecuteNonQuery()
                                                DS.Tables("temp").Columns.Add(StrCustFieldName)
                                                NewRow(StrCustFieldName) = StrCustFieldVal
                                            Else
                                                NewRow(StrCustFieldName) = StrCustFieldVal
                                            End If

                                        End If 'End of check to see if name is empty/null

                                    Next

                                End If 'End of checking existence of DataExtRetList

                            End If 'End of include custom loop

                            'Be sure to add the Newly created row;
                            DS.Tables("temp").Rows.Add(NewRow)

                            ' Each line-item row stores the bill's TxnID as ParentQBID, which
                            ' links it to the bill's QuickbooksID row in ExportResults. Item lines
                            ' are handled first and expense lines second.
                            If IncludeLineItems Then

                                'First check for ORItemLineRetList
                                If Not billRet.ORItemLineRetList Is Nothing Then
                                    ' Each entry of this list holds either a plain item line or an
                                    ' item group line.
                                    For lineFound = 0 To billRet.ORItemLineRetList.Count - 1
                                        'Reset our loop for lineItems
                                        Dim currLI As QBFC10.IORItemLineRet = billRet.ORItemLineRetList.GetAt(lineFound)
                                        strParentQBID = ""
                                        strItemType = ""
                                        strLineItemQBID = ""
                                        strItemName = ""
                                        strItemDesc = ""
                                        strItemQty = ""
                                        strItemUOM = ""
                                        strItemCost = ""
                                        strItemAmount = ""
                                        strItemCustomer = ""
                                        strItemClass = ""
                                        strItemBillable = ""

                                        ' If an entry has neither kind of line, the row is still
                                        ' added after this block, with every field left empty.
                                        If Not currLI.ItemLineRet Is Nothing Then

                                            If Not billRet.TxnID Is Nothing Then
                                                strParentQBID = billRet.TxnID.GetValue
                                            End If

                                            ' ItemType records which of the three line kinds
                                            ' produced the row: LineItem, GroupedLineItem or
                                            ' ExpenseLineItem.
                                            strItemType = "LineItem"

                                            If Not currLI.ItemLineRet.TxnLineID Is Nothing Then
                                                strLineItemQBID = currLI.ItemLineRet.TxnLineID.GetValue
                                            End If

                                            If Not currLI.ItemLineRet.ItemRef Is Nothing Then
                                                If Not currLI.ItemLineRet.ItemRef.FullName Is Nothing Then
                                                    strItemName = currLI.ItemLineRet.ItemRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currLI.ItemLineRet.Desc Is Nothing Then
                                                strItemDesc = currLI.ItemLineRet.Desc.GetValue
                                            End If

                                            If Not currLI.ItemLineRet.Quantity Is Nothing Then
                                                strItemQty = currLI.ItemLineRet.Quantity.GetAsString
                                            End If

                                            If Not currLI.ItemLineRet.UnitOfMeasure Is Nothing Then
                                                strItemUOM = currLI.ItemLineRet.UnitOfMeasure.GetValue
                                            End If

                                            If Not currLI.ItemLineRet.Cost Is Nothing Then
                                                strItemCost = currLI.ItemLineRet.Cost.GetAsString
                                            End If

                                            If Not currLI.ItemLineRet.Amount Is Nothing Then
                                                strItemAmount = currLI.ItemLineRet.Amount.GetAsString
                                            End If

                                            If Not currLI.ItemLineRet.CustomerRef Is Nothing Then
                                                If Not currLI.ItemLineRet.CustomerRef.FullName Is Nothing Then
                                                    strItemCustomer = currLI.ItemLineRet.CustomerRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currLI.ItemLineRet.ClassRef Is Nothing Then
                                                If Not currLI.ItemLineRet.ClassRef.FullName Is Nothing Then
                                                    strItemClass = currLI.ItemLineRet.ClassRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currLI.ItemLineRet.BillableStatus Is Nothing Then
                                                strItemBillable = currLI.ItemLineRet.BillableStatus.GetAsString
                                            End If

                                        ElseIf Not currLI.ItemGroupLineRet Is Nothing Then

                                            ' Group lines are read from ItemGroupLineRet, using
                                            ' the group reference as the item name and TotalAmount
                                            ' as the amount.
                                            If Not billRet.TxnID Is Nothing Then
                                                strParentQBID = billRet.TxnID.GetValue
                                            End If

                                            strItemType = "GroupedLineItem"

                                            If Not currLI.ItemGroupLineRet.TxnLineID Is Nothing Then
                                                strLineItemQBID = currLI.ItemGroupLineRet.TxnLineID.GetValue
                                            End If

                                            If Not currLI.ItemGroupLineRet.ItemGroupRef Is Nothing Then
                                                If Not currLI.ItemGroupLineRet.ItemGroupRef.FullName Is Nothing Then
                                                    strItemName = currLI.ItemGroupLineRet.ItemGroupRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currLI.ItemGroupLineRet.Desc Is Nothing Then
                                                strItemDesc = currLI.ItemGroupLineRet.Desc.GetValue
                                            End If

                                            If Not currLI.ItemGroupLineRet.Quantity Is Nothing Then
                                                strItemQty = currLI.ItemGroupLineRet.Quantity.GetAsString
                                            End If

                                            If Not currLI.ItemGroupLineRet.UnitOfMeasure Is Nothing Then
                                                strItemUOM = currLI.ItemGroupLineRet.UnitOfMeasure.GetValue
                                            End If

                                            ' The group line fields read here include no cost,
                                            ' customer, class or billable status, so fixed "N/A -
                                            ' Grouped Item" text fills those columns.
                                            strItemCost = "N/A - Grouped Item"

                                            If Not currLI.ItemGroupLineRet.TotalAmount Is Nothing Then
                                                strItemAmount = currLI.ItemGroupLineRet.TotalAmount.GetAsString
                                            End If

                                            strItemCustomer = "N/A - Grouped Item"
                                            strItemClass = "N/A - Grouped Item"
                                            strItemBillable = "N/A - Grouped Item"

                                        End If

                                        ' Both line kinds fill the same twelve tempLI columns, so
                                        ' LineItemFields must define each name used here.
                                        NewRowLI = DS.Tables("tempLI").NewRow

                                        NewRowLI("ParentQBID") = strParentQBID
                                        NewRowLI("ItemType") = strItemType
                                        NewRowLI("QuickbooksID") = strLineItemQBID
                                        NewRowLI("ItemName") = strItemName
                                        NewRowLI("Description") = strItemDesc
                                        NewRowLI("Quantity") = strItemQty
                                        NewRowLI("UnitOfMeasure") = strItemUOM
                                        NewRowLI("ItemCost") = strItemCost
                                        NewRowLI("TotalAmount") = strItemAmount
                                        NewRowLI("Customer") = strItemCustomer
                                        NewRowLI("Class") = strItemClass
                                        NewRowLI("BillableStatus") = strItemBillable

                                        DS.Tables("tempLI").Rows.Add(NewRowLI)

                                    Next

                                End If
                                ' Expense lines use the account name as ItemName and the line memo
                                ' as Description.
                                If Not billRet.ExpenseLineRetList Is Nothing Then
                                    For lineFound = 0 To billRet.ExpenseLineRetList.Count - 1
                                        'Reset our loop for lineItems
                                        Dim currEI As QBFC10.IExpenseLineRet = billRet.ExpenseLineRetList.GetAt(lineFound)
                                        strParentQBID = ""
                                        strItemType = ""
                                        strLineItemQBID = ""
                                        strItemName = ""
                                        strItemDesc = ""
                                        strItemQty = ""
                                        strItemUOM = ""
                                        strItemCost = ""
                                        strItemAmount = ""
                                        strItemCustomer = ""
                                        strItemClass = ""
                                        strItemBillable = ""

                                        ' If the entry itself is Nothing, the row is still added
                                        ' with every field empty.
                                        If Not currEI Is Nothing Then

                                            If Not billRet.TxnID Is Nothing Then
                                                strParentQBID = billRet.TxnID.GetValue
                                            End If

                                            strItemType = "ExpenseLineItem"

                                            If Not currEI.TxnLineID Is Nothing Then
                                                strLineItemQBID = currEI.TxnLineID.GetValue
                                            End If

                                            If Not currEI.AccountRef Is Nothing Then
                                                If Not currEI.AccountRef.FullName Is Nothing Then
                                                    strItemName = currEI.AccountRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currEI.Memo Is Nothing Then
                                                strItemDesc = currEI.Memo.GetValue
                                            End If

                                            ' Expense lines carry no quantity, unit or cost in
                                            ' this code, so fixed "N/A - Expense Item" text fills
                                            ' those columns.
                                            strItemQty = "N/A - Expense Item"
                                            strItemUOM = "N/A - Expense Item"
                                            strItemCost = "N/A - Expense Item"

                                            If Not currEI.Amount Is Nothing Then
                                                strItemAmount = currEI.Amount.GetAsString
                                            End If

                                            If Not currEI.CustomerRef Is Nothing Then
                                                If Not currEI.CustomerRef.FullName Is Nothing Then
                                                    strItemCustomer = currEI.CustomerRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currEI.ClassRef Is Nothing Then
                                                If Not currEI.ClassRef.FullName Is Nothing Then
                                                    strItemClass = currEI.ClassRef.FullName.GetValue
                                                End If
                                            End If

                                            If Not currEI.BillableStatus Is Nothing Then
                                                strItemBillable = currEI.BillableStatus.GetAsString
                                            End If

                                        End If

                                        NewRowLI = DS.Tables("tempLI").NewRow

                                        NewRowLI("ParentQBID") = strParentQBID
                                        NewRowLI("ItemType") = strItemType
                                        NewRowLI("QuickbooksID") = strLineItemQBID
                                        NewRowLI("ItemName") = strItemName
                                        NewRowLI("Description") = strItemDesc
                                        NewRowLI("Quantity") = strItemQty
                                        NewRowLI("UnitOfMeasure") = strItemUOM
                                        NewRowLI("ItemCost") = strItemCost
                                        NewRowLI("TotalAmount") = strItemAmount
                                        NewRowLI("Customer") = strItemCustomer
                                        NewRowLI("Class") = strItemClass
                                        NewRowLI("BillableStatus") = strItemBillable

                                        DS.Tables("tempLI").Rows.Add(NewRowLI)

                                    Next

                                End If

                            End If

                            ' With a single bill, lNO is 0 and i / lNO is 0 / 0, so the per-record
                            ' report is skipped; the 100 percent finalizing report follows after
                            ' the loop.
                            If lNO > 0 Then
                                worker.ReportProgress(CInt(BWProgress), BWstatus)
                            End If

                        Else
                            ' Once cancellation is pending, every remaining iteration only sets
                            ' this flag and reads no more bills.
                            IsSyncCancelled = True

                        End If 'End of checking for pending cancellation

                    Next 'End of list iterator
                End If
            End If
        ElseIf rs.StatusSeverity = "Error" Then
            ' Raising here makes OnWorkComplete show the status message and call ExportCancelled.
            ' Nonzero statuses of other severities fall through to finalizing with empty tables.
            Throw New Exception(rs.StatusMessage)
        End If

        ' On cancellation the result tables have already been rebuilt and emptied, but nothing is
        ' inserted and the excluded columns are not dropped.
        If Not IsSyncCancelled Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            'We want to tidy up a bit before finalizing. First, let's release our Quickbooks request and response objects
            BillRq = Nothing
            msgSetRs = Nothing
            rsList = Nothing
            rs = Nothing
            rsType = Nothing
            billRetList = Nothing
            billRet = Nothing

            'Now to create a consistent and well-formed string for our SQL commands, we must assure that we're neutralizing any potential command terminators that may have been induced from our Q-XML query.
            Dim rowCount As Integer = DS.Tables("temp").Columns.Count - 1
            ' rowCount and rowCountLI hold the last column index of each table and serve as the
            ' upper bound of the column loops below.
            Dim rowCountDR As Integer = DS.Tables("temp").Rows.Count

            Dim rowCountLI As Integer = DS.Tables("tempLI").Columns.Count - 1
            Dim rowCountDRLI As Integer = DS.Tables("tempLI").Rows.Count

            ' Scrubbing example: "Net 30,\r\nO'Brien|A" first becomes "Net 30,;;O'Brien|A" through
            ' the regex, then "Net 30;;OBrienA" once commas, apostrophes and pipes are removed.
            Dim r As New Text.RegularExpressions.Regex(rgxPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)

            For Each dr As DataRow In DS.Tables("temp").Rows

                For column = 0 To rowCount
                    ' DBNull cells are left as they are. These arise in CSTM_ columns for bills
                    ' that lack that custom field or were added before the column existed.
                    If Not dr(column) Is DBNull.Value Then
                        dr(column) = r.Replace(CStr(dr(column)), ";")
                        dr(column) = Replace(dr(column).ToString, ",", "")
                        dr(column) = Replace(dr(column).ToString, "'", "")
                        dr(column) = Replace(dr(column).ToString, "|", "")

                    End If
                Next

            Next

            ' tempLI is only scrubbed when line items are chosen; otherwise it has no rows.
            If IncludeLineItems Then
                For Each dr As DataRow In DS.Tables("tempLI").Rows

                    For column = 0 To rowCountLI
                        If Not dr(column) Is DBNull.Value Then
                            dr(column) = r.Replace(CStr(dr(column)), ";")
                            dr(column) = Replace(dr(column).ToString, ",", "")
                            dr(column) = Replace(dr(column).ToString, "'", "")
                            dr(column) = Replace(dr(column).ToString, "|", "")

                        End If
                    Next

                Next
            End If

            'After our cleanup, the following code will populate our ExportResults table with the appropriate SQL column names and data values and RETURN our results to our host form.
            Dim connline As String = ""
            Dim columnList As New System.Text.StringBuilder

            ' The column list follows the DataTable's column order, including any CSTM_ columns;
            ' RowID is not among them, so the insert never supplies it.
            For Each column As DataColumn In DS.Tables("temp").Columns
                columnList.Append(column.ColumnName.ToString & ",")
            Next
            connline = columnList.ToString.TrimEnd(","c)

            For Each dr As DataRow In DS.Tables("temp").Rows
                Dim linetoinsert As String = ""
                Dim paramList As New System.Text.StringBuilder

                ' The parameters are positional and match the column list. For example, with
                ' columns QuickbooksID, Vendor and Memo the statement is "INSERT INTO
                ' ExportResults (QuickbooksID,Vendor,Memo) VALUES (@p0,@p1,@p2)". The list is
                ' cleared for each row because the command is reused.
                Dim paramIndex As Integer = 0
                SQLCMD_GetColumnNames.Parameters.Clear()

                For Each column As DataColumn In DS.Tables("temp").Columns
                    Dim paramName As String = "@p" & paramIndex.ToString
                    paramList.Append(paramName & ",")
                    ' ToString turns a DBNull cell into empty text, so a custom column that a bill
                    ' lacks is stored as an empty string.
                    SQLCMD_GetColumnNames.Parameters.AddWithValue(paramName, dr(column.ColumnName).ToString)
                    paramIndex += 1
                Next

                linetoinsert = paramList.ToString.TrimEnd(","c)
                SQLCMD_GetColumnNames.CommandText = "INSERT INTO ExportResults (" & connline & ") VALUES (" & linetoinsert & ")"
                SQLCMD_GetColumnNames.ExecuteNonQuery()

            Next

            ' The parameters are cleared so the statements that follow run without any left over
            ' from the last insert.
            SQLCMD_GetColumnNames.Parameters.Clear()

            'Rinse, lather, repeat for lineitems.
            If IncludeLineItems Then
                Dim connlineLI As String = ""
                Dim columnListLI As New System.Text.StringBuilder

                For Each column As DataColumn In DS.Tables("tempLI").Columns
                    columnListLI.Append(column.ColumnName.ToString & ",")
                Next
                ' The line-item insert builds its column list and @p parameters from "tempLI" in
                ' the same way as the bill insert.
                connlineLI = columnListLI.ToString.TrimEnd(","c)

                For Each dr As DataRow In DS.Tables("tempLI").Rows
                    Dim linetoinsertLI As String = ""
                    Dim paramListLI As New System.Text.StringBuilder

                    Dim paramIndexLI As Integer = 0
                    SQLCMD_GetColumnNames.Parameters.Clear()

                    For Each column As DataColumn In DS.Tables("tempLI").Columns
                        Dim paramNameLI As String = "@p" & paramIndexLI.ToString
                        paramListLI.Append(paramNameLI & ",")
                        SQLCMD_GetColumnNames.Parameters.AddWithValue(paramNameLI, dr(column.ColumnName).ToString)
                        paramIndexLI += 1
                    Next

                    linetoinsertLI = paramListLI.ToString.TrimEnd(","c)
                    SQLCMD_GetColumnNames.CommandText = "INSERT INTO LineItemResults (" & connlineLI & ") VALUES (" & linetoinsertLI & ")"
                    SQLCMD_GetColumnNames.ExecuteNonQuery()

                Next

                SQLCMD_GetColumnNames.Parameters.Clear()

            End If

            ' Columns whose Fields row has IsIncluded = 'False' were created and filled above and
            ' are dropped now. ExportResults ends with RowID, the included fields and any CSTM_
            ' columns; LineItemResults has no such pass.
            SQLCMD_GetColumnNames.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            SQLDR_GetColumnNames.Close()
            SQLDR_GetColumnNames = SQLCMD_GetColumnNames.ExecuteReader()

            While SQLDR_GetColumnNames.Read()

                If SQLDR_GetColumnNames(0) IsNot DBNull.Value Then
                    SQLCMD_GetColumnNames.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & SQLDR_GetColumnNames(0).ToString
                    SQLCMD_GetColumnNames.ExecuteNonQuery()

                End If

            End While

            'Tell us about it...
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            ' A cancelled run resets the bar to 0 with a cancelled status before OnWorkComplete
            ' reports the cancellation.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        ' Only the command and reader are disposed here; thread_conn stays open until DisposeBW
        ' closes it after the worker completes.
        SQLCMD_GetColumnNames.Dispose()
        SQLDR_GetColumnNames.Dispose()

        DS.Tables.Clear()
        DS.Dispose()


    End Sub

    ''' <summary>
    ''' Its signature matches ChangeProgressBar, which lets OnProgressChanged pass the percentage
    ''' and status text through Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)


End Module
