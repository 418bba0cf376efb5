' Exports every customer record from a QuickBooks company file into the ExportResults table of a
' local SQL Server Compact file, doing the work on a BackgroundWorker. InitializeBW reads the
' options from the Start form and opens the QBFC session, then the database connection, and starts
' OnWork only when both succeed. OnWork rebuilds the result table's columns from the Fields table
' and runs one customer query. It then stages every customer in an in-memory DataTable, cleans the
' text, inserts the rows and drops the excluded columns. Progress reaches the form through
' OnProgressChanged, and OnWorkComplete releases everything through DisposeBW before telling the
' form whether the export completed or was cancelled.
Imports Interop.QBFC10
Imports System.Data.SqlServerCe

Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Module ModCustomers

    ''' <summary>
    ''' Message set request shared by three methods: InitializeBW creates it, OnWork appends the
    ''' customer query and sends it, and DisposeBW clears it.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing

    ''' <summary>
    ''' One QBFC session manager for the module's lifetime; each run opens and begins a session on
    ''' it in InitializeBW, and ends and closes it in DisposeBW or after a failed start.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManagerClass()

    ''' <summary>
    ''' Single connection used by the worker thread for every schema change and insert; InitializeBW
    ''' opens it only after the QBFC session succeeds, and DisposeBW closes it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    ''' <summary>
    ''' Created anew for each successful start; AbortBW cancels it, and OnWork reads its
    ''' CancellationPending flag between records.
    ''' </summary>
    Private worker As BackgroundWorker

    ''' <summary>
    ''' True while InitializeBW is connecting, so AbortBW ignores cancel requests until this run's
    ''' worker is about to start.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when opening the QBFC session fails; it stops the database connection from being tried
    ''' and leads to the connection-failure message.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when the database connection fails to open; the QBFC session that did open is then torn
    ''' down before the message is shown.
    ''' </summary>
    Private isSQLConFailure As Boolean = False

    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when cancellation is seen during the record loop; it makes OnWork skip the
    ''' insert phase and makes OnWorkComplete call ExportCancelled instead of ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False

    ''' <summary>
    ''' Mirrors the include-items radio button; when set, OnWork also rebuilds and empties
    ''' LineItemResults and gives the line-item staging table its columns.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Mirrors the custom-items radio button; when set, the query asks for data extensions, and
    ''' OnWork adds a CSTM_ column for each custom field name it meets.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False

    ''' <summary>
    ''' Holds the message of whichever connection attempt failed, shown after "Details:" in the
    ''' message box.
    ''' </summary>
    Private conFailMsg As String = Nothing

    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    ''' <summary>
    ''' Key used to pick this record type's rows from the Fields and LineItemFields tables, so only
    ''' customer field definitions shape the result tables.
    ''' </summary>
    Private FieldType As String = "Customers"

    ''' <summary>
    ''' Line feed, carriage return, tab and vertical tab; OnWork replaces each match with a
    ''' semicolon so every stored value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    Public Sub InitializeBW()

        ' Raised first so that an AbortBW call during the connection attempts does not touch a
        ' worker that does not yet belong to this run.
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

        ' Both options were cleared above and are only set here, so an unchecked button leaves
        ' that option off for this run.
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True

        Dim qb_app_name As String = My.Settings.QBAppName
        Dim qb_app_release As String = My.Settings.QBRelease
        Dim qb_app_implementation As Short = My.Settings.QBImplementation

        Dim qb_supported_version As String = ""

        Try
            ' The message set is built before the connection opens, from the release and
            ' implementation values stored in settings; an exception from any of these three calls
            ' lands in the same handler.
            msgSetRq = SessMgr.CreateMsgSetRequest(qb_app_release, qb_app_implementation, 0)

            SessMgr.OpenConnection("", qb_app_name.ToString)
            ' omDontCare does not ask for single-user or multi-user mode when the session begins.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)

        Catch excf As Exception

            Dim ex As Exception = excf

            conFailMsg = ex.Message.ToString

            isQBConFailure = True

            ' Saves the failed state to the user settings at once, rather than waiting for the
            ' application to save them.
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' Each teardown call has its own Try, so a failure ending a session that may never
            ' have begun still lets CloseConnection run.
            Try

                SessMgr.EndSession()
            Catch exdel As Exception
            End Try
            Try
                SessMgr.CloseConnection()

            Catch exdel As Exception

            End Try

        End Try

        ' The database is opened only after the QBFC session succeeded, so at most one of the two
        ' failure flags can be set in a run.
        If isQBConFailure = False Then

            Try

                thread_conn.Open()
            Catch excf As Exception

                Dim ex As Exception = excf
                conFailMsg = ex.Message.ToString()
                isSQLConFailure = True

            End Try

        End If

        If isQBConFailure = True Then

            ' Cleared before the blocking message box, so the run no longer counts as initializing
            ' while the user reads it.
            isInitializing = False

            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()

        End If

        If isSQLConFailure = True Then

            isInitializing = False

            ' Both calls share one Try here, so if EndSession throws, CloseConnection is skipped.
            Try

                SessMgr.EndSession()
                SessMgr.CloseConnection()

            Catch exdel As Exception

            End Try

            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Start.ExportCancelled()

        End If

        If isQBConFailure = False And isSQLConFailure = False Then

            ' A fresh worker is built for each run, so each handler is attached once per worker
            ' and handlers do not pile up across exports.
            worker = New BackgroundWorker()
            ' Both flags are needed: ReportProgress and CancelAsync throw
            ' InvalidOperationException on a worker that does not support them.
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared just before RunWorkerAsync, so from here on AbortBW sends CancelAsync to
            ' this worker.
            isInitializing = False

            worker.RunWorkerAsync()

        End If

    End Sub

    ''' <summary>
    ''' Releases the per-run resources in order: the database connection, the worker, the queued
    ''' requests, then the QBFC session and connection. All steps share one Try, so an exception in
    ''' an earlier step skips the later ones and is swallowed.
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
    ''' Only requests cancellation; OnWork sees it between records, and the result still arrives
    ''' through OnWorkComplete. Requests made during initialization are dropped.
    ''' </summary>
    Public Sub AbortBW()

        If isInitializing = True Then

        Else

            worker.CancelAsync()

        End If

    End Sub

    ''' <summary>
    ''' Raised on the form's side after OnWork returns or throws. Exceptions from OnWork arrive in
    ''' e.Error, such as an error status from the customer query, or a column name assigned to the
    ''' staged row that the Fields table did not supply.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        ' DisposeBW runs before the message box, so the session and connection are already
        ' released while the user reads the error.
        If e.Error IsNot Nothing Then

            DisposeBW()

            MessageBox.Show(e.Error.Message.ToString())

            Start.ExportCancelled()

        Else

            DisposeBW()

            ' ExportComplete is also reached when the query returned a status that was neither 0
            ' nor an error, in which case no rows were written.
            If IsSyncCancelled = False Then
                Start.ExportComplete()

            End If

            If IsSyncCancelled = True Then
                Start.ExportCancelled()

            End If

        End If

    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

        ' Start.Invoke runs ChangeProgressBar synchronously on the form's thread, passing the
        ' percentage and status text as the delegate's two arguments in that order.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})

    End Sub

    ''' <summary>
    ''' The value must lie within the progress bar's range; OnWork only sends values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and does the whole export in four phases: it resets the result
    ''' tables' schema, queries QuickBooks, stages each customer in memory, then cleans and inserts
    ''' the staged rows. The staged DataTable's columns come from the Fields table, so every column
    ''' name assigned below must exist there for FieldType, or the assignment throws and the run
    ''' ends through e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        Dim percentComp As Double
        Dim percentStat As String

        ' Per-record holders for each exported customer field; they are reset to empty strings at
        ' the top of each loop pass, so one customer's values never carry into the next.
        Dim AB_1 As String
        Dim AB_2 As String
        Dim AB_3 As String
        Dim AB_City As String
        Dim AB_State As String
        Dim AB_ZIP As String
        Dim AB_Country As String

        Dim SA_1 As String
        Dim SA_2 As String
        Dim SA_3 As String
        Dim SA_City As String
        Dim SA_State As String
        Dim SA_ZIP As String
        Dim SA_Country As String

        Dim Phone As String
        Dim altPhone As String
        Dim fax As String

        Dim email As String
        Dim contact As String
        Dim altContact As String

        Dim custType As String
        Dim terms As String
        Dim salesRep As String

        Dim bal As String
        Dim ttlBal As String

        Dim salesTaxCode As String
        Dim salesTaxIt As String

        Dim resaleNum As String
        Dim actNum As String
        Dim creditLimit As String
        Dim payMeth As String
        Dim notes As String
        Dim priceLev As String

        Dim jobStatus As String
        Dim jobStart As String
        Dim jobProjEnd As String
        Dim jobEnd As String
        Dim jobDescript As String
        Dim jobType As String

        Dim isActive As String

        Dim tfqb_id As String
        Dim dte_created As String
        Dim last_mod As String

        Dim shortN As String
        Dim longN As String
        Dim parent As String
        Dim subLev As String
        Dim compName As String
        Dim salutation As String
        Dim fname As String
        Dim miname As String
        Dim lname As String

        Dim custItm_Name As String
        Dim custItm_Value As String

        ' First status shown while the schema work and the blocking query run.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim l_cmd_fields As New SqlCeCommand
        l_cmd_fields.Connection = thread_conn

        ' Reads the current columns of ExportResults so that all except RowID can be dropped,
        ' bringing the table back to a known shape before this run's fields are added.
        l_cmd_fields.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim l_dtr_fields As SqlCeDataReader = l_cmd_fields.ExecuteReader

        While l_dtr_fields.Read

            If l_dtr_fields.Item(0) IsNot DBNull.Value AndAlso _
                l_dtr_fields.Item(0).ToString <> "RowID" Then

                ' RowID is kept, so it is the only column that survives from the previous export.
                l_cmd_fields.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & l_dtr_fields.Item(0).ToString
                l_cmd_fields.ExecuteNonQuery()
            End If

        End While

        l_dtr_fields.Close()
        ' Re-adds one column for each field defined for FieldType, using the SQL type stored with
        ' it; a row with a null name is skipped.
        l_cmd_fields.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        l_dtr_fields = l_cmd_fields.ExecuteReader

        While l_dtr_fields.Read

            If l_dtr_fields.Item(0) IsNot DBNull.Value Then

                l_cmd_fields.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & l_dtr_fields.Item(0).ToString & " " & l_dtr_fields.Item(1).ToString
                l_cmd_fields.ExecuteNonQuery()

            End If

        End While

        ' Empties the rows after the schema change, so a later failure or cancellation leaves
        ' ExportResults with the new columns and no rows.
        l_cmd_fields.CommandText = "DELETE From ExportResults"
        l_cmd_fields.ExecuteNonQuery()


        ' Same drop, re-add and empty sequence for LineItemResults, keyed on RecordType in
        ' LineItemFields; it is skipped entirely when line items are not included.
        If IncludeLineItems = True Then

            l_dtr_fields.Close()
            l_cmd_fields.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            l_dtr_fields = l_cmd_fields.ExecuteReader

            While l_dtr_fields.Read

                If l_dtr_fields.Item(0) IsNot DBNull.Value AndAlso _
                    l_dtr_fields.Item(0).ToString <> "RowID" Then

                    l_cmd_fields.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & l_dtr_fields.Item(0).ToString
                    l_cmd_fields.ExecuteNonQuery()
                End If

            End While

            l_dtr_fields.Close()
            l_cmd_fields.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            l_dtr_fields = l_cmd_fields.ExecuteReader

            While l_dtr_fields.Read

                If l_dtr_fields.Item(0) IsNot DBNull.Value Then

                    l_cmd_fields.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & l_dtr_fields.Item(0).ToString & " " & l_dtr_fields.Item(1).ToString
                    l_cmd_fields.ExecuteNonQuery()

                End If

            End While

            l_cmd_fields.CommandText = "DELETE From LineItemResults"
            l_cmd_fields.ExecuteNonQuery()

        End If


        Dim cqRq As ICustomerQuery = Nothing
        Dim cqRs As IMsgSetResponse = Nothing
        Dim cqList As IResponseList = Nothing
        Dim cqRet As IResponse = Nothing
        Dim resType As IResponseType = Nothing
        Dim custList As ICustomerRetList = Nothing
        Dim cust As ICustomerRet = Nothing

        Dim incr As Integer = 0
        Dim CustCount As Integer = 0

        ' roeStop stops processing the message set at the first failing request; only one request
        ' is appended here.
        msgSetRq.Attributes.OnError = ENRqOnError.roeStop

        cqRq = msgSetRq.AppendCustomerQueryRq()

        ' asAll returns inactive customers as well as active ones.
        cqRq.ORCustomerListQuery.CustomerListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        ' Adding owner ID 0 makes the response include data extensions, which are read later
        ' through each customer's DataExtRetList.
        If IncludeCustomItems Then cqRq.OwnerIDList.Add("0")

        ' Staging tables for customer rows and line-item rows; values are collected and cleaned
        ' here before any INSERT runs.
        Dim dst_temp As New DataSet

        dst_temp.Tables.Add("temp")
        dst_temp.Tables.Add("tempLI")

        Dim dtr_temp As DataRow = Nothing
        Dim dLi_temp As DataRow = Nothing

        ' Closes whichever reader is still open from the schema phase, which one depending on
        ' IncludeLineItems, before the command runs another reader.
        l_dtr_fields.Close()

        l_cmd_fields.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"

        l_dtr_fields = l_cmd_fields.ExecuteReader

        ' Columns are untyped and named exactly as FieldName, so both the later Item assignments
        ' and the INSERT column list follow this table.
        While l_dtr_fields.Read
            dst_temp.Tables("temp").Columns.Add(l_dtr_fields.Item(0).ToString)
        End While

        If IncludeLineItems = True Then

            l_dtr_fields.Close()
            l_cmd_fields.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"

            l_dtr_fields = l_cmd_fields.ExecuteReader

            While l_dtr_fields.Read
                dst_temp.Tables("tempLI").Columns.Add(l_dtr_fields.Item(0).ToString)
            End While

        End If

        tfqb_id = Nothing
        isActive = Nothing
        dte_created = Nothing
        last_mod = Nothing
        shortN = Nothing
        longN = Nothing
        parent = Nothing
        subLev = Nothing
        compName = Nothing
        salutation = Nothing
        fname = Nothing
        miname = Nothing
        lname = Nothing
        AB_1 = Nothing
        AB_2 = Nothing
        AB_3 = Nothing
        AB_City = Nothing
        AB_State = Nothing
        AB_ZIP = Nothing
        AB_Country = Nothing

        SA_1 = Nothing
        SA_2 = Nothing
        SA_3 = Nothing
        SA_City = Nothing
        SA_State = Nothing
        SA_ZIP = Nothing
        SA_Country = Nothing

        Phone = Nothing
        altPhone = Nothing
        fax = Nothing
        email = Nothing
        contact = Nothing
        altContact = Nothing
        custType = Nothing
        terms = Nothing
        salesRep = Nothing
        bal = Nothing
        ttlBal = Nothing
        salesTaxCode = Nothing
        salesTaxIt = Nothing
        resaleNum = Nothing
        actNum = Nothing
        creditLimit = Nothing
        payMeth = Nothing
        notes = Nothing
        priceLev = Nothing
        jobStatus = Nothing
        jobStart = Nothing
        jobProjEnd = Nothing
        jobEnd = Nothing
        jobDescript = Nothing
        jobType = Nothing
        custItm_Name = Nothing
        custItm_Value = Nothing

        ' Sends the single customer query and waits for the whole response; GetAt(0) is the
        ' response to that one request.
        cqRs = SessMgr.DoRequests(msgSetRq)
        cqList = cqRs.ResponseList
        cqRet = cqList.GetAt(0)

        ' Status code 0 means the query succeeded. An error status stops the run with the status
        ' message from QuickBooks. Any other status adds no rows, but the run still goes on to
        ' finalize and reports completion with an empty table.
        If cqRet.StatusCode = 0 Then

            resType = cqRet.Type

            ' Only a customer query response is read; any other response type leaves the staging
            ' table empty.
            If resType.GetValue = ENResponseType.rtCustomerQueryRs Then

                custList = cqRet.Detail

                ' CustCount is the last index, not the count: with 5 customers it is 4, and with
                ' none it is -1, which the next test turns back into 0 to skip the loop.
                CustCount = custList.Count - 1

                If (CustCount + 1) > 0 Then

                    percentComp = 0.0

                    percentStat = ""

                    For incr = 0 To CustCount

                        ' Cancellation is checked before each record; once it is set, the
                        ' remaining passes only mark IsSyncCancelled, so no more rows are staged.
                        If worker.CancellationPending = False Then

                            ' The percentage is the index over the last index: with 5 customers
                            ' (CustCount 4), record 0 gives 0, record 2 gives 50 and record 4
                            ' gives 100.
                            percentComp = (CDbl(incr) / CDbl(CustCount)) * 100

                            ' The status counts from 1, so index 2 of 5 customers shows as record
                            ' 3 of 5.
                            percentStat = "Status: Exporting record # " & (incr + 1).ToString & " of " & (CustCount + 1).ToString

                            'setting everything to empty strings to cover for empty records

                            tfqb_id = ""
                            isActive = ""
                            dte_created = ""
                            last_mod = ""
                            shortN = ""
                            longN = ""
                            parent = ""
                            subLev = ""
                            compName = ""
                            salutation = ""
                            fname = ""
                            miname = ""
                            lname = ""
                            AB_1 = ""
                            AB_2 = ""
                            AB_3 = ""
                            AB_City = ""
                            AB_State = ""
                            AB_ZIP = ""
                            AB_Country = ""

                            SA_1 = ""
                            SA_2 = ""
                            SA_3 = ""
                            SA_City = ""
                            SA_State = ""
                            SA_ZIP = ""
                            SA_Country = ""

                            Phone = ""
                            altPhone = ""
                            fax = ""

                            email = ""
                            contact = ""
                            altContact = ""

                            custType = ""
                            terms = ""
                            salesRep = ""

                            bal = ""
                            ttlBal = ""

                            salesTaxCode = ""
                            salesTaxIt = ""

                            resaleNum = ""
                            actNum = ""
                            creditLimit = ""
                            payMeth = ""
                            notes = ""
                            priceLev = ""

                            jobStatus = ""
                            jobStart = ""
                            jobProjEnd = ""
                            jobEnd = ""
                            jobDescript = ""
                            jobType = ""

                            ' A QBFC property is Nothing when the customer has no value for it, so
                            ' each read below is guarded, and the empty string set above stays
                            ' otherwise.
                            cust = custList.GetAt(incr)

                            If cust.ListID IsNot Nothing Then _
                            tfqb_id = cust.ListID.GetValue()

                            ' Non-string values such as this Boolean and the dates below become
                            ' text through VB's implicit conversion to String.
                            If cust.IsActive IsNot Nothing Then _
                            isActive = cust.IsActive.GetValue()

                            If cust.TimeCreated IsNot Nothing Then _
                            dte_created = cust.TimeCreated.GetValue()

                            If cust.TimeModified IsNot Nothing Then _
                            last_mod = cust.TimeModified.GetValue()

                            If cust.Name IsNot Nothing Then _
                            shortN = cust.Name.GetValue()

                            If cust.FullName IsNot Nothing Then _
                            longN = cust.FullName.GetValue()

                            ' Reference fields are read through FullName, so the parent, type,
                            ' terms and similar fields are stored as names rather than list IDs.
                            If cust.ParentRef IsNot Nothing Then
                                If cust.ParentRef.FullName IsNot Nothing Then
                                    parent = cust.ParentRef.FullName.GetValue()
                                End If
                            End If


                            If cust.Sublevel IsNot Nothing Then _
                            subLev = cust.Sublevel.GetValue()

                            If cust.CompanyName IsNot Nothing Then _
                            compName = cust.CompanyName.GetValue()

                            If cust.Salutation IsNot Nothing Then _
                            salutation = cust.Salutation.GetValue()

                            If cust.FirstName IsNot Nothing Then _
                            fname = cust.FirstName.GetValue()

                            If cust.MiddleName IsNot Nothing Then _
                            miname = cust.MiddleName.GetValue()

                            If cust.LastName IsNot Nothing Then _
                            lname = cust.LastName.GetValue()

                            If cust.BillAddress IsNot Nothing Then
                                If cust.BillAddress.Addr1 IsNot Nothing Then _
                                AB_1 = cust.BillAddress.Addr1.GetValue()
                                If cust.BillAddress.Addr2 IsNot Nothing Then _
                                AB_2 = cust.BillAddress.Addr2.GetValue()
                                If cust.BillAddress.Addr3 IsNot Nothing Then _
                                AB_3 = cust.BillAddress.Addr3.GetValue()
                                If cust.BillAddress.City IsNot Nothing Then _
                                AB_City = cust.BillAddress.City.GetValue()
                                If cust.BillAddress.State IsNot Nothing Then _
                                AB_State = cust.BillAddress.State.GetValue()
                                If cust.BillAddress.PostalCode IsNot Nothing Then _
                                AB_ZIP = cust.BillAddress.PostalCode.GetValue()
                                If cust.BillAddress.Country IsNot Nothing Then _
                                AB_Country = cust.BillAddress.Country.GetValue()
                            End If

                            If cust.ShipAddress IsNot Nothing Then
                                If cust.ShipAddress.Addr1 IsNot Nothing Then _
                                SA_1 = cust.ShipAddress.Addr1.GetValue()
                                If cust.ShipAddress.Addr2 IsNot Nothing Then _
                                SA_2 = cust.ShipAddress.Addr2.GetValue()
                                If cust.ShipAddress.Addr3 IsNot Nothing Then _
                                SA_3 = cust.ShipAddress.Addr3.GetValue()
                                If cust.ShipAddress.City IsNot Nothing Then _
                                SA_City = cust.ShipAddress.City.GetValue()
                                If cust.ShipAddress.State IsNot Nothing Then _
                                SA_State = cust.ShipAddress.State.GetValue()
                                If cust.ShipAddress.PostalCode IsNot Nothing Then _
                                SA_ZIP = cust.ShipAddress.PostalCode.GetValue()
                                If cust.ShipAddress.Country IsNot Nothing Then _
                                SA_Country = cust.ShipAddress.Country.GetValue()
                            End If

                            If cust.Phone IsNot Nothing Then _
                            Phone = cust.Phone.GetValue()

                            If cust.AltPhone IsNot Nothing Then _
                            altPhone = cust.AltPhone.GetValue()

                            If cust.Fax IsNot Nothing Then _
                            fax = cust.Fax.GetValue()

                            If cust.Email IsNot Nothing Then _
                            email = cust.Email.GetValue()

                            If cust.Contact IsNot Nothing Then _
                            contact = cust.Contact.GetValue()

                            If cust.AltContact IsNot Nothing Then _
                            altContact = cust.AltContact.GetValue()

                            If cust.CustomerTypeRef IsNot Nothing Then
                                If cust.CustomerTypeRef.FullName IsNot Nothing Then
                                    custType = cust.CustomerTypeRef.FullName.GetValue
                                End If
                            End If

                            If cust.TermsRef IsNot Nothing Then
                                If cust.TermsRef.FullName IsNot Nothing Then
                                    terms = cust.TermsRef.FullName.GetValue()
                                End If
                            End If

                            If cust.SalesRepRef IsNot Nothing Then
                                If cust.SalesRepRef.FullName IsNot Nothing Then
                                    salesRep = cust.SalesRepRef.FullName.GetValue
                                End If
                            End If


                            ' Amounts are read with GetAsString, so the stored text comes from the
                            ' amount's own string form.
                            If cust.Balance IsNot Nothing Then _
                            bal = cust.Balance.GetAsString()

                            If cust.TotalBalance IsNot Nothing Then _
                            ttlBal = cust.TotalBalance.GetAsString()

                            If cust.SalesTaxCodeRef IsNot Nothing Then
                                If cust.SalesTaxCodeRef.FullName IsNot Nothing Then
                                    salesTaxCode = cust.SalesTaxCodeRef.FullName.GetValue()
                                End If
                            End If

                            If cust.ItemSalesTaxRef IsNot Nothing Then
                                If cust.ItemSalesTaxRef.FullName IsNot Nothing Then
                                    salesTaxIt = cust.ItemSalesTaxRef.FullName.GetValue()
                                End If
                            End If

                            If cust.ResaleNumber IsNot Nothing Then _
                            resaleNum = cust.ResaleNumber.GetValue()

                            If cust.AccountNumber IsNot Nothing Then _
                            actNum = cust.AccountNumber.GetValue()

                            If cust.CreditLimit IsNot Nothing Then _
                            creditLimit = cust.CreditLimit.GetAsString()

                            If cust.PreferredPaymentMethodRef IsNot Nothing Then
                                If cust.PreferredPaymentMethodRef.FullName IsNot Nothing Then
                                    payMeth = cust.PreferredPaymentMethodRef.FullName.GetValue()
                                End If
                            End If

                            If cust.Notes IsNot Nothing Then _
                            notes = cust.Notes.GetValue()

                            If cust.PriceLevelRef IsNot Nothing Then
                                If cust.PriceLevelRef.FullName IsNot Nothing Then
                                    priceLev = cust.PriceLevelRef.FullName.GetValue
                                End If
                            End If


                            ' JobStatus is an enumeration, so GetAsString stores its text form
                            ' rather than its number.
                            If cust.JobStatus IsNot Nothing Then _
                            jobStatus = cust.JobStatus.GetAsString()

                            If cust.JobStartDate IsNot Nothing Then _
                            jobStart = cust.JobStartDate.GetValue()

                            If cust.JobProjectedEndDate IsNot Nothing Then _
                            jobProjEnd = cust.JobProjectedEndDate.GetValue()

                            If cust.JobEndDate IsNot Nothing Then _
                            jobEnd = cust.JobEndDate.GetValue()

                            If cust.JobDesc IsNot Nothing Then _
                            jobDescript = cust.JobDesc.GetValue()

                            If cust.JobTypeRef IsNot Nothing Then
                                If cust.JobTypeRef.FullName IsNot Nothing Then
                                    jobType = cust.JobTypeRef.FullName.GetValue()
                                End If
                            End If


                            ' The row is filled before being added to the table, so custom-field
                            ' columns created in the block below can still be set on it.
                            dtr_temp = dst_temp.Tables("temp").NewRow()

                            dtr_temp.Item("QuickbooksID") = tfqb_id
                            dtr_temp.Item("IsActive") = isActive
                            dtr_temp.Item("DateCreated") = dte_created
                            dtr_temp.Item("LastModified") = last_mod
                            dtr_temp.Item("ShortName") = shortN
                            dtr_temp.Item("LongName") = longN
                            dtr_temp.Item("ParentName") = parent
                            dtr_temp.Item("Sublevel") = subLev
                            dtr_temp.Item("CompanyName") = compName
                            dtr_temp.Item("Salutation") = salutation
                            dtr_temp.Item("FirstName") = fname
                            ' Receives the whole MiddleName value, not a single letter.
                            dtr_temp.Item("MiddleInitial") = miname
                            dtr_temp.Item("LastName") = lname
                            dtr_temp.Item("BillAddress_L1") = AB_1
                            dtr_temp.Item("BillAddress_L2") = AB_2
                            dtr_temp.Item("BillAddress_L3") = AB_3
                            dtr_temp.Item("BillAddress_City") = AB_City
                            dtr_temp.Item("BillAddress_State") = AB_State
                            dtr_temp.Item("BillAddress_ZIP") = AB_ZIP
                            dtr_temp.Item("BillAddress_Country") = AB_Country
                            dtr_temp.Item("ShipAddress_L1") = SA_1
                            dtr_temp.Item("ShipAddress_L2") = SA_2
                            dtr_temp.Item("ShipAddress_L3") = SA_3
                            dtr_temp.Item("ShipAddress_City") = SA_City
                            dtr_temp.Item("ShipAddress_State") = SA_State
                            dtr_temp.Item("ShipAddress_ZIP") = SA_ZIP
                            dtr_temp.Item("ShipAddress_Country") = SA_Country
                            dtr_temp.Item("Phone") = Phone
                            dtr_temp.Item("AltPhone") = altPhone
                            dtr_temp.Item("Fax") = fax
                            dtr_temp.Item("Email") = email
                            dtr_temp.Item("Contact") = contact
                            dtr_temp.Item("AltContact") = altContact
                            dtr_temp.Item("CustomerType") = custType
                            dtr_temp.Item("PaymentTerms") = terms
                            dtr_temp.Item("SalesRep") = salesRep
                            dtr_temp.Item("Balance") = bal
                            dtr_temp.Item("TotalBalance") = ttlBal
                            dtr_temp.Item("SalesTaxCode") = salesTaxCode
                            dtr_temp.Item("SalesTaxItem") = salesTaxIt
                            dtr_temp.Item("ResaleNumber") = resaleNum
                            dtr_temp.Item("AccountNumber") = actNum
                            dtr_temp.Item("CreditLimit") = creditLimit
                            dtr_temp.Item("PaymentMethod") = payMeth
                            dtr_temp.Item("Notes") = notes
                            dtr_temp.Item("PriceLevel") = priceLev
                            dtr_temp.Item("JobStatus") = jobStatus
                            dtr_temp.Item("JobStart") = jobStart
                            dtr_temp.Item("JobEnd_Projected") = jobProjEnd
                            dtr_temp.Item("JobEnd_Actual") = jobEnd
                            dtr_temp.Item("JobDescription") = jobDescript
                            dtr_temp.Item("JobType") = jobType


                            If IncludeCustomItems AndAlso cust.DataExtRetList IsNot Nothing Then

                                Dim rorgx As New Regex("\W", RegexOptions.IgnoreCase)

                                Dim cstCount As Integer = 0

                                Dim dataExt As IDataExtRet

                                For cstCount = 0 To (cust.DataExtRetList.Count - 1)

                                    custItm_Name = ""
                                    custItm_Value = ""

                                    dataExt = cust.DataExtRetList.GetAt(cstCount)

                                    If dataExt.DataExtName IsNot Nothing Then

                                        custItm_Name = dataExt.DataExtName.GetValue
                                        ' \W matches any non-word character, so a custom field
                                        ' named Sales Region becomes Sales_Region here and
                                        ' CSTM_Sales_Region after the prefix.
                                        custItm_Name = rorgx.Replace(custItm_Name, "_")
                                        custItm_Name = "CSTM_" & custItm_Name

                                    End If

                                    If dataExt.DataExtValue IsNot Nothing Then

                                        ' An empty data extension is stored as an empty string
                                        ' instead of being read with GetValue.
                                        If dataExt.DataExtValue.IsEmpty = True Then

                                            custItm_Value = ""

                                        Else

                                            custItm_Value = dataExt.DataExtValue.GetValue

                                        End If

                                    End If

                                    ' A data extension without a name leaves custItm_Name empty
                                    ' and is skipped.
                                    If custItm_Name IsNot Nothing Then

                                        If custItm_Name <> "" Then

                                            ' The first customer that carries a given custom field
                                            ' adds the column both to ExportResults, as
                                            ' nvarchar(250), and to the staging table. Rows staged
                                            ' earlier hold DBNull there; the cleaning step skips
                                            ' them and the INSERT writes them as an empty string.
                                            If dst_temp.Tables("temp").Columns.Contains(custItm_Name) = False Then
                                                l_cmd_fields.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & custItm_Name & " nvarchar(250)"
                                                l_cmd_fields.ExecuteNonQuery()
                                                dst_temp.Tables("temp").Columns.Add(custItm_Name)
                                                dtr_temp.Item(custItm_Name) = custItm_Value
                                            Else
                                                dtr_temp.Item(custItm_Name) = custItm_Value
                                            End If

                                        End If

                                    End If

                                Next

                            End If

                            ' Added only after its custom fields are set, and only for records
                            ' handled before any cancellation.
                            dst_temp.Tables("temp").Rows.Add(dtr_temp)

                            ' Skipped when there is one customer, where the percentage above is
                            ' 0/0 (NaN in Double), which CInt cannot convert.
                            If CustCount > 0 Then worker.ReportProgress(CInt(percentComp), percentStat)

                        Else

                            IsSyncCancelled = True

                        End If

                    Next

                End If
            End If
        ElseIf cqRet.StatusSeverity = "Error" Then
            ' Thrown on the worker thread, the exception is caught by BackgroundWorker and handed
            ' to OnWorkComplete as e.Error.
            Throw New Exception(cqRet.StatusMessage)
        End If

        ' Finalizing runs only when no cancellation was seen; a cancelled run leaves ExportResults
        ' with its rebuilt columns and no rows.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            cqRq = Nothing
            cqRs = Nothing
            cqList = Nothing
            cqRet = Nothing
            resType = Nothing
            custList = Nothing
            cust = Nothing

            ' Last column index, used as the inclusive upper bound of the cleaning loops.
            Dim l_col_total As Integer = dst_temp.Tables("temp").Columns.Count - 1
            Dim l_ctr_tRows As Integer = dst_temp.Tables("temp").Rows.Count

            Dim l_col_total_li As Integer = dst_temp.Tables("tempLI").Columns.Count - 1
            Dim l_ctr_tRows_li As Integer = dst_temp.Tables("tempLI").Rows.Count

            Dim eqSpt As New Text.RegularExpressions.Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Each non-null value is cleaned in place: control characters become semicolons, then
            ' commas, single quotes and vertical bars are removed. For example, O'Neil, Line1
            ' followed by a newline and Line2 becomes ONeil Line1;Line2. With single quotes
            ' removed, no value can end its quoted literal in the INSERT below.
            For Each l_drw_temp As DataRow In dst_temp.Tables("temp").Rows
                For l_ctr_cols As Integer = 0 To l_col_total
                    If l_drw_temp.Item(l_ctr_cols) IsNot DBNull.Value Then
                        l_drw_temp.Item(l_ctr_cols) = eqSpt.Replace(l_drw_temp.Item(l_ctr_cols), ";")
                        l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), ",", "")
                        l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), "'", "")
                        l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then

                For Each l_drw_temp As DataRow In dst_temp.Tables("tempLI").Rows
                    For l_ctr_cols As Integer = 0 To l_col_total_li
                        If l_drw_temp.Item(l_ctr_cols) IsNot DBNull.Value Then
                            l_drw_temp.Item(l_ctr_cols) = eqSpt.Replace(l_drw_temp.Item(l_ctr_cols), ";")
                            l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), ",", "")
                            l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), "'", "")
                            l_drw_temp.Item(l_ctr_cols) = Replace(l_drw_temp.Item(l_ctr_cols).ToString(), "|", "")
                        End If
                    Next
                Next

            End If

            Dim l_all_fields As String = ""
            Dim l_strB_fields As New StringBuilder

            ' The column list is in staging-table order; the value list walks the same Columns
            ' collection, so names and values line up position by position.
            For Each l_drw_column As DataColumn In dst_temp.Tables("temp").Columns
                l_strB_fields.Append(l_drw_column.ColumnName.ToString() & ",")
            Next

            ' TrimEnd drops the trailing comma left by the last Append.
            l_all_fields = l_strB_fields.ToString.TrimEnd(CChar(","))

            For Each l_dtr_export As DataRow In dst_temp.Tables("temp").Rows

                Dim l_all_values As String = ""
                Dim l_strB_values As New StringBuilder

                For Each l_dtc_col As DataColumn In dst_temp.Tables("temp").Columns
                    ' Every value is written as a quoted text literal whatever the column's SQL
                    ' type, and a DBNull becomes an empty literal.
                    l_strB_values.Append("'" & l_dtr_export.Item(l_dtc_col.ColumnName).ToString() & "',")
                Next

                l_all_values = l_strB_values.ToString.TrimEnd(CChar(","))

                ' One INSERT per staged row; RowID is never in the column list.
                l_cmd_fields.CommandText = "INSERT INTO ExportResults (" & l_all_fields & ") VALUES (" & l_all_values & ")"
                l_cmd_fields.ExecuteNonQuery()

            Next

            ' Same column-list and INSERT steps for the line-item staging table, done only when
            ' line items were included.
            If IncludeLineItems = True Then

                Dim l_all_fields_li As String = ""
                Dim l_strB_fields_li As New StringBuilder

                For Each l_drw_column_li As DataColumn In dst_temp.Tables("tempLI").Columns
                    l_strB_fields_li.Append(l_drw_column_li.ColumnName.ToString() & ",")
                Next

                l_all_fields_li = l_strB_fields_li.ToString.TrimEnd(CChar(","))

                For Each l_dtr_export_li As DataRow In dst_temp.Tables("tempLI").Rows

                    Dim l_all_values_li As String = ""
                    Dim l_strB_values_li As New StringBuilder

                    For Each l_dtc_col_li As DataColumn In dst_temp.Tables("tempLI").Columns
                        l_strB_values_li.Append("'" & l_dtr_export_li.Item(l_dtc_col_li.ColumnName).ToString() & "',")
                    Next

                    l_all_values_li = l_strB_values_li.ToString.TrimEnd(CChar(","))

                    l_cmd_fields.CommandText = "INSERT INTO LineItemResults (" & l_all_fields_li & ") VALUES (" & l_all_values_li & ")"
                    l_cmd_fields.ExecuteNonQuery()

                Next

            End If

            l_dtr_fields.Close()
            ' After the inserts, this drops the columns whose field is marked not included
            ' (IsIncluded compared as the text 'False'), so those fields are staged but not kept
            ' in the final table. Columns added for custom fields stay unless Fields lists them.
            l_cmd_fields.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"

            l_dtr_fields = l_cmd_fields.ExecuteReader

            While l_dtr_fields.Read

                If l_dtr_fields.Item(0) IsNot DBNull.Value Then

                    l_cmd_fields.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & l_dtr_fields.Item(0).ToString
                    l_cmd_fields.ExecuteNonQuery()

                End If

            End While

            ' Last progress message; the session itself is closed later by DisposeBW, called from
            ' OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            ' Sets the bar back to 0 for a cancelled run.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        ' Runs after both finished and cancelled runs, but not when an exception left the method;
        ' the shared connection stays open for DisposeBW to close.
        l_cmd_fields.Dispose()
        l_dtr_fields.Dispose()
        dst_temp.Tables.Clear()
        dst_temp.Dispose()
    End Sub

    ''' <summary>
    ''' Its signature matches ChangeProgressBar, so Start.Invoke can pass the percentage and status
    ''' text through its object array.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

End Module
