' Exports the item list from a QuickBooks company into a local SQL Server Compact table on a
' background thread, driven by the Start form. InitializeBW reads the form's options and opens the
' QBFC session, then the database connection. Only if both succeed does it start a
' BackgroundWorker whose DoWork handler is OnWork. OnWork rebuilds the ExportResults (and
' optionally LineItemResults) columns from the Fields tables, sends one item query, copies each
' returned item into an in-memory DataTable, cleans the text and inserts the rows. Progress
' reaches the form through OnProgressChanged and ChangeProgressBar, and OnWorkComplete releases
' everything via DisposeBW before telling the form whether the export finished or was cancelled.
' The module-level flags, session objects and connection are shared by the UI thread and the
' worker thread, and InitializeBW resets or reopens them on each call.
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions
Imports Interop

Module Mod_AllItems

    'Backgroundworker 
    Dim worker As BackgroundWorker


    'BackgroundWorker control flag/status variables
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set by InitializeBW when opening the QuickBooks session fails; while True the database is
    ''' never opened and no worker is started.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    ''' <summary>
    ''' Set when the database connection cannot be opened; InitializeBW then ends the already-open
    ''' QuickBooks session and reports the export as cancelled.
    ''' </summary>
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set inside OnWork's record loop when a cancel request is pending; OnWorkComplete reads this
    ''' flag rather than e.Cancelled, because OnWork never sets e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    'Flag/Filter Variables - Specific
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False


    'Flag/Filter Variables - Generic 
    Private conFailMsg As String = Nothing
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key into the FieldType column of Fields and the RecordType column of LineItemFields; every
    ''' schema and column query in OnWork filters on it, so the rows stored under this value define
    ''' the export's columns.
    ''' </summary>
    Private FieldType As String = "All Items"

    ''' <summary>
    ''' Character class of newline, carriage return, tab and vertical tab; each single match is
    ''' replaced with a semicolon, so a CRLF pair becomes two semicolons.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    'QuickBooks Session Objects 
    Dim msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager lives for the module's lifetime: InitializeBW opens its connection and
    ''' session and builds msgSetRq from it, OnWork sends the request through it, and DisposeBW ends
    ''' and closes it, so every export reopens the same object.
    ''' </summary>
    Dim SessMgr As New QBFC10.QBSessionManager

    'thread-spefic DB connection object 
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    'subrotines  

    ''' <summary>
    ''' Sets start-time flag/filter values and initializes backgroundworker control variables/methods
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitializeBW()

        'Set Flags to Initialize Backgroundworker Synchronization ... 
        isInitializing = True
        ' Every status flag is reset so a previous run's outcome cannot leak into this one;
        ' isInitializing stays True until the worker is about to start, which makes AbortBW ignore
        ' cancel requests in the meantime.
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False

        'Reset specific filters
        IncludeLineItems = False
        IncludeCustomItems = False

        'Set Generic Filters
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        ' RB_IncludeItems switches on the LineItemResults rebuild, cleanup and commit steps in
        ' OnWork.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        'Establish basic connection to Quickbooks ...
        Dim curProgram As String
        Dim curMajVer As Short

        Dim errMsg As String = ""
        ' Connection parameters come from saved application settings, not from the form.
        curProgram = My.Settings.QBAppName
        Dim curRelease As String = My.Settings.QBRelease
        curMajVer = My.Settings.QBImplementation

        Try
            ' The message set is created first, from the release setting and the major version
            ' with minor version 0; OnWork later appends its query to this same object.
            msgSetRq = SessMgr.CreateMsgSetRequest(curRelease, curMajVer, 0)
            ' A failure in any of these three calls lands in the Catch, so the session may be only
            ' partly open there.
            SessMgr.OpenConnection("", curProgram.ToString) 'Establish the connection 
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' The message text is kept for the dialog below, and QBConOK is cleared and saved so
            ' the failure is still recorded in settings after the program closes.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' Each cleanup call has its own Try, so CloseConnection still runs when EndSession
            ' throws because no session was begun.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception

            End Try
        End Try

        'Establish db connection 
        If isQBConFailure = False Then
            ' The database is opened only after QuickBooks succeeds, so a QuickBooks failure never
            ' leaves this connection open.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        ' On both failure paths isInitializing is cleared and the Start form is told the export
        ' was cancelled; the worker is not created for this run.
        If isQBConFailure Then
            isInitializing = False

            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Here the QuickBooks session is already open, so it is ended and closed before the error
        ' is reported.
        If isSQLConFailure Then
            isInitializing = False

            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex2 As Exception

            End Try

            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Reached only when both connections are open; a new worker is built on each run and its
        ' three handlers attached, while the previous run's worker was disposed in DisposeBW.
        If isQBConFailure = False And isSQLConFailure = False Then

            'Initilize Backgroundworker Control Environment 
            worker = New BackgroundWorker
            ' Both switches are required: ReportProgress throws without WorkerReportsProgress, and
            ' CancelAsync throws without WorkerSupportsCancellation.
            worker.WorkerReportsProgress = True 'can report progress
            worker.WorkerSupportsCancellation = True 'can be cancelled
            AddHandler worker.DoWork, AddressOf OnWork 'subroutine to run
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged 'progress change subroutine
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete 'completion subroutine
            ' Cleared just before RunWorkerAsync so that AbortBW forwards cancel requests once the
            ' worker exists.
            isInitializing = False
            worker.RunWorkerAsync()

        End If

    End Sub

    ''' <summary>
    ''' Disposes all synchronization and communlcation resources
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisposeBW()
        ' Releases in this order: database, worker, pending requests, then session end and
        ' connection close; every exception is swallowed so that completion handling always
        ' continues.
        Try
            thread_conn.Close()
            worker.Dispose()
            ' ClearRequests removes the item query appended in OnWork from the message set.
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends cancel request to process, if not in the initialization phase
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortBW()
        ' While InitializeBW is still connecting, this run's worker does not exist yet, so cancel
        ' requests are ignored rather than sent.
        If isInitializing = True Then
        Else
            ' CancelAsync only sets CancellationPending; OnWork checks it once per record, so the
            ' stop takes effect at the next item.
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Handles the completion of a synchronization process
    ''' </summary>
    ''' <param name="sender">Object that raised the event</param>
    ''' <param name="e">Event Parameters (success, error, cancellation, etc)</param>
    ''' <remarks></remarks>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        'check for error ... 
        If e.Error IsNot Nothing Then
            ' An exception thrown in OnWork, such as a QuickBooks status with Error severity,
            ' arrives here in e.Error; resources are released before the message box is shown.
            DisposeBW()

            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            ' With no error, the outcome depends only on IsSyncCancelled, which OnWork sets;
            ' e.Cancelled stays False because OnWork never sets e.Cancel.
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
    ''' Posts progress update messages from the synchronization loop
    ''' </summary>
    ''' <param name="sender">Object that raised the event</param>
    ''' <param name="e">Event Parameters (progress percentage and UserState as a string)</param>
    ''' <remarks></remarks>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Start.Invoke runs ChangeProgressBar on the form's thread through the delegate below and
        ' waits for it to return; UserState is always a String in this module, which the
        ' delegate's second parameter needs.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Delegate used to post async events of the synchronization process to the UI thread
    ''' </summary>
    ''' <param name="percentage">Int32 progress percentage</param>
    ''' <param name="curStat">String status message</param>
    ''' <remarks></remarks>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Sets the supplied message and progress percentage to the UI (process progress) controls
    ''' </summary>
    ''' <param name="percentage">Int32 progress percentage</param>
    ''' <param name="curStat">String status message</param>
    ''' <remarks></remarks>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The value must lie within the bar's Minimum and Maximum or the assignment throws; OnWork
        ' only sends values from 0 to 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Primary method which assembles the SYNC process
    ''' </summary>
    ''' <param name="sender">Object that raised the event</param>
    ''' <param name="e">Event Parameters</param>
    ''' <remarks></remarks>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        'PRESYNC SETUP ###################################################################################################
        'MAIN INITIAL PROGRESS UPDATE ... 
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Assorted Database Sync Operations - Clear the UniqueID Tables, Update Field Entries From DB, etc ... 
        Dim DBcmd As New SqlCeCommand
        ' All database work in OnWork goes through this one command on the shared connection, with
        ' CommandText changed between statements.
        DBcmd.Connection = thread_conn

        'Clear ExportResults Table of colummns 
        DBcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every ExportResults column except RowID is dropped, so the table keeps its key while the
        ' rest is rebuilt from Fields; the ALTER statements run on the same command while this
        ' reader is still open.
        Dim cammReader = DBcmd.ExecuteReader
        While cammReader.Read
            If cammReader(0) IsNot DBNull.Value Then
                If cammReader(0).ToString <> "RowID" Then
                    DBcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & cammReader(0).ToString
                    DBcmd.ExecuteNonQuery()
                Else
                End If
            End If
        End While
        cammReader.Close()

        'Populate ExportResults Table with desired columns 
        DBcmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        cammReader = DBcmd.ExecuteReader
        While cammReader.Read
            If cammReader(0) IsNot DBNull.Value Then
                DBcmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & cammReader(0).ToString & " " & cammReader(1).ToString
                DBcmd.ExecuteNonQuery()
            End If
        End While
        cammReader.Close()

        'Also clean out any old entries in rows;
        DBcmd.CommandText = "DELETE From ExportResults"
        DBcmd.ExecuteNonQuery()

        ' The same drop, add and clear sequence runs on LineItemResults, driven by the
        ' LineItemFields rows whose RecordType equals FieldType.
        If IncludeLineItems = True Then
            'Repeat for LINE ITEMS;
            'Clear Line Item Table ...
            DBcmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            cammReader = DBcmd.ExecuteReader
            While cammReader.Read
                If cammReader(0) IsNot DBNull.Value Then
                    If cammReader(0).ToString <> "RowID" Then
                        DBcmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & cammReader(0).ToString
                        DBcmd.ExecuteNonQuery()
                    Else
                    End If
                End If
            End While
            cammReader.Close()

            'Populate LineItemResults Table with desired columns 
            DBcmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            cammReader = DBcmd.ExecuteReader
            While cammReader.Read
                If cammReader(0) IsNot DBNull.Value Then
                    DBcmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & cammReader(0).ToString & " " & cammReader(1).ToString
                    DBcmd.ExecuteNonQuery()
                End If
            End While
            cammReader.Close()

            'Also clean out any old entries in rows;
            DBcmd.CommandText = "DELETE From LineItemResults"
            DBcmd.ExecuteNonQuery()
        End If

        'QuickBooks Session Objects 
        Dim itmQueryRq As QBFC10.IItemQuery = Nothing
        Dim rsltMsgSet As QBFC10.IMsgSetResponse = Nothing
        Dim rsltList As QBFC10.IResponseList = Nothing
        Dim rsltTmp As QBFC10.IResponse = Nothing
        Dim rsltResp As QBFC10.IResponseType = Nothing
        Dim itmRsltList As QBFC10.IORItemRetList = Nothing
        Dim itmRslt As QBFC10.IORItemRet = Nothing


        'QuickBooks Request Filters, Method Controls, Iterators 
        Dim i As Integer = 0
        Dim ret As Integer = 0


        'Start QuickBooks Request Construction
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        ' The only request in the set, with no filters applied, so its response is read later with
        ' GetAt(0).
        itmQueryRq = msgSetRq.AppendItemQueryRq()

        'Assemble DataSet and DataTable object(s) and random vars
        Dim dSet As New DataSet
        ' Records are collected in memory before anything is written: temp mirrors ExportResults
        ' and tempLI mirrors LineItemResults.
        dSet.Tables.Add("temp")
        dSet.Tables.Add("tempLI")


        Dim newRow As DataRow = Nothing
        Dim newLIRow As DataRow = Nothing

        'Pull onthread qbFieldsColl from DB 
        DBcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        cammReader = DBcmd.ExecuteReader
        While cammReader.Read
            dSet.Tables("temp").Columns.Add(cammReader(0).ToString)
        End While
        cammReader.Close()
        'Pull onthread qbLIFieldsColl from DB 
        If IncludeLineItems = True Then
            ' tempLI gets columns only when line items are included; otherwise it stays empty and
            ' is skipped at commit.
            DBcmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            cammReader = DBcmd.ExecuteReader
            While cammReader.Read
                dSet.Tables("tempLI").Columns.Add(cammReader(0).ToString)
            End While
            cammReader.Close()
        End If


        'INITIALIZE LOCAL VARIABLES - Data Rows etc... 
        Dim curParSub As String = Nothing
        Dim curPar As String = Nothing
        Dim curSub As String = Nothing
        Dim timeC As String = Nothing
        Dim curRB As String = Nothing
        Dim timeM As String = Nothing
        Dim curFN As String = Nothing

        'END OF PRE-SYNC PREPARATIONS #########################################################################################


        'BEGIN SYNC PROCESS ... 

        rsltMsgSet = SessMgr.DoRequests(msgSetRq)
        rsltList = rsltMsgSet.ResponseList
        ' Exactly one request was appended, so the first response belongs to the item query.
        rsltTmp = rsltList.GetAt(0)


        'Process QuickBooks Reponse 
        If rsltTmp.StatusCode = 0 Then
            rsltResp = rsltTmp.Type
            If rsltResp.GetValue = QBFC10.ENResponseType.rtItemQueryRs Then
                itmRsltList = rsltTmp.Detail
                ' ret is the last index, not the count: 5 items give ret 4, and an empty list
                ' gives ret -1, so the check below skips the loop.
                ret = itmRsltList.Count - 1
                If ret + 1 > 0 Then

                    'Begin Export Loop ... 
                    Dim percentCounter As Double = 0
                    Dim curStat As String = ""

                    For i = 0 To ret

                        ' Once cancellation is pending, each remaining iteration only sets
                        ' IsSyncCancelled; the loop still runs to its end but reads no more items.
                        If worker.CancellationPending = False Then
                            'REPORT PROGRESS ... 
                            percentCounter = (i / ret) * 100
                            ' Numbering is shown 1-based, so i = 0 with 5 items reads "record # 1
                            ' of 5".
                            curStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (ret + 1).ToString

                            'RESET CURRENT ROW VARIABLES
                            curParSub = ""
                            curPar = ""
                            curSub = ""
                            timeC = ""
                            timeM = ""
                            curFN = ""
                            curRB = ""

                            'Get Data from current ItemRet record
                            itmRslt = itmRsltList.GetAt(i)

                            'Process Item record 

                            If Not itmRslt.ItemDiscountRet Is Nothing Then
                                curParSub = "Discount"
                                If Not itmRslt.ItemDiscountRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemDiscountRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemDiscountRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemDiscountRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemDiscountRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemDiscountRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemDiscountRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemDiscountRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemDiscountRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemDiscountRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemFixedAssetRet Is Nothing Then
                                curParSub = "FixedAsset"
                                If Not itmRslt.ItemFixedAssetRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemFixedAssetRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemFixedAssetRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemFixedAssetRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemFixedAssetRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemFixedAssetRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemFixedAssetRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemFixedAssetRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemFixedAssetRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemFixedAssetRet.Name.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemGroupRet Is Nothing Then
                                curParSub = "ItemGroup"
                                If Not itmRslt.ItemGroupRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemGroupRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemGroupRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemGroupRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemGroupRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemGroupRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemGroupRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemGroupRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemGroupRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemGroupRet.Name.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemInventoryAssemblyRet Is Nothing Then
                                curParSub = "InventoryAssembly"
                                If Not itmRslt.ItemInventoryAssemblyRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemInventoryAssemblyRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryAssemblyRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemInventoryAssemblyRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryAssemblyRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemInventoryAssemblyRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryAssemblyRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemInventoryAssemblyRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryAssemblyRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemInventoryAssemblyRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemInventoryRet Is Nothing Then
                                curParSub = "Inventory"
                                If Not itmRslt.ItemInventoryRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemInventoryRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemInventoryRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemInventoryRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemInventoryRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemInventoryRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemInventoryRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemNonInventoryRet Is Nothing Then
                                curParSub = "NonInventory"
                                If Not itmRslt.ItemNonInventoryRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemNonInventoryRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemNonInventoryRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemNonInventoryRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemNonInventoryRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemNonInventoryRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemNonInventoryRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemNonInventoryRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemNonInventoryRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemNonInventoryRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemOtherChargeRet Is Nothing Then
                                curParSub = "OtherCharge"
                                If Not itmRslt.ItemOtherChargeRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemOtherChargeRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemOtherChargeRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemOtherChargeRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemOtherChargeRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemOtherChargeRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemOtherChargeRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemOtherChargeRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemOtherChargeRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemOtherChargeRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemPaymentRet Is Nothing Then
                                curParSub = "Payment"
                                If Not itmRslt.ItemPaymentRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemPaymentRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemPaymentRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemPaymentRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemPaymentRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemPaymentRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemPaymentRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemPaymentRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemPaymentRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemPaymentRet.Name.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemSalesTaxGroupRet Is Nothing Then
                                curParSub = "SalesTaxGroup"
                                If Not itmRslt.ItemSalesTaxGroupRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemSalesTaxGroupRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxGroupRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemSalesTaxGroupRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxGroupRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemSalesTaxGroupRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxGroupRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemSalesTaxGroupRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxGroupRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemSalesTaxGroupRet.Name.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemSalesTaxRet Is Nothing Then
                                curParSub = "SalesTax"
                                If Not itmRslt.ItemSalesTaxRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemSalesTaxRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemSalesTaxRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemSalesTaxRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemSalesTaxRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemSalesTaxRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemSalesTaxRet.Name.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemServiceRet Is Nothing Then
                                curParSub = "Service"
                                If Not itmRslt.ItemServiceRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemServiceRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemServiceRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemServiceRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemServiceRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemServiceRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemServiceRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemServiceRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemServiceRet.FullName Is Nothing Then
                                    curFN = itmRslt.ItemServiceRet.FullName.GetValue()
                                End If

                            ElseIf Not itmRslt.ItemSubtotalRet Is Nothing Then
                                curParSub = "Subtotal"
                                If Not itmRslt.ItemSubtotalRet.ListID Is Nothing Then
                                    curPar = itmRslt.ItemSubtotalRet.ListID.GetValue()
                                End If
                                If Not itmRslt.ItemSubtotalRet.IsActive Is Nothing Then
                                    curSub = itmRslt.ItemSubtotalRet.IsActive.GetValue()
                                End If
                                If Not itmRslt.ItemSubtotalRet.TimeCreated Is Nothing Then
                                    timeC = itmRslt.ItemSubtotalRet.TimeCreated.GetValue()
                                End If
                                If Not itmRslt.ItemSubtotalRet.TimeModified Is Nothing Then
                                    timeM = itmRslt.ItemSubtotalRet.TimeModified.GetValue()
                                End If
                                If Not itmRslt.ItemSubtotalRet.Name Is Nothing Then
                                    curFN = itmRslt.ItemSubtotalRet.Name.GetValue()
                                End If

                            End If

                            ' If no variant matched, a row is still added with all six values
                            ' empty.
                            newRow = dSet.Tables("temp").NewRow()

                            newRow("ItemType") = curParSub
                            newRow("QuickBooksID") = curPar
                            newRow("IsActive") = curSub
                            newRow("DateCreated") = timeC
                            newRow("LastModified") = timeM
                            newRow("FullName") = curFN

                            dSet.Tables("temp").Rows.Add(newRow)

                            'Report progress ... 
                            If ret > 0 Then
                                worker.ReportProgress(percentCounter, curStat) 'Report Progress of Sync
                            End If
                        Else
                            ' Marks the run cancelled; rows already collected in temp are
                            ' discarded, because the commit below runs only when this flag is
                            ' False.
                            IsSyncCancelled = True
                        End If

                    Next

                End If
            End If
        ElseIf rsltTmp.StatusSeverity = "Error" Then
            ' A non-zero status with Error severity becomes an exception, which the
            ' BackgroundWorker hands to OnWorkComplete in e.Error. Other non-zero statuses fall
            ' through with no rows, so the export completes with an empty ExportResults table.
            Throw New Exception(rsltTmp.StatusMessage)
        End If

        ' A cancelled run skips everything below and leaves ExportResults with its rebuilt columns
        ' and no rows.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ' The QBFC response references are released before the database writes begin.
            itmQueryRq = Nothing
            rsltMsgSet = Nothing
            rsltList = Nothing
            rsltTmp = Nothing
            rsltResp = Nothing
            itmRsltList = Nothing
            itmRslt = Nothing

            'OUTPUT DATA TABLE FROM MEMORY TO DB... 
            Dim outX As Integer = dSet.Tables("temp").Columns.Count - 1
            Dim outY As Integer = dSet.Tables("temp").Rows.Count
            Dim outXLI As Integer = dSet.Tables("tempLI").Columns.Count - 1
            Dim outYLI As Integer = dSet.Tables("tempLI").Rows.Count

            'Replace return characters with semicolons and strip out commas, apostrophes and pipes (these would throw export out of whack). 
            Dim rgx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Every non-null cell is rewritten: control characters become semicolons, then commas,
            ' apostrophes and pipes are removed, so "Pipe, 3/4' Steel|Black" becomes "Pipe 3/4
            ' SteelBlack". Without apostrophes, no value can end the single-quoted literal in the
            ' INSERT text built below.
            For Each dr As DataRow In dSet.Tables("temp").Rows
                For x = 0 To outX
                    If dr(x) IsNot DBNull.Value Then
                        ' dr(x) is an Object; the Regex call and Replace rely on its implicit
                        ' conversion to String.
                        dr(x) = rgx.Replace(dr(x), ";")
                        dr(x) = Replace(dr(x).ToString, ",", "") 'Strip out commas. Do not replace them with semicolons so as not to interfere with reporting filters ...  
                        dr(x) = Replace(dr(x).ToString, "'", "") 'Strip out apostrophes ...  
                        dr(x) = Replace(dr(x).ToString, "|", "") 'Strip out pipes ...  
                    End If
                Next
            Next

            ' Line-item rows get the same cleanup when they are included.
            If IncludeLineItems = True Then
                For Each drLI As DataRow In dSet.Tables("tempLI").Rows
                    For xLI = 0 To outXLI
                        If drLI(xLI) IsNot DBNull.Value Then
                            drLI(xLI) = rgx.Replace(drLI(xLI), ";")
                            drLI(xLI) = Replace(drLI(xLI).ToString, ",", "") 'Strip out commas. Do not replace them with semicolons so as not to interfere with reporting filters ...  
                            drLI(xLI) = Replace(drLI(xLI).ToString, "'", "") 'Strip out apostrophes ...  
                            drLI(xLI) = Replace(drLI(xLI).ToString, "|", "") 'Strip out pipes ...  
                        End If
                    Next
                Next
            End If

            'Commit result table to db 
            Dim abstractColumns As String = ""
            Dim abCol As New StringBuilder

            ' The column list is built once in DataTable order and joined by commas, with the
            ' trailing comma trimmed, e.g. "ItemType,QuickBooksID,IsActive".
            For Each column As DataColumn In dSet.Tables("temp").Columns
                abCol.Append(column.ColumnName.ToString & ",")
            Next
            abstractColumns = abCol.ToString.TrimEnd(",")

            ' One INSERT per row, with values quoted in the same column order as the list, e.g.
            ' VALUES ('Service','True',...). Unset or null cells are written as '' rather than
            ' NULL.
            For Each rowLoop As DataRow In dSet.Tables("temp").Rows
                Dim abstractValues As String = ""
                Dim abValues As New StringBuilder

                For Each columnRaw As DataColumn In dSet.Tables("temp").Columns
                    abValues.Append("'" & rowLoop(columnRaw.ColumnName).ToString & "',")
                Next

                abstractValues = abValues.ToString.TrimEnd(",")

                DBcmd.CommandText = "INSERT INTO ExportResults (" & abstractColumns & ") VALUES (" & abstractValues & ")"
                DBcmd.ExecuteNonQuery()

            Next

            ' LineItemResults is filled from tempLI the same way, one INSERT per row.
            If IncludeLineItems = True Then
                Dim abstractColumnsLI As String = ""
                Dim abColLI As New StringBuilder

                For Each columnLI As DataColumn In dSet.Tables("tempLI").Columns
                    abColLI.Append(columnLI.ColumnName.ToString & ",")
                Next
                abstractColumnsLI = abColLI.ToString.TrimEnd(",")

                For Each rowLoopLI As DataRow In dSet.Tables("tempLI").Rows
                    Dim abstractValuesLI As String = ""
                    Dim abValuesLI As New StringBuilder

                    For Each columnRawLI As DataColumn In dSet.Tables("tempLI").Columns
                        abValuesLI.Append("'" & rowLoopLI(columnRawLI.ColumnName).ToString & "',")
                    Next

                    abstractValuesLI = abValuesLI.ToString.TrimEnd(",")

                    DBcmd.CommandText = "INSERT INTO LineItemResults (" & abstractColumnsLI & ") VALUES (" & abstractValuesLI & ")"
                    DBcmd.ExecuteNonQuery()

                Next
            End If

            'Post drop excluded column commands to DB 
            DBcmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            cammReader = DBcmd.ExecuteReader
            While cammReader.Read
                If cammReader(0) IsNot DBNull.Value Then
                    DBcmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & cammReader(0).ToString
                    DBcmd.ExecuteNonQuery()
                End If
            End While
            cammReader.Close()

            ' The QuickBooks session is actually closed later, in DisposeBW, which OnWorkComplete
            ' calls.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            'Report Cancellation 
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' cammReader was already closed above; Dispose here only releases it.
        DBcmd.Dispose()
        cammReader.Dispose()


        'Clean up table 
        dSet.Tables.Clear()
        dSet.Dispose()

    End Sub


End Module
