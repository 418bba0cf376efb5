' Exports QuickBooks estimates from a chosen date range into the local SQL Server Compact tables
' ExportResults and, when requested, LineItemResults, with the work done on a BackgroundWorker.
' InitializeBW reads the Start form's options and opens the QuickBooks session and then the
' database connection. It starts the worker only when both open; otherwise it reports the failure
' and calls Start.ExportCancelled. OnWork rebuilds the result tables' columns from the Fields and
' LineItemFields definitions, sends one estimate query and copies each estimate and line into
' in-memory tables. It then strips some characters, inserts the rows and drops excluded columns.
' AbortBW requests cancellation, and OnWorkComplete tears down the shared session, request set and
' connection through DisposeBW before reporting back to the form.
Imports Interop.QBFC10
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.ComponentModel


Module ModEstimates
    ''' <summary>
    ''' Has the same signature as ChangeProgressBar, so OnProgressChanged can pass that method to
    ''' Start.Invoke with the percentage and status text as arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Created anew by each InitializeBW call that gets both connections open, and disposed in
    ''' DisposeBW once the run completes.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is opening connections and before it has started a new worker;
    ''' during that window AbortBW returns without calling CancelAsync.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when opening the QuickBooks session throws; when set, the database connection is never
    ''' attempted in that call.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when opening thread_conn throws, which can only happen after the QuickBooks session
    ''' opened successfully.
    ''' </summary>
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWork then skips the insert phase, and
    ''' OnWorkComplete uses it to choose between ExportCancelled and ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from the Start form's radio button in InitializeBW before the worker starts; OnWork
    ''' reads only this copy to decide whether to rebuild LineItemResults, request lines and fill
    ''' tempLI.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Copied from the Start form's radio button in InitializeBW; when True, OnWork asks for custom
    ''' fields and adds a CSTM_ column for each new custom field name it meets.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the message of the last connection exception so it can be appended to the failure
    ''' message box.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Only the date part is used: OnWork passes the value through ToShortDateString and
    ''' Date.Parse, so any time of day is dropped before it reaches the query filter.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects this module's definitions: it is matched against the FieldType column of
    ''' Fields and the RecordType column of LineItemFields.
    ''' </summary>
    Private FieldType As String = "Estimates"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; each match becomes ";" in the
    ''' finalize pass, so an address entered as "Suite 4" CR LF "Floor 2" is stored as "Suite
    ''' 4;;Floor 2".
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Created by InitializeBW and receives exactly one estimate query in OnWork; DisposeBW clears
    ''' its requests after the run.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' Lives for the whole module; InitializeBW opens its connection and session, and DisposeBW or
    ''' the failure paths in InitializeBW end and close them.
    ''' </summary>
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' The single database connection used by every command in OnWork, on the worker thread;
    ''' InitializeBW opens it and DisposeBW closes it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

