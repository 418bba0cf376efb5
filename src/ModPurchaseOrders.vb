' Exports purchase orders for a date range from Quickbooks into the local SQL Server Compact
' result tables, doing the work on a background thread. InitializeBW is called from the Start
' form. It copies the form's choices into module fields, opens the Quickbooks session and then the
' database connection, and starts a BackgroundWorker only when both succeed. OnWork rebuilds
' ExportResults, and LineItemResults when line items are chosen, from the field tables. It then
' sends one purchase order query, collects orders and lines in memory, cleans the text and inserts
' the rows one by one. Progress reaches the form through OnProgressChanged and AbortBW asks for
' cancellation. OnWorkComplete releases everything through DisposeBW before telling the form the
' outcome, and all of these methods share module-level fields that InitializeBW resets at the
' start of each run.
Imports System.ComponentModel
Imports System.Data.SqlServerCe

Imports Interop.QBFC10
Imports System.Text.RegularExpressions

Module ModPurchaseOrders

    ''' <summary>
    ''' The worker created by InitializeBW for the current export; OnWork, AbortBW and DisposeBW all
    ''' reach it through this field rather than through the event sender.
    ''' </summary>
    Private worker As BackgroundWorker

    'Variables to determine errors and cancellations are private
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' These flags are reset at the top of each InitializeBW call. The two connection flags decide
    ''' whether the worker is started, and IsSyncCancelled is set inside the record loop and read by
    ''' OnWork's finalize step and by OnWorkComplete.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from the Start form's radio buttons. IncludeLineItems drives both the LineItemResults
    ''' rebuild and the query's line item flag, and IncludeCustomItems adds owner ID "0" to the
    ''' query and turns on the CSTM_ column handling.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Message text of the last connection exception, shown in the details part of the failure
    ''' dialogs.
    ''' </summary>
    Private conFailMsg As String = Nothing


    'Variables to keep track of user preferences

    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects this record type's rows: it is matched against Fields.FieldType and
    ''' LineItemFields.RecordType in every field query below.
    ''' </summary>
    Private FieldType As String = "Purchase Orders"

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each single match becomes ";" when
    ''' values are cleaned, so a CR LF pair turns into ";;".
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    'Instantiate the Qbfc objects needed to talk to Quickbooks
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager for the module's lifetime. Each run opens a connection and a session on
    ''' it in InitializeBW, and those are ended by DisposeBW or by the failure paths; msgSetRq is
    ''' rebuilt on it for every run.
    ''' </summary>
    Private SessMgr As New QBSessionManager


    ''' <summary>
    ''' Shared connection to the local data file. InitializeBW opens it, the worker thread runs
    ''' every command through it, and DisposeBW closes it so the next run can open it again.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Runs on the form's thread, since it reads the Start form controls and shows message boxes.
    ''' Quickbooks is connected first and the data file only if that succeeded. Either failure shows
    ''' a dialog and calls Start.ExportCancelled, and the worker is started only when both
    ''' connections are open.
    ''' </summary>
    Public Sub InitializeBW()

        ' Set before any connection attempt so an AbortBW arriving meanwhile does nothing; it is
        ' cleared on each failure path and just before RunWorkerAsync.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        ' The values are copied into module fields here because OnWork runs on another thread and
        ' reads these fields rather than the controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True

        Dim appName As String
        Dim country As String = ""
        Dim supportedQBXMLMsgSetString As String
        Dim supportedQBXMLMsgSet As Short

        appName = My.Settings.QBAppName

        supportedQBXMLMsgSetString = My.Settings.QBRelease
        supportedQBXMLMsgSet = My.Settings.QBImplementation
        ' A failure while building the request, opening the connection or beginning the session
        ' lands in the same catch. That catch records the message and marks the saved connection
        ' status as failed.
        Try
            'Instantiate a new message set request
            msgSetRq = SessMgr.CreateMsgSetRequest(supportedQBXMLMsgSetString, supportedQBXMLMsgSet, 0S)

            'Begin a session with the application
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Save persists the failed status in the application settings so it outlasts this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Ending the session and closing the connection sit in separate Try blocks. A throw
            ' from ending a session that never began then still lets the connection close.
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try

        ' The data file is tried only after Quickbooks succeeded, so at most one failure dialog
        ' appears per run.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' On a data-file failure the Quickbooks session opened above is still live, so it is ended
        ' and closed here before the dialog.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Reached only with both connections open. A new worker gets the three handlers each run,
        ' and DisposeBW disposes the previous one.
        If isQBConFailure = False And isSQLConFailure = False Then
            'Instantiate Backgroundworker
            worker = New BackgroundWorker
            ' ReportProgress and CancelAsync throw unless these two properties are enabled.
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared just before starting; from here on AbortBW forwards to CancelAsync.
            isInitializing = False
            'Begin the work
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Releases what a run holds, in this order: the database connection, the worker, the request
    ''' set, then the Quickbooks session and connection. All of it sits in one Try, so a throw in
    ''' one step stops the steps after it.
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
    ''' Cancellation is cooperative. CancelAsync only sets CancellationPending, which OnWork checks
    ''' once per purchase order, so the current order still finishes.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If

    End Sub

    ''' <summary>
    ''' Runs once OnWork returns or throws, and cleanup comes first on every path so the Quickbooks
    ''' session is closed before the form learns the outcome. An exception from OnWork, including
    ''' the one raised for an error-severity status, arrives here as e.Error.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' On an error the user sees the message, and ExportCancelled is called.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' Without an error, IsSyncCancelled, which is set inside OnWork's loop, chooses
            ' between the two form callbacks; exactly one of them runs.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If

            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Passes each report to ChangeProgressBar through Start.Invoke, which runs it on the thread
    ''' that owns the form's controls and waits for it to return.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    ''' <summary>
    ''' Signature matching ChangeProgressBar so it can be passed to Invoke; curStat receives the
    ''' status string given to ReportProgress.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' percentage must lie within the bar's Minimum to Maximum range or the Value setter throws;
    ''' OnWork reports only values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub
    ''' <summary>
    ''' Runs on the worker thread in phases. It rebuilds the result tables' columns from the field
    ''' tables, then sends one purchase order query. It copies each order and its lines into
    ''' in-memory tables while checking for cancellation, and unless cancelled it cleans and inserts
    ''' the rows and drops excluded columns. Any exception ends the method and reaches
    ''' OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' First report, at 0 percent, is shown while the tables are rebuilt and Quickbooks
        ' prepares its answer.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        'We'll use this to write synchronized records to an .sdf file
        Dim thread_command As New SqlCeCommand
        ' One command object serves every statement in this method; its CommandText is overwritten
        ' before each execution.
        thread_command.Connection = thread_conn


        'First we clean out the tables we'll be writing to
        thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Lists every current column of ExportResults so each can be dropped; after the next loop
        ' the columns match this type's Fields rows.
        Dim thread_reader As SqlCeDataReader = thread_command.ExecuteReader
        'First we clear out the results table
        While thread_reader.Read
            ' RowID stays, so the table keeps its identity column while every other column is
            ' dropped and re-added.
            If thread_reader.Item(0) IsNot DBNull.Value AndAlso thread_reader.Item(0).ToString <> "RowID" Then
                thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                thread_command.ExecuteNonQuery()
            End If
        End While
        thread_reader.Close()

        'Once cleaned out, we re-add enabled fields
        thread_command.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_command.ExecuteReader
        While thread_reader.Read
            If thread_reader.Item(0) IsNot DBNull.Value Then
                thread_command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                thread_command.ExecuteNonQuery()

            End If
        End While
        thread_reader.Close()

        'Then we remove existing records
        thread_command.CommandText = "DELETE From ExportResults"
        thread_command.ExecuteNonQuery()

        'Now we do the same for line item results if necessary
        If IncludeLineItems = True Then
            thread_command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_reader = thread_command.ExecuteReader
            'First we clear out the results table
            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value AndAlso thread_reader.Item(0).ToString <> "RowID" Then
                    thread_command.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_command.ExecuteNonQuery()
                End If
            End While
            thread_reader.Close()

            'Once cleaned out, we re-add enabled fields
            thread_command.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_command.ExecuteReader
            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_reader.Item(0).ToString & " " & thread_reader.Item(1).ToString
                    thread_command.ExecuteNonQuery()

                End If
            End While
            thread_reader.Close()

            'Then we remove existing records
            thread_command.CommandText = "DELETE From LineItemResults"
            thread_command.ExecuteNonQuery()
        End If

        Dim purchaseOrderRq As IPurchaseOrderQuery = Nothing
        Dim msgSetResp As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim purchaseOrderRetList As IPurchaseOrderRetList = Nothing
        Dim purchaseOrderRet As IPurchaseOrderRet = Nothing
        Dim r As Integer = 0

        'Add a new query request to the message set
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        purchaseOrderRq = msgSetRq.AppendPurchaseOrderQueryRq()

        ' IncludeLinkedTxns is set to False only when the saved version index is not 0; at index 0
        ' the element is left unset.
        If My.Settings.QBVersionIndex <> 0 Then
            purchaseOrderRq.IncludeLinkedTxns.SetValue(False)
        End If

        'Include custom items in addition to QB system items if necessary
        If IncludeCustomItems = True Then purchaseOrderRq.OwnerIDList.Add("0")

        ' The flag is set explicitly either way, so the request always states whether lines should
        ' come back.
        If IncludeLineItems = True Then
            purchaseOrderRq.IncludeLineItems.SetValue(True)
        Else
            purchaseOrderRq.IncludeLineItems.SetValue(False)
        End If

        ' The round trip through ToShortDateString and Date.Parse keeps only the calendar day. A
        ' picker value carrying a time such as 14:30 therefore becomes midnight of the same day
        ' before it is sent as the range start or end.
        purchaseOrderRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        purchaseOrderRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        ' Two in-memory tables collect everything before any insert: "temp" for orders and
        ' "tempLI" for lines. Their columns come from the same field tables that built the SQL
        ' tables, so each column lines up with an ExportResults or LineItemResults column.
        Dim temp_set As New DataSet
        temp_set.Tables.Add("temp")
        temp_set.Tables.Add("tempLI")
        Dim temp_row As DataRow = Nothing
        Dim temp_rowLI As DataRow = Nothing


        ' These names must include every name assigned to temp_row below, QuickbooksID through
        ' Other2. A missing one makes the DataRow assignment throw, and the export ends through
        ' e.Error.
        thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        thread_reader = thread_command.ExecuteReader
        While thread_reader.Read
            temp_set.Tables("temp").Columns.Add(thread_reader.Item(0).ToString)
        End While
        thread_reader.Close()

        If IncludeLineItems = True Then
            ' Likewise, LineItemFields for this record type must supply ParentQBID, ItemType and
            ' every other name set on temp_rowLI.
            thread_command.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_reader = thread_command.ExecuteReader
            While thread_reader.Read
                temp_set.Tables("tempLI").Columns.Add(thread_reader.Item(0).ToString)
            End While
            thread_reader.Close()
        End If


        ' Per-order values are held as strings and reset at the start of each iteration, so a
        ' field absent on one order never carries the previous order's value.
        Dim txnid As String = Nothing
        Dim timecreated As String = Nothing
        Dim timemodified As String = Nothing
        Dim txnnumber As String = Nothing
        Dim vendorname As String = Nothing
        Dim classname As String = Nothing
        Dim shiptoname As String = Nothing
        Dim templatename As String = Nothing
        Dim txndate As String = Nothing
        Dim refnumber As String = Nothing
        Dim vendoraddress1 As String = Nothing
        Dim vendoraddress2 As String = Nothing
        Dim vendoraddress3 As String = Nothing
        Dim vendorcity As String = Nothing
        Dim vendorstate As String = Nothing
        Dim vendorzip As String = Nothing
        Dim vendorcountry As String = Nothing
        Dim shipaddress1 As String = Nothing
        Dim shipaddress2 As String = Nothing
        Dim shipaddress3 As String = Nothing
        Dim shipcity As String = Nothing
        Dim shipstate As String = Nothing
        Dim shipzip As String = Nothing
        Dim shipcountry As String = Nothing
        Dim termsname As String = Nothing
        Dim duedate As String = Nothing
        Dim expecteddate As String = Nothing
        Dim shipmethod As String = Nothing
        Dim fob As String = Nothing
        Dim totalamount As String = Nothing
        Dim ismanuallyclosed As String = Nothing
        Dim isfullyreceived As String = Nothing
        Dim memo As String = Nothing
        Dim othermsg As String = Nothing
        Dim toprint As String = Nothing
        Dim isemailed As String = Nothing
        Dim other1 As String = Nothing
        Dim other2 As String = Nothing

        ' Line-level counterparts, reset the same way for every line.
        Dim lineparentid As String = Nothing
        Dim lineitemtype As String = Nothing
        Dim linerecid As String = Nothing
        Dim linename As String = Nothing
        Dim linemfgpn As String = Nothing
        Dim linedesc As String = Nothing
        Dim linequantity As String = Nothing
        Dim lineuom As String = Nothing
        Dim linecost As String = Nothing
        Dim linetotalamount As String = Nothing
        Dim linecustomer As String = Nothing
        Dim lineclass As String = Nothing
        Dim lineservicedate As String = Nothing
        Dim linerecvdqty As String = Nothing
        Dim linemclosed As String = Nothing
        Dim lineother1 As String = Nothing
        Dim lineother2 As String = Nothing

        ' Name and value of one data extension; the name becomes a CSTM_ column.
        Dim custname1 As String = Nothing
        Dim custvalue1 As String = Nothing

        ' Holds the last valid index (Count - 1), not the count: 5 returned orders give 4, and the
        ' loop runs r = 0 to 4.
        Dim totalPurchaseOrders As Integer = 0

        'Send the request to Quickbooks

        msgSetResp = SessMgr.DoRequests(msgSetRq)
        ' DoRequests sends the whole message set and blocks until Quickbooks answers; the response
        ' list has one entry per appended request.
        responseList = msgSetResp.ResponseList
        ' Index 0 is the purchase order query, the only request in the set.
        response = responseList.GetAt(0)
        ' Status 0 means the query succeeded, and only then are orders read.
        If response.StatusCode = 0 Then
            responseType = response.Type
            ' Only a response of type rtPurchaseOrderQueryRs is read as a purchase order list. Any
            ' other type, or a non-zero status above that is not an error, exports nothing and still
            ' finishes as a normal completion.
            If responseType.GetValue = ENResponseType.rtPurchaseOrderQueryRs Then
                purchaseOrderRetList = response.Detail
                totalPurchaseOrders = purchaseOrderRetList.Count - 1 'Collections start at zero
                ' An empty result gives totalPurchaseOrders = -1, so this test fails and no rows
                ' are built. The finalize step still runs and leaves the tables without rows.
                If totalPurchaseOrders + 1 > 0 Then
                    Dim percent As Double = 0
                    Dim progressString As String = ""
                    For r = 0 To totalPurchaseOrders

                        ' Checked once per order. After a cancel request, the remaining iterations
                        ' only set IsSyncCancelled, so no further orders are read and the finalize
                        ' step skips all inserts.
                        If worker.CancellationPending = False Then

                            ' Percent is r over the last index. With 5 orders the last index is 4,
                            ' so r = 2 gives 50 and the final order gives 100. With a single order
                            ' the last index is 0 and the division yields no usable number, which
                            ' is why the report further down is guarded.
                            percent = r / totalPurchaseOrders * 100
                            progressString = "Status: Exporting record # " & (r + 1).ToString & " of " & (totalPurchaseOrders + 1).ToString
                            purchaseOrderRet = purchaseOrderRetList.GetAt(r)

                            txnid = ""
                            timecreated = ""
                            timemodified = ""
                            txnnumber = ""
                            vendorname = ""
                            classname = ""
                            shiptoname = ""
                            templatename = ""
                            txndate = ""
                            refnumber = ""
                            vendoraddress1 = ""
                            vendoraddress2 = ""
                            vendoraddress3 = ""
                            vendorcity = ""
                            vendorstate = ""
                            vendorzip = ""
                            vendorcountry = ""
                            shipaddress1 = ""
                            shipaddress2 = ""
                            shipaddress3 = ""
                            shipcity = ""
                            shipstate = ""
                            shipzip = ""
                            shipcountry = ""
                            termsname = ""
                            duedate = ""
                            expecteddate = ""
                            shipmethod = ""
                            fob = ""
                            toprint = ""
                            isemailed = ""
                            totalamount = ""
                            ismanuallyclosed = ""
                            isfullyreceived = ""
                            memo = ""
                            othermsg = ""
                            other1 = ""
                            other2 = ""

                            ' Each optional field is read only when its object is present, and
                            ' absent ones keep the value set above. References such as vendor,
                            ' class or terms are read through their FullName.
                            If Not purchaseOrderRet.TxnID Is Nothing Then txnid = purchaseOrderRet.TxnID.GetValue
                            If Not purchaseOrderRet.TimeCreated Is Nothing Then timecreated = purchaseOrderRet.TimeCreated.GetValue
                            If Not purchaseOrderRet.TimeModified Is Nothing Then timemodified = purchaseOrderRet.TimeModified.GetValue
                            If Not purchaseOrderRet.TxnNumber Is Nothing Then txnnumber = purchaseOrderRet.TxnNumber.GetValue
                            If Not purchaseOrderRet.VendorRef Is Nothing Then
                                If Not purchaseOrderRet.VendorRef.FullName Is Nothing Then vendorname = purchaseOrderRet.VendorRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.ClassRef Is Nothing Then
                                If Not purchaseOrderRet.ClassRef.FullName Is Nothing Then classname = purchaseOrderRet.ClassRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.ShipToEntityRef Is Nothing Then
                                If Not purchaseOrderRet.ShipToEntityRef.FullName Is Nothing Then shiptoname = purchaseOrderRet.ShipToEntityRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.TemplateRef Is Nothing Then
                                If Not purchaseOrderRet.TemplateRef.FullName Is Nothing Then templatename = purchaseOrderRet.TemplateRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.TxnDate Is Nothing Then txndate = purchaseOrderRet.TxnDate.GetValue
                            If Not purchaseOrderRet.RefNumber Is Nothing Then refnumber = purchaseOrderRet.RefNumber.GetValue
                            If Not purchaseOrderRet.VendorAddress Is Nothing Then
                                If Not purchaseOrderRet.VendorAddress.Addr1 Is Nothing Then vendoraddress1 = purchaseOrderRet.VendorAddress.Addr1.GetValue
                                If Not purchaseOrderRet.VendorAddress.Addr2 Is Nothing Then vendoraddress2 = purchaseOrderRet.VendorAddress.Addr2.GetValue
                                If Not purchaseOrderRet.VendorAddress.Addr3 Is Nothing Then vendoraddress3 = purchaseOrderRet.VendorAddress.Addr3.GetValue
                                If Not purchaseOrderRet.VendorAddress.City Is Nothing Then vendorcity = purchaseOrderRet.VendorAddress.City.GetValue
                                If Not purchaseOrderRet.VendorAddress.State Is Nothing Then vendorstate = purchaseOrderRet.VendorAddress.State.GetValue
                                If Not purchaseOrderRet.VendorAddress.PostalCode Is Nothing Then vendorzip = purchaseOrderRet.VendorAddress.PostalCode.GetValue
                                If Not purchaseOrderRet.VendorAddress.Country Is Nothing Then vendorcountry = purchaseOrderRet.VendorAddress.Country.GetValue
                            End If
                            If Not purchaseOrderRet.ShipAddress Is Nothing Then
                                If Not purchaseOrderRet.ShipAddress.Addr1 Is Nothing Then shipaddress1 = purchaseOrderRet.ShipAddress.Addr1.GetValue
                                If Not purchaseOrderRet.ShipAddress.Addr2 Is Nothing Then shipaddress2 = purchaseOrderRet.ShipAddress.Addr2.GetValue
                                If Not purchaseOrderRet.ShipAddress.Addr3 Is Nothing Then shipaddress3 = purchaseOrderRet.ShipAddress.Addr3.GetValue
                                If Not purchaseOrderRet.ShipAddress.City Is Nothing Then shipcity = purchaseOrderRet.ShipAddress.City.GetValue
                                If Not purchaseOrderRet.ShipAddress.State Is Nothing Then shipstate = purchaseOrderRet.ShipAddress.State.GetValue
                                If Not purchaseOrderRet.ShipAddress.PostalCode Is Nothing Then shipzip = purchaseOrderRet.ShipAddress.PostalCode.GetValue
                                If Not purchaseOrderRet.ShipAddress.Country Is Nothing Then shipcountry = purchaseOrderRet.ShipAddress.Country.GetValue
                            End If
                            If Not purchaseOrderRet.TermsRef Is Nothing Then
                                If Not purchaseOrderRet.TermsRef.FullName Is Nothing Then termsname = purchaseOrderRet.TermsRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.DueDate Is Nothing Then duedate = purchaseOrderRet.DueDate.GetValue
                            If Not purchaseOrderRet.ExpectedDate Is Nothing Then expecteddate = purchaseOrderRet.ExpectedDate.GetValue
                            If Not purchaseOrderRet.ShipMethodRef Is Nothing Then
                                If Not purchaseOrderRet.ShipMethodRef.FullName Is Nothing Then shipmethod = purchaseOrderRet.ShipMethodRef.FullName.GetValue
                            End If
                            If Not purchaseOrderRet.FOB Is Nothing Then fob = purchaseOrderRet.FOB.GetValue
                            ' Amounts and quantities use GetAsString, so they are stored in the
                            ' library's text form; the boolean fields below become "True" or
                            ' "False" on assignment to a String.
                            If Not purchaseOrderRet.TotalAmount Is Nothing Then totalamount = purchaseOrderRet.TotalAmount.GetAsString
                            If Not purchaseOrderRet.IsManuallyClosed Is Nothing Then ismanuallyclosed = purchaseOrderRet.IsManuallyClosed.GetValue
                            If Not purchaseOrderRet.IsFullyReceived Is Nothing Then isfullyreceived = purchaseOrderRet.IsFullyReceived.GetValue
                            If Not purchaseOrderRet.Memo Is Nothing Then memo = purchaseOrderRet.Memo.GetValue
                            If Not purchaseOrderRet.VendorMsg Is Nothing Then othermsg = purchaseOrderRet.VendorMsg.GetValue
                            If Not purchaseOrderRet.IsToBePrinted Is Nothing Then toprint = purchaseOrderRet.IsToBePrinted.GetValue
                            If Not purchaseOrderRet.IsToBeEmailed Is Nothing Then isemailed = purchaseOrderRet.IsToBeEmailed.GetValue
                            If Not purchaseOrderRet.Other1 Is Nothing Then other1 = purchaseOrderRet.Other1.GetValue
                            If Not purchaseOrderRet.Other2 Is Nothing Then other2 = purchaseOrderRet.Other2.GetValue


                            ' NewRow gives a row with the table's current columns, including any
                            ' CSTM_ columns added by earlier orders. It joins the table only at
                            ' Rows.Add below, after its custom values are set.
                            temp_row = temp_set.Tables("temp").NewRow
                            temp_row.Item("QuickbooksID") = txnid
                            temp_row.Item("DateCreated") = timecreated
                            temp_row.Item("LastModified") = timemodified
                            temp_row.Item("TxnNumber") = txnnumber
                            temp_row.Item("Vendor") = vendorname
                            temp_row.Item("Class") = classname
                            temp_row.Item("ShipTo") = shiptoname
                            temp_row.Item("Template") = templatename
                            temp_row.Item("TxnDate") = txndate
                            temp_row.Item("ReferenceNumber") = refnumber
                            temp_row.Item("VendorAddress_L1") = vendoraddress1
                            temp_row.Item("VendorAddress_L2") = vendoraddress2
                            temp_row.Item("VendorAddress_L3") = vendoraddress3
                            temp_row.Item("VendorAddress_City") = vendorcity
                            temp_row.Item("VendorAddress_State") = vendorstate
                            temp_row.Item("VendorAddress_ZIP") = vendorzip
                            temp_row.Item("VendorAddress_Country") = vendorcountry
                            temp_row.Item("ShippingAddress_L1") = shipaddress1
                            temp_row.Item("ShippingAddress_L2") = shipaddress2
                            temp_row.Item("ShippingAddress_L3") = shipaddress3
                            temp_row.Item("ShippingAddress_City") = shipcity
                            temp_row.Item("ShippingAddress_State") = shipstate
                            temp_row.Item("ShippingAddress_ZIP") = shipzip
                            temp_row.Item("ShippingAddress_Country") = shipcountry
                            temp_row.Item("PaymentTerms") = termsname
                            temp_row.Item("DueDate") = duedate
                            temp_row.Item("ExpectedDate") = expecteddate
                            temp_row.Item("ShipMethod") = shipmethod
                            temp_row.Item("FOB") = fob
                            temp_row.Item("TotalAmount") = totalamount
                            temp_row.Item("IsManuallyClosed") = ismanuallyclosed
                            temp_row.Item("IsFullyReceived") = isfullyreceived
                            temp_row.Item("Memo") = memo
                            temp_row.Item("VendorMsg") = othermsg
                            temp_row.Item("ToBePrinted") = toprint
                            temp_row.Item("ToBeEmailed") = isemailed
                            temp_row.Item("Other1") = other1
                            temp_row.Item("Other2") = other2

                            If IncludeCustomItems = True Then
                                If purchaseOrderRet.DataExtRetList IsNot Nothing Then
                                    ' Every non-word character in an extension name is replaced by
                                    ' "_" and the name gets a CSTM_ prefix, so a field named "Ship
                                    ' Via #" becomes column CSTM_Ship_Via__.
                                    Dim ff As New Regex("\W", RegexOptions.IgnoreCase)
                                    For i = 0 To purchaseOrderRet.DataExtRetList.Count - 1
                                        custname1 = ""
                                        custvalue1 = ""
                                        Dim dataExtRet As IDataExtRet = purchaseOrderRet.DataExtRetList.GetAt(i)
                                        If Not dataExtRet.DataExtName Is Nothing Then
                                            custname1 = dataExtRet.DataExtName.GetValue
                                            custname1 = ff.Replace(custname1, "_")
                                            custname1 = "CSTM_" & custname1
                                        End If
                                        If Not dataExtRet.DataExtValue Is Nothing Then
                                            ' An empty extension value is stored as an empty
                                            ' string without reading it.
                                            If dataExtRet.DataExtValue.IsEmpty = True Then
                                                custvalue1 = ""
                                            Else
                                                custvalue1 = dataExtRet.DataExtValue.GetValue
                                            End If
                                        End If

                                        ' An extension with no name is skipped, since there is no
                                        ' column to hold its value.
                                        If custname1 IsNot Nothing AndAlso custname1 <> "" Then
                                            ' The first order carrying a given extension adds its
                                            ' column to ExportResults as nvarchar(250) and to the
                                            ' DataTable. Rows already in the DataTable get DBNull
                                            ' there, which is later inserted as an empty quoted
                                            ' value.
                                            If Not temp_set.Tables("temp").Columns.Contains(custname1) Then
                                                thread_command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & custname1 & " nvarchar(250)"
                                                thread_command.ExecuteNonQuery()
                                                temp_set.Tables("temp").Columns.Add(custname1)
                                                temp_row.Item(custname1) = custvalue1
                                            Else
                                                temp_row.Item(custname1) = custvalue1
                                            End If

                                        End If
                                    Next
                                End If
                            End If
                            ' The order row is added only after its custom values are set, so it
                            ' enters the table complete.
                            temp_set.Tables("temp").Rows.Add(temp_row)


                            ' Each entry in the line list becomes one tempLI row, tied to its
                            ' order through ParentQBID, the order's TxnID.
                            If IncludeLineItems = True Then
                                If purchaseOrderRet.ORPurchaseOrderLineRetList IsNot Nothing Then
                                    For II = 0 To purchaseOrderRet.ORPurchaseOrderLineRetList.Count - 1
                                        Dim purchaseOrderLineORRet As IORPurchaseOrderLineRet = purchaseOrderRet.ORPurchaseOrderLineRetList.GetAt(II)
                                        lineparentid = ""
                                        lineitemtype = ""
                                        linerecid = ""
                                        linename = ""
                                        linemfgpn = ""
                                        linedesc = ""
                                        linequantity = ""
                                        lineuom = ""
                                        linecost = ""
                                        linetotalamount = ""
                                        linecustomer = ""
                                        lineclass = ""
                                        lineservicedate = ""
                                        linerecvdqty = ""
                                        linemclosed = ""
                                        lineother1 = ""
                                        lineother2 = ""

                                        ' A plain item line fills every line field from its own
                                        ' data. An entry that is neither a plain line nor a group
                                        ' line still produces a row, with every value empty.
                                        If Not purchaseOrderLineORRet.PurchaseOrderLineRet Is Nothing Then
                                            If Not purchaseOrderRet.TxnID Is Nothing Then lineparentid = purchaseOrderRet.TxnID.GetValue
                                            lineitemtype = "LineItem"
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.TxnLineID Is Nothing Then linerecid = purchaseOrderLineORRet.PurchaseOrderLineRet.TxnLineID.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ItemRef Is Nothing Then
                                                If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ItemRef.FullName Is Nothing Then linename = purchaseOrderLineORRet.PurchaseOrderLineRet.ItemRef.FullName.GetValue
                                            End If
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ManufacturerPartNumber Is Nothing Then linemfgpn = purchaseOrderLineORRet.PurchaseOrderLineRet.ManufacturerPartNumber.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Desc Is Nothing Then linedesc = purchaseOrderLineORRet.PurchaseOrderLineRet.Desc.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Quantity Is Nothing Then linequantity = purchaseOrderLineORRet.PurchaseOrderLineRet.Quantity.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.UnitOfMeasure Is Nothing Then lineuom = purchaseOrderLineORRet.PurchaseOrderLineRet.UnitOfMeasure.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Rate Is Nothing Then linecost = purchaseOrderLineORRet.PurchaseOrderLineRet.Rate.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Amount Is Nothing Then linetotalamount = purchaseOrderLineORRet.PurchaseOrderLineRet.Amount.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.CustomerRef Is Nothing Then
                                                If Not purchaseOrderLineORRet.PurchaseOrderLineRet.CustomerRef.FullName Is Nothing Then linecustomer = purchaseOrderLineORRet.PurchaseOrderLineRet.CustomerRef.FullName.GetValue
                                            End If
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ClassRef Is Nothing Then
                                                If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ClassRef.FullName Is Nothing Then lineclass = purchaseOrderLineORRet.PurchaseOrderLineRet.ClassRef.FullName.GetValue
                                            End If
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ServiceDate Is Nothing Then lineservicedate = purchaseOrderLineORRet.PurchaseOrderLineRet.ServiceDate.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.ReceivedQuantity Is Nothing Then linerecvdqty = purchaseOrderLineORRet.PurchaseOrderLineRet.ReceivedQuantity.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.IsManuallyClosed Is Nothing Then linemclosed = purchaseOrderLineORRet.PurchaseOrderLineRet.IsManuallyClosed.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Other1 Is Nothing Then lineother1 = purchaseOrderLineORRet.PurchaseOrderLineRet.Other1.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineRet.Other2 Is Nothing Then lineother2 = purchaseOrderLineORRet.PurchaseOrderLineRet.Other2.GetValue
                                        ElseIf Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet Is Nothing Then
                                            If Not purchaseOrderRet.TxnID Is Nothing Then lineparentid = purchaseOrderRet.TxnID.GetValue
                                            lineitemtype = "GroupedLineItem"
                                            linemfgpn = "N/A - Grouped Item"
                                            linecost = "N/A - Grouped Item"
                                            lineclass = "N/A - Grouped Item"
                                            linecustomer = "N/A - Grouped Item"
                                            linerecvdqty = "N/A - Grouped Item"
                                            linemclosed = "N/A - Grouped Item"
                                            lineother1 = "N/A - Grouped Item"
                                            lineother2 = "N/A - Grouped Item"
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.TxnLineID Is Nothing Then linerecid = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.TxnLineID.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.ItemGroupRef Is Nothing Then
                                                If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.ItemGroupRef.FullName Is Nothing Then linename = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.ItemGroupRef.FullName.GetValue
                                            End If
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.Desc Is Nothing Then linedesc = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.Desc.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.Quantity Is Nothing Then linequantity = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.Quantity.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.UnitOfMeasure Is Nothing Then lineuom = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.UnitOfMeasure.GetValue
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.TotalAmount Is Nothing Then linetotalamount = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.TotalAmount.GetAsString
                                            If Not purchaseOrderLineORRet.PurchaseOrderLineGroupRet.ServiceDate Is Nothing Then lineservicedate = purchaseOrderLineORRet.PurchaseOrderLineGroupRet.ServiceDate.GetValue
                                        End If

                                        ' The row is added for every entry in the line list,
                                        ' whichever branch filled it.
                                        temp_rowLI = temp_set.Tables("tempLI").NewRow
                                        temp_rowLI.Item("ParentQBID") = lineparentid
                                        temp_rowLI.Item("ItemType") = lineitemtype
                                        temp_rowLI.Item("QuickbooksID") = linerecid
                                        temp_rowLI.Item("ItemName") = linename
                                        temp_rowLI.Item("MfgPartNumber") = linemfgpn
                                        temp_rowLI.Item("Description") = linedesc
                                        temp_rowLI.Item("Quantity") = linequantity
                                        temp_rowLI.Item("UnitOfMeasure") = lineuom
                                        temp_rowLI.Item("ItemCost") = linecost
                                        temp_rowLI.Item("TotalAmount") = linetotalamount
                                        temp_rowLI.Item("Customer") = linecustomer
                                        temp_rowLI.Item("Class") = lineclass
                                        temp_rowLI.Item("ServiceDate") = lineservicedate
                                        temp_rowLI.Item("ReceivedQty") = linerecvdqty
                                        temp_rowLI.Item("IsManuallyClosed") = linemclosed
                                        temp_rowLI.Item("Custom1") = lineother1
                                        temp_rowLI.Item("Custom2") = lineother2
                                        temp_set.Tables("tempLI").Rows.Add(temp_rowLI)

                                    Next
                                End If
                            End If

                            ' Skipped when there is only one order, because its percent is not a
                            ' usable number; the 100 percent report after the loop covers that
                            ' case.
                            If totalPurchaseOrders > 0 Then
                                worker.ReportProgress(CType(percent, Integer), progressString)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' Throwing here ends OnWork, and the BackgroundWorker passes the exception to
            ' OnWorkComplete as e.Error, where StatusMessage is shown to the user.
            Throw New Exception(response.StatusMessage)
        End If

        ' Only an uncancelled run writes rows. A cancelled run leaves the tables as they were
        ' rebuilt and emptied at the start.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            ' Drops the local references to the Quickbooks response objects before the database
            ' work begins.
            purchaseOrderRq = Nothing
            msgSetResp = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            purchaseOrderRetList = Nothing
            purchaseOrderRet = Nothing

            ' The last column index is taken only now, after every CSTM_ column has been added, so
            ' cleaning covers the custom columns too.
            Dim c_index As Integer = temp_set.Tables("temp").Columns.Count - 1
            Dim r_index As Integer = temp_set.Tables("temp").Rows.Count
            Dim cLI_index As Integer = temp_set.Tables("tempLI").Columns.Count - 1
            Dim rLI_index As Integer = temp_set.Tables("tempLI").Rows.Count

            ' One regex instance cleans both tables.
            Dim myRegEx As New Regex(rgxPattern, RegexOptions.IgnoreCase)


            For Each row As DataRow In temp_set.Tables("temp").Rows
                For col As Integer = 0 To c_index
                    ' DBNull cells are skipped, such as custom columns that an order did not have.
                    If Not row.Item(col) Is DBNull.Value Then
                        'Replace line breaks and tabs
                        row.Item(col) = myRegEx.Replace(row.Item(col), ";")
                        'Remove unwanted punctuation
                        row.Item(col) = Replace(row.Item(col).ToString, ",", "")
                        ' Stripping apostrophes keeps a value from ending the single-quoted
                        ' literal in the INSERT built below; for example, "can't" is stored as
                        ' "cant".
                        row.Item(col) = Replace(row.Item(col).ToString, "'", "")
                        row.Item(col) = Replace(row.Item(col).ToString, "|", "")
                    End If
                Next
            Next

            ' Line rows get the same cleaning, but only when line items were collected.
            If IncludeLineItems = True Then
                For Each row As DataRow In temp_set.Tables("tempLI").Rows
                    For col As Integer = 0 To cLI_index
                        If Not row.Item(col) Is DBNull.Value Then
                            'Replace line breaks and tabs
                            row.Item(col) = myRegEx.Replace(row.Item(col), ";")
                            'Remove unwanted punctuation
                            row.Item(col) = Replace(row.Item(col).ToString, ",", "")
                            row.Item(col) = Replace(row.Item(col).ToString, "'", "")
                            row.Item(col) = Replace(row.Item(col).ToString, "|", "")
                        End If
                    Next
                Next
            End If
            ' The column list is built from the DataTable's column order, and the value list below
            ' walks the columns in the same order, so names and values pair up.
            Dim fields As String = ""
            Dim temp As New Text.StringBuilder
            For Each column As DataColumn In temp_set.Tables("temp").Columns
                temp.Append(column.ColumnName.ToString & ",")
            Next
            ' TrimEnd drops the trailing comma, turning "A,B," into "A,B".
            fields = temp.ToString.TrimEnd(",")

            For Each row As DataRow In temp_set.Tables("temp").Rows
                Dim values As String = ""
                Dim temp2 As New Text.StringBuilder
                For Each column As DataColumn In temp_set.Tables("temp").Columns
                    ' Each value is wrapped in single quotes. DBNull gives an empty string through
                    ' ToString, so a missing custom value is inserted as ''.
                    temp2.Append("'" & row.Item(column.ColumnName).ToString & "',")
                Next
                values = temp2.ToString.TrimEnd(",")

                ' One INSERT runs per order row. If one throws, the run ends through e.Error, and
                ' rows inserted before it stay in the table.
                thread_command.CommandText = "INSERT INTO ExportResults (" & fields & ") VALUES (" & values & ")"

                thread_command.ExecuteNonQuery()
            Next


            ' Same insert procedure for the line rows into LineItemResults.
            If IncludeLineItems = True Then
                Dim fieldsLI As String = ""
                Dim tempLI As New Text.StringBuilder
                For Each column As DataColumn In temp_set.Tables("tempLI").Columns
                    tempLI.Append(column.ColumnName.ToString & ",")
                Next
                fieldsLI = tempLI.ToString.TrimEnd(",")

                For Each row As DataRow In temp_set.Tables("tempLI").Rows
                    Dim valuesLI As String = ""
                    Dim tempLI2 As New Text.StringBuilder
                    For Each column As DataColumn In temp_set.Tables("tempLI").Columns
                        tempLI2.Append("'" & row.Item(column.ColumnName).ToString & "',")
                    Next
                    valuesLI = tempLI2.ToString.TrimEnd(",")

                    thread_command.CommandText = "INSERT INTO LineItemResults (" & fieldsLI & ") VALUES (" & valuesLI & ")"
                    thread_command.ExecuteNonQuery()
                Next

            End If

            'AFTER purchase orders / lis / fields tables have been populated, check Fields table for user-removed fields:
            thread_command.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = " _
                                         & "'False'"
            ' Drops the columns whose Fields row is marked as not included. They were created and
            ' filled along with the rest, so dropping them now leaves ExportResults with the
            ' included fields plus any CSTM_ columns. LineItemResults has no such step.
            thread_reader = thread_command.ExecuteReader

            While thread_reader.Read
                If thread_reader.Item(0) IsNot DBNull.Value Then
                    thread_command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_reader.Item(0).ToString
                    thread_command.ExecuteNonQuery()

                End If
            End While

            ' Last status shown before OnWorkComplete calls DisposeBW, which ends the Quickbooks
            ' session.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' Reporting 0 percent resets the bar for the cancelled run.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' The reader disposed here is the last one assigned. Readers opened earlier in this method
        ' are closed once their loops end.
        thread_command.Dispose()
        thread_reader.Dispose()
        ' Clearing and disposing the DataSet releases the collected rows. The Quickbooks session
        ' and the database connection stay open until DisposeBW.
        temp_set.Tables.Clear()
        temp_set.Dispose()

    End Sub

End Module
