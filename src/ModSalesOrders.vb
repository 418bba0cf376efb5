Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Module ModSalesOrders
    ''' <summary>
    ''' Created fresh by InitializeBW for each export and disposed by DisposeBW. AbortBW and OnWork
    ''' both reach the running worker through this field.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Rebuilt by InitializeBW from the country and version settings. OnWork appends the single
    ''' sales order query to it, and DisposeBW clears its requests.
    ''' </summary>
    Private msgSetRq As Interop.QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every export run by this module. InitializeBW opens its
    ''' connection and session, and DisposeBW or the failure paths in InitializeBW end and close
    ''' them again.
    ''' </summary>
    Private SessMgr As New Interop.QBFC10.QBSessionManager
    ''' <summary>
    ''' Local database connection used from the worker thread. It is opened in InitializeBW only
    ''' after the QBFC session is up, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
    ''' <summary>
    ''' True while InitializeBW is connecting and wiring up the worker, so AbortBW returns without
    ''' touching the worker during that time.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set by InitializeBW to choose between the failure message paths and starting the worker.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set inside OnWork when a cancellation request is seen. It decides both whether the results
    ''' are written to the database and whether OnWorkComplete reports completion or cancellation.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Copied from the form's radio buttons in InitializeBW, so the worker thread never reads
    ''' controls. Together these decide whether line items and custom fields are requested,
    ''' collected and written.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Holds the exception message from whichever connection step failed, for the failure message
    ''' box.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key used to select this record type's rows from the Fields and LineItemFields tables.
    ''' </summary>
    Private FieldType As String = "Sales Orders"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each match becomes a semicolon when
    ''' cells are cleaned before insertion.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Resets every flag, snapshots the form's dates and options, then connects in a fixed order:
    ''' QBFC message set, QBFC connection and session, then the local database. Only when both
    ''' connections succeed is a new BackgroundWorker wired to OnWork, OnProgressChanged and
    ''' OnWorkComplete and started. On either failure it shows a message and calls
    ''' Start.ExportCancelled instead; because the database is tried only after QBFC succeeds, each
    ''' call ends in exactly one of these three outcomes.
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
        ' Reading the pickers here, on the calling thread, lets OnWork use the dates later without
        ' touching form controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True
        Dim appname As String
        Dim country As String
        Dim major As Short
        Dim conTest As String = ""
        appname = My.Settings.QBAppName
        country = My.Settings.QBRelease
        major = My.Settings.QBImplementation
        Try
            ' Country and major version come from settings; the last argument, the minor version,
            ' is 0.
            msgSetRq = SessMgr.CreateMsgSetRequest(country, major, 0)
            SessMgr.OpenConnection("", appname.ToString)
            ' The empty file path and omDontCare ask for the company file that is currently open,
            ' in whatever open mode it has.
            SessMgr.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' Any of the three calls above may have thrown, so the message is kept for the dialog
            ' and the saved QBConOK setting is cleared and persisted.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection are tried separately with their errors ignored,
            ' because the failure may have come before the session or connection existed. A
            ' failing EndSession must not stop CloseConnection from running.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
        End Try
        ' The local database is opened only after QBFC succeeded, so the two failure flags are
        ' never both true.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If
        ' The dialog appends the captured exception text; ExportCancelled hands control back to
        ' the form without starting a worker.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            ' The QBFC session was opened successfully before the database failed, so it is ended
            ' and closed here before the user is told.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' Progress reporting and cancellation are enabled because OnWork uses both. Handlers go
        ' onto a new worker instance each run, since the previous one was disposed by DisposeBW.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared before RunWorkerAsync, so cancel requests made once the worker runs reach
            ' CancelAsync.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Releases what one export opened, in order: database connection, worker, queued QBFC
    ''' requests, session, then connection. A single Try covers all five calls, so the first call
    ''' that throws leaves the ones after it unrun, and its error is not reported.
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
    ''' Only requests cancellation. OnWork checks CancellationPending once per order, and sets
    ''' IsSyncCancelled so its database writes are skipped. While InitializeBW is still connecting
    ''' this returns at once.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then Exit Sub
        worker.CancelAsync()
    End Sub

    ''' <summary>
    ''' Raised once when OnWork ends, whether it finished, was cancelled or threw. Resources are
    ''' released first in every case. An exception from OnWork, including the one thrown for an
    ''' error status, arrives in e.Error and is shown before the form is told the export was
    ''' cancelled.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' With no error, IsSyncCancelled decides which of the two form callbacks runs; exactly
            ' one of them is called.
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub

    ''' <summary>
    ''' Forwards the worker's percentage and status text to the form. Start.Invoke runs
    ''' ChangeProgressBar on the form's thread and waits for it to finish.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Its signature matches ChangeProgressBar so it can be passed to Invoke with the two progress
    ''' arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(percentage As Integer, curStat As String)

    ''' <summary>
    ''' OnWork sends percentages from 0 to 100. The status text is the string passed as UserState to
    ''' ReportProgress.
    ''' </summary>
    Private Sub ChangeProgressBar(percentage As Integer, curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and proceeds in stages. First it rebuilds ExportResults, and
    ''' LineItemResults when line items are wanted, so their columns match the configured field
    ''' lists. It then sends one sales order query, copies each returned order and line into
    ''' in-memory tables, and cleans the text. Finally it inserts every row and drops the columns
    ''' marked as not included. A cancellation skips the database writes but not the final disposal,
    ''' and any exception ends the worker and surfaces in OnWorkComplete.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' This first report goes out before the schema work and the request, which can both take a
        ' while.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        '// Verify that the ExportResults and LineItemResults tables are synched properly with the Fields and LineItemFields tables.
        Dim cmd1 As New SqlCeCommand
        ' One command object serves every statement in this method; its CommandText is replaced
        ' before each use.
        cmd1.Connection = thread_conn
        Dim dr1 As SqlCeDataReader

        '// Remove Extraneous Columns in ExportResults table.
        cmd1.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Drops every column except RowID, so the table's shape comes only from the Fields rows
        ' added next. Its old rows are deleted below regardless.
        dr1 = cmd1.ExecuteReader
        While dr1.Read
            If dr1(0) IsNot DBNull.Value Then
                If dr1(0).ToString <> "RowID" Then
                    cmd1.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr1(0).ToString
                    cmd1.ExecuteNonQuery()
                End If
            End If
        End While
        dr1.Close()

        '// Add necessary new columns in Export Results table.
        cmd1.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        ' Each Fields row for this record type becomes a column of its stored SQL type. For
        ' example, FieldName Memo with SQLType nvarchar(250) becomes ADD COLUMN Memo
        ' nvarchar(250).
        dr1 = cmd1.ExecuteReader
        While dr1.Read
            If dr1(0) IsNot DBNull.Value Then
                cmd1.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dr1(0).ToString & " " & dr1(1).ToString
                cmd1.ExecuteNonQuery()
            End If
        End While
        dr1.Close()

        '// Delete all existing data in Export Results table.
        cmd1.CommandText = "DELETE From ExportResults"
        ' Rows left from the previous export are removed, so after a run the table holds only this
        ' run's orders.
        cmd1.ExecuteNonQuery()

        ' The line item table is rebuilt the same way, but only when line items were requested;
        ' otherwise it keeps its previous columns and rows.
        If IncludeLineItems = True Then

            '// Remove Extraneous Columns in LineItemResults table.
            cmd1.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                If dr1(0) IsNot DBNull.Value Then
                    If dr1(0).ToString <> "RowID" Then
                        cmd1.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & dr1(0).ToString
                        cmd1.ExecuteNonQuery()
                    End If
                End If
            End While
            dr1.Close()

            '// Add necessary new columns in LineItemResults table.
            cmd1.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            ' Line item columns come from LineItemFields, keyed by RecordType rather than
            ' FieldType.
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                If dr1(0) IsNot DBNull.Value Then
                    cmd1.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & dr1(0).ToString & " " & dr1(1).ToString
                    cmd1.ExecuteNonQuery()
                End If
            End While
            dr1.Close()

            '// Delete all existing data in LineItemResults table.
            cmd1.CommandText = "DELETE From LineItemResults"
            cmd1.ExecuteNonQuery()

        End If

        '// Create Quickbooks Export Query Request                
        Dim salesorderquery As Interop.QBFC10.ISalesOrderQuery = Nothing
        Dim resultSet As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim rs As Interop.QBFC10.IResponseList = Nothing
        Dim response As Interop.QBFC10.IResponse = Nothing
        Dim tempResType As Interop.QBFC10.IResponseType = Nothing
        Dim tempResList As Interop.QBFC10.ISalesOrderRetList = Nothing
        Dim TempRes As Interop.QBFC10.ISalesOrderRet = Nothing
        Dim indexNum As Integer = 0
        Dim RecCount As Integer = 0
        Dim TotRecCount As Integer = 0

        '// Perform Import
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeContinue
        ' Appending only queues the query; nothing is sent until DoRequests. roeContinue, set just
        ' above, tells QBFC to go on after a failed request, but with a single request its status
        ' is simply read from the first response.
        salesorderquery = msgSetRq.AppendSalesOrderQueryRq           '// Sales Order Query

        ' Query options follow. IncludeLinkedTxns is set only when the saved version index is not
        ' 0. Owner ID "0" is added when custom fields are wanted, which requests the data
        ' extensions later read from DataExtRetList. IncludeLineItems decides whether each order's
        ' ORSalesOrderLineRetList is filled.
        If My.Settings.QBVersionIndex <> 0 Then
            salesorderquery.IncludeLinkedTxns.SetValue(False)
        End If

        '// To include Custom Fields
        If IncludeCustomItems = True Then salesorderquery.OwnerIDList.Add("0")

        'Include all line item groups
        If IncludeLineItems = True Then
            salesorderquery.IncludeLineItems.SetValue(True)
        Else
            salesorderquery.IncludeLineItems.SetValue(False)
        End If

        '// Populate Filter Options
        salesorderquery.ORTxnNoAccountQuery.TxnFilterNoAccount.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        ' Both dates go through Date.Parse of their short date string, which drops the time of day
        ' from the picker values so the filter covers whole days. Formatting and parsing both use
        ' the current culture.
        salesorderquery.ORTxnNoAccountQuery.TxnFilterNoAccount.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        '// Establish datatables to contain exported data and line items 
        Dim resultsDS As New System.Data.DataSet
        ' "temp" mirrors ExportResults and "tempLI" mirrors LineItemResults. Rows are collected
        ' here and inserted only after the loop, so a cancelled run inserts none.
        resultsDS.Tables.Add("temp")
        resultsDS.Tables.Add("tempLI")
        Dim resultsDR As System.Data.DataRow = Nothing
        Dim resultsDRLI As System.Data.DataRow = Nothing

        '// Create datatable columns that match the ExportResults table.
        cmd1.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        ' Column names come from the same Fields query used to rebuild ExportResults, so the
        ' DataTable and the database table agree column by column.
        dr1 = cmd1.ExecuteReader
        While dr1.Read
            ' Columns added by name only default to the String type.
            resultsDS.Tables("temp").Columns.Add(dr1(0).ToString)
        End While
        dr1.Close()

        '// Create datatable columns that match the LineItemResults table.
        If IncludeLineItems = True Then
            ' When line items are off, "tempLI" keeps no columns and is never filled or written.
            cmd1.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                resultsDS.Tables("tempLI").Columns.Add(dr1(0).ToString)
            End While
            dr1.Close()
        End If

        '// Initialize and nullify variables utilized in data parsing.
        Dim r_QBID As String = Nothing
        ' The r_ variables hold one order's header values and the t_ variables hold one line's
        ' values. They are reset to empty strings for every order and every line so nothing
        ' carries over.
        Dim r_CreateTime As String = Nothing
        Dim r_LastEditTime As String = Nothing
        Dim r_TxnNum As String = Nothing
        Dim r_Customer As String = Nothing
        Dim r_Class As String = Nothing
        Dim r_Template As String = Nothing
        Dim r_TxnDate As String = Nothing
        Dim r_RefNum As String = Nothing
        Dim r_BillL1 As String = Nothing
        Dim r_BillL2 As String = Nothing
        Dim r_BillL3 As String = Nothing
        Dim r_BillCity As String = Nothing
        Dim r_BillState As String = Nothing
        Dim r_BillZip As String = Nothing
        Dim r_BillCountry As String = Nothing
        Dim r_ShipL1 As String = Nothing
        Dim r_ShipL2 As String = Nothing
        Dim r_ShipL3 As String = Nothing
        Dim r_ShipCity As String = Nothing
        Dim r_ShipState As String = Nothing
        Dim r_ShipZip As String = Nothing
        Dim r_ShipCountry As String = Nothing
        Dim r_PONum As String = Nothing
        Dim r_Terms As String = Nothing
        Dim r_DueDate As String = Nothing
        Dim r_Rep As String = Nothing
        Dim r_FOB As String = Nothing
        Dim r_ShipDate As String = Nothing
        Dim r_ShipMethod As String = Nothing
        Dim r_SubTotal As String = Nothing
        Dim r_SalesTaxItem As String = Nothing
        Dim r_SalesTaxPercent As String = Nothing
        Dim r_SalesTaxTotal As String = Nothing
        Dim r_TotalAmount As String = Nothing
        Dim r_CloseStatus As String = Nothing
        Dim r_InvoiceStatus As String = Nothing
        Dim r_Memo As String = Nothing
        Dim r_CustomMsg As String = Nothing
        Dim r_Print As String = Nothing
        Dim r_Email As String = Nothing
        Dim r_Tax As String = Nothing
        Dim r_Other As String = Nothing
        Dim t_QBID As String = Nothing
        Dim t_ItemType As String = Nothing
        Dim t_LineID As String = Nothing
        Dim t_ItemName As String = Nothing
        Dim t_Desc As String = Nothing
        Dim t_Quant As String = Nothing
        Dim t_UoM As String = Nothing
        Dim t_Rate As String = Nothing
        Dim t_RatePer As String = Nothing
        Dim t_Class As String = Nothing
        Dim t_Amt As String = Nothing
        Dim t_TaxCode As String = Nothing
        Dim t_Invoiced As String = Nothing
        Dim t_Closed As String = Nothing
        Dim t_Custom1 As String = Nothing
        Dim t_Custom2 As String = Nothing
        Dim r_cstm_name As String = Nothing
        Dim r_cstm_value As String = Nothing

        '// Import Scope

        '// Send Request
        resultSet = SessMgr.DoRequests(msgSetRq)

        '// Retrieve Result Response
        rs = resultSet.ResponseList
        ' DoRequests above is the only round trip to QBFC and blocks the worker until the response
        ' arrives. Index 0 is the response to the single query that was appended.
        response = rs.GetAt(0)

        '// Check to see if the result is valid.
        If response.StatusCode = 0 Then

            '// Check to make sure that the returned response isn't empty.
            tempResType = response.Type
            ' Reached only with status 0. A non-zero status with severity "Error" throws below;
            ' any other non-zero status skips the loop, and the tables are then written with no
            ' rows. The type check guards treating Detail as a sales order list.
            If tempResType.GetValue() = Interop.QBFC10.ENResponseType.rtSalesOrderQueryRs Then
                tempResList = response.Detail
                ' TotRecCount holds the last index, not the count. For example, 5 orders give 4,
                ' the loop runs 0 to 4, and the check below amounts to Count > 0.
                TotRecCount = tempResList.Count - 1
                If TotRecCount + 1 > 0 Then

                    '// Initialize and nullify variables utilized in the BackgroundWorker operations.
                    Dim taskPercentage As Double = 0.0
                    Dim currentStatus As String = ""

                    '// Write Data
                    For indexNum = 0 To TotRecCount

                        '// Check to see if the Cancel button has been hit; skip remaining records if such is true.
                        If worker.CancellationPending Then
                            ' After a cancel request every remaining index is skipped with
                            ' Continue For rather than leaving the loop. The flag set here makes
                            ' the finalization skip all inserts.
                            IsSyncCancelled = True
                            Continue For
                        End If

                        '// Write Data Elements
                        '// Computes the percentage of completion of the Export process, and 
                        '// the current progress text shown next to the progress bar.
                        taskPercentage = (indexNum / TotRecCount) * 100
                        currentStatus = "Status: Exporting record # " & (indexNum + 1).ToString & " of " & (TotRecCount + 1).ToString

                        '// Nullify all data retrieval variables.
                        r_QBID = ""
                        r_CreateTime = ""
                        r_LastEditTime = ""
                        r_TxnNum = ""
                        r_Customer = ""
                        r_Class = ""
                        r_Template = ""
                        r_TxnDate = ""
                        r_RefNum = ""
                        r_BillL1 = ""
                        r_BillL2 = ""
                        r_BillL3 = ""
                        r_BillCity = ""
                        r_BillState = ""
                        r_BillZip = ""
                        r_BillCountry = ""
                        r_ShipL1 = ""
                        r_ShipL2 = ""
                        r_ShipL3 = ""
                        r_ShipCity = ""
                        r_ShipState = ""
                        r_ShipZip = ""
                        r_ShipCountry = ""
                        r_PONum = ""
                        r_Terms = ""
                        r_DueDate = ""
                        r_Rep = ""
                        r_FOB = ""
                        r_ShipDate = ""
                        r_ShipMethod = ""
                        r_SubTotal = ""
                        r_SalesTaxItem = ""
                        r_SalesTaxPercent = ""
                        r_SalesTaxTotal = ""
                        r_TotalAmount = ""
                        r_CloseStatus = ""
                        r_InvoiceStatus = ""
                        r_Memo = ""
                        r_CustomMsg = ""
                        r_Print = ""
                        r_Email = ""
                        r_Tax = ""
                        r_Other = ""

                        ' Every QBFC element below is optional. Each is read only when it is not
                        ' Nothing; otherwise its variable keeps the empty string.
                        TempRes = tempResList.GetAt(indexNum)

                        '// Data field: <SalesOrderRet>
                        If TempRes.TxnID Is Nothing = False Then r_QBID = TempRes.TxnID.GetValue
                        ' Dates, times, numbers and flags are converted with CStr, so their text
                        ' follows the current culture.
                        If TempRes.TimeCreated Is Nothing = False Then r_CreateTime = CStr(TempRes.TimeCreated.GetValue)
                        If TempRes.TimeModified Is Nothing = False Then r_LastEditTime = CStr(TempRes.TimeModified.GetValue)
                        If TempRes.TxnNumber Is Nothing = False Then r_TxnNum = CStr(TempRes.TxnNumber.GetValue)
                        ' For references, FullName is checked separately from the reference
                        ' itself, and only FullName is stored.
                        If TempRes.CustomerRef Is Nothing = False Then If TempRes.CustomerRef.FullName Is Nothing = False Then r_Customer = TempRes.CustomerRef.FullName.GetValue
                        If TempRes.ClassRef Is Nothing = False Then If TempRes.ClassRef.FullName Is Nothing = False Then r_Class = TempRes.ClassRef.FullName.GetValue
                        If TempRes.TemplateRef Is Nothing = False Then If TempRes.TemplateRef.FullName Is Nothing = False Then r_Template = TempRes.TemplateRef.FullName.GetValue
                        If TempRes.TxnDate Is Nothing = False Then r_TxnDate = CStr(TempRes.TxnDate.GetValue)
                        If TempRes.RefNumber Is Nothing = False Then r_RefNum = TempRes.RefNumber.GetValue

                        '// Data Fields: <BillAddress>, <ShipAddress>
                        If TempRes.BillAddress Is Nothing = False Then
                            If TempRes.BillAddress.Addr1 Is Nothing = False Then r_BillL1 = TempRes.BillAddress.Addr1.GetValue
                            If TempRes.BillAddress.Addr2 Is Nothing = False Then r_BillL2 = TempRes.BillAddress.Addr2.GetValue
                            If TempRes.BillAddress.Addr3 Is Nothing = False Then r_BillL3 = TempRes.BillAddress.Addr3.GetValue
                            If TempRes.BillAddress.City Is Nothing = False Then r_BillCity = TempRes.BillAddress.City.GetValue
                            If TempRes.BillAddress.State Is Nothing = False Then r_BillState = TempRes.BillAddress.State.GetValue
                            If TempRes.BillAddress.PostalCode Is Nothing = False Then r_BillZip = TempRes.BillAddress.PostalCode.GetValue
                            If TempRes.BillAddress.Country Is Nothing = False Then r_BillCountry = TempRes.BillAddress.Country.GetValue
                        End If
                        If TempRes.ShipAddress Is Nothing = False Then
                            If TempRes.ShipAddress.Addr1 Is Nothing = False Then r_ShipL1 = TempRes.ShipAddress.Addr1.GetValue
                            If TempRes.ShipAddress.Addr2 Is Nothing = False Then r_ShipL2 = TempRes.ShipAddress.Addr2.GetValue
                            If TempRes.ShipAddress.Addr3 Is Nothing = False Then r_ShipL3 = TempRes.ShipAddress.Addr3.GetValue
                            If TempRes.ShipAddress.City Is Nothing = False Then r_ShipCity = TempRes.ShipAddress.City.GetValue
                            If TempRes.ShipAddress.State Is Nothing = False Then r_ShipState = TempRes.ShipAddress.State.GetValue
                            If TempRes.ShipAddress.PostalCode Is Nothing = False Then r_ShipZip = TempRes.ShipAddress.PostalCode.GetValue
                            If TempRes.ShipAddress.Country Is Nothing = False Then r_ShipCountry = TempRes.ShipAddress.Country.GetValue
                        End If

                        '// Data field: <SalesOrderRet>
                        If TempRes.PONumber Is Nothing = False Then r_PONum = TempRes.PONumber.GetValue
                        If TempRes.TermsRef Is Nothing = False Then If TempRes.TermsRef.FullName Is Nothing = False Then r_Terms = TempRes.TermsRef.FullName.GetValue
                        If TempRes.DueDate Is Nothing = False Then r_DueDate = CStr(TempRes.DueDate.GetValue)
                        If TempRes.SalesRepRef Is Nothing = False Then If TempRes.SalesRepRef.FullName Is Nothing = False Then r_Rep = TempRes.SalesRepRef.FullName.GetValue
                        If TempRes.FOB Is Nothing = False Then r_FOB = TempRes.FOB.GetValue
                        If TempRes.ShipDate Is Nothing = False Then r_ShipDate = CStr(TempRes.ShipDate.GetValue)
                        If TempRes.ShipMethodRef Is Nothing = False Then If TempRes.ShipMethodRef.FullName Is Nothing = False Then r_ShipMethod = TempRes.ShipMethodRef.FullName.GetValue
                        ' Amounts and percentages use GetAsString, giving QBFC's own string form
                        ' of the value.
                        If TempRes.Subtotal Is Nothing = False Then r_SubTotal = TempRes.Subtotal.GetAsString
                        If TempRes.ItemSalesTaxRef Is Nothing = False Then If TempRes.ItemSalesTaxRef.FullName Is Nothing = False Then r_SalesTaxItem = TempRes.ItemSalesTaxRef.FullName.GetValue
                        If TempRes.SalesTaxPercentage Is Nothing = False Then r_SalesTaxPercent = TempRes.SalesTaxPercentage.GetAsString
                        If TempRes.SalesTaxTotal Is Nothing = False Then r_SalesTaxTotal = TempRes.SalesTaxTotal.GetAsString
                        If TempRes.TotalAmount Is Nothing = False Then r_TotalAmount = TempRes.TotalAmount.GetAsString
                        If TempRes.IsManuallyClosed Is Nothing = False Then r_CloseStatus = CStr(TempRes.IsManuallyClosed.GetValue)
                        If TempRes.IsFullyInvoiced Is Nothing = False Then r_InvoiceStatus = CStr(TempRes.IsFullyInvoiced.GetValue)
                        If TempRes.Memo Is Nothing = False Then r_Memo = TempRes.Memo.GetValue
                        If TempRes.CustomerMsgRef Is Nothing = False Then If TempRes.CustomerMsgRef.FullName Is Nothing = False Then r_CustomMsg = TempRes.CustomerMsgRef.FullName.GetValue
                        If TempRes.IsToBePrinted Is Nothing = False Then r_Print = CStr(TempRes.IsToBePrinted.GetValue)
                        If TempRes.IsToBeEmailed Is Nothing = False Then r_Email = CStr(TempRes.IsToBeEmailed.GetValue)
                        If TempRes.CustomerSalesTaxCodeRef Is Nothing = False Then If TempRes.CustomerSalesTaxCodeRef.FullName Is Nothing = False Then r_Tax = TempRes.CustomerSalesTaxCodeRef.FullName.GetValue
                        If TempRes.Other Is Nothing = False Then r_Other = TempRes.Other.GetValue

                        '// Write Scope
                        resultsDR = resultsDS.Tables("temp").NewRow
                        ' Each name assigned here must be a column of "temp", and so a row in
                        ' Fields. A missing name makes DataRow.Item throw, which ends the export
                        ' through OnWorkComplete.
                        resultsDR.Item("QuickbooksID") = r_QBID
                        resultsDR.Item("DateCreated") = r_CreateTime
                        resultsDR.Item("LastModified") = r_LastEditTime
                        resultsDR.Item("TxnNumber") = r_TxnNum
                        resultsDR.Item("Customer") = r_Customer
                        resultsDR.Item("Class") = r_Class
                        resultsDR.Item("Template") = r_Template
                        resultsDR.Item("TxnDate") = r_TxnDate
                        resultsDR.Item("ReferenceNumber") = r_RefNum
                        resultsDR.Item("BillAddress_L1") = r_BillL1
                        resultsDR.Item("BillAddress_L2") = r_BillL2
                        resultsDR.Item("BillAddress_L3") = r_BillL3
                        resultsDR.Item("BillAddress_City") = r_BillCity
                        resultsDR.Item("BillAddress_State") = r_BillState
                        resultsDR.Item("BillAddress_ZIP") = r_BillZip
                        resultsDR.Item("BillAddress_Country") = r_BillCountry
                        resultsDR.Item("ShipAddress_L1") = r_ShipL1
                        resultsDR.Item("ShipAddress_L2") = r_ShipL2
                        resultsDR.Item("ShipAddress_L3") = r_ShipL3
                        resultsDR.Item("ShipAddress_City") = r_ShipCity
                        resultsDR.Item("ShipAddress_State") = r_ShipState
                        resultsDR.Item("ShipAddress_ZIP") = r_ShipZip
                        resultsDR.Item("ShipAddress_Country") = r_ShipCountry
                        resultsDR.Item("PO_Number") = r_PONum
                        resultsDR.Item("PymtTerms") = r_Terms
                        resultsDR.Item("DueDate") = r_DueDate
                        resultsDR.Item("SalesRep") = r_Rep
                        resultsDR.Item("FOB") = r_FOB
                        resultsDR.Item("ShipDate") = r_ShipDate
                        resultsDR.Item("ShipMethod") = r_ShipMethod
                        resultsDR.Item("Subtotal") = r_SubTotal
                        resultsDR.Item("SalesTaxItem") = r_SalesTaxItem
                        resultsDR.Item("SalesTaxPercent") = r_SalesTaxPercent
                        resultsDR.Item("SalesTaxTotal") = r_SalesTaxTotal
                        resultsDR.Item("TotalAmount") = r_TotalAmount
                        resultsDR.Item("IsManuallyClosed") = r_CloseStatus
                        resultsDR.Item("IsFullyInvoiced") = r_InvoiceStatus
                        resultsDR.Item("Memo") = r_Memo
                        resultsDR.Item("CustomerMsg") = r_CustomMsg
                        resultsDR.Item("ToBePrinted") = r_Print
                        resultsDR.Item("ToBeEmailed") = r_Email
                        resultsDR.Item("SalesTaxCode") = r_Tax
                        resultsDR.Item("Other") = r_Other

                        '// Write Custom Fields
                        If IncludeCustomItems = True Then
                            ' Custom fields become extra columns named after each data extension.
                            ' A column is created on first sight, both in ExportResults and in
                            ' "temp".
                            If TempRes.DataExtRetList Is Nothing = False Then
                                ' \W matches any character other than a letter, digit or
                                ' underscore. For example, "Ship Via #" becomes "Ship_Via__" and
                                ' then "CSTM_Ship_Via__", which works as a column name.
                                Dim cstmRgx As New Regex("\W", RegexOptions.IgnoreCase)
                                For customIndex = 0 To TempRes.DataExtRetList.Count - 1
                                    r_cstm_name = ""
                                    r_cstm_value = ""
                                    Dim custField As Interop.QBFC10.IDataExtRet = TempRes.DataExtRetList.GetAt(customIndex)
                                    If custField.DataExtName Is Nothing = False Then
                                        r_cstm_name = custField.DataExtName.GetValue
                                        r_cstm_name = cstmRgx.Replace(r_cstm_name, "_")
                                        r_cstm_name = "CSTM_" & r_cstm_name
                                    End If
                                    ' An empty extension value is stored as an empty string.
                                    If custField.DataExtValue Is Nothing = False Then
                                        If custField.DataExtValue.IsEmpty = True Then
                                            r_cstm_value = ""
                                        Else
                                            r_cstm_value = custField.DataExtValue.GetValue
                                        End If
                                    End If
                                    ' A field without a name leaves r_cstm_name empty and is
                                    ' skipped.
                                    If r_cstm_name IsNot Nothing Then
                                        If r_cstm_name <> "" Then
                                            ' A new column is added as nvarchar(250) in both
                                            ' places, so later inserts include it. Rows added
                                            ' before the column existed hold DBNull there; the
                                            ' cleaning loop skips them, and ToString writes them
                                            ' as empty strings.
                                            If resultsDS.Tables("temp").Columns.Contains(r_cstm_name) = False Then
                                                cmd1.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & r_cstm_name & " nvarchar(250)"
                                                cmd1.ExecuteNonQuery()
                                                resultsDS.Tables("temp").Columns.Add(r_cstm_name)
                                                resultsDR.Item(r_cstm_name) = r_cstm_value
                                            Else
                                                resultsDR.Item(r_cstm_name) = r_cstm_value
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' The header row is added only after its custom fields are set.
                        resultsDS.Tables("temp").Rows.Add(resultsDR)

                        '// Line Items
                        If IncludeLineItems = True Then
                            ' One "tempLI" row is written for each entry in the order's line list.
                            If TempRes.ORSalesOrderLineRetList Is Nothing = False Then
                                For loopCount = 0 To TempRes.ORSalesOrderLineRetList.Count - 1

                                    ' Each entry holds either a single line or a line group; the
                                    ' two branches below fill the same t_ variables.
                                    Dim TempLI As Interop.QBFC10.IORSalesOrderLineRet = TempRes.ORSalesOrderLineRetList.GetAt(loopCount)

                                    '// Nullify all existing data retrieval variables.
                                    t_QBID = ""
                                    t_ItemType = ""
                                    t_LineID = ""
                                    t_ItemName = ""
                                    t_Desc = ""
                                    t_Quant = ""
                                    t_UoM = ""
                                    t_Rate = ""
                                    t_RatePer = ""
                                    t_Class = ""
                                    t_Amt = ""
                                    t_TaxCode = ""
                                    t_Invoiced = ""
                                    t_Closed = ""
                                    t_Custom1 = ""
                                    t_Custom2 = ""

                                    '// Data field: <SalesOrderLineRet>
                                    If TempLI.SalesOrderLineRet Is Nothing = False Then
                                        ' ParentQBID takes the order's TxnID so each line can be
                                        ' matched to its order row.
                                        If TempRes.TxnID Is Nothing = False Then t_QBID = TempRes.TxnID.GetValue
                                        t_ItemType = "LineItem"
                                        If TempLI.SalesOrderLineRet.TxnLineID Is Nothing = False Then t_LineID = TempLI.SalesOrderLineRet.TxnLineID.GetValue
                                        If TempLI.SalesOrderLineRet.ItemRef Is Nothing = False Then If TempLI.SalesOrderLineRet.ItemRef.FullName Is Nothing = False Then t_ItemName = TempLI.SalesOrderLineRet.ItemRef.FullName.GetValue
                                        If TempLI.SalesOrderLineRet.Desc Is Nothing = False Then t_Desc = TempLI.SalesOrderLineRet.Desc.GetValue
                                        If TempLI.SalesOrderLineRet.Quantity Is Nothing = False Then t_Quant = CStr(TempLI.SalesOrderLineRet.Quantity.GetValue)
                                        If TempLI.SalesOrderLineRet.UnitOfMeasure Is Nothing = False Then t_UoM = TempLI.SalesOrderLineRet.UnitOfMeasure.GetValue
                                        If TempLI.SalesOrderLineRet.ORRate Is Nothing = False Then If TempLI.SalesOrderLineRet.ORRate.Rate Is Nothing = False Then t_Rate = TempLI.SalesOrderLineRet.ORRate.Rate.GetAsString
                                        If TempLI.SalesOrderLineRet.ORRate Is Nothing = False Then If TempLI.SalesOrderLineRet.ORRate.RatePercent Is Nothing = False Then t_RatePer = TempLI.SalesOrderLineRet.ORRate.RatePercent.GetAsString
                                        If TempLI.SalesOrderLineRet.ClassRef Is Nothing = False Then If TempLI.SalesOrderLineRet.ClassRef.FullName Is Nothing = False Then t_Class = TempLI.SalesOrderLineRet.ClassRef.FullName.GetValue
                                        If TempLI.SalesOrderLineRet.Amount Is Nothing = False Then t_Amt = TempLI.SalesOrderLineRet.Amount.GetAsString
                                        If TempLI.SalesOrderLineRet.SalesTaxCodeRef Is Nothing = False Then If TempLI.SalesOrderLineRet.SalesTaxCodeRef.FullName Is Nothing = False Then t_TaxCode = TempLI.SalesOrderLineRet.SalesTaxCodeRef.FullName.GetValue
                                        If TempLI.SalesOrderLineRet.Invoiced Is Nothing = False Then t_Invoiced = TempLI.SalesOrderLineRet.Invoiced.GetAsString
                                        If TempLI.SalesOrderLineRet.IsManuallyClosed Is Nothing = False Then t_Closed = CStr(TempLI.SalesOrderLineRet.IsManuallyClosed.GetValue)
                                        If TempLI.SalesOrderLineRet.Other1 Is Nothing = False Then t_Custom1 = TempLI.SalesOrderLineRet.Other1.GetValue
                                        If TempLI.SalesOrderLineRet.Other2 Is Nothing = False Then t_Custom2 = TempLI.SalesOrderLineRet.Other2.GetValue

                                    ElseIf TempLI.SalesOrderLineGroupRet Is Nothing = False Then

                                        '// Data field: <SalesOrderLineGroupRet>
                                        If TempRes.TxnID Is Nothing = False Then t_QBID = TempRes.TxnID.GetValue
                                        ' Group entries take their item from ItemGroupRef and
                                        ' their amount from TotalAmount. Fields a group does not
                                        ' carry get the fixed "N/A - Grouped Item" text instead of
                                        ' staying empty. An entry matching neither branch is still
                                        ' written, with every field empty.
                                        t_ItemType = "LineGroup"
                                        If TempLI.SalesOrderLineGroupRet.TxnLineID Is Nothing = False Then t_LineID = TempLI.SalesOrderLineGroupRet.TxnLineID.GetValue
                                        If TempLI.SalesOrderLineGroupRet.ItemGroupRef Is Nothing = False Then If TempLI.SalesOrderLineGroupRet.ItemGroupRef.FullName Is Nothing = False Then t_ItemName = TempLI.SalesOrderLineGroupRet.ItemGroupRef.FullName.GetValue
                                        If TempLI.SalesOrderLineGroupRet.Desc Is Nothing = False Then t_Desc = TempLI.SalesOrderLineGroupRet.Desc.GetValue
                                        If TempLI.SalesOrderLineGroupRet.Quantity Is Nothing = False Then t_Quant = CStr(TempLI.SalesOrderLineGroupRet.Quantity.GetValue)
                                        If TempLI.SalesOrderLineGroupRet.UnitOfMeasure Is Nothing = False Then t_UoM = TempLI.SalesOrderLineGroupRet.UnitOfMeasure.GetValue
                                        t_Rate = "N/A - Grouped Item"
                                        t_RatePer = "N/A - Grouped Item"
                                        t_Class = "N/A - Grouped Item"
                                        If TempLI.SalesOrderLineGroupRet.TotalAmount Is Nothing = False Then t_Amt = TempLI.SalesOrderLineGroupRet.TotalAmount.GetAsString
                                        t_TaxCode = "N/A - Grouped Item"
                                        t_Invoiced = "N/A - Grouped Item"
                                        t_Closed = "N/A - Grouped Item"
                                        t_Custom1 = "N/A - Grouped Item"
                                        t_Custom2 = "N/A - Grouped Item"

                                    End If

                                    '// Write Scope
                                    resultsDRLI = resultsDS.Tables("tempLI").NewRow
                                    ' As with the header row, each name here must be a column from
                                    ' LineItemFields or the assignment throws.
                                    resultsDRLI.Item("ParentQBID") = t_QBID
                                    resultsDRLI.Item("ItemType") = t_ItemType
                                    resultsDRLI.Item("QuickbooksID") = t_LineID
                                    resultsDRLI.Item("ItemName") = t_ItemName
                                    resultsDRLI.Item("Description") = t_Desc
                                    resultsDRLI.Item("Quantity") = t_Quant
                                    resultsDRLI.Item("UnitOfMeasure") = t_UoM
                                    resultsDRLI.Item("Rate") = t_Rate
                                    resultsDRLI.Item("RatePercent") = t_RatePer
                                    resultsDRLI.Item("Class") = t_Class
                                    resultsDRLI.Item("Amount") = t_Amt
                                    resultsDRLI.Item("SalesTaxCode") = t_TaxCode
                                    resultsDRLI.Item("Invoiced") = t_Invoiced
                                    resultsDRLI.Item("IsManuallyClosed") = t_Closed
                                    resultsDRLI.Item("Custom1") = t_Custom1
                                    resultsDRLI.Item("Custom2") = t_Custom2
                                    resultsDS.Tables("tempLI").Rows.Add(resultsDRLI)

                                Next
                            End If
                        End If
                        ' Skipped when only one order came back, because the percentage is then
                        ' 0/0. The Double percentage is converted to the Integer that
                        ' ReportProgress takes.
                        If TotRecCount > 0 Then worker.ReportProgress(taskPercentage, currentStatus)
                    Next

                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' The status message becomes the exception text that OnWorkComplete shows to the user.
            Throw New Exception(response.StatusMessage)
        End If


        ' Everything up to the Else runs only when no cancel request was seen during the loop.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            '// Nullify all temporary data handling variables.
            salesorderquery = Nothing
            resultSet = Nothing
            rs = Nothing
            response = Nothing
            tempResType = Nothing
            tempResList = Nothing
            TempRes = Nothing

            '// Determine number of columns and rows in compiled datasets.
            Dim ColTempDSCount As Integer = resultsDS.Tables("temp").Columns.Count - 1
            ' Column counts are reduced by one because they serve as last-index loop bounds.
            Dim RowTempDSCount As Integer = resultsDS.Tables("temp").Rows.Count
            Dim ColTempDSLICount As Integer = resultsDS.Tables("tempLI").Columns.Count - 1
            Dim RowTempDSLICount As Integer = resultsDS.Tables("tempLI").Rows.Count

            '// Replaces line breaks and tabs with semicolons and strips commas, apostrophes and pipes.
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            ' In each non-null cell, line breaks and tabs become semicolons, and commas,
            ' apostrophes and pipes are removed. For example, "12 Main St," followed by CRLF and
            ' "Suite 4" becomes "12 Main St;;Suite 4". Removing apostrophes keeps a value from
            ' closing the single quotes that wrap it in the INSERT below.
            For Each temprow As System.Data.DataRow In resultsDS.Tables("temp").Rows
                For CellNum = 0 To ColTempDSCount
                    If temprow(CellNum) IsNot DBNull.Value Then
                        temprow(CellNum) = rgx.Replace(temprow(CellNum), ";")
                        temprow(CellNum) = Replace(temprow(CellNum).ToString, ",", "")
                        temprow(CellNum) = Replace(temprow(CellNum).ToString, "'", "")
                        temprow(CellNum) = Replace(temprow(CellNum).ToString, "|", "")
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each temprow As System.Data.DataRow In resultsDS.Tables("tempLI").Rows
                    For CellNum = 0 To ColTempDSLICount
                        If temprow(CellNum) IsNot DBNull.Value Then
                            temprow(CellNum) = rgx.Replace(temprow(CellNum), ";")
                            temprow(CellNum) = Replace(temprow(CellNum).ToString, ",", "")
                            temprow(CellNum) = Replace(temprow(CellNum).ToString, "'", "")
                            temprow(CellNum) = Replace(temprow(CellNum).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            '// Establish variables for updating ExportResults table.
            Dim fieldList As String = ""
            ' The field list follows the DataTable's column order, and each value list walks the
            ' same columns in the same order, so names and values line up. A trailing comma is
            ' trimmed from each list.
            Dim sb As New System.Text.StringBuilder()
            For Each column As System.Data.DataColumn In resultsDS.Tables("temp").Columns
                sb.Append(column.ColumnName.ToString & ",")
            Next
            fieldList = sb.ToString().TrimEnd(",")
            Dim valueList As String = ""

            '// Perform update of ExportResults table of local database.
            For Each temprow As System.Data.DataRow In resultsDS.Tables("temp").Rows

                ' One INSERT is issued per order row, with every value sent as quoted text.
                valueList = ""
                Dim sbValue As New System.Text.StringBuilder()
                For Each column As System.Data.DataColumn In resultsDS.Tables("temp").Columns
                    sbValue.Append("'" & temprow(column.ColumnName).ToString & "',")
                Next
                valueList = sbValue.ToString().TrimEnd(",")
                cmd1.CommandText = "INSERT INTO ExportResults (" & fieldList & ") VALUES (" & valueList & ")"
                cmd1.ExecuteNonQuery()

            Next

            '// Establish variables for updating LineItemResults table.
            If IncludeLineItems = True Then
                ' Line item rows are written the same way, using their own column list from
                ' "tempLI".
                Dim fieldListLI As String = ""
                Dim sbLI As New System.Text.StringBuilder()
                For Each column As System.Data.DataColumn In resultsDS.Tables("tempLI").Columns
                    sbLI.Append(column.ColumnName.ToString & ",")
                Next
                fieldListLI = sbLI.ToString().TrimEnd(",")
                Dim valueListLI As String = ""

                '// Perform update of LineItemResults table of local database.
                For Each temprow As System.Data.DataRow In resultsDS.Tables("tempLI").Rows

                    valueListLI = ""
                    Dim sbValueLI As New System.Text.StringBuilder()
                    For Each column As System.Data.DataColumn In resultsDS.Tables("tempLI").Columns
                        sbValueLI.Append("'" & temprow(column.ColumnName).ToString & "',")
                    Next
                    valueListLI = sbValueLI.ToString().TrimEnd(",")
                    cmd1.CommandText = "INSERT INTO LineItemResults (" & fieldListLI & ") VALUES (" & valueListLI & ")"
                    cmd1.ExecuteNonQuery()

                Next
            End If

            '// Remove all columns marked as unincluded in the settings from the ExportResults table.
            cmd1.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ' Every field was created so that each column could be filled; those with IsIncluded
            ' 'False' are dropped only now, after the rows are in. That leaves ExportResults with
            ' the included fields, RowID and any CSTM_ columns, while LineItemResults keeps all
            ' its columns.
            dr1 = cmd1.ExecuteReader
            While dr1.Read
                If dr1(0) IsNot DBNull.Value Then
                    cmd1.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr1(0).ToString
                    cmd1.ExecuteNonQuery()
                End If
            End While
            dr1.Close()

            ' Reported before OnWork returns; the disconnect itself happens in DisposeBW, called
            ' from OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' On cancellation no rows are inserted, but ExportResults was already emptied and
            ' rebuilt at the start of this method.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Runs on both the finished and the cancelled path; the reader was already closed after
        ' its last use.
        cmd1.Dispose()
        dr1.Dispose()
        resultsDS.Tables.Clear()
        resultsDS.Dispose()
    End Sub

End Module
