Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports Interop.QBFC10
Imports System.Text.RegularExpressions

Module ModOtherChecks

    '=============================================================================================='
    '                                                                                              '
    '        INITIALIZATION OF GLOBAL VARIABLES AND OBJECTS                                        '
    '                                                                                              '
    '=============================================================================================='

    'Setup a threaded connection to the SDF file so as not to interfere with our main connection.'
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_SDF_PASSWORD")

    'Create a background worker to handle the intensive processes required by the export.  This is done apart from the main thread of execution
    'so as not to make the GUI unresponsive during a potentially long, involved process.
    Private worker As BackgroundWorker
    'Create a "SessionManager" object (part of the Quickbooks SDK).
    Private SessMgr As New QBSessionManager
    'The msgSetRq object is part of the Quickbooks SDK '
    Private msgSetRq As IMsgSetRequest = Nothing
    'During initialization, the system will be locked down against additional initialization sequences until the first is completed or terminated.
    Private isInitializing As Boolean = False

    'Declare some additional variables needed for proper execution.'
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' This value selects the rows used from Fields and LineItemFields and is concatenated into
    ''' those queries.
    ''' </summary>
    Private FieldType As String = "Other Checks"
    Private rgxPattern As String = "[\n\r\t\v]"

    '=============================================================================================='
    '                                                                                              '
    '                                    SUBROUTINES HERE                                          '
    '                                                                                              '
    '=============================================================================================='

    Public Sub InitializeBW()

        'Begin initialization, lock the system down.'
        isInitializing = True

        'Start by resetting key BOOLEAN variables to their initialized (false) status.  This handles the state change
        'that takes place when we run back to this section if an export process is successfully completed and the user returns
        'to this section.
        isQBConFailure = False
        ' Module state persists between exports, so every flag must start false before each run.
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False

        'Reset the IncludeLineItems and IncludeCustomItems Booleans to their initialized (false) status.'
        IncludeLineItems = False
        IncludeCustomItems = False

        'Set the Start and End date objects to the Value property of their respective date picker controls on the Start form.'
        StartDate = Start.DTP_Start.Value
        ' The dates and options are read here, before the worker starts, so OnWork never touches
        ' Start's controls from the worker thread.
        EndDate = Start.DTP_End.Value

        'Set up the IncludeLineItems Boolean according to the selection (or lack thereof) made on the Start form.
        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        'Set up the IncludeCustomItems Boolean according to the selection (or lack thereof) made on the Start form.
        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        'Declare variables required to properly create the msgSetRq object.  The msgSetRq object is part of the Quickbooks SDK
        'and connects to QB via this object.
        Dim appName As String
        Dim countryVersion As String = ""
        appName = My.Settings.QBAppName
        Dim qbXMLMajorVer As String = My.Settings.QBRelease
        Dim qbXMLMinorVer As Short = My.Settings.QBImplementation

        'Begin handling the connection to Quickbooks.'
        Try

            'Create the msgSetRq object.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbXMLMajorVer, qbXMLMinorVer, 0)

            'Open the connection to Quickbooks via our session manager and provide our application name.
            'The empty double-quotes in the first parameter indicate that we wish to use the company file
            'in the current, or active Quickbooks window.  You can use the form, "C:\\MyCompanyFile.qbw" to specify 
            'the exact path name for the company file you want to use if it isn't already open in QB.
            SessMgr.OpenConnection("", appName.ToString)

            'Initiate a session with Quickbooks and indicate that we accept either single-user or multi-user mode.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)

        Catch e As Exception

            'This handles any connection errors (usually caused by QB being inaccessible due to shutdown
            'or being in the process of starting up). 
            conFailMsg = e.Message.ToString
            'Change our Boolean.'
            isQBConFailure = True

            'So that the start form knows to reset connection status.
            My.Settings.QBConOK = False
            ' Persisting QBConOK = False tells the Start form to reset its connection status the
            ' next time it loads.
            My.Settings.Save()

            'Cleanly close any connections. '
            Try
                ' The session may never have begun, so these calls can throw; the empty Catches
                ' ignore that.
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try

        End Try

        ' The SDF is opened only after Quickbooks succeeds, so at most one of the two failure
        ' messages below is ever shown.
        If Not isQBConFailure = True Then

            'Open the SDF connection only if the preceding connection operations completed successfully.'
            Try
                thread_conn.Open()

            Catch e As Exception
                conFailMsg = e.Message.ToString
                isSQLConFailure = True
            End Try

        End If

        'Handles situations where the connection to Quickbooks hasn't been properly established.'
        If isQBConFailure = True Then

            'Reset the isInitializing Boolean value.'
            isInitializing = False
            ' After either failure the worker is never created, and control goes back to Start
            ' through ExportCancelled.
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()

        End If

        'Handles situations where there is a corruption or access problem with the SDF data file.  Instruct the user
        'to reinstall the program to refresh the SDF.  THIS IS IMPORTANT.
        If isSQLConFailure = True Then

            'Reset the isInitializing Boolean value.'
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()

        End If


        'Only proceed past this point if all prerequisites (Quickbooks connection and SQL connection) have been met.'
        If Not isQBConFailure = True And Not isSQLConFailure = True Then

            'Initialization of the background worker object and its required properties.'
            worker = New BackgroundWorker() With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}

            'Define some subroutines to run when we launch the background worker (BW).'
            AddHandler worker.DoWork, AddressOf OnWork
            ' A new worker is created for each run, so these handlers are attached once per
            ' worker.
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            'Go ahead and make changes to the GUI based on what state we find after making the connection to Quickbooks.
            isInitializing = False

            'Then, run the BW.  This starts the BW and moves execution to OnWork subroutine.'
            worker.RunWorkerAsync()

        End If

    End Sub

    ''' <summary>
    ''' Every step shares one Try, so an exception stops all later steps without notice. thread_conn
    ''' and SessMgr are module-level and get reopened by the next InitializeBW.
    ''' </summary>
    Private Sub DisposeBW()

        'Watch for errors during disposal.  These do not need to be reported to the user, but it is important to handle them
        'anyway so we can have a trap in place.'
        Try

            'Clean up the SDF connection object'
            thread_conn.Close()

            'Dispose of the BW object
            worker.Dispose()

            'Clean up the Quickbooks queue
            msgSetRq.ClearRequests()

            'End the Quickbooks session that we manufactured.'
            SessMgr.EndSession()

            'Close the connection to Quickbooks'
            SessMgr.CloseConnection()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' While isInitializing is True, the worker for this run does not exist yet, so the cancel
    ''' request is ignored. Otherwise cancellation is cooperative and takes effect at the next
    ''' record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
        Else
            worker.CancelAsync()
        End If
    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' When OnWork throws, cleanup still runs, the message is shown and ExportCancelled is
        ' called on Start.
        If e.Error IsNot Nothing Then
            'Handle possible errors in the background thread here'
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            'General cleanup here.'
            DisposeBW()
            ' IsSyncCancelled is set only inside the record loop. A cancel that arrives after the
            ' last record, or when no records came back, still ends in ExportComplete.
            If IsSyncCancelled = False Then
                'Enables the OpenLastExportFolder button, which would otherwise be disabled until the export process has been successfully completed.'
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    Private Sub OnProgressChanged(sender As Object, e As ProgressChangedEventArgs)

        ' Invoke blocks the caller until the progress bar and label have been updated on Start's
        ' thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' percentage must stay within the progress bar's range. OnWork only sends 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        'Update the GUI to reflect progress'
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' OnWork runs on the worker thread and uses thread_conn, which InitializeBW opened, and the
    ''' session SessMgr began.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        'The Quickbooks Query (Request)'
        '==========================================='
        'Indicate in the GUI that we are communicating with Quickbooks.'
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        '=========================================================='
        '             DECLARE VARIABLES HERE.                    '
        '=========================================================='
        'Create a new SQL worker object for the purpose of manipulating the Quickbooks export table.'
        Dim cmd As New System.Data.SqlServerCe.SqlCeCommand

        'Tell the SQL worker that its connection string will come from the thread_conn object we created earlier.  Basically,
        'thread_conn is a new instance of the SDF database, connected separately from the main database.  We'll use thread_conn to
        'get the column structure of the ExportTable so we know how to configure the new DataSet object (tempDS) to hold 
        'resulting Quickbooks data which will be presented to the Funnel for processing'
        cmd.Connection = thread_conn

        'Get the table structure for Exports'
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        'Declare required variables, set their default values (some are types that don't require this step) and define whether they are local or global.'
        '==========================================='
        'The response object from Quickbooks'
        Dim response As IResponse = Nothing
        'The query object.'
        Dim myQuery As ICheckQuery = Nothing
        'The message set response returned by Quickbooks'
        Dim msgSetRs As IMsgSetResponse = Nothing
        'Object to hold the actual query response from Quickbooks'
        Dim responseList As IResponseList = Nothing
        'Object designed to handle this version of the response from Quickbooks.'
        Dim rs As IResponseType = Nothing
        'Object to hold the discrete data responses from Quickbooks'
        Dim checkRetList As ICheckRetList = Nothing
        Dim CheckRet As ICheckRet = Nothing
        'Counter variable used to indicate which in a string of responses we are dealing with.'
        Dim i As Integer = 0
        'Response count variable
        Dim responseCount As Integer = 0
        'Reader for SQL data.'
        Dim dr As SqlCeDataReader

        ' CLEARING OUT THE SDF IN PREPARATION FOR SAVING RESULTS'
        '------------------------------------------------------------------'
        dr = cmd.ExecuteReader

        ' Every column except RowID is dropped. The table is then rebuilt from the Fields rows, so
        ' RowID is the only column that survives between exports.
        While dr.Read
            If Not dr(0) Is DBNull.Value Then
                If Not dr(0).ToString = "RowID" Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End If
        End While

        'Query the database to get a list of field names and datatypes that we need to add to the ExportResults table in the SDF.'
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        dr.Close()
        dr = cmd.ExecuteReader

        While dr.Read
            If Not dr(0) Is DBNull.Value Then
                ' The field names and SQL types are concatenated straight into the DDL. Each
                ' Fields row must therefore hold a valid SQL Server Compact column name and type.
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dr(0).ToString & " " & dr(1).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

        'Delete all data from the ExportResults table in the SDF.'
        cmd.CommandText = "DELETE From ExportResults"
        ' Dropping columns does not remove rows, so the old RowID-only rows are deleted here.
        cmd.ExecuteNonQuery()

        'Only clear and rebuild Line Item data tables if the appropriate option is selected.'
        If IncludeLineItems = True Then

            'Get the table structure for Line Items'
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            dr.Close()
            dr = cmd.ExecuteReader

            While dr.Read
                If Not dr(0) Is DBNull.Value Then
                    If Not dr(0).ToString = "RowID" Then
                        cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & dr(0).ToString
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            'Now retrieve a list of fields that will be returned by the export process for this object's line items.
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            dr.Close()
            dr = cmd.ExecuteReader

            While dr.Read
                If Not dr(0) Is DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & dr(0).ToString & " " & dr(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            'Delete all data from the LineItemResults table in the SDF.'
            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()

        End If

        'Queries are made up in two parts:  the request generator (msgSetRq); and the query object (myQuery)'
        'The request generator *may* contain multiple query objects during the request phase.  However, for
        'purpose of response, it will return a response list.  The response list returns results in order for
        'each query object it contains.  Therefore - for example - if you built a request with with two query 
        'objects, you would get results first for the (0) or first query object, then a second set of results
        'for the (1) or second query object, etc.
        'Note - the root command (here) uses AppendxxxQueryRq syntax (in this case, AppendCheckQueryRq) to create a new version of the query.
        'msgSetRq is the base Quickbooks object inherited from the Quickbooks SDK.

        'Define query attributes here'
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        'Instantiate the check query object from the request generator.
        myQuery = msgSetRq.AppendCheckQueryRq

        'roeContinue means that processing will continue if Quickbooks reports an error on a request.

        'Do not include linked transactions for this Quickbooks version.
        If My.Settings.QBVersionIndex = 5 Then
            ' IncludeLinkedTxns is set only for QBVersionIndex 5. For every other index the
            ' request leaves it unset.
            myQuery.IncludeLinkedTxns.SetValue(False)
        End If

        'The following switch turns on the option to retrieve custom fields.'
        Select Case IncludeCustomItems

            ' With IncludeCustomItems False, no owner ID is added, and DataExtRetList is not read
            ' further down.
            Case True

                'This line fires the Quickbooks option which includes both Company-specific (customer) field results, as well as User-defined
                'fields (UDF fields) in the query.'
                myQuery.OwnerIDList.Add("0")

        End Select

        'Return line items with query results only if the appropriate option is selected.
        If IncludeLineItems = True Then
            myQuery.IncludeLineItems.SetValue(True)
        Else
            myQuery.IncludeLineItems.SetValue(False)
        End If

        'Set the query object's start and end date for the request'
        myQuery.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue( _
                Date.Parse(StartDate.ToShortDateString))
        ' Both dates make a round trip through the current culture's short date format. This drops
        ' the time of day, so a picker value of 3/14 at 14:30 is sent as 3/14 at midnight.
        myQuery.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue( _
                Date.Parse(EndDate.ToShortDateString))


        '=========================================================='
        '   SET UP DATATABLES AND OTHER OBJECTS TO HOLD OUR DATA   '
        '=========================================================='
        Dim tempDS As New System.Data.DataSet
        'One table to hold main DataSet.'
        tempDS.Tables.Add("temp")
        'And Another to hold returned line item data.'
        tempDS.Tables.Add("tempLI")

        Dim row As System.Data.DataRow = Nothing
        Dim rowLI As System.Data.DataRow = Nothing

        '=========================================================='
        '     Adding Fields (or columns) to the temporary DataSet  '
        '=========================================================='
        'Request from the SDF table "Fields" a list of all possible fields that we want to return from Quickbooks.
        'The SDF field holds these data columns to facilitate ease of modification.
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"

        ' The DataSet columns come from the Fields rows for FieldType. Every name assigned in the
        ' row block below, QuickbooksID through ToBePrinted, must be among them, or that
        ' assignment throws and the export ends with an error.
        dr.Close()
        dr = cmd.ExecuteReader

        'Grab the returned fields (columns) and create similarly named columns in the header DataTable.
        While dr.Read
            'Add the column to the temporary DataSet'
            tempDS.Tables("temp").Columns.Add(dr(0).ToString)
        End While

        'Only add columns if the appropriate Line Items option is selected by the user.'
        If IncludeLineItems = True Then
            ' Likewise, the LineItemFields rows must include every column the line item rows
            ' assign: ParentQBID, ItemType, QuickbooksID, ItemName, Description, Quantity,
            ' UnitOfMeasure, ItemCost, TotalAmount, Customer, Class and BillableStatus.
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"

            dr.Close()
            dr = cmd.ExecuteReader

            'Grab the returned fields (columns) and create similarly named columns in the line item DataTable.'
            While dr.Read
                'Add the column to the temporary DataSet'
                tempDS.Tables("tempLI").Columns.Add(dr(0).ToString)
            End While
        End If

        '=============================================================================================='
        '                                                                                              '
        '                       HERE WE CREATE THE DECLARED VARIABLES FOR OUR DATA.                     '
        '                                                                                              '
        '=============================================================================================='

        'Clear all values of string type.'
        'This extends to data objects discovered in the custom fields.'
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim Account As String = Nothing
        Dim QBID As String = Nothing
        Dim TxnLineID As String = Nothing
        Dim Payee As String = Nothing
        Dim Memo As String = Nothing
        Dim RefNumber As String = Nothing
        Dim TxnDate As String = Nothing
        Dim Amount As String = Nothing
        Dim PayeeAddr_L1 As String = Nothing
        Dim PayeeAddr_L2 As String = Nothing
        Dim PayeeAddr_L3 As String = Nothing
        Dim PayeeAddr_City As String = Nothing
        Dim PayeeAddr_State As String = Nothing
        Dim PayeeAddr_ZIP As String = Nothing
        Dim PayeeAddr_Country As String = Nothing
        Dim ToBePrinted As String = Nothing
        Dim TxnNumber As String = Nothing
        Dim CustomField As String = Nothing
        Dim CustomFieldValue As String = Nothing

        'LINE ITEM VARIABLES'
        Dim ParentQBID As String = Nothing
        Dim ItemType As String = Nothing
        Dim ItemName As String = Nothing
        Dim ItemDesc As String = Nothing
        Dim ItemQty As String = Nothing
        Dim ItemUoM As String = Nothing
        Dim ItemCost As String = Nothing
        Dim TotalAmount As String = Nothing
        Dim Customer As String = Nothing
        Dim [Class] As String = Nothing
        Dim Billable As String = Nothing

        'Send the request and get the response from QuickBooks.'
        '======================================================'
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        ' Only one query was appended to msgSetRq, so the response list holds a single entry at
        ' index 0.
        responseList = msgSetRs.ResponseList

        'Retrieve the response information object from Quickbooks
        response = responseList.GetAt(0)

        ' An error status ends the export with its message. Any other non-zero status skips the
        ' record loop entirely. The finalize step still runs, leaving the result tables empty, and
        ' the export completes as if it had succeeded.
        If response.StatusCode = 0 Then

            'Retrieve the object type we're dealing with.'
            rs = response.Type

            'Make sure this is the response to our check query before reading its details.
            If rs.GetValue = ENResponseType.rtCheckQueryRs Then

                checkRetList = response.Detail

                'Index of the last record in the response list.
                responseCount = checkRetList.Count - 1

                'Make sure we have some records
                If responseCount + 1 > 0 Then

                    Dim localprogress As Double = 0
                    Dim statusMessageProgress As String = ""

                    i = 0
                    ' The loop bound is inclusive because responseCount is the last index, not the
                    ' count.
                    Do While (i <= responseCount)
                        'Check for cancellation requested by the user during the export.'
                        If Not (worker.CancellationPending = True) Then


                            ' Progress is the share of the last index reached. For example, with 5
                            ' checks responseCount is 4, so i = 2 gives 2 / 4 * 100 = 50, and the
                            ' last record gives 100. With a single check both operands are 0, so
                            ' the result is not a number, and the report further down is skipped
                            ' for that case.
                            localprogress = i / responseCount * 100
                            statusMessageProgress = "Status: Exporting record # " + (i + 1).ToString + " of " + (responseCount + 1).ToString
                            'Reset these strings at the beginning of each iteration
                            TimeCreated = ""
                            TimeModified = ""
                            Account = ""
                            TxnNumber = ""
                            Payee = ""
                            PayeeAddr_City = ""
                            PayeeAddr_Country = ""
                            PayeeAddr_L1 = ""
                            PayeeAddr_L2 = ""
                            PayeeAddr_L3 = ""
                            PayeeAddr_State = ""
                            PayeeAddr_ZIP = ""
                            QBID = ""
                            RefNumber = ""
                            Memo = ""
                            TxnDate = ""
                            Amount = ""
                            ToBePrinted = ""


                            ' Any field this record lacks keeps the empty string set above, so a
                            ' value from the previous check never carries over.
                            CheckRet = checkRetList.GetAt(i)

                            If Not CheckRet.TxnID Is Nothing Then
                                QBID = CheckRet.TxnID.GetValue
                            End If

                            If Not CheckRet.TimeCreated Is Nothing Then
                                ' The SDK date and Boolean values are converted implicitly to
                                ' strings here and for TxnDate and IsToBePrinted. Their format
                                ' therefore follows the current culture, for example "True" or
                                ' "False" for ToBePrinted.
                                TimeCreated = CheckRet.TimeCreated.GetValue
                            End If

                            If Not CheckRet.TimeModified Is Nothing Then
                                TimeModified = CheckRet.TimeModified.GetValue
                            End If

                            If Not CheckRet.TxnNumber Is Nothing Then
                                TxnNumber = CheckRet.TxnNumber.GetValue
                            End If

                            If Not CheckRet.AccountRef Is Nothing Then
                                If Not CheckRet.AccountRef.FullName Is Nothing Then
                                    Account = CheckRet.AccountRef.FullName.GetValue
                                End If
                            End If

                            If Not CheckRet.PayeeEntityRef Is Nothing Then
                                If Not CheckRet.PayeeEntityRef.FullName Is Nothing Then
                                    Payee = CheckRet.PayeeEntityRef.FullName.GetValue
                                End If
                            End If

                            If Not CheckRet.RefNumber Is Nothing Then
                                RefNumber = CheckRet.RefNumber.GetValue
                            End If

                            If Not CheckRet.TxnDate Is Nothing Then
                                TxnDate = CheckRet.TxnDate.GetValue
                            End If

                            If Not CheckRet.Amount Is Nothing Then
                                Amount = CheckRet.Amount.GetAsString
                            End If

                            If Not CheckRet.Memo Is Nothing Then
                                Memo = CheckRet.Memo.GetValue
                            End If

                            If Not CheckRet.Address Is Nothing Then

                                If Not CheckRet.Address.Addr1 Is Nothing Then
                                    PayeeAddr_L1 = CheckRet.Address.Addr1.GetValue
                                End If

                                If Not CheckRet.Address.Addr2 Is Nothing Then
                                    PayeeAddr_L2 = CheckRet.Address.Addr2.GetValue
                                End If

                                If Not CheckRet.Address.Addr3 Is Nothing Then
                                    PayeeAddr_L3 = CheckRet.Address.Addr3.GetValue
                                End If

                                If Not CheckRet.Address.City Is Nothing Then
                                    PayeeAddr_City = CheckRet.Address.City.GetValue
                                End If

                                If Not CheckRet.Address.State Is Nothing Then
                                    PayeeAddr_State = CheckRet.Address.State.GetValue
                                End If

                                If Not CheckRet.Address.PostalCode Is Nothing Then
                                    PayeeAddr_ZIP = CheckRet.Address.PostalCode.GetValue
                                End If

                                If Not CheckRet.Address.Country Is Nothing Then
                                    PayeeAddr_Country = CheckRet.Address.Country.GetValue
                                End If
                            End If

                            If Not CheckRet.IsToBePrinted Is Nothing Then
                                ' ToBePrinted receives the Boolean converted to text.
                                ToBePrinted = CheckRet.IsToBePrinted.GetValue
                            End If

                            'Create a new row and assign its column values.'
                            row = tempDS.Tables("temp").NewRow
                            row("QuickbooksID") = QBID
                            row("DateCreated") = TimeCreated
                            row("LastModified") = TimeModified
                            row("TxnNumber") = TxnNumber
                            row("Account") = Account
                            row("Payee") = Payee
                            row("ReferenceNumber") = RefNumber
                            row("TxnDate") = TxnDate
                            row("Amount") = Amount
                            row("Memo") = Memo
                            row("PayeeAddress_L1") = PayeeAddr_L1
                            row("PayeeAddress_L2") = PayeeAddr_L2
                            row("PayeeAddress_L3") = PayeeAddr_L3
                            row("PayeeAddress_City") = PayeeAddr_City
                            row("PayeeAddress_State") = PayeeAddr_State
                            row("PayeeAddress_ZIP") = PayeeAddr_ZIP
                            row("PayeeAddress_Country") = PayeeAddr_Country
                            row("ToBePrinted") = ToBePrinted


                            'Include Custom Data '
                            'Checking our Boolean to ascertain if we need to retrieve CustomList data in our request.'
                            If IncludeCustomItems = True Then

                                If Not CheckRet.DataExtRetList Is Nothing Then
                                    'Exclude all but Alphanumeric characters from custom data field names'
                                    Dim rgx As New Regex("\W", RegexOptions.IgnoreCase)

                                    Dim u As Integer = 0
                                    For u = 0 To CheckRet.DataExtRetList.Count - 1
                                        CustomField = ""
                                        CustomFieldValue = ""
                                        Dim DataExtRet As IDataExtRet = CheckRet.DataExtRetList.GetAt(u)
                                        If Not DataExtRet.DataExtName Is Nothing Then
                                            ' Every character outside letters, digits and
                                            ' underscore becomes an underscore, and the prefix is
                                            ' added. For example, "Ship Date #" becomes
                                            ' "CSTM_Ship_Date__". Two names that differ only in
                                            ' such characters, like "A-B" and "A B", map to the
                                            ' same column, and the later value overwrites the
                                            ' earlier one in the row.
                                            CustomField = DataExtRet.DataExtName.GetValue
                                            'Replace any instance of non-alphanumeric characters in CustomField
                                            '(the title of that custom field discovered in the CustomDataList within Quickbooks)
                                            'with an underscore.
                                            CustomField = rgx.Replace(CustomField, "_")
                                            'Add the prefix "CSTM_" to every custom column so we preserve all variants of same
                                            'sounding fields in Quickbooks
                                            CustomField = "CSTM_" & CustomField
                                        End If
                                        If Not DataExtRet.DataExtValue Is Nothing Then
                                            ' An empty value and an absent value both end up as an
                                            ' empty string.
                                            If DataExtRet.DataExtValue.IsEmpty Then
                                                CustomFieldValue = ""
                                            Else
                                                CustomFieldValue = DataExtRet.DataExtValue.GetValue
                                            End If
                                        End If

                                        ' If DataExtName is absent, CustomField stays empty and
                                        ' the value is discarded.
                                        If Not CustomField Is Nothing Then
                                            If Not CustomField = "" Then
                                                'Check to see whether column exists in destination SDF before updating.
                                                'Since Users can add custom fields anytime and situations may arise where
                                                'we don't get our weekly/monthly SDF column update prior to the new custom
                                                'field having its first export event. Instead of a hard stop error in those situations,
                                                'we want to dynamically add columns to the SDF without the end user having to understand
                                                'how that works.

                                                If Not tempDS.Tables("temp").Columns.Contains(CustomField) Then
                                                    ' A custom field never seen before is added both to
                                                    ' the SDF table and to the DataSet. Later checks
                                                    ' carrying the same field then take the Else branch.
                                                    ' Columns created here are always nvarchar(250),
                                                    ' whatever the field holds.
                                                    cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomField & " nvarchar(250)"
                                                    cmd.ExecuteNonQuery()
                                                    'If column doesn't exist, add it to the tempDS.Tables("temp") DataTable object as well.
                                                    tempDS.Tables("temp").Columns.Add(CustomField)
                                                    'Set the value in the newly added column.
                                                    row(CustomField) = CustomFieldValue
                                                Else
                                                    'Add the value from CustomFieldValue to the
                                                    'column represented by the value stored in CustomField which was discovered at runtime and differs
                                                    'from company to company based upon the labels they've attached to various custom fields.
                                                    row(CustomField) = CustomFieldValue
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            ' The row is added only after its custom columns are filled, so any
                            ' columns created above already exist on the table.
                            tempDS.Tables("temp").Rows.Add(row)

                            If IncludeLineItems = True Then

                                'Now populate the LineItem DataTable if appropriate
                                If Not CheckRet.ORItemLineRetList Is Nothing Then
                                    For ix = 0 To CheckRet.ORItemLineRetList.Count - 1
                                        Dim ItemLn As IORItemLineRet = CheckRet.ORItemLineRetList.GetAt(ix)

                                        'Reset These'
                                        ParentQBID = ""
                                        ItemType = ""
                                        TxnLineID = ""
                                        ItemName = ""
                                        ItemDesc = ""
                                        ItemQty = ""
                                        ItemUoM = ""
                                        ItemCost = ""
                                        TotalAmount = ""
                                        Customer = ""
                                        [Class] = ""
                                        Billable = ""

                                        ' Each entry carries either an item line or a group line.
                                        ' If it carries neither, a line item row of empty strings
                                        ' is still added below.
                                        If Not ItemLn.ItemLineRet Is Nothing Then

                                            'Set Values
                                            If Not CheckRet.TxnID Is Nothing Then
                                                ParentQBID = CheckRet.TxnID.GetValue
                                            End If
                                            ItemType = "LineItem"
                                            If Not ItemLn.ItemLineRet.TxnLineID Is Nothing Then
                                                TxnLineID = ItemLn.ItemLineRet.TxnLineID.GetValue
                                            End If
                                            If Not ItemLn.ItemLineRet.ItemRef Is Nothing Then
                                                If Not ItemLn.ItemLineRet.ItemRef.FullName Is Nothing Then
                                                    ItemName = ItemLn.ItemLineRet.ItemRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.ItemLineRet.Desc Is Nothing Then
                                                ItemDesc = ItemLn.ItemLineRet.Desc.GetValue
                                            End If
                                            If Not ItemLn.ItemLineRet.Quantity Is Nothing Then
                                                ItemQty = ItemLn.ItemLineRet.Quantity.GetAsString
                                            End If
                                            If Not ItemLn.ItemLineRet.UnitOfMeasure Is Nothing Then
                                                ItemUoM = ItemLn.ItemLineRet.UnitOfMeasure.GetValue
                                            End If
                                            If Not ItemLn.ItemLineRet.Cost Is Nothing Then
                                                ItemCost = ItemLn.ItemLineRet.Cost.GetAsString
                                            End If
                                            If Not ItemLn.ItemLineRet.Amount Is Nothing Then
                                                TotalAmount = ItemLn.ItemLineRet.Amount.GetAsString
                                            End If
                                            If Not ItemLn.ItemLineRet.CustomerRef Is Nothing Then
                                                If Not ItemLn.ItemLineRet.CustomerRef.FullName Is Nothing Then
                                                    Customer = ItemLn.ItemLineRet.CustomerRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.ItemLineRet.ClassRef Is Nothing Then
                                                If Not ItemLn.ItemLineRet.ClassRef.FullName Is Nothing Then
                                                    [Class] = ItemLn.ItemLineRet.ClassRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.ItemLineRet.BillableStatus Is Nothing Then
                                                Billable = ItemLn.ItemLineRet.BillableStatus.GetAsString
                                            End If

                                        ElseIf Not ItemLn.ItemGroupLineRet Is Nothing Then

                                            'Set Values
                                            If Not CheckRet.TxnID Is Nothing Then
                                                ParentQBID = CheckRet.TxnID.GetValue
                                            End If
                                            ItemType = "GroupedLineItem"
                                            If Not ItemLn.ItemGroupLineRet.TxnLineID Is Nothing Then
                                                TxnLineID = ItemLn.ItemGroupLineRet.TxnLineID.GetValue
                                            End If
                                            If Not ItemLn.ItemGroupLineRet.ItemGroupRef Is Nothing Then
                                                If Not ItemLn.ItemGroupLineRet.ItemGroupRef.FullName Is Nothing Then
                                                    ItemName = ItemLn.ItemGroupLineRet.ItemGroupRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.ItemGroupLineRet.Desc Is Nothing Then
                                                ItemDesc = ItemLn.ItemGroupLineRet.Desc.GetValue
                                            End If
                                            If Not ItemLn.ItemGroupLineRet.Quantity Is Nothing Then
                                                ItemQty = ItemLn.ItemGroupLineRet.Quantity.GetAsString
                                            End If
                                            If Not ItemLn.ItemGroupLineRet.UnitOfMeasure Is Nothing Then
                                                ItemUoM = ItemLn.ItemGroupLineRet.UnitOfMeasure.GetValue
                                            End If
                                            'Member Not avaliable when lumping Group lines.'
                                            ItemCost = "N/A - Grouped Item"
                                            If Not ItemLn.ItemGroupLineRet.TotalAmount Is Nothing Then
                                                TotalAmount = ItemLn.ItemGroupLineRet.TotalAmount.GetAsString
                                            End If
                                            'Member Not avaliable when lumping Group lines.'
                                            Customer = "N/A - Grouped Item"
                                            'Member Not avaliable when lumping Group lines.'
                                            [Class] = "N/A - Grouped Item"
                                            'Member Not avaliable when lumping Group lines.'
                                            Billable = "N/A - Grouped Item"

                                        End If

                                        rowLI = tempDS.Tables("tempLI").NewRow
                                        rowLI("ParentQBID") = ParentQBID
                                        rowLI("ItemType") = ItemType
                                        rowLI("QuickbooksID") = TxnLineID
                                        rowLI("ItemName") = ItemName
                                        rowLI("Description") = ItemDesc
                                        rowLI("Quantity") = ItemQty
                                        rowLI("UnitOfMeasure") = ItemUoM
                                        rowLI("ItemCost") = ItemCost
                                        rowLI("TotalAmount") = TotalAmount
                                        rowLI("Customer") = Customer
                                        rowLI("Class") = [Class]
                                        rowLI("BillableStatus") = Billable
                                        tempDS.Tables("tempLI").Rows.Add(rowLI)
                                    Next ix
                                End If
                                If Not CheckRet.ExpenseLineRetList Is Nothing Then
                                    For iy = 0 To CheckRet.ExpenseLineRetList.Count - 1

                                        Dim ItemLn As IExpenseLineRet = CheckRet.ExpenseLineRetList.GetAt(iy)

                                        'Reset These'
                                        ParentQBID = ""
                                        ItemType = ""
                                        TxnLineID = ""
                                        ItemName = ""
                                        ItemDesc = ""
                                        ItemQty = ""
                                        ItemUoM = ""
                                        ItemCost = ""
                                        TotalAmount = ""
                                        Customer = ""
                                        [Class] = ""
                                        Billable = ""

                                        ' When ItemLn is Nothing, a row of empty strings is still
                                        ' added below.
                                        If Not ItemLn Is Nothing Then
                                            'Set Values
                                            If Not CheckRet.TxnID Is Nothing Then
                                                ParentQBID = CheckRet.TxnID.GetValue
                                            End If
                                            ItemType = "ExpenseLineItem"
                                            If Not ItemLn.TxnLineID Is Nothing Then
                                                TxnLineID = ItemLn.TxnLineID.GetValue
                                            End If
                                            If Not ItemLn.AccountRef Is Nothing Then
                                                If Not ItemLn.AccountRef.FullName Is Nothing Then
                                                    ItemName = ItemLn.AccountRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.Memo Is Nothing Then
                                                ItemDesc = ItemLn.Memo.GetValue
                                            End If
                                            ItemQty = "N/A - Expense Item"

                                            ItemUoM = "N/A - Expense Item"

                                            ItemCost = "N/A - Expense Item"

                                            If Not ItemLn.Amount Is Nothing Then
                                                TotalAmount = ItemLn.Amount.GetAsString
                                            End If

                                            If Not ItemLn.CustomerRef Is Nothing Then
                                                If Not ItemLn.CustomerRef.FullName Is Nothing Then
                                                    Customer = ItemLn.CustomerRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.ClassRef Is Nothing Then
                                                If Not ItemLn.ClassRef.FullName Is Nothing Then
                                                    [Class] = ItemLn.ClassRef.FullName.GetValue
                                                End If
                                            End If
                                            If Not ItemLn.BillableStatus Is Nothing Then
                                                Billable = ItemLn.BillableStatus.GetAsString
                                            End If
                                        End If

                                        rowLI = tempDS.Tables("tempLI").NewRow
                                        rowLI("ParentQBID") = ParentQBID
                                        rowLI("ItemType") = ItemType
                                        rowLI("QuickbooksID") = TxnLineID
                                        rowLI("ItemName") = ItemName
                                        rowLI("Description") = ItemDesc
                                        rowLI("Quantity") = ItemQty
                                        rowLI("UnitOfMeasure") = ItemUoM
                                        rowLI("ItemCost") = ItemCost
                                        rowLI("TotalAmount") = TotalAmount
                                        rowLI("Customer") = Customer
                                        rowLI("Class") = [Class]
                                        rowLI("BillableStatus") = Billable
                                        tempDS.Tables("tempLI").Rows.Add(rowLI)

                                    Next iy
                                End If
                            End If

                            'END CONTENT '


                            If responseCount > 0 Then
                                ' This guard keeps the single-record case, where the ratio is 0 /
                                ' 0, away from CInt and the progress bar. That export therefore
                                ' shows only the "Awaiting response" and "Finalizing" messages.
                                worker.ReportProgress(CInt(localprogress), statusMessageProgress)
                            End If

                        Else

                            'This lets the background worker know that the worker process has been cancelled and should be abandoned.'
                            IsSyncCancelled = True

                        End If

                        ' i advances whether or not cancellation is pending. After a cancel, each
                        ' remaining pass only sets IsSyncCancelled, and the loop runs to its end
                        ' without reading more records.
                        i = i + 1

                    Loop


                End If

            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        '=============================================================================================='
        '                                                                                              '
        '                               THE IMPORT PROCESS GOES HERE                                   '
        '                                                                                              '
        '                                                                                              '
        '=============================================================================================='
        If Not IsSyncCancelled = True Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            '=========================================================='
            '                       CLEANUP SECTION                    '
            '=========================================================='
            'Cleanup of variables to prevent accessing them by mistake later
            'or cross-referencing answers
            myQuery = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            rs = Nothing
            checkRetList = Nothing
            CheckRet = Nothing
            '=========================================================='
            '                 VALUE CLEANUP SECTION                    '
            '=========================================================='
            'Strip line breaks and delimiters from every value before it is saved to the SDF.
            '=========================================================='

            Dim i_Col, i_Row As Integer
            Dim Last_Col, Last_Row As Integer
            Dim i_ColLI, i_RowLI, Last_ColLI, Last_RowLI As Integer

            Last_Col = tempDS.Tables("temp").Columns.Count - 1
            Last_Row = tempDS.Tables("temp").Rows.Count
            Last_ColLI = tempDS.Tables("tempLI").Columns.Count - 1
            Last_RowLI = tempDS.Tables("tempLI").Rows.Count

            ' Each character in the class is matched on its own, so a CR LF pair becomes two
            ' semicolons. IgnoreCase has no effect on this pattern.
            Dim objRegEx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' This loop reuses the row variable that was declared for building rows.
            For Each row In tempDS.Tables("temp").Rows

                For i_Col = 0 To Last_Col

                    ' Cleanup runs in a fixed order. Line breaks and tabs become semicolons first,
                    ' then commas, apostrophes and pipes are deleted. For example, "Smith, O'Neil"
                    ' + CR + LF + "Suite 4|B" becomes "Smith ONeil;;Suite 4B". Of the characters
                    ' listed below, only the comma, apostrophe and pipe are actually removed.
                    If Not row(i_Col) Is DBNull.Value Then
                        'First replace any instance of carriage Returns, line feeds or tabs in the string with a semicolon.
                        row(i_Col) = objRegEx.Replace(row(i_Col), ";")
                        'Next, we are going to remove delimiters so they don't interfere with field mapping.
                        'Here are the common types left in the main body of the resulting CSV file after replacement of the default delimiter and text qualifiers:
                        'Comma   ,
                        'Double Quotes "
                        'Single Quote Or apostrophe    '
                        'Semicolon    ;
                        'Pipeline / Bar |
                        'Colon  :
                        'Period (or most Common decimal separator   .
                        'Dash (only necessary if this is being used as a delimiter in your jurisdiction.)   -
                        'Other special characters to be aware of which could interfere with a given import process include:
                        '*, #, @, -, [, ], _, &, !, $, +, /, ~
                        row(i_Col) = Replace(row(i_Col).ToString, ",", "")
                        ' Apostrophes have to be removed before the INSERT statements below are
                        ' built. Those statements wrap every value in single quotes, so any
                        ' apostrophe left in a value would end its literal early.
                        row(i_Col) = Replace(row(i_Col).ToString, "'", "")
                        'If you've replaced the default delimiter ("|"), remember to remove that as well:
                        row(i_Col) = Replace(row(i_Col).ToString, "|", "")
                    End If

                Next

            Next

            ' Without line items, tempLI has no columns and no rows, so this block has nothing to
            ' clean.
            If IncludeLineItems = True Then

                For Each rowLI In tempDS.Tables("tempLI").Rows

                    For i_ColLI = 0 To Last_ColLI

                        If Not rowLI(i_ColLI) Is DBNull.Value Then
                            'First replace any instance of carriage Returns, line feeds or tabs in the string with a semicolon.
                            rowLI(i_ColLI) = objRegEx.Replace(rowLI(i_ColLI), ";")
                            'Next, we are going to remove delimiters so they don't interfere with field mapping.
                            'Here are the common types left in the main body of the resulting CSV file after replacement of the default delimiter and text qualifiers:
                            'Comma   ,
                            'Double Quotes "
                            'Single Quote Or apostrophe    '
                            'Semicolon    ;
                            'Pipeline / Bar |
                            'Colon  :
                            'Period (or most Common decimal separator   .
                            'Dash (only necessary if this is being used as a delimiter in your jurisdiction.)   -
                            'Other special characters to be aware of which could interfere with a given import process include:
                            '*, #, @, -, [, ], _, &, !, $, +, /, ~
                            rowLI(i_ColLI) = Replace(rowLI(i_ColLI).ToString, ",", "")
                            rowLI(i_ColLI) = Replace(rowLI(i_ColLI).ToString, "'", "")
                            'If you've replaced the default delimiter ("|"), remember to remove that as well:
                            rowLI(i_ColLI) = Replace(rowLI(i_ColLI).ToString, "|", "")
                        End If

                    Next

                Next

            End If

            Dim colNames As String = ""
            Dim SB As New System.Text.StringBuilder

            For Each dc As System.Data.DataColumn In tempDS.Tables("temp").Columns
                SB.Append(dc.ColumnName.ToString & ",")
            Next

            ' This yields, for example, "QuickbooksID,DateCreated,...,Memo". The column order here
            ' is the same order the value list below walks, which keeps names and values aligned.
            colNames = SB.ToString.TrimEnd(",")

            For Each dRow As System.Data.DataRow In tempDS.Tables("temp").Rows
                Dim theValues As String = ""
                Dim SB2 As New System.Text.StringBuilder
                For Each dc2 As System.Data.DataColumn In tempDS.Tables("temp").Columns
                    'Each value is quoted; apostrophes have already been removed from the values above.
                    SB2.Append("'" & dRow(dc2.ColumnName).ToString & "',")

                Next
                ' TrimEnd removes only the trailing separator. The last entry always ends in a
                ' quote, and commas have already been stripped from the values, so nothing else is
                ' trimmed.
                theValues = SB2.ToString.TrimEnd(",")
                ' RowID is not a DataSet column, so no value is supplied for it. A custom column
                ' that first appeared partway through the loop holds DBNull in earlier rows;
                ' ToString turns that into an empty string, which is inserted as ''.
                cmd.CommandText = "INSERT INTO ExportResults (" & colNames & ") " & _
                               "VALUES (" & theValues & ")"
                cmd.ExecuteNonQuery()
            Next

            If IncludeLineItems Then

                Dim colNamesLI As String = ""
                Dim SBLI As New System.Text.StringBuilder

                For Each dcLI As System.Data.DataColumn In tempDS.Tables("tempLI").Columns
                    SBLI.Append(dcLI.ColumnName.ToString & ",")
                Next

                colNamesLI = SBLI.ToString.TrimEnd(",")

                ' Line item rows are inserted the same way, and rely on the same earlier
                ' apostrophe removal.
                For Each drLI As System.Data.DataRow In tempDS.Tables("tempLI").Rows
                    Dim theValuesLI As String = ""
                    Dim SBLI2 As New System.Text.StringBuilder
                    For Each dc2LI As System.Data.DataColumn In tempDS.Tables("tempLI").Columns
                        'Each value is quoted; apostrophes have already been removed from the values above.
                        SBLI2.Append("'" & drLI(dc2LI.ColumnName).ToString & "',")

                    Next
                    theValuesLI = SBLI2.ToString.TrimEnd(",")
                    cmd.CommandText = "INSERT INTO LineItemResults (" & colNamesLI & ") " & _
                                   "VALUES (" & theValuesLI & ")"
                    cmd.ExecuteNonQuery()
                Next

            End If

            'Delete excluded columns based on the selection defaults in the SDF table.'
            cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"

            ' Excluded columns are dropped only after the rows are inserted. That lets every
            ' insert name all DataSet columns. The drop touches only ExportResults columns listed
            ' in Fields; CSTM_ columns and LineItemResults keep all their columns.
            dr.Close()
            dr = cmd.ExecuteReader
            While dr.Read
                If Not dr(0) Is DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            ' This status is reported before the Quickbooks session is actually closed; DisposeBW
            ' does that after the worker completes.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            'Update our status to indicate that we cancelled the export process prior to completion'
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        '=========================================================='
        '   Cleaning up objects and variables before departing     '
        '=========================================================='
        cmd.Dispose()
        dr.Dispose()
        tempDS.Tables.Clear()
        tempDS.Dispose()

    End Sub

End Module
