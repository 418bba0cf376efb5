' Exports credit memos from QuickBooks through QBFC for a date range into the local SQL Server
' Compact tables ExportResults and, optionally, LineItemResults. InitializeBW runs on the UI
' thread: it reads the options from the Start form, opens the QuickBooks session and then the data
' file, and starts a BackgroundWorker only if both opened. OnWork rebuilds the result tables'
' columns from the Fields and LineItemFields metadata, sends one query, and copies each memo into
' in-memory DataTables. It then strips separator characters and inserts the rows. Progress reaches
' the form through OnProgressChanged, and OnWorkComplete releases everything through DisposeBW
' before reporting the outcome. The module-level flags, session manager, request set and
' connection are shared state that InitializeBW must set up before OnWork uses it.
Imports Interop.QBFC10
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe.SqlCeConnection
Imports System.Data.SqlServerCe.SqlCeException
Imports System.ComponentModel

Module ModCreditMemos
    ''' <summary>
    ''' A new worker is created on each run, and only when both the QuickBooks and the data-file
    ''' connections opened, so the handlers attached in InitializeBW never pile up on one instance.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' Filter value for Fields.FieldType and LineItemFields.RecordType in every metadata query
    ''' below, so it decides which column definitions the export uses.
    ''' </summary>
    Private FieldType As String = "Credit Memos"
    ''' <summary>
    ''' True while InitializeBW is setting up; AbortBW ignores cancel requests during that window.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when opening the QuickBooks connection or session throws; this also stops InitializeBW
    ''' from opening the data file.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when the data-file connection fails to open; only checked after the QuickBooks
    ''' connection has succeeded.
    ''' </summary>
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; it decides whether OnWorkComplete calls
    ''' ExportComplete or ExportCancelled, and whether OnWork runs the finalizing inserts.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Taken from RB_IncludeItems; drives the query's IncludeLineItems flag, the LineItemResults
    ''' rebuild and the tempLI table.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Taken from RB_IncludeCustom; adds owner ID "0" to the query and makes OnWork turn each
    ''' returned custom field into a CSTM_ column.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' One session manager reused across runs; InitializeBW opens its connection and session, and
    ''' DisposeBW or the failure paths end them.
    ''' </summary>
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' Created in InitializeBW so that OnWork only has to append the query; DisposeBW clears its
    ''' requests after the run.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' Holds the exception text shown under "Details:" in whichever connection-failure message
    ''' InitializeBW displays.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' The shared connection every OnWork statement runs on; opened in InitializeBW and closed in
    ''' DisposeBW, so it stays open for the whole run.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <db-password>")
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; each match becomes ";" during
    ''' finalizing so a value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Both dates are copied here on the UI thread so the worker thread never reads the date
    ''' pickers itself.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    ''' <summary>
    ''' Resets every run flag, captures the UI options, then opens QuickBooks and the data file in
    ''' that order; each failure shows its own message and calls Start.ExportCancelled instead of
    ''' starting the worker.
    ''' </summary>
    Public Sub InitializeBW()
        ' Set first so that an AbortBW arriving during setup does nothing rather than touching a
        ' worker that does not exist yet.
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
        ' The radio buttons only switch flags on, because both flags were reset to False just
        ' above.
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True
        Dim QBAppName As String
        Dim QBImplementation As Short
        Dim QBQBCountry As String = ""
        QBAppName = My.Settings.QBAppName
        Dim QBReleaseVersion As String = My.Settings.QBRelease
        ' The implementation setting is stored as text and narrowed to Short here; a non-numeric
        ' value throws before the Try block and the export never starts.
        QBImplementation = CShort(My.Settings.QBImplementation)
        Try
            ' The request set is created from the settings-derived values before the connection
            ' opens; it is kept at module level so OnWork can append its query and DoRequests can
            ' send it on this same session.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBReleaseVersion, QBImplementation, 0)
            ' An empty application ID is passed, and the application name comes from settings.
            SessMgr.OpenConnection("", QBAppName.ToString)
            ' An empty file path with omDontCare tells QBFC to use the company file QuickBooks
            ' already has open, in whatever mode it is open in.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            'Problem with forming connection to QB, do NOT proceed
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failed state is saved to settings so it persists beyond this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection sit in separate Try blocks so that closing the
            ' connection is still attempted when ending a session that never began throws.
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
        End Try
        ' The data file is only opened once QuickBooks succeeded, so at most one of the two
        ' failure flags is set on any run.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If
        If isQBConFailure = True Then
            ' Setup is over on this path, so AbortBW will no longer short-circuit.
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf _
                            & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            ' The QuickBooks session is already open on this path, so it is ended and closed
            ' before the message, or it would stay open with no worker to release it.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf _
                            & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' Reached only when both connections opened; the three handlers form the whole worker
        ' lifecycle: work, progress and completion.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared immediately before RunWorkerAsync, so from here on AbortBW forwards cancel
            ' requests to the running worker.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Closes the data file, disposes the worker, clears the request set and ends the QuickBooks
    ''' session, in that order; all steps share one Try, so a throwing step skips the ones after it.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
            'the connection is probably closed
        End Try
    End Sub

    ''' <summary>
    ''' Only requests cancellation; OnWork checks the request once per memo, so an in-progress
    ''' DoRequests call or finalizing insert is not interrupted.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            'do nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' DisposeBW runs first on both paths, so the connection and session are released before the
    ''' form is told the outcome. When the worker threw, the error text is shown and
    ''' ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then 'worker was disposed by an unhandled exception
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' IsSyncCancelled is the only signal used to pick the form callback, so a cancelled
            ' run that still reached completion reports as cancelled.
            If Not IsSyncCancelled = True Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the form's thread with the percentage and status text
        ' packed into an object array in the delegate's parameter order.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub

    ''' <summary>
    ''' The signature must match ChangeProgressBar exactly, because OnProgressChanged builds the
    ''' argument array to fit it.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The percentages come from OnWork and lie between 0 and 100: 0 at start or on cancel, i /
        ' count * 100 per record, and 100 while finalizing.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and proceeds in this order: rebuild the result tables, build and
    ''' send the query, map each memo into DataTables, sanitize the values, insert the rows, then
    ''' drop the excluded columns. Any exception ends the run and reaches OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' Shown before the query is sent, because DoRequests blocks this thread until QuickBooks
        ' answers.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim i As Integer 'Generic Integer Counter
        Dim j As Integer
        Dim sql_chk As New System.Data.SqlServerCe.SqlCeCommand
        Dim sql_rdr As System.Data.SqlServerCe.SqlCeDataReader
        ' One command object runs every statement of the run on the shared connection; its
        ' CommandText is overwritten before each use.
        sql_chk.Connection = thread_conn

        'first clear out the results table and rebuilt the fields only for those that are included for export
        'here we use ExportResults table because ExportResults includes a RowID and null columns that have not been dropped or added
        sql_chk.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Drops every column except RowID, so the CSTM_ columns from an earlier run and any stale
        ' metadata columns are gone before the current set is added back.
        sql_rdr = sql_chk.ExecuteReader()
        While sql_rdr.Read()
            If Not sql_rdr(0) Is DBNull.Value Then
                If sql_rdr(0).ToString <> "RowID" Then
                    sql_chk.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sql_rdr(0).ToString
                    sql_chk.ExecuteNonQuery()
                End If
            End If
        End While
        sql_rdr.Close()
        ' Adds one column per Fields row for this record type, using its SQLType text as the
        ' column type; included and excluded fields are both added, because the in-memory rows
        ' assign all of them.
        sql_chk.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        sql_rdr = sql_chk.ExecuteReader()
        While sql_rdr.Read()
            If Not sql_rdr(0) Is DBNull.Value Then
                sql_chk.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & sql_rdr(0).ToString & " " & sql_rdr(1).ToString
                sql_chk.ExecuteNonQuery()
            End If
        End While
        sql_rdr.Close()
        ' Clears any rows left from the previous export, so the table holds only this run's
        ' results.
        sql_chk.CommandText = "DELETE From ExportResults"
        sql_chk.ExecuteNonQuery()

        'then do the same for the LineItemResults table if applicable
        If IncludeLineItems = True Then
            ' The same rebuild is applied to the line-item table only when line items were
            ' requested; otherwise LineItemResults is left untouched.
            sql_chk.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            sql_rdr = sql_chk.ExecuteReader()
            While sql_rdr.Read()
                If Not sql_rdr(0) Is DBNull.Value Then
                    If sql_rdr(0).ToString <> "RowID" Then
                        sql_chk.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & sql_rdr(0).ToString
                        sql_chk.ExecuteNonQuery()
                    End If
                End If
            End While
            sql_rdr.Close()
            sql_chk.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            sql_rdr = sql_chk.ExecuteReader()
            While sql_rdr.Read()
                If Not sql_rdr(0) Is DBNull.Value Then
                    sql_chk.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & sql_rdr(0).ToString & " " & sql_rdr(1).ToString
                    sql_chk.ExecuteNonQuery()
                End If
            End While
            sql_rdr.Close()
            sql_chk.CommandText = "DELETE From LineItemResults"
            sql_chk.ExecuteNonQuery()
        End If

        'instantiate request objects and define necessary data structures
        Dim RqAT As ICreditMemoQuery = Nothing
        Dim CM_QBID As String
        Dim pRS As IMsgSetResponse = Nothing
        Dim pRSList As IResponseList = Nothing
        Dim pRS2 As IResponse = Nothing
        Dim wrkRS As IResponseType = Nothing
        Dim pRSLine As ICreditMemoRetList = Nothing
        Dim pRSItem As ICreditMemoRet = Nothing
        i = 0
        Dim count As Integer = 0

        Dim ManProgVal As Double
        Dim ManProgStat As String

        'build request
        msgSetRq.Attributes.OnError = ENRqOnError.roeRollback
        ' A single query appended to the module's request set, with no iterator, so all matching
        ' memos come back in one response.
        RqAT = msgSetRq.AppendCreditMemoQueryRq
        RqAT.IncludeLinkedTxns.SetValue(False)
        ' Owner ID "0" asks QuickBooks to include custom-field data (DataExtRet) on each memo,
        ' which the loop reads when IncludeCustomItems is set.
        If IncludeCustomItems = True Then RqAT.OwnerIDList.Add("0")
        If IncludeLineItems = True Then
            RqAT.IncludeLineItems.SetValue(True)
        Else
            RqAT.IncludeLineItems.SetValue(False)
        End If
        ' Round-tripping through ToShortDateString and Date.Parse drops the time of day, e.g. a
        ' picker value of 5 Mar 14:30 becomes 5 Mar 00:00, so the filter covers whole days.
        RqAT.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        RqAT.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))
        'build datatables and datarows
        Dim DS As New Data.DataSet
        ' The temp table mirrors ExportResults and tempLI mirrors LineItemResults; every DRP(...)
        ' and DRPLI(...) name assigned below must exist here, or the assignment throws and ends
        ' the run.
        DS.Tables.Add("temp")
        DS.Tables.Add("tempLI")
        Dim DRP As Data.DataRow = Nothing
        Dim DRPLI As Data.DataRow = Nothing
        ' Columns are created in reader order, and that same order later becomes the INSERT column
        ' list.
        sql_chk.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        sql_rdr = sql_chk.ExecuteReader
        While sql_rdr.Read()
            DS.Tables("temp").Columns.Add(sql_rdr(0).ToString)
        End While
        sql_rdr.Close()
        ' When line items are off, tempLI keeps no columns and no rows, so the later line-item
        ' steps have nothing to do.
        If IncludeLineItems = True Then
            sql_chk.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            sql_rdr = sql_chk.ExecuteReader
            While sql_rdr.Read()
                DS.Tables("tempLI").Columns.Add(sql_rdr(0).ToString)
            End While
            sql_rdr.Close()
        End If

        ' The record variables live outside the loop and are reset to "" for each memo, so a field
        ' missing from one memo never carries over the previous memo's value.
        CM_QBID = Nothing
        Dim R_TimeCreated As String = Nothing
        Dim R_TimeModified As String = Nothing
        Dim R_TxnNumber As String = Nothing
        Dim R_CustomerRefFullName As String = Nothing
        Dim R_ClassRefFullName As String = Nothing
        Dim R_ARAccountRefFullName As String = Nothing
        Dim R_TemplateRefFullName As String = Nothing
        Dim R_TxnDate As String = Nothing
        Dim R_RefNumber As String = Nothing
        Dim R_BillAddressAddr1 As String = Nothing
        Dim R_BillAddressAddr2 As String = Nothing
        Dim R_BillAddressAddr3 As String = Nothing
        Dim R_BillAddressCity As String = Nothing
        Dim R_BillAddressState As String = Nothing
        Dim R_BillAddressPC As String = Nothing
        Dim R_BillAddressCtry As String = Nothing
        Dim R_ShipAddressAddr1 As String = Nothing
        Dim R_ShipAddressAddr2 As String = Nothing
        Dim R_ShipAddressAddr3 As String = Nothing
        Dim R_ShipAddressCity As String = Nothing
        Dim R_ShipAddressState As String = Nothing
        Dim R_ShipAddressPC As String = Nothing
        Dim R_ShipAddressCtry As String = Nothing
        Dim R_IsPending As String = Nothing
        Dim R_PONumber As String = Nothing
        Dim R_TermsRefFullName As String = Nothing
        Dim R_DueDate As String = Nothing
        Dim R_SalesRepRefFullName As String = Nothing
        Dim R_FOB As String = Nothing
        Dim R_ShipDate As String = Nothing
        Dim R_ShipMethodRefFullName As String = Nothing
        Dim R_Subtotal As String = Nothing
        Dim R_ItemSalesTaxRefFullName As String = Nothing
        Dim R_SalesTaxPercentage As String = Nothing
        Dim R_SalesTaxTotal As String = Nothing
        Dim R_TotalAmount As String = Nothing
        Dim R_CreditRemaining As String = Nothing
        Dim R_Memo As String = Nothing
        Dim R_CustomerMsgRefFullName As String = Nothing
        Dim R_IsToBePrinted As String = Nothing
        Dim R_IsToBeEmailed As String = Nothing
        Dim R_CustomerSalesTaxCodeRefFullName As String = Nothing
        Dim R_Other As String = Nothing

        'Line Item Vars
        Dim L_ParentQBID As String = Nothing
        Dim L_ItemType As String = Nothing
        Dim L_QBID As String = Nothing
        Dim L_ItemName As String = Nothing
        Dim L_Description As String = Nothing
        Dim L_Quantity As String = Nothing
        Dim L_UOM As String = Nothing
        Dim L_Rate As String = Nothing
        Dim L_RatePercent As String = Nothing
        Dim L_Class As String = Nothing
        Dim L_Amount As String = Nothing
        Dim L_ServiceDate As String = Nothing
        Dim L_SalesTaxCode As String = Nothing
        Dim L_Custom1 As String = Nothing
        Dim L_Custom2 As String = Nothing

        Dim CF_Name As String = Nothing
        Dim CF_Value As String = Nothing

        ' Synchronous call that sends every appended request and waits for the reply on this
        ' thread.
        pRS = SessMgr.DoRequests(msgSetRq) 'submit request as built
        pRSList = pRS.ResponseList
        ' Only one request was appended, so index 0 is the only response.
        pRS2 = pRSList.GetAt(0)

        If pRS2.StatusCode = 0 Then
            wrkRS = pRS2.Type
            ' The list is read only when the response type is rtCreditMemoQueryRs. For any other
            ' type, or a non-zero status that is not an error, the loop is skipped. The code then
            ' goes on to the finalizing step with empty tables, which still drops the excluded
            ' columns.
            If wrkRS.GetValue = ENResponseType.rtCreditMemoQueryRs Then
                pRSLine = CType(pRS2.Detail, ICreditMemoRetList)
                ' count holds the last index, not the number of memos: with 3 memos count = 2 and
                ' the loop runs i = 0..2.
                count = pRSLine.Count - 1
                ' count + 1 is the memo count, so an empty result skips the loop and goes on to
                ' finalizing with empty tables.
                If count + 1 > 0 Then
                    ManProgVal = 0
                    ManProgStat = ""
                    For i = 0 To count
                        ' Checked once per memo; after a cancel request, each remaining iteration
                        ' only sets IsSyncCancelled, so no further memos are read.
                        If Not worker.CancellationPending Then
                            ' Double division, so for 3 memos the values are 0, 50 and 100. For a
                            ' single memo count is 0 and 0 / 0 gives NaN, which is why the
                            ' progress report at the end of the loop requires count > 0.
                            ManProgVal = i / count * 100
                            ' Uses one-based numbering for display, e.g. i = 0 of count = 2 shows
                            ' "record # 1 of 3".
                            ManProgStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (count + 1).ToString
                            CM_QBID = ""
                            R_TimeCreated = ""
                            R_TimeModified = ""
                            R_TxnNumber = ""
                            R_CustomerRefFullName = ""
                            R_ClassRefFullName = ""
                            R_ARAccountRefFullName = ""
                            R_TemplateRefFullName = ""
                            R_TxnDate = ""
                            R_RefNumber = ""
                            R_BillAddressAddr1 = ""
                            R_BillAddressAddr2 = ""
                            R_BillAddressAddr3 = ""
                            R_BillAddressCity = ""
                            R_BillAddressState = ""
                            R_BillAddressPC = ""
                            R_BillAddressCtry = ""
                            R_ShipAddressAddr1 = ""
                            R_ShipAddressAddr2 = ""
                            R_ShipAddressAddr3 = ""
                            R_ShipAddressCity = ""
                            R_ShipAddressState = ""
                            R_ShipAddressPC = ""
                            R_ShipAddressCtry = ""
                            R_IsPending = ""
                            R_PONumber = ""
                            R_TermsRefFullName = ""
                            R_DueDate = ""
                            R_SalesRepRefFullName = ""
                            R_FOB = ""
                            R_ShipDate = ""
                            R_ShipMethodRefFullName = ""
                            R_Subtotal = ""
                            R_ItemSalesTaxRefFullName = ""
                            R_SalesTaxPercentage = ""
                            R_SalesTaxTotal = ""
                            R_TotalAmount = ""
                            R_CreditRemaining = ""
                            R_Memo = ""
                            R_CustomerMsgRefFullName = ""
                            R_IsToBePrinted = ""
                            R_IsToBeEmailed = ""
                            R_CustomerSalesTaxCodeRefFullName = ""
                            R_Other = ""

                            ' Zero-based access into the response list, matching the loop bounds.
                            pRSItem = pRSLine.GetAt(i)
                            ' QBFC returns Nothing for any element absent from the response, so
                            ' every property is tested before GetValue, and absent fields stay "".
                            If Not pRSItem.TxnID Is Nothing Then CM_QBID = pRSItem.TxnID.GetValue
                            ' Date and boolean values are turned into text with CType, so their
                            ' format follows the current culture.
                            If Not pRSItem.TimeCreated Is Nothing Then R_TimeCreated = CType(pRSItem.TimeCreated.GetValue, String)
                            If Not pRSItem.TimeModified Is Nothing Then R_TimeModified = CType(pRSItem.TimeModified.GetValue, String)
                            If Not pRSItem.TxnNumber Is Nothing Then R_TxnNumber = CType(pRSItem.TxnNumber.GetValue, String)
                            ' Reference fields need two checks: the reference object and its
                            ' FullName can each be absent.
                            If Not pRSItem.CustomerRef Is Nothing Then
                                If Not pRSItem.CustomerRef.FullName Is Nothing Then
                                    R_CustomerRefFullName = pRSItem.CustomerRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.ClassRef Is Nothing Then
                                If Not pRSItem.ClassRef.FullName Is Nothing Then
                                    R_ClassRefFullName = pRSItem.ClassRef.FullName.GetValue
                                End If
                            End If

                            If Not pRSItem.ARAccountRef Is Nothing Then
                                If Not pRSItem.ARAccountRef.FullName Is Nothing Then
                                    R_ARAccountRefFullName = pRSItem.ARAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.TemplateRef Is Nothing Then
                                If Not pRSItem.TemplateRef.FullName Is Nothing Then
                                    R_TemplateRefFullName = pRSItem.TemplateRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.TxnDate Is Nothing Then R_TxnDate = CType(pRSItem.TxnDate.GetValue, String)
                            If Not pRSItem.RefNumber Is Nothing Then R_RefNumber = pRSItem.RefNumber.GetValue
                            ' Each address part is checked separately, so a partial address fills
                            ' only the parts present.
                            If Not pRSItem.BillAddress Is Nothing Then
                                If Not pRSItem.BillAddress.Addr1 Is Nothing Then
                                    R_BillAddressAddr1 = pRSItem.BillAddress.Addr1.GetValue
                                End If
                                If Not pRSItem.BillAddress.Addr2 Is Nothing Then
                                    R_BillAddressAddr2 = pRSItem.BillAddress.Addr2.GetValue
                                End If
                                If Not pRSItem.BillAddress.Addr3 Is Nothing Then
                                    R_BillAddressAddr3 = pRSItem.BillAddress.Addr3.GetValue
                                End If
                                If Not pRSItem.BillAddress.City Is Nothing Then
                                    R_BillAddressCity = pRSItem.BillAddress.City.GetValue
                                End If
                                If Not pRSItem.BillAddress.State Is Nothing Then
                                    R_BillAddressState = pRSItem.BillAddress.State.GetValue
                                End If
                                If Not pRSItem.BillAddress.PostalCode Is Nothing Then
                                    R_BillAddressPC = pRSItem.BillAddress.PostalCode.GetValue
                                End If
                                If Not pRSItem.BillAddress.Country Is Nothing Then
                                    R_BillAddressCtry = pRSItem.BillAddress.Country.GetValue
                                End If
                            End If
                            If Not pRSItem.ShipAddress Is Nothing Then
                                If Not pRSItem.ShipAddress.Addr1 Is Nothing Then
                                    R_ShipAddressAddr1 = pRSItem.ShipAddress.Addr1.GetValue
                                End If
                                If Not pRSItem.ShipAddress.Addr2 Is Nothing Then
                                    R_ShipAddressAddr2 = pRSItem.ShipAddress.Addr2.GetValue
                                End If
                                If Not pRSItem.ShipAddress.Addr3 Is Nothing Then
                                    R_ShipAddressAddr3 = pRSItem.ShipAddress.Addr3.GetValue
                                End If
                                If Not pRSItem.ShipAddress.City Is Nothing Then
                                    R_ShipAddressCity = pRSItem.ShipAddress.City.GetValue
                                End If
                                If Not pRSItem.ShipAddress.State Is Nothing Then
                                    R_ShipAddressState = pRSItem.ShipAddress.State.GetValue
                                End If
                                If Not pRSItem.ShipAddress.PostalCode Is Nothing Then
                                    R_ShipAddressPC = pRSItem.ShipAddress.PostalCode.GetValue
                                End If
                                If Not pRSItem.ShipAddress.Country Is Nothing Then
                                    R_ShipAddressCtry = pRSItem.ShipAddress.Country.GetValue
                                End If
                            End If
                            If Not pRSItem.IsPending Is Nothing Then R_IsPending = CType(pRSItem.IsPending.GetValue, String)
                            If Not pRSItem.PONumber Is Nothing Then R_PONumber = pRSItem.PONumber.GetValue
                            If Not pRSItem.TermsRef Is Nothing Then
                                If Not pRSItem.TermsRef.FullName Is Nothing Then
                                    R_TermsRefFullName = pRSItem.TermsRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.DueDate Is Nothing Then R_DueDate = CType(pRSItem.DueDate.GetValue, String)
                            If Not pRSItem.SalesRepRef Is Nothing Then
                                If Not pRSItem.SalesRepRef.FullName Is Nothing Then
                                    R_SalesRepRefFullName = pRSItem.SalesRepRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.FOB Is Nothing Then R_FOB = pRSItem.FOB.GetValue
                            If Not pRSItem.ShipDate Is Nothing Then R_ShipDate = CType(pRSItem.ShipDate.GetValue, String)
                            If Not pRSItem.ShipMethodRef Is Nothing Then
                                If Not pRSItem.ShipMethodRef.FullName Is Nothing Then
                                    R_ShipMethodRefFullName = pRSItem.ShipMethodRef.FullName.GetValue
                                End If
                            End If
                            ' Amounts, percentages and totals are read with GetAsString, which
                            ' keeps QuickBooks' string form instead of converting a numeric value.
                            If Not pRSItem.Subtotal Is Nothing Then R_Subtotal = pRSItem.Subtotal.GetAsString
                            If Not pRSItem.ItemSalesTaxRef Is Nothing Then
                                If Not pRSItem.ItemSalesTaxRef.FullName Is Nothing Then
                                    R_ItemSalesTaxRefFullName = pRSItem.ItemSalesTaxRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.SalesTaxPercentage Is Nothing Then R_SalesTaxPercentage = pRSItem.SalesTaxPercentage.GetAsString
                            If Not pRSItem.SalesTaxTotal Is Nothing Then R_SalesTaxTotal = pRSItem.SalesTaxTotal.GetAsString
                            If Not pRSItem.TotalAmount Is Nothing Then R_TotalAmount = pRSItem.TotalAmount.GetAsString
                            If Not pRSItem.CreditRemaining Is Nothing Then R_CreditRemaining = pRSItem.CreditRemaining.GetAsString
                            If Not pRSItem.Memo Is Nothing Then R_Memo = pRSItem.Memo.GetValue
                            If Not pRSItem.CustomerMsgRef Is Nothing Then
                                If Not pRSItem.CustomerMsgRef.FullName Is Nothing Then
                                    R_CustomerMsgRefFullName = pRSItem.CustomerMsgRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.IsToBePrinted Is Nothing Then R_IsToBePrinted = CType(pRSItem.IsToBePrinted.GetValue, String)
                            If Not pRSItem.IsToBeEmailed Is Nothing Then R_IsToBeEmailed = CType(pRSItem.IsToBeEmailed.GetValue, String)
                            If Not pRSItem.CustomerSalesTaxCodeRef Is Nothing Then
                                If Not pRSItem.CustomerSalesTaxCodeRef.FullName Is Nothing Then
                                    R_CustomerSalesTaxCodeRefFullName = pRSItem.CustomerSalesTaxCodeRef.FullName.GetValue
                                End If
                            End If
                            If Not pRSItem.Other Is Nothing Then R_Other = pRSItem.Other.GetValue

                            'HANDLE THE RECORDS HERE
                            DRP = DS.Tables("temp").NewRow

                            'IDs
                            DRP("QuickbooksID") = CM_QBID

                            'record status fields

                            DRP("DateCreated") = R_TimeCreated
                            DRP("LastModified") = R_TimeModified
                            DRP("TxnNumber") = R_TxnNumber

                            DRP("Customer") = R_CustomerRefFullName
                            DRP("Class") = R_ClassRefFullName
                            DRP("AR_Account") = R_ARAccountRefFullName
                            DRP("Template") = R_TemplateRefFullName
                            DRP("TxnDate") = R_TxnDate
                            DRP("ReferenceNumber") = R_RefNumber

                            DRP("BillAddress_L1") = R_BillAddressAddr1
                            DRP("BillAddress_L2") = R_BillAddressAddr2
                            DRP("BillAddress_L3") = R_BillAddressAddr3
                            DRP("BillAddress_City") = R_BillAddressCity
                            DRP("BillAddress_State") = R_BillAddressState
                            DRP("BillAddress_ZIP") = R_BillAddressPC
                            DRP("BillAddress_Country") = R_BillAddressCtry

                            DRP("ShipAddress_L1") = R_ShipAddressAddr1
                            DRP("ShipAddress_L2") = R_ShipAddressAddr2
                            DRP("ShipAddress_L3") = R_ShipAddressAddr3
                            DRP("ShipAddress_City") = R_ShipAddressCity
                            DRP("ShipAddress_State") = R_ShipAddressState
                            DRP("ShipAddress_ZIP") = R_ShipAddressPC
                            DRP("ShipAddress_Country") = R_ShipAddressCtry

                            DRP("IsPending") = R_IsPending

                            DRP("PO_Number") = R_PONumber
                            DRP("PymtTerms") = R_TermsRefFullName
                            DRP("DueDate") = R_DueDate
                            DRP("SalesRep") = R_SalesRepRefFullName
                            DRP("FOB") = R_FOB
                            DRP("ShipDate") = R_ShipDate
                            DRP("ShipMethod") = R_ShipMethodRefFullName

                            DRP("Subtotal") = R_Subtotal
                            DRP("SalesTaxItem") = R_ItemSalesTaxRefFullName
                            DRP("SalesTaxPercent") = R_SalesTaxPercentage
                            DRP("SalesTaxTotal") = R_SalesTaxTotal
                            DRP("TotalAmount") = R_TotalAmount
                            DRP("CreditRemaining") = R_CreditRemaining
                            DRP("Memo") = R_Memo
                            DRP("CustomerMsg") = R_CustomerMsgRefFullName
                            DRP("ToBePrinted") = R_IsToBePrinted
                            DRP("ToBeEmailed") = R_IsToBeEmailed
                            DRP("SalesTaxCode") = R_CustomerSalesTaxCodeRefFullName
                            DRP("Other") = R_Other

                            If IncludeCustomItems = True Then
                                'check for custom fields
                                If Not pRSItem.DataExtRetList Is Nothing Then
                                    ' \W matches any non-word character, so "Sales Rep #" becomes
                                    ' "Sales_Rep__" and then "CSTM_Sales_Rep__"; the prefix keeps
                                    ' custom names apart from the metadata columns.
                                    Dim C_Field As Regex = New Regex("\W", RegexOptions.IgnoreCase)
                                    ' The j counter is shared with the line-item loop below; this
                                    ' loop finishes before that one starts, so the reuse does not
                                    ' overlap.
                                    For j = 0 To pRSItem.DataExtRetList.Count - 1
                                        CF_Name = ""
                                        CF_Value = ""
                                        Dim pRSDataType As IDataExtRet = pRSItem.DataExtRetList.GetAt(j)
                                        If Not pRSDataType.DataExtName Is Nothing Then
                                            CF_Name = pRSDataType.DataExtName.GetValue
                                            CF_Name = C_Field.Replace(CF_Name, "_")
                                            CF_Name = "CSTM_" & CF_Name
                                        End If
                                        If Not pRSDataType.DataExtValue Is Nothing Then
                                            ' An empty custom value is stored as "" rather than
                                            ' read.
                                            If pRSDataType.DataExtValue.IsEmpty = True Then
                                                CF_Value = ""
                                            Else
                                                CF_Value = pRSDataType.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' A custom field without a name gets no column and its
                                        ' value is discarded.
                                        If Not CF_Name Is Nothing AndAlso CF_Name <> "" Then
                                            ' The first time a name appears in this run, the
                                            ' column is added to both ExportResults
                                            ' (nvarchar(250)) and temp, so later memos reuse it.
                                            ' Rows already in temp hold DBNull there and insert as
                                            ' ''.
                                            If Not DS.Tables("temp").Columns.Contains(CF_Name) Then
                                                sql_chk.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CF_Name & " nvarchar(250)"
                                                sql_chk.ExecuteNonQuery()
                                                DS.Tables("temp").Columns.Add(CF_Name)
                                                DRP(CF_Name) = CF_Value
                                            Else
                                                DRP(CF_Name) = CF_Value
                                            End If
                                        End If
                                    Next j
                                End If
                            End If
                            ' The row is added only after its custom fields are set, so one insert
                            ' carries all of its values.
                            DS.Tables("temp").Rows.Add(DRP)

                            'Populate LineItems DataTable if necessary
                            If IncludeLineItems = True Then
                                ' Line rows are collected in tempLI in memo order and are inserted
                                ' only after every memo has been read.
                                If Not pRSItem.ORCreditMemoLineRetList Is Nothing Then
                                    For j = 0 To pRSItem.ORCreditMemoLineRetList.Count - 1
                                        Dim LI_ItemLine As IORCreditMemoLineRet = pRSItem.ORCreditMemoLineRetList.GetAt(j)
                                        'NULL all line item values
                                        L_ParentQBID = ""
                                        L_ItemType = ""
                                        L_QBID = ""
                                        L_ItemName = ""
                                        L_Description = ""
                                        L_Quantity = ""
                                        L_UOM = ""
                                        L_Rate = ""
                                        L_RatePercent = ""
                                        L_Class = ""
                                        L_Amount = ""
                                        L_ServiceDate = ""
                                        L_SalesTaxCode = ""
                                        L_Custom1 = ""
                                        L_Custom2 = ""
                                        'two possible cases, line item or line group.  whichever one it is, there is a common set of data elements that can be attributed to it
                                        If Not LI_ItemLine.CreditMemoLineRet Is Nothing Then
                                            ' The memo's TxnID is repeated on every line row so
                                            ' LineItemResults rows can be joined to
                                            ' ExportResults.QuickbooksID.
                                            If Not pRSItem.TxnID Is Nothing Then L_ParentQBID = pRSItem.TxnID.GetValue
                                            L_ItemType = "LineItem"
                                            If Not LI_ItemLine.CreditMemoLineRet.TxnLineID Is Nothing Then L_QBID = LI_ItemLine.CreditMemoLineRet.TxnLineID.GetValue
                                            If Not LI_ItemLine.CreditMemoLineRet.ItemRef Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineRet.ItemRef.FullName Is Nothing Then
                                                    L_ItemName = LI_ItemLine.CreditMemoLineRet.ItemRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineRet.Desc Is Nothing Then L_Description = LI_ItemLine.CreditMemoLineRet.Desc.GetValue
                                            If Not LI_ItemLine.CreditMemoLineRet.Quantity Is Nothing Then L_Quantity = CType(LI_ItemLine.CreditMemoLineRet.Quantity.GetValue, String)
                                            If Not LI_ItemLine.CreditMemoLineRet.UnitOfMeasure Is Nothing Then L_UOM = LI_ItemLine.CreditMemoLineRet.UnitOfMeasure.GetValue
                                            ' Rate and RatePercent are alternatives within ORRate,
                                            ' so normally only one is filled and the other stays
                                            ' "".
                                            If Not LI_ItemLine.CreditMemoLineRet.ORRate Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineRet.ORRate.Rate Is Nothing Then
                                                    L_Rate = LI_ItemLine.CreditMemoLineRet.ORRate.Rate.GetAsString
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineRet.ORRate Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineRet.ORRate.RatePercent Is Nothing Then
                                                    L_RatePercent = LI_ItemLine.CreditMemoLineRet.ORRate.RatePercent.GetAsString
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineRet.ClassRef Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineRet.ClassRef.FullName Is Nothing Then
                                                    L_Class = LI_ItemLine.CreditMemoLineRet.ClassRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineRet.Amount Is Nothing Then L_Amount = LI_ItemLine.CreditMemoLineRet.Amount.GetAsString
                                            If Not LI_ItemLine.CreditMemoLineRet.ServiceDate Is Nothing Then L_ServiceDate = CType(LI_ItemLine.CreditMemoLineRet.ServiceDate.GetValue, String)
                                            If Not LI_ItemLine.CreditMemoLineRet.SalesTaxCodeRef Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineRet.SalesTaxCodeRef.FullName Is Nothing Then
                                                    L_SalesTaxCode = LI_ItemLine.CreditMemoLineRet.SalesTaxCodeRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineRet.Other1 Is Nothing Then L_Custom1 = LI_ItemLine.CreditMemoLineRet.Other1.GetValue
                                            If Not LI_ItemLine.CreditMemoLineRet.Other2 Is Nothing Then L_Custom2 = LI_ItemLine.CreditMemoLineRet.Other2.GetValue
                                        ElseIf Not LI_ItemLine.CreditMemoLineGroupRet Is Nothing Then
                                            If Not pRSItem.TxnID Is Nothing Then L_ParentQBID = pRSItem.TxnID.GetValue
                                            L_ItemType = "LineGroup"
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.TxnLineID Is Nothing Then L_QBID = LI_ItemLine.CreditMemoLineGroupRet.TxnLineID.GetValue
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.ItemGroupRef Is Nothing Then
                                                If Not LI_ItemLine.CreditMemoLineGroupRet.ItemGroupRef.FullName Is Nothing Then
                                                    L_ItemName = LI_ItemLine.CreditMemoLineGroupRet.ItemGroupRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.Desc Is Nothing Then L_Description = LI_ItemLine.CreditMemoLineGroupRet.Desc.GetValue
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.Quantity Is Nothing Then L_Quantity = CType(LI_ItemLine.CreditMemoLineGroupRet.Quantity.GetValue, String)
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.UnitOfMeasure Is Nothing Then L_UOM = LI_ItemLine.CreditMemoLineGroupRet.UnitOfMeasure.GetValue
                                            ' Group lines are not read for rate, class, service
                                            ' date, tax code or the custom columns; those columns
                                            ' get this fixed text instead of "".
                                            L_Rate = "N/A - Grouped Item"
                                            L_RatePercent = "N/A - Grouped Item"
                                            L_Class = "N/A - Grouped Item"
                                            ' A group's amount comes from its TotalAmount.
                                            If Not LI_ItemLine.CreditMemoLineGroupRet.TotalAmount Is Nothing Then L_Amount = LI_ItemLine.CreditMemoLineGroupRet.TotalAmount.GetAsString
                                            L_ServiceDate = "N/A - Grouped Item"
                                            L_SalesTaxCode = "N/A - Grouped Item"
                                            L_Custom1 = "N/A - Grouped Item"
                                            L_Custom2 = "N/A - Grouped Item"
                                        End If
                                        ' These column names must match LineItemField values in
                                        ' LineItemFields for this record type.
                                        DRPLI = DS.Tables("tempLI").NewRow
                                        DRPLI("ParentQBID") = L_ParentQBID
                                        DRPLI("ItemType") = L_ItemType
                                        DRPLI("QuickbooksID") = L_QBID
                                        DRPLI("ItemName") = L_ItemName
                                        DRPLI("Description") = L_Description
                                        DRPLI("Quantity") = L_Quantity
                                        DRPLI("UnitOfMeasure") = L_UOM
                                        DRPLI("Rate") = L_Rate
                                        DRPLI("RatePercent") = L_RatePercent
                                        DRPLI("Class") = L_Class
                                        DRPLI("Amount") = L_Amount
                                        DRPLI("ServiceDate") = L_ServiceDate
                                        DRPLI("SalesTaxCode") = L_SalesTaxCode
                                        DRPLI("Custom1") = L_Custom1
                                        DRPLI("Custom2") = L_Custom2
                                        DS.Tables("tempLI").Rows.Add(DRPLI)
                                    Next j
                                End If
                            End If
                            ' One progress report per memo, sent even when line items are off;
                            ' skipped when there is only one memo, to avoid the NaN value.
                            If count > 0 Then worker.ReportProgress(CInt(ManProgVal), ManProgStat)
                        Else
                            IsSyncCancelled = True
                        End If
                    Next i
                End If
            End If
        ElseIf pRS2.StatusSeverity = "Error" Then
            Throw New Exception(pRS2.StatusMessage)
        End If
        ' A cancelled run skips all inserts, so the result tables stay emptied but keep every
        ' column added at the start.
        If Not IsSyncCancelled = True Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ' Drops the references to the QBFC request and response objects before the long
            ' finalizing work.
            RqAT = Nothing
            pRS = Nothing
            pRSList = Nothing
            pRS2 = Nothing
            wrkRS = Nothing
            pRSLine = Nothing
            pRSItem = Nothing
            ' The column counts are last indexes, matching the 0-to-count loops below.
            Dim tempColCnt As Integer = DS.Tables("temp").Columns.Count - 1
            Dim tempRowCnt As Integer = DS.Tables("temp").Rows.Count
            Dim tempLIColCnt As Integer = DS.Tables("tempLI").Columns.Count - 1
            Dim tempLIRowCnt As Integer = DS.Tables("tempLI").Rows.Count
            Dim i_count As Integer
            ' Built once and reused for every cell of both tables.
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            'Insert and Sanitize OK
            '001
            'sanitize the returned data
            For Each dRow As System.Data.DataRow In DS.Tables("temp").Rows
                For i_count = 0 To tempColCnt
                    ' DBNull cells are skipped; they occur in custom columns added after the row
                    ' was created, and in unassigned columns.
                    If Not dRow(i_count) Is DBNull.Value Then
                        dRow(i_count) = rgx.Replace(CType(dRow(i_count), String), ";")
                        dRow(i_count) = Replace(dRow(i_count).ToString, ",", "")
                        dRow(i_count) = Replace(dRow(i_count).ToString, "'", "")
                        dRow(i_count) = Replace(dRow(i_count).ToString, "|", "")
                    End If
                Next i_count
            Next dRow

            ' Line-item cells are cleaned with exactly the same four steps.
            If IncludeLineItems = True Then
                'clean the line item data if applicable
                For Each dRow As System.Data.DataRow In DS.Tables("tempLI").Rows
                    For i_count = 0 To tempLIColCnt
                        If Not dRow(i_count) Is DBNull.Value Then
                            dRow(i_count) = rgx.Replace(CType(dRow(i_count), String), ";")
                            dRow(i_count) = Replace(dRow(i_count).ToString, ",", "")
                            dRow(i_count) = Replace(dRow(i_count).ToString, "'", "")
                            dRow(i_count) = Replace(dRow(i_count).ToString, "|", "")
                        End If
                    Next i_count
                Next dRow
            End If

            '002
            'insert the returned data into the SDF sansaction (sic)
            Dim sql_iColHead As String = ""
            Dim sql_stc As New StringBuilder

            'get the column list (from the DS rather than the table since the table has additional custom fields that we don't want in the articles table
            For Each dCol As System.Data.DataColumn In DS.Tables("temp").Columns
                sql_stc.Append(dCol.ColumnName.ToString & ",")
            Next dCol
            ' TrimEnd removes only the trailing separator, e.g. "QuickbooksID,DateCreated,"
            ' becomes "QuickbooksID,DateCreated".
            sql_iColHead = sql_stc.ToString.TrimEnd(","c)

            'populate the data values in the destination tables
            Dim sql_iRowVal As String
            ' One INSERT per row. Every value goes in as quoted text, and DBNull turns into ''
            ' through ToString, so a column never assigned for that memo is stored as an empty
            ' string.
            For Each dRow As System.Data.DataRow In DS.Tables("temp").Rows
                '003
                'reset the row values string
                sql_iRowVal = ""
                'reset the data value string builder
                sql_stc = New StringBuilder
                'build the row value string
                For Each dCol As System.Data.DataColumn In DS.Tables("temp").Columns
                    sql_stc.Append("'" & dRow(dCol.ColumnName).ToString & "',")
                Next dCol
                sql_iRowVal = sql_stc.ToString.TrimEnd(","c)
                '004
                'go go go! insert these values ...

                sql_chk.CommandText = "INSERT INTO ExportResults (" & sql_iColHead & ") VALUES (" & sql_iRowVal & ")"
                sql_chk.ExecuteNonQuery()
            Next dRow

            ' The same header-then-values pattern fills LineItemResults from tempLI.
            If IncludeLineItems = True Then

                Dim sql_iLIColHead As String = ""
                Dim sql_stc1 As New StringBuilder

                'get the column list (from the DS rather than the table since the table has additional custom fields that we don't want in the articles table
                For Each dCol As System.Data.DataColumn In DS.Tables("tempLI").Columns
                    sql_stc1.Append(dCol.ColumnName.ToString & ",")
                Next dCol
                sql_iLIColHead = sql_stc1.ToString.TrimEnd(","c)

                'populate the data values in the destination tables
                Dim sql_iLIRowVal As String
                For Each dRow As System.Data.DataRow In DS.Tables("tempLI").Rows
                    '003
                    'reset the row values string
                    sql_iLIRowVal = ""
                    'reset the data value string builder
                    sql_stc1 = New StringBuilder
                    'build the row value string
                    For Each dCol As System.Data.DataColumn In DS.Tables("tempLI").Columns
                        sql_stc1.Append("'" & dRow(dCol.ColumnName).ToString & "',")
                    Next dCol
                    sql_iLIRowVal = sql_stc1.ToString.TrimEnd(","c)
                    '004
                    'go go go! insert these values ...

                    sql_chk.CommandText = "INSERT INTO LineItemResults (" & sql_iLIColHead & ") VALUES (" & sql_iLIRowVal & ")"
                    sql_chk.ExecuteNonQuery()
                Next dRow

            End If

            'finally, remove any columns from the ExportResults table that are not in the include set
            sql_chk.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            sql_rdr = sql_chk.ExecuteReader()
            While sql_rdr.Read()
                If Not sql_rdr(0) Is DBNull.Value Then
                    sql_chk.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sql_rdr(0).ToString
                    sql_chk.ExecuteNonQuery()
                End If
            End While
            ' Last status of a finished run; the disconnect itself happens in DisposeBW once
            ' OnWorkComplete runs.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Disposes the command and the last reader; the connection stays open until DisposeBW
        ' closes it.
        sql_chk.Dispose()
        sql_rdr.Dispose()
        ' Clears and disposes the in-memory copies of this run's rows, since the data now lives in
        ' the result tables.
        DS.Tables.Clear()
        DS.Dispose()
    End Sub

End Module