#Region "Thread Methods/Event Handlers"

    ''' <summary>
    ''' Resets all run flags, captures the form's choices, opens QuickBooks and then the database in
    ''' that order, and starts OnWork only when neither connection failed. On a failure it shows one
    ''' message and calls Start.ExportCancelled instead.
    ''' </summary>
    Public Sub InitializeBW()
        ' Set first so that an AbortBW arriving while the connections open is ignored rather than
        ' calling CancelAsync on the previous run's worker.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False
        ' The picker values are captured here, before the worker starts, so OnWork reads plain
        ' fields instead of form controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If


        Dim strAppName As String
        Dim MinorVersion As Short
        Dim conTestStr As String = ""

        ' The application name shown to QuickBooks and the qbXML version numbers come from user
        ' settings, so changing the target version needs no code change.
        strAppName = My.Settings.QBAppName
        Dim qbXMLMajorVer As String = My.Settings.QBRelease
        MinorVersion = My.Settings.QBImplementation

        Try
            ' The request set is built before the connection opens; OnWork appends its query to
            ' this same object.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbXMLMajorVer, MinorVersion, 0)
            ' An empty application ID is passed, with the configured name identifying the
            ' application; BeginSession with an empty file name uses the company file open in
            ' QuickBooks, and omDontCare accepts either single- or multi-user mode.
            SessMgr.OpenConnection("", strAppName.ToString())
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch e As Exception
            ' The message is kept for the dialog below, and QBConOK is saved as False so the
            ' stored settings record that the last connection attempt failed.
            conFailMsg = e.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each close runs in its own empty Try, so a failure ending the session does not stop
            ' CloseConnection from being attempted.
            Try
                SessMgr.EndSession()
            Catch eClose As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch eClose As Exception
            End Try
        End Try

        ' The database is opened only after QuickBooks succeeded, so at most one of the two
        ' failure flags is set in any call.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch esql As Exception
                conFailMsg = esql.Message.ToString
                isSQLConFailure = True
            End Try

        End If

        ' Clearing isInitializing here re-enables AbortBW; ExportCancelled hands control back to
        ' the form because no worker will run.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            ' The QuickBooks session did open on this path, and DisposeBW never runs without a
            ' worker, so the session is ended and closed here.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch eClose As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", buttons:=MessageBoxButtons.OK, icon:=MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' A fresh worker is built for each run, with progress and cancellation turned on because
        ' OnWork calls ReportProgress and polls CancellationPending.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared just before RunWorkerAsync, so from here on AbortBW can reach this worker.
            isInitializing = False

            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Releases, in order, the database connection, the worker, the queued requests, the session
    ''' and the QuickBooks connection. All steps share one Try that swallows exceptions, so if one
    ''' step throws, the later steps are not run.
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
    ''' Only requests cancellation; OnWork notices it at the next estimate, marks the run cancelled
    ''' and ends normally, and OnWorkComplete then calls ExportCancelled.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Cleanup runs before any message or form call in both branches. After an error, the error
    ''' text is shown and ExportCancelled is called. Cancellation is read from IsSyncCancelled,
    ''' because OnWork never sets e.Cancel.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            DisposeBW()
            ' Shows the exception that ended OnWork, for example the QuickBooks status message
            ' thrown when the response severity is Error.
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
            Exit Sub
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

    ''' <summary>
    ''' e.UserState carries the status string given to ReportProgress and is passed as an Object
    ''' argument to the delegate's String parameter.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        'Use the Invoke method to execute ChangeProgressBar 
        'via the GUI thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Setting Value throws if percentage lies outside the progress bar's range; OnWork only
    ''' reports values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Rebuilds the result tables, queries QuickBooks once, fills two in-memory tables, then writes
    ''' them to the database. Any exception thrown here, including database errors, reaches
    ''' OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim thread_cmd As New SqlCeCommand

        thread_cmd.Connection = thread_conn
        ' Lists every current ExportResults column so all but RowID can be dropped, letting the
        ' table be rebuilt from the current field definitions.
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim oDataReader As SqlCeDataReader = thread_cmd.ExecuteReader()
        While oDataReader.Read
            If Not oDataReader.Item(0) Is DBNull.Value Then
                If Not oDataReader.Item(0).ToString = "RowID" Then
                    ' RowID is kept, so existing rows survive the drop with only that column left;
                    ' the DELETE below removes them.
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & oDataReader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While

        oDataReader.Close()
        ' Each Fields row of this type becomes a column, with its SQLType text used verbatim; a
        ' row ("Memo", "nvarchar(250)") yields "ALTER TABLE ExportResults ADD COLUMN Memo
        ' nvarchar(250)".
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        oDataReader = thread_cmd.ExecuteReader()
        While oDataReader.Read
            If Not oDataReader.Item(0) Is DBNull.Value Then
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & oDataReader.Item(0).ToString & " " & oDataReader.Item(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While

        oDataReader.Close()
        ' Removes every row from the previous export, so the table holds only this run's
        ' estimates.
        thread_cmd.CommandText = "DELETE From ExportResults"
        thread_cmd.ExecuteNonQuery()

        'Clear the LineItemResults table, recreate based on user selection
        If IncludeLineItems = True Then
            ' The same drop, add and delete cycle for LineItemResults runs only when line items
            ' are requested; otherwise that table keeps the columns and rows of an earlier export.
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            oDataReader = thread_cmd.ExecuteReader()
            While oDataReader.Read
                If Not oDataReader.Item(0) Is DBNull.Value Then
                    If Not oDataReader.Item(0).ToString = "RowID" Then
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & oDataReader.Item(0).ToString
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            oDataReader.Close()
            ' Line item definitions are matched on RecordType rather than FieldType, with the same
            ' FieldType value.
            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            oDataReader = thread_cmd.ExecuteReader()
            While oDataReader.Read
                If Not oDataReader.Item(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & oDataReader.Item(0).ToString & " " & oDataReader.Item(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While

            oDataReader.Close()
            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()
        End If

        Dim qbrequest As IEstimateQuery = Nothing
        Dim qbResponseStr As IMsgSetResponse = Nothing
        Dim qbResponseList As IResponseList = Nothing
        Dim qbResponse As IResponse = Nothing
        Dim qbResponseType As IResponseType = Nothing
        Dim qbEstList As IEstimateRetList = Nothing
        Dim qbCustomerRet As IEstimateRet = Nothing
        Dim i As Integer = 0
        Dim elementContainer As String
        Dim elementType As String
        Dim elementName As String

        Dim X As Integer = 0

        ' Tells QuickBooks to stop processing at the first error; only one request is sent, so an
        ' error ends the whole query.
        msgSetRq.Attributes.OnError = ENRqOnError.roeStop

        qbrequest = msgSetRq.AppendEstimateQueryRq()
        ' IncludeLinkedTxns is sent only when the configured version index is non-zero, and then
        ' always as false.
        If My.Settings.QBVersionIndex <> 0 Then
            qbrequest.IncludeLinkedTxns.SetValue(0)
        End If

        If IncludeCustomItems = True Then
            ' Adding owner ID "0" asks QuickBooks to return custom fields with each estimate,
            ' which arrive in DataExtRetList and are read below only when IncludeCustomItems is
            ' set.
            qbrequest.OwnerIDList.Add("0")
        End If

        ' Controls whether each estimate comes back with its OREstimateLineRetList filled; the
        ' flag is sent explicitly in both cases.
        If IncludeLineItems = True Then
            qbrequest.IncludeLineItems.SetValue(True)
        Else
            qbrequest.IncludeLineItems.SetValue(False)
        End If
        ' Converting to a short date string and back drops the time of day, so a picker value at
        ' 14:30 becomes midnight of that day for both ends of the range.
        qbrequest.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        qbrequest.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))
        ' "temp" mirrors ExportResults and "tempLI" mirrors LineItemResults; rows are collected in
        ' memory and written only after every estimate is read.
        Dim thread_ds As New DataSet
        thread_ds.Tables.Add("temp")
        thread_ds.Tables.Add("tempLI")

        Dim row As DataRow = Nothing
        Dim lirow As DataRow = Nothing
        ' Columns are added in Fields order as String columns. Every name assigned to row below,
        ' from QuickbooksID to Other, must exist in Fields for this type, or the assignment throws
        ' and the run ends through OnWorkComplete's error branch.
        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        oDataReader = thread_cmd.ExecuteReader()
        While oDataReader.Read
            thread_ds.Tables("temp").Columns.Add(oDataReader.Item(0).ToString)
        End While
        oDataReader.Close()

        If IncludeLineItems = True Then
            ' tempLI gets columns only when line items are requested; its sixteen names assigned
            ' to lirow below must all exist in LineItemFields for this type.
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            oDataReader = thread_cmd.ExecuteReader()
            While oDataReader.Read
                thread_ds.Tables("tempLI").Columns.Add(oDataReader.Item(0).ToString)
            End While
            oDataReader.Close()
        End If


        ' Predefine response/field strings
        Dim tmp_qbid As String = Nothing
        ' These holders are filled per estimate; each is reset to "" at the start of every loop
        ' pass so a field missing from one estimate does not inherit the previous estimate's
        ' value.
        Dim tmp_active As String = Nothing
        Dim tmp_timecreated As String = Nothing
        Dim tmp_timemodified As String = Nothing
        Dim tmp_txnnumber As String = Nothing
        Dim tmp_customer As String = Nothing
        Dim tmp_class As String = Nothing
        Dim tmp_template As String = Nothing
        Dim tmp_txndate As String = Nothing
        Dim tmp_refnumber As String = Nothing
        Dim tmp_billaddr1 As String = Nothing
        Dim tmp_billaddr2 As String = Nothing
        Dim tmp_billaddr3 As String = Nothing
        Dim tmp_billcity As String = Nothing
        Dim tmp_billstate As String = Nothing
        Dim tmp_billzip As String = Nothing
        Dim tmp_billcountry As String = Nothing
        Dim tmp_shipaddr1 As String = Nothing
        Dim tmp_shipaddr2 As String = Nothing
        Dim tmp_shipaddr3 As String = Nothing
        Dim tmp_shipcity As String = Nothing
        Dim tmp_shipstate As String = Nothing
        Dim tmp_shipzip As String = Nothing
        Dim tmp_shipcountry As String = Nothing
        Dim tmp_ponumber As String = Nothing
        Dim tmp_terms As String = Nothing
        Dim tmp_duedate As String = Nothing
        Dim tmp_salesrep As String = Nothing
        Dim tmp_fob As String = Nothing
        Dim tmp_subtotal As String = Nothing
        Dim tmp_salestaxitem As String = Nothing
        Dim tmp_salestaxpercent As String = Nothing
        Dim tmp_salestaxtotal As String = Nothing
        Dim tmp_totaltransaction As String = Nothing
        Dim tmp_memo As String = Nothing
        Dim tmp_custmsg As String = Nothing
        Dim tmp_toemail As String = Nothing
        Dim tmp_salestaxCode As String = Nothing
        Dim tmp_other As String = Nothing


        'LI vars
        Dim li_parentQBID As String = Nothing
        ' Line holders, reset to "" for every line so a group line or an empty line does not keep
        ' values from the line before it.
        Dim li_itemtype As String = Nothing
        Dim li_quickbooksid As String = Nothing
        Dim li_itemname As String = Nothing
        Dim li_desc As String = Nothing
        Dim li_qty As String = Nothing
        Dim li_uom As String = Nothing
        Dim li_rate As String = Nothing
        Dim li_ratePercent As String = Nothing
        Dim li_class As String = Nothing
        Dim li_amt As String = Nothing
        Dim li_salestaxCode As String = Nothing
        Dim li_markupRate As String = Nothing
        Dim li_markupRatePercent As String = Nothing
        Dim li_other1 As String = Nothing
        Dim li_other2 As String = Nothing

        'CSTM vars
        Dim cf_FieldName As String = Nothing
        Dim cf_FieldValue As String = Nothing


        ' Sends the single queued query and waits for QuickBooks to answer; since only one request
        ' was sent, only the first response in the list is read.
        qbResponseStr = SessMgr.DoRequests(msgSetRq)
        qbResponseList = qbResponseStr.ResponseList
        qbResponse = qbResponseList.GetAt(0)
        ' An error status ends the run with its message. On any other non-zero status, no estimates
        ' are read. The tables were already rebuilt and emptied above, and IsSyncCancelled stays
        ' False, so the run still finishes through ExportComplete with empty results.
        If qbResponse.StatusCode = 0 Then
            qbResponseType = qbResponse.Type
            ' The response is read only when its type is the estimate query response, which is
            ' what qbResponse.Detail is then cast to.
            If qbResponseType.GetValue = ENResponseType.rtEstimateQueryRs Then
                qbEstList = qbResponse.Detail
                ' X is the last index, not the count: 25 estimates give X = 24, and an empty
                ' result gives X = -1, so the test below skips the loop.
                X = qbEstList.Count - 1

                If X + 1 > 0 Then
                    Dim Perction As Double = 0
                    Dim statusstring As String = ""

                    ' After a cancellation the loop still runs to X, but each remaining pass skips
                    ' the work and sets IsSyncCancelled again, so no further estimates are read.
                    For I = 0 To X
                        If Not worker.CancellationPending = True Then
                            ' Percent of the way through by index: with 25 estimates (X = 24),
                            ' record I = 6 gives 25 and the last record gives 100. With one
                            ' estimate X is 0 and this is 0/0, which is why the report below is
                            ' guarded by X > 0.
                            Perction = CDbl((CDbl(I) / X * 100))
                            ' Shows one-based positions, for example "Status: Exporting record # 7
                            ' of 25" for I = 6 with 25 estimates.
                            statusstring = "Status: Exporting record # " & (I + 1).ToString & " of " & (X + 1).ToString

                            'reset tmp vars
                            tmp_qbid = ""
                            ' Reset starts here, covering every holder that is copied into row
                            ' below.
                            tmp_active = ""
                            tmp_timecreated = ""
                            tmp_timemodified = ""
                            tmp_txnnumber = ""
                            tmp_customer = ""
                            tmp_class = ""
                            tmp_template = ""
                            tmp_txndate = ""
                            tmp_refnumber = ""
                            tmp_billaddr1 = ""
                            tmp_billaddr2 = ""
                            tmp_billaddr3 = ""
                            tmp_billcity = ""
                            tmp_billstate = ""
                            tmp_billzip = ""
                            tmp_billcountry = ""
                            tmp_shipaddr1 = ""
                            tmp_shipaddr2 = ""
                            tmp_shipaddr3 = ""
                            tmp_shipcity = ""
                            tmp_shipstate = ""
                            tmp_shipzip = ""
                            tmp_shipcountry = ""
                            tmp_ponumber = ""
                            tmp_terms = ""
                            tmp_duedate = ""
                            tmp_salesrep = ""
                            tmp_fob = ""
                            tmp_subtotal = ""
                            tmp_salestaxitem = ""
                            tmp_salestaxpercent = ""
                            tmp_salestaxtotal = ""
                            tmp_totaltransaction = ""
                            tmp_memo = ""
                            tmp_custmsg = ""
                            tmp_toemail = ""
                            tmp_salestaxCode = ""
                            tmp_other = ""

                            ' Each element of the list is an IEstimateRet, whatever the variable
                            ' name suggests.
                            qbCustomerRet = qbEstList.GetAt(I)


                            '   START PARENT FIELD ASSIGNMENT
                            If Not qbCustomerRet.TxnID Is Nothing Then tmp_qbid = qbCustomerRet.TxnID.GetValue
                            If Not qbCustomerRet.IsActive Is Nothing Then tmp_active = qbCustomerRet.IsActive.GetValue
                            If Not qbCustomerRet.TimeCreated Is Nothing Then tmp_timecreated = qbCustomerRet.TimeCreated.GetValue
                            If Not qbCustomerRet.TimeModified Is Nothing Then tmp_timemodified = qbCustomerRet.TimeModified.GetValue
                            If Not qbCustomerRet.TxnNumber Is Nothing Then tmp_txnnumber = qbCustomerRet.TxnNumber.GetValue
                            ' Reference fields need two checks, the reference and its FullName,
                            ' because either can be absent.
                            If Not qbCustomerRet.CustomerRef Is Nothing Then
                                If Not qbCustomerRet.CustomerRef.FullName Is Nothing Then tmp_customer = qbCustomerRet.CustomerRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.ClassRef Is Nothing Then
                                If Not qbCustomerRet.ClassRef.FullName Is Nothing Then tmp_class = qbCustomerRet.ClassRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.TemplateRef Is Nothing Then
                                If Not qbCustomerRet.TemplateRef.FullName Is Nothing Then tmp_template = qbCustomerRet.TemplateRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.TxnDate Is Nothing Then tmp_txndate = qbCustomerRet.TxnDate.GetValue
                            If Not qbCustomerRet.RefNumber Is Nothing Then tmp_refnumber = qbCustomerRet.RefNumber.GetValue
                            If Not qbCustomerRet.BillAddress Is Nothing Then
                                If Not qbCustomerRet.BillAddress.Addr1 Is Nothing Then tmp_billaddr1 = qbCustomerRet.BillAddress.Addr1.GetValue
                                If Not qbCustomerRet.BillAddress.Addr2 Is Nothing Then tmp_billaddr2 = qbCustomerRet.BillAddress.Addr2.GetValue
                                If Not qbCustomerRet.BillAddress.Addr3 Is Nothing Then tmp_billaddr3 = qbCustomerRet.BillAddress.Addr3.GetValue
                                If Not qbCustomerRet.BillAddress.City Is Nothing Then tmp_billcity = qbCustomerRet.BillAddress.City.GetValue
                                If Not qbCustomerRet.BillAddress.State Is Nothing Then tmp_billstate = qbCustomerRet.BillAddress.State.GetValue
                                If Not qbCustomerRet.BillAddress.PostalCode Is Nothing Then tmp_billzip = qbCustomerRet.BillAddress.PostalCode.GetValue
                                If Not qbCustomerRet.BillAddress.Country Is Nothing Then tmp_billcountry = qbCustomerRet.BillAddress.Country.GetValue
                            End If
                            If Not qbCustomerRet.ShipAddress Is Nothing Then
                                If Not qbCustomerRet.ShipAddress.Addr1 Is Nothing Then tmp_shipaddr1 = qbCustomerRet.ShipAddress.Addr1.GetValue
                                If Not qbCustomerRet.ShipAddress.Addr2 Is Nothing Then tmp_shipaddr2 = qbCustomerRet.ShipAddress.Addr2.GetValue
                                If Not qbCustomerRet.ShipAddress.Addr3 Is Nothing Then tmp_shipaddr3 = qbCustomerRet.ShipAddress.Addr3.GetValue
                                If Not qbCustomerRet.ShipAddress.City Is Nothing Then tmp_shipcity = qbCustomerRet.ShipAddress.City.GetValue
                                If Not qbCustomerRet.ShipAddress.State Is Nothing Then tmp_shipstate = qbCustomerRet.ShipAddress.State.GetValue
                                If Not qbCustomerRet.ShipAddress.PostalCode Is Nothing Then tmp_shipzip = qbCustomerRet.ShipAddress.PostalCode.GetValue
                                If Not qbCustomerRet.ShipAddress.Country Is Nothing Then tmp_shipcountry = qbCustomerRet.ShipAddress.Country.GetValue
                            End If
                            If Not qbCustomerRet.PONumber Is Nothing Then tmp_ponumber = qbCustomerRet.PONumber.GetValue
                            If Not qbCustomerRet.TermsRef Is Nothing Then
                                If Not qbCustomerRet.TermsRef.FullName Is Nothing Then tmp_terms = qbCustomerRet.TermsRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.DueDate Is Nothing Then tmp_duedate = qbCustomerRet.DueDate.GetValue
                            If Not qbCustomerRet.SalesRepRef Is Nothing Then
                                If Not qbCustomerRet.SalesRepRef.FullName Is Nothing Then tmp_salesrep = qbCustomerRet.SalesRepRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.FOB Is Nothing Then tmp_fob = qbCustomerRet.FOB.GetValue
                            ' Amounts and percentages use GetAsString, so the stored text is the
                            ' element's own string form rather than a converted number.
                            If Not qbCustomerRet.Subtotal Is Nothing Then tmp_subtotal = qbCustomerRet.Subtotal.GetAsString
                            If Not qbCustomerRet.ItemSalesTaxRef Is Nothing Then
                                If Not qbCustomerRet.ItemSalesTaxRef.FullName Is Nothing Then tmp_salestaxitem = qbCustomerRet.ItemSalesTaxRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.SalesTaxPercentage Is Nothing Then tmp_salestaxpercent = qbCustomerRet.SalesTaxPercentage.GetAsString
                            If Not qbCustomerRet.SalesTaxTotal Is Nothing Then tmp_salestaxtotal = qbCustomerRet.SalesTaxTotal.GetAsString
                            If Not qbCustomerRet.TotalAmount Is Nothing Then tmp_totaltransaction = qbCustomerRet.TotalAmount.GetAsString
                            If Not qbCustomerRet.Memo Is Nothing Then tmp_memo = qbCustomerRet.Memo.GetValue
                            If Not qbCustomerRet.CustomerMsgRef Is Nothing Then
                                If Not qbCustomerRet.CustomerMsgRef.FullName Is Nothing Then tmp_custmsg = qbCustomerRet.CustomerMsgRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.IsToBeEmailed Is Nothing Then tmp_toemail = qbCustomerRet.IsToBeEmailed.GetValue
                            If Not qbCustomerRet.CustomerSalesTaxCodeRef Is Nothing Then
                                If Not qbCustomerRet.CustomerSalesTaxCodeRef.FullName Is Nothing Then tmp_salestaxCode = qbCustomerRet.CustomerSalesTaxCodeRef.FullName.GetValue
                            End If
                            If Not qbCustomerRet.Other Is Nothing Then tmp_other = qbCustomerRet.Other.GetValue


                            ' Names here must match columns created from Fields; columns that
                            ' Fields marks as not included are still filled and are dropped from
                            ' ExportResults only after the insert.
                            row = thread_ds.Tables("temp").NewRow()
                            row("QuickbooksID") = tmp_qbid
                            row("IsActive") = tmp_active
                            row("DateCreated") = tmp_timecreated
                            row("LastModified") = tmp_timemodified
                            row("TxnNumber") = tmp_txnnumber
                            row("Customer") = tmp_customer
                            row("Class") = tmp_class
                            row("Template") = tmp_template
                            row("TxnDate") = tmp_txndate
                            row("ReferenceNumber") = tmp_refnumber
                            row("BillAddress_L1") = tmp_billaddr1
                            row("BillAddress_L2") = tmp_billaddr2
                            row("BillAddress_L3") = tmp_billaddr3
                            row("BillAddress_City") = tmp_billcity
                            row("BillAddress_State") = tmp_billstate
                            row("BillAddress_ZIP") = tmp_billzip
                            row("BillAddress_Country") = tmp_billcountry
                            row("ShipAddress_L1") = tmp_shipaddr1
                            row("ShipAddress_L2") = tmp_shipaddr2
                            row("ShipAddress_L3") = tmp_shipaddr3
                            row("ShipAddress_City") = tmp_shipcity
                            row("ShipAddress_State") = tmp_shipstate
                            row("ShipAddress_ZIP") = tmp_shipzip
                            row("ShipAddress_Country") = tmp_shipcountry
                            row("PO_Number") = tmp_ponumber
                            row("PymtTerms") = tmp_terms
                            row("DueDate") = tmp_duedate
                            row("SalesRep") = tmp_salesrep
                            row("FOB") = tmp_fob
                            row("Subtotal") = tmp_subtotal
                            row("SalesTaxItem") = tmp_salestaxitem
                            row("SalesTaxPercent") = tmp_salestaxpercent
                            row("SalesTaxTotal") = tmp_salestaxtotal
                            row("TotalAmount") = tmp_totaltransaction
                            row("Memo") = tmp_memo
                            row("CustomerMsg") = tmp_custmsg
                            row("ToBeEmailed") = tmp_toemail
                            row("SalesTaxCode") = tmp_salestaxCode
                            row("Other") = tmp_other

                            If IncludeCustomItems = True Then
                                If Not qbCustomerRet.DataExtRetList Is Nothing Then
                                    ' for each customFieldRet
                                    Dim rgx As New Regex("\W", RegexOptions.IgnoreCase)
                                    For j As Integer = 0 To qbCustomerRet.DataExtRetList.Count - 1
                                        'reset tmp vars
                                        cf_FieldName = ""
                                        cf_FieldValue = ""

                                        Dim CustomFieldRet As IDataExtRet = qbCustomerRet.DataExtRetList.GetAt(j)
                                        If Not CustomFieldRet.DataExtName Is Nothing Then
                                            cf_FieldName = CustomFieldRet.DataExtName.GetValue()
                                            cf_FieldName = rgx.Replace(cf_FieldName, "_")
                                            cf_FieldName = "CSTM_" & cf_FieldName
                                        End If
                                        If Not CustomFieldRet.DataExtValue Is Nothing Then
                                            ' A present but empty value is stored as "" rather
                                            ' than read with GetValue.
                                            If CustomFieldRet.DataExtValue.IsEmpty = True Then
                                                cf_FieldValue = ""
                                            Else
                                                cf_FieldValue = CustomFieldRet.DataExtValue.GetValue()
                                            End If
                                        End If

                                        ' A custom field without a name is skipped, because
                                        ' cf_FieldName stays "".
                                        If Not cf_FieldName Is Nothing Then
                                            If Not cf_FieldName = "" Then
                                                ' The first time a custom name appears in this run
                                                ' it becomes an nvarchar(250) column in both
                                                ' ExportResults and temp. Rows added earlier for
                                                ' other estimates then hold DBNull in it, which the
                                                ' insert writes as '' because DBNull.ToString is
                                                ' empty.
                                                If Not thread_ds.Tables("temp").Columns.Contains(cf_FieldName) Then

                                                    'Add new datacolumn 
                                                    thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & cf_FieldName & " nvarchar(250)"
                                                    thread_cmd.ExecuteNonQuery()
                                                    thread_ds.Tables("temp").Columns.Add(cf_FieldName)
                                                    row(cf_FieldName) = cf_FieldValue
                                                Else
                                                    row(cf_FieldName) = cf_FieldValue
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ' Added only after the custom fields are set, so the row already
                            ' carries every value for this estimate.
                            thread_ds.Tables("temp").Rows.Add(row)

                            If IncludeLineItems = True Then
                                ' Each entry is either a plain line or a line group; an entry with
                                ' neither still adds a tempLI row whose fields are all "".
                                If Not qbCustomerRet.OREstimateLineRetList Is Nothing Then
                                    For K = 0 To qbCustomerRet.OREstimateLineRetList.Count - 1
                                        Dim OREstLineRet As IOREstimateLineRet = qbCustomerRet.OREstimateLineRetList.GetAt(K)
                                        li_parentQBID = ""
                                        li_itemtype = ""
                                        li_quickbooksid = ""
                                        li_itemname = ""
                                        li_desc = ""
                                        li_qty = ""
                                        li_uom = ""
                                        li_rate = ""
                                        li_ratePercent = ""
                                        li_class = ""
                                        li_amt = ""
                                        li_salestaxCode = ""
                                        li_markupRate = ""
                                        li_markupRatePercent = ""
                                        li_other1 = ""
                                        li_other2 = ""

                                        If Not OREstLineRet.EstimateLineRet Is Nothing Then
                                            ' ParentQBID copies the estimate's TxnID, linking each
                                            ' line row to the QuickbooksID of its estimate row.
                                            If Not qbCustomerRet.TxnID Is Nothing Then li_parentQBID = qbCustomerRet.TxnID.GetValue
                                            li_itemtype = "LineItem"
                                            If Not OREstLineRet.EstimateLineRet.TxnLineID Is Nothing Then li_quickbooksid = OREstLineRet.EstimateLineRet.TxnLineID.GetValue
                                            If Not OREstLineRet.EstimateLineRet.ItemRef Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ItemRef.FullName Is Nothing Then li_itemname = OREstLineRet.EstimateLineRet.ItemRef.FullName.GetValue
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.Desc Is Nothing Then li_desc = OREstLineRet.EstimateLineRet.Desc.GetValue
                                            If Not OREstLineRet.EstimateLineRet.Quantity Is Nothing Then li_qty = OREstLineRet.EstimateLineRet.Quantity.GetValue
                                            If Not OREstLineRet.EstimateLineRet.UnitOfMeasure Is Nothing Then li_uom = OREstLineRet.EstimateLineRet.UnitOfMeasure.GetValue
                                            If Not OREstLineRet.EstimateLineRet.ORRate Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ORRate.Rate Is Nothing Then li_rate = OREstLineRet.EstimateLineRet.ORRate.Rate.GetAsString
                                            End If

                                            If Not OREstLineRet.EstimateLineRet.ORRate Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ORRate.RatePercent Is Nothing Then li_ratePercent = OREstLineRet.EstimateLineRet.ORRate.RatePercent.GetAsString
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.ClassRef Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ClassRef.FullName Is Nothing Then li_class = OREstLineRet.EstimateLineRet.ClassRef.FullName.GetValue
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.Amount Is Nothing Then li_amt = OREstLineRet.EstimateLineRet.Amount.GetAsString
                                            If Not OREstLineRet.EstimateLineRet.SalesTaxCodeRef Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.SalesTaxCodeRef.FullName Is Nothing Then li_salestaxCode = OREstLineRet.EstimateLineRet.SalesTaxCodeRef.FullName.GetValue
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.ORMarkupRate Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ORMarkupRate.MarkupRate Is Nothing Then li_markupRate = OREstLineRet.EstimateLineRet.ORMarkupRate.MarkupRate.GetAsString
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.ORMarkupRate Is Nothing Then
                                                If Not OREstLineRet.EstimateLineRet.ORMarkupRate.MarkupRatePercent Is Nothing Then li_markupRatePercent = OREstLineRet.EstimateLineRet.ORMarkupRate.MarkupRatePercent.GetAsString
                                            End If
                                            If Not OREstLineRet.EstimateLineRet.Other1 Is Nothing Then li_other1 = OREstLineRet.EstimateLineRet.Other1.GetValue
                                            If Not OREstLineRet.EstimateLineRet.Other2 Is Nothing Then li_other2 = OREstLineRet.EstimateLineRet.Other2.GetValue
                                        ElseIf Not OREstLineRet.EstimateLineGroupRet Is Nothing Then
                                            ' A group is stored as one row with its name,
                                            ' description, quantity, unit and TotalAmount; the
                                            ' fields a group does not carry are filled with the
                                            ' "N/A - Grouped Item" marker. The group's member
                                            ' lines are not read.
                                            If Not qbCustomerRet.TxnID Is Nothing Then li_parentQBID = qbCustomerRet.TxnID.GetValue
                                            li_itemtype = "LineGroup"
                                            If Not OREstLineRet.EstimateLineGroupRet.TxnLineID Is Nothing Then li_quickbooksid = OREstLineRet.EstimateLineGroupRet.TxnLineID.GetValue
                                            If Not OREstLineRet.EstimateLineGroupRet.ItemGroupRef Is Nothing Then
                                                If Not OREstLineRet.EstimateLineGroupRet.ItemGroupRef.FullName Is Nothing Then li_itemname = OREstLineRet.EstimateLineGroupRet.ItemGroupRef.FullName.GetValue
                                            End If
                                            If Not OREstLineRet.EstimateLineGroupRet.Desc Is Nothing Then li_desc = OREstLineRet.EstimateLineGroupRet.Desc.GetValue
                                            If Not OREstLineRet.EstimateLineGroupRet.Quantity Is Nothing Then li_qty = OREstLineRet.EstimateLineGroupRet.Quantity.GetValue
                                            If Not OREstLineRet.EstimateLineGroupRet.UnitOfMeasure Is Nothing Then li_uom = OREstLineRet.EstimateLineGroupRet.UnitOfMeasure.GetValue

                                            li_rate = "N/A - Grouped Item"
                                            li_ratePercent = "N/A - Grouped Item"
                                            li_class = "N/A - Grouped Item"
                                            If Not OREstLineRet.EstimateLineGroupRet.TotalAmount Is Nothing Then li_amt = OREstLineRet.EstimateLineGroupRet.TotalAmount.GetAsString
                                            li_salestaxCode = "N/A - Grouped Item"
                                            li_markupRate = "N/A - Grouped Item"
                                            li_markupRatePercent = "N/A - Grouped Item"
                                            li_other1 = "N/A - Grouped Item"
                                            li_other2 = "N/A - Grouped Item"
                                        End If
                                        lirow = thread_ds.Tables("tempLI").NewRow()
                                        lirow("ParentQBID") = li_parentQBID
                                        lirow("ItemType") = li_itemtype
                                        lirow("QuickbooksID") = li_quickbooksid
                                        lirow("ItemName") = li_itemname
                                        lirow("Description") = li_desc
                                        lirow("Quantity") = li_qty
                                        lirow("UnitOfMeasure") = li_uom
                                        lirow("Rate") = li_rate
                                        lirow("RatePercent") = li_ratePercent
                                        lirow("Class") = li_class
                                        lirow("Amount") = li_amt
                                        lirow("SalesTaxCode") = li_salestaxCode
                                        lirow("MarkupRate") = li_markupRate
                                        lirow("MarkupPercent") = li_markupRatePercent
                                        lirow("Custom1") = li_other1
                                        lirow("Custom2") = li_other2
                                        thread_ds.Tables("tempLI").Rows.Add(lirow)
                                    Next
                                End If
                            End If
                            ' Skipped when there is only one estimate, since Perction is then not
                            ' a number and CInt would fail on it.
                            If X > 0 Then
                                worker.ReportProgress(CInt(Perction), statusstring)
                            End If
                        Else
                            ' Recorded here rather than through e.Cancel, so OnWorkComplete learns
                            ' of the cancellation only from this flag.
                            IsSyncCancelled = True
                        End If
                    Next

                End If
            End If

        ElseIf qbResponse.StatusSeverity = "Error" Then
            Throw New Exception(qbResponse.StatusMessage)
        End If

        ' A cancelled run inserts nothing, so both result tables are left rebuilt but empty.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' The QuickBooks response objects are not used after this point, so their references
            ' are dropped before the database work.
            qbrequest = Nothing
            qbResponseStr = Nothing
            qbResponseList = Nothing
            qbResponse = Nothing
            qbResponseType = Nothing
            qbEstList = Nothing
            qbCustomerRet = Nothing

            ' Last column index of temp, used as the inclusive bound of the cleaning loop; custom
            ' columns added during the loop are counted because this is read afterwards.
            Dim colIndex As Integer = thread_ds.Tables("temp").Columns.Count - 1
            Dim rowIndex As Integer = thread_ds.Tables("temp").Rows.Count
            Dim colIndexLI As Integer = thread_ds.Tables("tempLI").Columns.Count - 1
            Dim rowIndexLI As Integer = thread_ds.Tables("tempLI").Rows.Count

            Dim rgx1 As New Regex(rgxPattern, RegexOptions.IgnoreCase)


            ' Reuses the row variable. Every non-null value has control characters turned into ";"
            ' and commas, apostrophes and pipes removed; dropping apostrophes keeps the
            ' single-quoted INSERT literals below intact, for example O'Brien is stored as OBrien.
            For Each row In thread_ds.Tables("temp").Rows
                For s = 0 To colIndex
                    If Not row(s) Is DBNull.Value Then
                        row(s) = rgx1.Replace(row(s), ";")
                        row(s) = Replace(row(s).ToString, ",", "")
                        row(s) = Replace(row(s).ToString, "'", "")
                        row(s) = Replace(row(s).ToString, "|", "")
                    End If
                Next
            Next

            ' The line table is cleaned the same way, and only when it was filled.
            If IncludeLineItems = True Then
                For Each row In thread_ds.Tables("tempLI").Rows
                    For s = 0 To colIndexLI
                        If Not row(s) Is DBNull.Value Then
                            row(s) = rgx1.Replace(row(s), ";")
                            row(s) = Replace(row(s).ToString, ",", "")
                            row(s) = Replace(row(s).ToString, "'", "")
                            row(s) = Replace(row(s).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim qbColNames As String = ""
            Dim qbDataHolder As New StringBuilder

            ' Builds the column list in temp's order, for example
            ' "QuickbooksID,IsActive,...,CSTM_Job_Site__"; TrimEnd removes the trailing comma.
            For Each column As DataColumn In thread_ds.Tables("temp").Columns
                qbDataHolder.Append(column.ColumnName.ToString & ",")
            Next

            qbColNames = qbDataHolder.ToString.TrimEnd(","c)

            Dim qbValuesLine As String

            ' One INSERT per estimate, with each value wrapped in single quotes in the same column
            ' order, for example VALUES ('123-456','True',...); converting the text to each
            ' column's SQL type is left to the database.
            For Each dr As DataRow In thread_ds.Tables("temp").Rows
                qbValuesLine = ""
                Dim tmpLineVals As New StringBuilder
                For Each dc As DataColumn In thread_ds.Tables("temp").Columns
                    tmpLineVals.Append("'" & dr.Item(dc.ColumnName).ToString & "',")
                Next

                qbValuesLine = tmpLineVals.ToString.TrimEnd(","c)

                thread_cmd.CommandText = "INSERT INTO ExportResults (" & qbColNames & ") VALUES (" & qbValuesLine & ")"
                thread_cmd.ExecuteNonQuery()

            Next

            'insert LI into new table
            If IncludeLineItems = True Then
                Dim qbColNamesLI As String = ""
                Dim qbDataHolderLI As New StringBuilder

                For Each column As DataColumn In thread_ds.Tables("tempLI").Columns
                    qbDataHolderLI.Append(column.ColumnName.ToString & ",")
                Next

                qbColNamesLI = qbDataHolderLI.ToString.TrimEnd(","c)

                Dim qbValuesLineLI As String

                For Each dr As DataRow In thread_ds.Tables("tempLI").Rows
                    qbValuesLineLI = ""
                    Dim tmpLineValsLI As New StringBuilder
                    For Each dc As DataColumn In thread_ds.Tables("tempLI").Columns
                        tmpLineValsLI.Append("'" & dr.Item(dc.ColumnName).ToString & "',")
                    Next

                    qbValuesLineLI = tmpLineValsLI.ToString.TrimEnd(","c)

                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & qbColNamesLI & ") VALUES (" & qbValuesLineLI & ")"
                    thread_cmd.ExecuteNonQuery()

                Next
            End If

            'postprocess removal of unwanted fields
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            oDataReader = thread_cmd.ExecuteReader()
            While oDataReader.Read
                If Not oDataReader.Item(0) Is DBNull.Value Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & oDataReader.Item(0).ToString
                    thread_cmd.ExecuteNonQuery()

                End If
            End While

            ' Reported at 100 so the bar stays full while OnWorkComplete closes the session in
            ' DisposeBW.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Reached on both the finished and the cancelled path; by this point the last reader is
        ' already closed, and clearing the tables releases the in-memory rows of this run.
        thread_cmd.Dispose()
        oDataReader.Dispose()

        thread_ds.Tables.Clear()
        thread_ds.Dispose()



    End Sub

#End Region

End Module
