' Exports deposit transactions in a date range from QuickBooks, through the QBFC session objects,
' into a local SQL Server Compact data file, optionally with line items and custom fields.
' InitializeBW runs on the UI thread: it copies the options from the Start form, opens the
' QuickBooks session and the SQL connection, and starts a BackgroundWorker only if both succeed.
' OnWork rebuilds the ExportResults and LineItemResults tables from the Fields and LineItemFields
' metadata, sends one deposit query, buffers every record in a DataSet, and then cleans and
' inserts the rows. Progress goes back to Start through OnProgressChanged, and OnWorkComplete
' calls DisposeBW before telling Start whether the export completed or was cancelled. All state
' sits in module-level fields shared by the UI thread and the worker, so each run must start with
' InitializeBW, which resets the flags.
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports Interop
Module ModDeposits
    ''' <summary>
    ''' Created new on each successful InitializeBW and used by AbortBW and OnWork, so it always
    ''' refers to the most recent run.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is setting up, so AbortBW ignores cancel requests until the new
    ''' worker is about to start.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when creating the request set or opening the QuickBooks session throws; the SQL
    ''' connection is only tried while this is False.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation, and read by OnWorkComplete to choose
    ''' between ExportComplete and ExportCancelled, and by OnWork to skip the writes.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the exception message of the connection step that failed, for the message box shown in
    ''' InitializeBW.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' StartDate and EndDate are copied from the form's date pickers on the UI thread, so the
    ''' worker never reads the controls.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Controls the query's IncludeLineItems flag and also whether LineItemResults is rebuilt and
    ''' filled.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Created in each InitializeBW; OnWork appends the single deposit query to it and DisposeBW
    ''' clears its requests.
    ''' </summary>
    Private MsgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager reused across runs: it is opened in InitializeBW and closed either in
    ''' the failure paths there or in DisposeBW.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Opened in InitializeBW, used only by the worker thread in OnWork, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    ''' <summary>
    ''' Selects the metadata rows that describe the columns: Fields matches it on FieldType and
    ''' LineItemFields on RecordType.
    ''' </summary>
    Private FieldType As String = "Deposits"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; OnWork replaces each match with ";"
    ''' so every stored value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Must be called on the UI thread because it reads Start's controls and shows message boxes.
    ''' If either connection fails, it shows the reason, calls Start.ExportCancelled and starts no
    ''' worker.
    ''' </summary>
    Public Sub InitializeBW()
        ' Every flag and option is reset here, so a run never inherits the outcome of the one
        ' before it.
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
        ' Each option starts False and becomes True only when its radio button is checked.
        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True
        Dim AppName As String = Nothing
        Dim conStr As String = ""
        AppName = My.Settings.QBAppName
        Dim QBVersion As String = My.Settings.QBRelease
        ' This conversion sits outside the Try, so a setting that is not a number raises an error
        ' to the caller rather than being reported as a connection failure.
        Dim QBImp As Short = CShort(My.Settings.QBImplementation)
        Try
            ' The request set is created before the connection is opened. If any of these three
            ' calls throws, the remaining ones are skipped and the Catch below runs.
            MsgSetRq = SessMgr.CreateMsgSetRequest(QBVersion, QBImp, 0)
            SessMgr.OpenConnection("", AppName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Records the failed connection in the saved settings, so QBConOK stays False after
            ' the application restarts.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try, so a failed EndSession (for example when
            ' BeginSession never ran) does not stop CloseConnection.
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
        End Try
        ' The data file is only opened after QuickBooks connected, so at most one of the two
        ' failure flags is set in a run.
        If isQBConFailure = False Then
            '-----  Open SQL Connection
            Try 'QB Connection Okay. Now let's try to connect to SQL Server Local DB
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                ' No worker will run and DisposeBW will not be reached, so the QuickBooks session
                ' that did open is torn down here.
                Try
                    SessMgr.EndSession()
                Catch exx As Exception
                End Try
                Try
                    SessMgr.CloseConnection()
                Catch exx As Exception
                End Try
            End Try
        End If
        ' Each failure gives its own message, and both end with Start.ExportCancelled so the form
        ' leaves its exporting state.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' isInitializing is cleared just before RunWorkerAsync, so AbortBW can cancel from this
        ' point on.
        If isQBConFailure = False And isSQLConFailure = False Then  'No connection failures. Proceed.
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            ' The handlers are attached to the new worker on each run; the old worker was disposed
            ' in DisposeBW.
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Tears down in this order: SQL connection, worker, queued requests, QuickBooks session,
    ''' connection. One Try covers all five, so if a step throws, the steps after it are skipped and
    ''' the exception is swallowed.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            MsgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only asks for cancellation. OnWork checks CancellationPending once per deposit record, so
    ''' the current record finishes first.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            'do nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs after OnWork returns or throws. DisposeBW is called before any message box, so the
    ''' session and the file are released even while the box waits for the user.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) 'BackgroundWorker completes ... 
        ' e.Error is set when OnWork threw, for example on an error-severity response or a failed
        ' SQL statement, and that run is reported as cancelled.
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' A normal finish is reported as complete unless OnWork set IsSyncCancelled.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches ChangeProgressBar so the update can be passed to Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' Invoke runs ChangeProgressBar on the thread that owns Start and waits for it to finish.
    ''' UserState carries the status string given to ReportProgress.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) 'BackgroundWorker requets progress update
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' The percentages OnWork reports lie between 0 and 100, which the progress bar must accept.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It rebuilds the result tables, queries the deposits, buffers them
    ''' in memory, cleans and inserts them, and finally drops the columns the user excluded. Any
    ''' exception here ends up in OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) 'BackgroundWorker begins ... 
        ' DoRequests blocks further down, so this status is shown first.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        'STEP ONE: UPDATE COLUMNS =================================================================================
        'Parent Table ------------------------------------------------------------------------------------------------
        Dim delCmd As New SqlCeCommand
        Dim delRdr As SqlCeDataReader
        delCmd.Connection = thread_conn
        ' Every column of ExportResults except RowID is dropped, so each run rebuilds the schema
        ' from the current Fields rows.
        delCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'" 'Step One. Find out what is in the columns already.
        delRdr = delCmd.ExecuteReader
        While delRdr.Read() 'Delete everything we're not interested in ...
            If Not delRdr(0) Is DBNull.Value Then
                If Not delRdr(0).ToString = "RowID" Then
                    delCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & delRdr(0).ToString 'Update the columns!
                    delCmd.ExecuteNonQuery()
                End If
            End If
        End While
        'Add Columns
        delCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        ' Each new ExecuteReader on delCmd comes after the previous reader is closed.
        delRdr.Close()
        delRdr = delCmd.ExecuteReader
        While delRdr.Read()
            If Not delRdr(0) Is DBNull.Value Then
                ' Builds the column from the name and type stored in Fields. For example, the row
                ' ("Memo", "nvarchar(250)") gives "ALTER TABLE ExportResults ADD COLUMN Memo
                ' nvarchar(250)".
                delCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & delRdr(0).ToString & " " & delRdr(1).ToString
                delCmd.ExecuteNonQuery()
            End If
        End While
        ' Dropping columns keeps the existing rows, so they are deleted here and the table starts
        ' empty.
        delCmd.CommandText = "DELETE From ExportResults"
        delCmd.ExecuteNonQuery()

        ' Without line items, LineItemResults is not touched and keeps whatever an earlier run
        ' left in it.
        If IncludeLineItems = True Then
            delCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'" 'Step One. Find out what is in the columns already.
            delRdr.Close()
            delRdr = delCmd.ExecuteReader
            While delRdr.Read() 'Delete everything we're not interested in ...
                If Not delRdr(0) Is DBNull.Value Then
                    If Not delRdr(0).ToString = "RowID" Then
                        delCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & delRdr(0).ToString 'Update the columns!
                        delCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            ' LineItemFields is filtered on RecordType, not FieldType, but with the same value.
            delCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            delRdr.Close()
            delRdr = delCmd.ExecuteReader
            While delRdr.Read()
                If Not delRdr(0) Is DBNull.Value Then
                    delCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & delRdr(0).ToString & " " & delRdr(1).ToString
                    delCmd.ExecuteNonQuery()
                End If
            End While
            delCmd.CommandText = "DELETE From LineItemResults"
            delCmd.ExecuteNonQuery()
        End If
        'Fresh Tables now Ready. On to the good stuff ...

        '----------------------------------------------------------------------------------------------------------------------
        Dim ItemQueryRq As QBFC10.IDepositQuery = Nothing
        Dim strTxnID As String
        Dim ItemQueryRet As QBFC10.IDepositRetList = Nothing
        Dim QBMsg As QBFC10.IMsgSetResponse = Nothing
        Dim ResponseList As QBFC10.IResponseList = Nothing
        Dim Response As QBFC10.IResponse = Nothing
        Dim ResponseType As QBFC10.IResponseType = Nothing
        Dim ItemRet As QBFC10.IDepositRet = Nothing
        Dim i As Integer = 0
        Dim RowCount As Integer = 0
        ' roeContinue tells QuickBooks to keep processing later requests after an error; only one
        ' request is appended here.
        MsgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ItemQueryRq = MsgSetRq.AppendDepositQueryRq ' we want to query
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'To include custom fields in our query, we register the name of the fields we want on file with our 
        If IncludeCustomItems = True Then
            ' Asks for custom field data under owner ID "0", so each returned deposit can carry a
            ' DataExtRetList, which is read below.
            ItemQueryRq.OwnerIDList.Add("0")
        End If
        If IncludeLineItems = True Then
            ItemQueryRq.IncludeLineItems.SetValue(True)
        Else
            ItemQueryRq.IncludeLineItems.SetValue(False)
        End If
        ' The round trip through ToShortDateString and Date.Parse drops the time of day from the
        ' picker values before they are used as the date filter.
        ItemQueryRq.ORDepositQuery.DepositFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        ItemQueryRq.ORDepositQuery.DepositFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))
        ' Every row is held in this DataSet, and nothing is written to SQL until the loop ends
        ' without cancellation. A cancelled run therefore leaves the freshly emptied tables empty.
        Dim ds As New Data.DataSet
        ds.Tables.Add("temp")
        ' tempLI is always created but gets columns only when line items are included. Otherwise
        ' its column count is 0 and the cleaning loop never touches it.
        ds.Tables.Add("tempLI")

        Dim dR As DataRow = Nothing
        Dim dr_LI As DataRow = Nothing
        ' The temp columns follow the same Fields rows as ExportResults, so the names line up for
        ' the INSERT. Fields must contain every name assigned below, such as QuickbooksID, or the
        ' row indexer throws.
        delCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"      'Add to the temp table 
        delRdr.Close()
        delRdr = delCmd.ExecuteReader
        While delRdr.Read()
            ds.Tables("temp").Columns.Add(delRdr(0).ToString)
        End While

        If IncludeLineItems = True Then
            delCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"      'Add to the temp table 
            delRdr.Close()
            delRdr = delCmd.ExecuteReader
            While delRdr.Read()
                ds.Tables("tempLI").Columns.Add(delRdr(0).ToString)
            End While
        End If

        ' These strings are declared once and reset for each record, so a field missing from one
        ' deposit never carries the previous deposit's value.
        strTxnID = Nothing
        Dim strTimeCreated As String = Nothing
        Dim strTimeModified As String = Nothing
        Dim strTxnNumber As String = Nothing
        Dim strTxnDate As String = Nothing
        Dim strDepositAcct As String = Nothing
        Dim strDepositMemo As String = Nothing
        Dim strDepositTotal As String = Nothing
        Dim strCashBackQBID As String = Nothing
        Dim strCashBackAcct As String = Nothing
        Dim strCashBackMemo As String = Nothing
        Dim strCashBackAmt As String = Nothing
        Dim strLI_ParentQBID As String = Nothing
        Dim strLI_QBID As String = Nothing
        Dim strLI_TxnLineID As String = Nothing
        Dim strLI_PymtLineID As String = Nothing
        Dim strLI_Entity As String = Nothing
        Dim strLI_Account As String = Nothing
        Dim strLI_Memo As String = Nothing
        Dim strLI_CheckNum As String = Nothing
        Dim strLI_PymtMethod As String = Nothing
        Dim strLI_Class As String = Nothing
        Dim strLI_Amount As String = Nothing

        Dim CFName As String = Nothing
        Dim CFVal As String = Nothing

        ' Sends the whole request set in one round trip and blocks the worker thread until
        ' QuickBooks answers.
        QBMsg = SessMgr.DoRequests(MsgSetRq)
        ResponseList = QBMsg.ResponseList
        ' Only one request is appended, so its response is at index 0. An error status ends the run
        ' with its message; any other non-zero status skips the export, leaving the tables empty.
        Response = ResponseList.GetAt(0)
        ' A success status is only processed further when the response type is a deposit query.
        If Response.StatusCode = 0 Then
            ResponseType = Response.Type
            If ResponseType.GetValue() = QBFC10.ENResponseType.rtDepositQueryRs Then
                'if we got here, we have a depost retrieved
                ItemQueryRet = Response.Detail
                ' RowCount holds the last index, not the count. With 5 deposits RowCount is 4, the
                ' loop runs from 0 to 4, and the status reads "record # 1 of 5" up to "record # 5
                ' of 5".
                RowCount = ItemQueryRet.Count - 1
                If (RowCount + 1) > 0 Then  'Then we return something worth our while ...
                    Dim perCom As Double = 0
                    Dim curStat As String = ""
                    For i = 0 To RowCount
                        ' After cancellation, each remaining pass only sets IsSyncCancelled and
                        ' does no other work.
                        If worker.CancellationPending = False Then
                            ' Progress is i divided by the last index. With 5 deposits, i = 2
                            ' gives 50 and the last record gives 100. With a single deposit this
                            ' divides 0 by 0, which is why progress is only reported when RowCount
                            ' > 0.
                            perCom = ((i / RowCount) * 100)
                            curStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (RowCount + 1).ToString
                            strTxnID = ""
                            strTimeCreated = ""
                            strTimeModified = ""
                            strTxnNumber = ""
                            strTxnDate = ""
                            strDepositAcct = ""
                            strDepositMemo = ""
                            strDepositTotal = ""
                            strCashBackQBID = ""
                            strCashBackAcct = ""
                            strCashBackMemo = ""
                            strCashBackAmt = ""
                            ' ItemQueryRet is the whole returned set, and ItemRet is the single
                            ' deposit at index i.
                            ItemRet = ItemQueryRet.GetAt(i)         'ItemQueryRet is the SET of returned entries
                            If Not ItemRet.TxnID Is Nothing Then strTxnID = ItemRet.TxnID.GetValue()        ' Each ItemRet is a single entry from the returned query
                            If Not ItemRet.TimeCreated Is Nothing Then strTimeCreated = ItemRet.TimeCreated.GetValue()
                            If Not ItemRet.TimeModified Is Nothing Then strTimeModified = ItemRet.TimeModified.GetValue()
                            If Not ItemRet.TxnNumber Is Nothing Then strTxnNumber = ItemRet.TxnNumber.GetValue()
                            If Not ItemRet.TxnDate Is Nothing Then strTxnDate = ItemRet.TxnDate.GetValue()
                            If Not ItemRet.DepositToAccountRef Is Nothing Then
                                If Not ItemRet.DepositToAccountRef.FullName Is Nothing Then strDepositAcct = ItemRet.DepositToAccountRef.FullName.GetValue()
                            End If
                            If Not ItemRet.Memo Is Nothing Then strDepositMemo = ItemRet.Memo.GetValue()
                            ' Amounts are taken with GetAsString, so they are stored as the text
                            ' QuickBooks returns rather than as numbers.
                            If Not ItemRet.DepositTotal Is Nothing Then strDepositTotal = ItemRet.DepositTotal.GetAsString()

                            ' When a deposit has no cash back, the four cash-back columns stay as
                            ' empty strings.
                            If Not ItemRet.CashBackInfoRet Is Nothing Then
                                If Not ItemRet.CashBackInfoRet.TxnLineID Is Nothing Then strCashBackQBID = ItemRet.CashBackInfoRet.TxnLineID.GetValue()
                                If Not ItemRet.CashBackInfoRet.AccountRef Is Nothing Then
                                    If Not ItemRet.CashBackInfoRet.AccountRef.FullName Is Nothing Then strCashBackAcct = ItemRet.CashBackInfoRet.AccountRef.FullName.GetValue()
                                End If
                                If Not ItemRet.CashBackInfoRet.Memo Is Nothing Then strCashBackMemo = ItemRet.CashBackInfoRet.Memo.GetValue()
                                If Not ItemRet.CashBackInfoRet.Amount Is Nothing Then strCashBackAmt = ItemRet.CashBackInfoRet.Amount.GetAsString()
                            End If


                            dR = ds.Tables("temp").NewRow
                            dR("QuickbooksID") = strTxnID
                            dR("DateCreated") = strTimeCreated
                            dR("LastModified") = strTimeModified
                            dR("TxnNumber") = strTxnNumber
                            dR("TxnDate") = strTxnDate
                            dR("DepositToAcct") = strDepositAcct
                            dR("Memo") = strDepositMemo
                            dR("DepositTotal") = strDepositTotal
                            dR("CashBack_QBID") = strCashBackQBID
                            dR("CashBack_Account") = strCashBackAcct
                            dR("CashBack_Memo") = strCashBackMemo
                            dR("CashBack_Amount") = strCashBackAmt
                            If IncludeCustomItems = True Then
                                If Not ItemRet.DataExtRetList Is Nothing Then
                                    ' "\W" turns each non-word character into an underscore so the
                                    ' name can be used in ALTER TABLE. For example, "Sales Rep #"
                                    ' becomes "Sales_Rep__", and with the prefix
                                    ' "CSTM_Sales_Rep__".
                                    Dim spaceRemover As New System.Text.RegularExpressions.Regex("\W", Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For ix = 0 To ItemRet.DataExtRetList.Count - 1
                                        CFName = ""
                                        CFVal = ""
                                        Dim CF As QBFC10.IDataExtRet = ItemRet.DataExtRetList.GetAt(ix)
                                        If Not CF.DataExtName Is Nothing Then
                                            CFName = CF.DataExtName.GetValue
                                            CFName = spaceRemover.Replace(CFName, "_")
                                            ' The CSTM_ prefix keeps custom names apart from the
                                            ' standard names listed in Fields.
                                            CFName = "CSTM_" & CFName
                                        End If
                                        If Not CF.DataExtValue Is Nothing Then
                                            ' An empty custom value is stored as an empty string,
                                            ' the same as a missing one.
                                            If CF.DataExtValue.IsEmpty = True Then
                                                CFVal = ""
                                            Else
                                                CFVal = CF.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' Entries without a name are skipped, because CFName stays
                                        ' "".
                                        If Not CFName Is Nothing Then
                                            If Not CFName = "" Then
                                                ' A custom field seen for the first time gets an
                                                ' nvarchar(250) column in both ExportResults and
                                                ' temp. Rows buffered earlier hold DBNull there,
                                                ' which the cleaning loop skips and the INSERT
                                                ' writes as ''. These columns are not in Fields, so
                                                ' the cleanup at the end never drops them; the next
                                                ' run's rebuild removes them.
                                                If ds.Tables("temp").Columns.Contains(CFName) = False Then
                                                    delCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CFName & " nvarchar(250)"
                                                    delCmd.ExecuteNonQuery()
                                                    ds.Tables("temp").Columns.Add(CFName)
                                                    dR(CFName) = CFVal
                                                Else
                                                    dR(CFName) = CFVal
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                            End If


                            ' The row is added only after its custom field values are set.
                            ds.Tables("temp").Rows.Add(dR)

                            '---------------------------------------------------------------------------------------------------------------------------
                            'LINE ITEM RETURN STARTS HERE
                            '---------------------------------------------------------------------------------------------------------------------------
                            If IncludeLineItems = True Then
                                If Not (ItemRet.DepositLineRetList Is Nothing) Then 'Then we have a value!
                                    Dim pr As Integer
                                    For pr = 0 To ItemRet.DepositLineRetList.Count - 1
                                        Dim LineItemRet As QBFC10.IDepositLineRet = ItemRet.DepositLineRetList.GetAt(pr)
                                        strLI_ParentQBID = ""
                                        strLI_QBID = ""
                                        strLI_TxnLineID = ""
                                        strLI_PymtLineID = ""
                                        strLI_Entity = ""
                                        strLI_Account = ""
                                        strLI_Memo = ""
                                        strLI_CheckNum = ""
                                        strLI_PymtMethod = ""
                                        strLI_Class = ""
                                        strLI_Amount = ""
                                        ' If a line entry is Nothing, a row of empty strings is
                                        ' still added for it.
                                        If Not LineItemRet Is Nothing Then
                                            ' ParentQBID copies the deposit's TxnID, which links
                                            ' each line row to its row in ExportResults.
                                            If Not (ItemRet.TxnID Is Nothing) Then strLI_ParentQBID = ItemRet.TxnID.GetValue
                                            If Not (LineItemRet.TxnID Is Nothing) Then strLI_QBID = LineItemRet.TxnID.GetValue
                                            If Not (LineItemRet.TxnLineID Is Nothing) Then strLI_TxnLineID = LineItemRet.TxnLineID.GetValue
                                            If Not (LineItemRet.PaymentTxnLineID Is Nothing) Then strLI_PymtLineID = LineItemRet.PaymentTxnLineID.GetValue
                                            If Not (LineItemRet.EntityRef Is Nothing) Then
                                                If Not (LineItemRet.EntityRef.FullName Is Nothing) Then strLI_Entity = LineItemRet.EntityRef.FullName.GetValue
                                            End If
                                            If Not (LineItemRet.AccountRef Is Nothing) Then
                                                If Not (LineItemRet.AccountRef.FullName Is Nothing) Then strLI_Account = LineItemRet.AccountRef.FullName.GetValue
                                            End If
                                            If Not (LineItemRet.Memo Is Nothing) Then strLI_Memo = LineItemRet.Memo.GetValue
                                            If Not (LineItemRet.CheckNumber Is Nothing) Then strLI_CheckNum = LineItemRet.CheckNumber.GetValue
                                            If Not (LineItemRet.PaymentMethodRef Is Nothing) Then
                                                If Not (LineItemRet.PaymentMethodRef.FullName Is Nothing) Then strLI_PymtMethod = LineItemRet.PaymentMethodRef.FullName.GetValue
                                            End If
                                            If Not (LineItemRet.ClassRef Is Nothing) Then
                                                If Not (LineItemRet.ClassRef.FullName Is Nothing) Then strLI_Class = LineItemRet.ClassRef.FullName.GetValue
                                            End If
                                            If Not (LineItemRet.Amount Is Nothing) Then strLI_Amount = LineItemRet.Amount.GetAsString
                                        End If

                                        dr_LI = ds.Tables("tempLI").NewRow
                                        dr_LI("ParentQBID") = strLI_ParentQBID
                                        dr_LI("QuickbooksID") = strLI_QBID
                                        dr_LI("TxnLineID") = strLI_TxnLineID
                                        dr_LI("PymtLineID") = strLI_PymtLineID
                                        dr_LI("Entity") = strLI_Entity
                                        dr_LI("Account") = strLI_Account
                                        dr_LI("Memo") = strLI_Memo
                                        dr_LI("CheckNumber") = strLI_CheckNum
                                        dr_LI("PaymentMethod") = strLI_PymtMethod
                                        dr_LI("Class") = strLI_Class
                                        dr_LI("Amount") = strLI_Amount
                                        ds.Tables("tempLI").Rows.Add(dr_LI)
                                    Next
                                End If
                            End If

                            ' This guard also skips the single-record case, where perCom is not a
                            ' number.
                            If RowCount > 0 Then
                                worker.ReportProgress(CInt(perCom), curStat)
                            End If
                        Else
                            ' The loop keeps running to RowCount but does no more work, and the
                            ' write phase below is skipped.
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf Response.StatusSeverity = "Error" Then
            ' The thrown exception reaches OnWorkComplete as e.Error, where its message is shown
            ' and the export is reported as cancelled.
            Throw New Exception(Response.StatusMessage)
        End If


        ' Runs only when the user did not cancel: the buffered rows are cleaned, inserted, and the
        ' excluded columns are dropped.
        If Not IsSyncCancelled = True Then 'Then do this!
            worker.ReportProgress(100, "Status: Finalizing ...")
            ItemQueryRq = Nothing
            QBMsg = Nothing
            ResponseList = Nothing
            Response = Nothing
            ResponseType = Nothing
            ItemQueryRet = Nothing
            ItemRet = Nothing
            ' ColCount and ColCount_LI are last indexes; with an empty tempLI, ColCount_LI is -1
            ' and its inner loop does not run.
            Dim ColCount As Integer = ds.Tables("temp").Columns.Count - 1
            Dim RowCnt As Integer = ds.Tables("temp").Rows.Count
            Dim ColCount_LI As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim RowCnt_LI As Integer = ds.Tables("tempLI").Rows.Count
            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each dr In ds.Tables("temp").Rows
                For x = 0 To ColCount
                    If Not dr(x) Is DBNull.Value Then
                        ' Control characters become ";", then commas, single quotes and pipes are
                        ' removed. For example, "Rent, May's" + newline + "payment" becomes "Rent
                        ' Mays;payment". Removing single quotes is what lets each value be wrapped
                        ' in quotes in the INSERT below.
                        dr(x) = rgx.Replace(dr(x), ";")
                        dr(x) = Replace(dr(x).ToString, ",", "")
                        dr(x) = Replace(dr(x).ToString, "'", "")
                        dr(x) = Replace(dr(x).ToString, "|", "")
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each dr In ds.Tables("tempLI").Rows
                    For x = 0 To ColCount_LI
                        If Not dr(x) Is DBNull.Value Then
                            dr(x) = rgx.Replace(dr(x), ";")
                            dr(x) = Replace(dr(x).ToString, ",", "")
                            dr(x) = Replace(dr(x).ToString, "'", "")
                            dr(x) = Replace(dr(x).ToString, "|", "")
                        End If
                    Next
                Next
            End If
            ' The column list is built once from temp, so it includes any custom columns added
            ' during the loop.
            Dim InsertStatement As String = ""
            Dim builder As New Text.StringBuilder
            For Each col As DataColumn In ds.Tables("temp").Columns
                builder.Append(col.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the trailing comma the loop leaves, so "A,B," becomes "A,B".
            InsertStatement = builder.ToString.TrimEnd(",")
            For Each drrr As DataRow In ds.Tables("temp").Rows
                Dim sqlValueStatement As String = ""
                Dim sqlBuilder As New Text.StringBuilder
                For Each colu As DataColumn In ds.Tables("temp").Columns
                    ' Every value goes in as a quoted string literal, and DBNull gives ''. The
                    ' stored text must therefore convert to the SQL type given in Fields.
                    sqlBuilder.Append("'" & drrr(colu.ColumnName).ToString & "',")
                Next
                sqlValueStatement = sqlBuilder.ToString.TrimEnd(",")
                ' One INSERT is executed per buffered row, with columns and values in the same
                ' order.
                delCmd.CommandText = "INSERT INTO ExportResults (" & InsertStatement & ") VALUES (" & sqlValueStatement & ")"
                delCmd.ExecuteNonQuery()
            Next

            If IncludeLineItems = True Then
                Dim InsertStatement_LI As String = ""
                Dim builder_LI As New Text.StringBuilder
                For Each col As DataColumn In ds.Tables("tempLI").Columns
                    builder_LI.Append(col.ColumnName.ToString & ",")
                Next
                ' Line rows follow the same steps: one column list, then one INSERT per row.
                InsertStatement_LI = builder_LI.ToString.TrimEnd(",")
                For Each drrr_LI As DataRow In ds.Tables("tempLI").Rows
                    Dim sqlValueStatement_LI As String = ""
                    Dim sqlBuilder_LI As New Text.StringBuilder
                    For Each colu As DataColumn In ds.Tables("tempLI").Columns
                        sqlBuilder_LI.Append("'" & drrr_LI(colu.ColumnName).ToString & "',")
                    Next
                    sqlValueStatement_LI = sqlBuilder_LI.ToString.TrimEnd(",")
                    delCmd.CommandText = "INSERT INTO LineItemResults (" & InsertStatement_LI & ") VALUES (" & sqlValueStatement_LI & ")"
                    delCmd.ExecuteNonQuery()
                Next
            End If

            'STEP TWO: CLEANUP COLUMNS =========================================================================================
            'Remove Unwanted Columns
            delCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ' Fields marked IsIncluded = 'False' are loaded and then dropped, so only the user's
            ' chosen columns remain. This applies only to ExportResults; LineItemResults keeps all
            ' of its columns.
            delRdr.Close()
            delRdr = delCmd.ExecuteReader
            While delRdr.Read()
                If Not delRdr(0) Is DBNull.Value Then
                    delCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & delRdr(0).ToString
                    delCmd.ExecuteNonQuery()
                End If
            End While

            ' The QuickBooks disconnect itself happens later, in DisposeBW, called from
            ' OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Only the command, the reader and the DataSet are released here; thread_conn stays open
        ' until DisposeBW closes it.
        delCmd.Dispose()
        delRdr.Dispose()
        ds.Tables.Clear()
        ds.Dispose()
    End Sub
End Module
