' Exports every fixed-asset item from QuickBooks into the local SQL Server Compact table
' ExportResults, running the QuickBooks query and the database writes on a BackgroundWorker.
' InitializeBW reads the options on the Start form, opens the QuickBooks session and then the
' database connection, and starts the worker only if both open. OnWork rebuilds the result tables
' from the Fields metadata, sends one fixed-asset query, copies each returned asset into an
' in-memory DataTable, cleans the values and inserts them row by row. Progress goes back to the
' Start form through OnProgressChanged, and OnWorkComplete calls DisposeBW before telling the form
' whether the export finished, was cancelled or failed. The session manager, request set,
' connection, worker and status flags are module-level state shared by all of these steps.
Imports Interop.QBFC10
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Data.SqlServerCe

Module ModFixedAssets
    ''' <summary>
    ''' Replaced with a new instance on each successful InitializeBW; it stays Nothing until the
    ''' first run has passed both connection checks.
    ''' </summary>
    Private worker As BackgroundWorker
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' True while InitializeBW sets up the connections, so AbortBW does not call CancelAsync on a
    ''' worker that is not ready yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' A QuickBooks connection failure is checked first, and the database open is skipped when it
    ''' is set.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when a cancellation is seen, and read by OnWorkComplete instead of
    ''' e.Cancelled, because OnWork never sets e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the message of whichever connection step failed last, for the dialog shown in
    ''' InitializeBW.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Selects which rows of the Fields and LineItemFields metadata tables describe the columns for
    ''' this export.
    ''' </summary>
    Private FieldType As String = "Fixed Assets"

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab, and each one found is turned into a
    ''' semicolon before the values are inserted.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"


    ''' <summary>
    ''' Created fresh in each InitializeBW call; OnWork appends the single query to it and DisposeBW
    ''' clears it.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is kept for the module's lifetime and reused by every run; each run
    ''' opens and closes its own connection and session on it.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager()

    ''' <summary>
    ''' Opened in InitializeBW on the calling thread, used only by OnWork on the worker thread, and
    ''' closed in DisposeBW.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")


    Public Sub InitializeBW()
        ' Every flag is reset here, so the results of a previous run do not carry into this one.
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

        ' The radio-button states are copied into fields now, so the worker thread reads these
        ' fields and does not touch the form's controls.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim QBAppName As String
        Dim QBVersion As Short
        Dim CloseOnError As String = ""

        QBAppName = My.Settings.QBAppName
        Dim XMLQBMajorVers As String = My.Settings.QBRelease
        QBVersion = My.Settings.QBImplementation

         ' Initialize QB Session Manager and Connection
        Try
            ' The request set is built from the version settings first, so a bad version in the
            ' settings fails in this same Try, like a failed connection does.
            msgSetRq = SessMgr.CreateMsgSetRequest(XMLQBMajorVers, QBVersion, 0)
            SessMgr.OpenConnection("", QBAppName.ToString())
            ' omDontCare lets the session use whatever open mode the running QuickBooks instance
            ' is already in.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString()
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session and the connection are closed in separate Try blocks, so a failure to
            ' end a session that never began still lets CloseConnection run.
            Try
                SessMgr.EndSession()
            Catch exc As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exc As Exception
                'Stub
            End Try
        End Try

        ' The database is opened only after QuickBooks connected, so at most one of the two
        ' failure flags is set in a run.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString()
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Here the QuickBooks session did open, so it is ended and closed before the user is told
        ' about the database failure.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exc As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Only when both connections are open is a worker created; on either failure the form has
        ' already been told through ExportCancelled.
        If isQBConFailure = False And isSQLConFailure = False Then

        ' Initialize Background Worker
        worker = New BackgroundWorker()
        ' Progress and cancellation both have to be turned on, or ReportProgress and CancelAsync
        ' in this module would throw.
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True
        AddHandler worker.DoWork, AddressOf OnWork
        AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
        AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

        ' isInitializing is cleared before RunWorkerAsync, so from this point AbortBW sends its
        ' cancellation to this worker.
        isInitializing = False

        ' Run Background Worker
        worker.RunWorkerAsync()

        End If
    End Sub


    ''' <summary>
    ''' All steps share one Try, so an exception in any of them skips the ones after it; the
    ''' database connection is closed first.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception
            'Stub
        End Try
    End Sub


    Public Sub AbortBW()
        ' A cancel request that arrives during initialization is dropped, and the run continues
        ' once the worker starts.
        If isInitializing = True Then
            ' Stub
        Else
            ' Only asks for cancellation; OnWork checks CancellationPending for each record and
            ' marks the run cancelled itself.
            worker.CancelAsync()
        End If
    End Sub


    ''' <summary>
    ''' DisposeBW runs before the form is told of the outcome. On error the message is shown,
    ''' and then ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        If Not (e.Error Is Nothing) Then
            'Clean Up Code Goes Here
            DisposeBW()
            ' The worker's exception, such as the one OnWork throws for a QuickBooks error status,
            ' is shown as a plain message box.
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
        Else
            'Post Sync Code Goes Here
            DisposeBW()
            
            ' The outcome comes from the module flag set inside OnWork's record loop, not from
            ' e.Cancelled.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If

            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If

        End If
    End Sub


    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the thread that owns the Start form, so the progress
        ' bar and label are only changed there.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub


    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The value comes from ReportProgress calls in OnWork, which send 0 or 100 or the
        ' per-record percentage.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub


    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' DoRequests below blocks until QuickBooks answers, so this status stays shown for that
        ' wait.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' Sync Code Begins Here
        Dim sql_str_getResultsTable As New SqlCeCommand
        sql_str_getResultsTable.Connection = thread_conn
        ' Reads the current columns of ExportResults so each one except RowID can be dropped
        ' before the table is rebuilt.
        sql_str_getResultsTable.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim sql_reader_getResultsTable As SqlCeDataReader = sql_str_getResultsTable.ExecuteReader

        While sql_reader_getResultsTable.Read
            If Not sql_reader_getResultsTable.Item(0) Is DBNull.Value Then
                ' RowID is the one column kept, so the table is never left without columns while
                ' it is being rebuilt.
                If Not sql_reader_getResultsTable.Item(0).ToString = "RowID" Then
                    sql_str_getResultsTable.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sql_reader_getResultsTable.Item(0).ToString
                    sql_str_getResultsTable.ExecuteNonQuery()
                End If
            End If
        End While
        sql_reader_getResultsTable.Close()
        ' Rebuilds ExportResults from the Fields rows for this export type, using each row's
        ' FieldName as the column name and its SQLType as the column type.
        sql_str_getResultsTable.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        sql_reader_getResultsTable = sql_str_getResultsTable.ExecuteReader

        While sql_reader_getResultsTable.Read
            If Not sql_reader_getResultsTable.Item(0) Is DBNull.Value Then
                ' Column names and types go into the SQL text exactly as stored, so every
                ' FieldName must be a valid column identifier.
                sql_str_getResultsTable.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & sql_reader_getResultsTable.Item(0).ToString & " " & sql_reader_getResultsTable.Item(1).ToString
                sql_str_getResultsTable.ExecuteNonQuery()
            End If
        End While
        sql_reader_getResultsTable.Close()

        ' Rows from earlier exports are cleared before any new data is read, so a run that is
        ' later cancelled or fails leaves the table empty.
        sql_str_getResultsTable.CommandText = "DELETE From ExportResults"
        sql_str_getResultsTable.ExecuteNonQuery()


        ' The line-item table is reshaped the same way, but only when line items were chosen on
        ' the form.
        If IncludeLineItems = True Then

            sql_str_getResultsTable.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            sql_reader_getResultsTable = sql_str_getResultsTable.ExecuteReader

            While sql_reader_getResultsTable.Read
                If Not sql_reader_getResultsTable.Item(0) Is DBNull.Value Then
                    If Not sql_reader_getResultsTable.Item(0).ToString = "RowID" Then
                        sql_str_getResultsTable.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & sql_reader_getResultsTable.Item(0).ToString
                        sql_str_getResultsTable.ExecuteNonQuery()
                    End If
                End If
            End While
            sql_reader_getResultsTable.Close()

            sql_str_getResultsTable.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" + FieldType + "'"
            sql_reader_getResultsTable = sql_str_getResultsTable.ExecuteReader

            While sql_reader_getResultsTable.Read
                If Not sql_reader_getResultsTable.Item(0) Is DBNull.Value Then
                    sql_str_getResultsTable.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & sql_reader_getResultsTable.Item(0).ToString & " " & sql_reader_getResultsTable.Item(1).ToString
                    sql_str_getResultsTable.ExecuteNonQuery()
                End If
            End While
            sql_reader_getResultsTable.Close()

            sql_str_getResultsTable.CommandText = "DELETE From LineItemResults"
            sql_str_getResultsTable.ExecuteNonQuery()

        End If


        ' XML Variables
        Dim msgSetRs As IMsgSetResponse = Nothing

        Dim itemFixedAssetQueryRq As IItemFixedAssetQuery = Nothing
        Dim itemFixedAssetQueryRs As IResponseList = Nothing

        Dim responseItem As IResponse = Nothing
        Dim responseType As IResponseType = Nothing


        Dim itemFixedAssetRetList As IItemFixedAssetRetList = Nothing
        Dim itemFixedAssetRet As IItemFixedAssetRet = Nothing
        Dim itemFixedAssetCount As Integer = 0


        Dim ListID As String
        Dim IsActive As String
        Dim TimeCreated As String
        Dim TimeModified As String

        Dim Name As String
        Dim AcquiredAs As String
        Dim PurchaseDesc As String
        Dim PurchaseDate As String
        Dim PurchaseCost As String
        Dim VendorOrPayeeName As String

        Dim AssetAccountRef As String
        Dim AssetDesc As String
        Dim Location As String
        Dim PONumber As String
        Dim SerialNumber As String
        Dim WarrantyExpDate As String
        Dim Notes As String

        Dim AssetNumber As String
        Dim CostBasis As String

        Dim YearEndAccDepreciation As String
        Dim YearEndBookValue As String


        Dim SalesDesc As String
        Dim SalesDate As String
        Dim SalesPrice As String
        Dim SalesExpense As String

        Dim idxDataExt As Integer
        Dim dataExtName As String
        Dim dataExtValue As String


        Dim itemFixedAssetIterator As Integer = 0
        Dim percentComplete As Double
        Dim curStat As String

        ' With roeContinue, QuickBooks goes on with the rest of the request set after an error and
        ' does not stop at that point.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        ' Append Pre-Authorized Request to Message Set Request Object
        itemFixedAssetQueryRq = msgSetRq.AppendItemFixedAssetQueryRq()

        ' asAll returns both active and inactive fixed assets.
        itemFixedAssetQueryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        If IncludeCustomItems = True Then
            ' Asks QuickBooks to return data extensions for owner ID 0 with each asset, which the
            ' custom-field loop below reads.
            itemFixedAssetQueryRq.OwnerIDList.Add("0")
        End If

        Dim dataSet As DataSet = New DataSet()
        ' "temp" collects the asset rows and "tempLI" the line-item rows before anything is
        ' written to the database.
        dataSet.Tables.Add("temp")
        dataSet.Tables.Add("tempLI")

        Dim dRow As DataRow = Nothing
        Dim dRowLI As DataRow = Nothing
        Dim reader_getFields As SqlCeDataReader
        ' The DataTable columns come from the same Fields query used to build ExportResults, so
        ' its column names match the table the INSERT statements target.
        sql_str_getResultsTable.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader_getFields = sql_str_getResultsTable.ExecuteReader

        While reader_getFields.Read
            dataSet.Tables("temp").Columns.Add(reader_getFields.Item(0).ToString)
        End While
        reader_getFields.Close()

        If IncludeLineItems = True Then
            sql_str_getResultsTable.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader_getFields = sql_str_getResultsTable.ExecuteReader
            While reader_getFields.Read
                dataSet.Tables("tempLI").Columns.Add(reader_getFields.Item(0).ToString)
            End While
            reader_getFields.Close()
        End If

        ListID = Nothing
        IsActive = Nothing
        TimeCreated = Nothing
        TimeModified = Nothing

        Name = Nothing
        AcquiredAs = Nothing
        PurchaseDesc = Nothing
        PurchaseDate = Nothing
        PurchaseCost = Nothing
        VendorOrPayeeName = Nothing

        AssetAccountRef = Nothing
        AssetDesc = Nothing
        Location = Nothing
        PONumber = Nothing
        SerialNumber = Nothing
        WarrantyExpDate = Nothing
        Notes = Nothing

        AssetNumber = Nothing
        CostBasis = Nothing

        YearEndAccDepreciation = Nothing
        YearEndBookValue = Nothing

        SalesDesc = Nothing
        SalesDate = Nothing
        SalesPrice = Nothing
        SalesExpense = Nothing

        dataExtName = Nothing
        dataExtValue = Nothing

        ' Sends the whole request set in one call; only one query was appended, so the first
        ' response is the only one read below.
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        itemFixedAssetQueryRs = msgSetRs.ResponseList

        'Get the RsList object from the Response list, currently the default will login 1 request action at a time.
        'This can be expanded upon to perform different request for the purpose of logging if codified. 
        responseItem = itemFixedAssetQueryRs.GetAt(0)


        'Check the Response Item for Errors as well as to make sure the response item is of the correct type
        If responseItem.StatusCode = 0 Then
            responseType = responseItem.Type
            ' Only this response type is read; any other type, or a non-zero status above that is
            ' not an error, skips the loop and the export still finalizes with an empty table and no message.
            If responseType.GetValue = ENResponseType.rtItemFixedAssetQueryRs Then
                itemFixedAssetRetList = responseItem.Detail
                ' Holds the last index, not the count; for 5 assets it is 4, and the loop runs
                ' from 0 to 4.
                itemFixedAssetCount = itemFixedAssetRetList.Count - 1

                'Enumerate the itemFixedAsset object to retrieve all entries
                If itemFixedAssetCount + 1 > 0 Then
                    percentComplete = 0
                    curStat = ""
                    For itemFixedAssetIterator = 0 To itemFixedAssetCount Step 1

                        ' After cancellation the loop keeps going to the end, but each remaining
                        ' pass only sets the cancelled flag and adds no row.
                        If worker.CancellationPending = False Then

                            ' The iterator is divided by the last index, so with 5 assets index 2
                            ' gives 2 / 4 * 100 = 50 and the last one gives 100.
                            percentComplete = itemFixedAssetIterator / itemFixedAssetCount * 100

                            ' Converts to one-based numbering for the user; index 0 of last index
                            ' 4 reads "record # 1 of 5".
                            curStat = "Status: Exporting record # " & (itemFixedAssetIterator + 1).ToString & " of " & (itemFixedAssetCount + 1).ToString

                            ' Each field is reset to an empty string for every asset, so a value
                            ' missing from this asset never keeps the previous asset's value.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""

                            Name = ""
                            AcquiredAs = ""
                            PurchaseDesc = ""
                            PurchaseDate = ""
                            PurchaseCost = ""
                            VendorOrPayeeName = ""

                            AssetAccountRef = ""
                            AssetDesc = ""
                            Location = ""
                            PONumber = ""
                            SerialNumber = ""
                            WarrantyExpDate = ""
                            Notes = ""

                            AssetNumber = ""
                            CostBasis = ""

                            YearEndAccDepreciation = ""
                            YearEndBookValue = ""

                            SalesDesc = ""
                            SalesDate = ""
                            SalesPrice = ""
                            SalesExpense = ""

                            'For each entry found, store the QbXML response from the rettype as well as call the other subs required
                            itemFixedAssetRet = itemFixedAssetRetList.GetAt(itemFixedAssetIterator)

                            ' Each QBFC property is Nothing when QuickBooks left that element out,
                            ' so each one is checked before GetValue is called.
                            If Not itemFixedAssetRet.ListID Is Nothing Then ListID = itemFixedAssetRet.ListID.GetValue()
                            If Not itemFixedAssetRet.IsActive Is Nothing Then IsActive = itemFixedAssetRet.IsActive.GetValue()
                            If Not itemFixedAssetRet.TimeCreated Is Nothing Then TimeCreated = itemFixedAssetRet.TimeCreated.GetValue()
                            If Not itemFixedAssetRet.TimeModified Is Nothing Then TimeModified = itemFixedAssetRet.TimeModified.GetValue()

                            If Not itemFixedAssetRet.Name Is Nothing Then Name = itemFixedAssetRet.Name.GetValue()
                            ' The enum and amount fields use GetAsString, so they are stored as
                            ' the text QBFC produces and not as typed values.
                            If Not itemFixedAssetRet.AcquiredAs Is Nothing Then AcquiredAs = itemFixedAssetRet.AcquiredAs.GetAsString()
                            If Not itemFixedAssetRet.PurchaseDesc Is Nothing Then PurchaseDesc = itemFixedAssetRet.PurchaseDesc.GetValue()
                            If Not itemFixedAssetRet.PurchaseDate Is Nothing Then PurchaseDate = itemFixedAssetRet.PurchaseDate.GetValue()
                            If Not itemFixedAssetRet.PurchaseCost Is Nothing Then PurchaseCost = itemFixedAssetRet.PurchaseCost.GetAsString()
                            If Not itemFixedAssetRet.VendorOrPayeeName Is Nothing Then VendorOrPayeeName = itemFixedAssetRet.VendorOrPayeeName.GetValue()

                            ' Only the full name of the asset account is stored, and both the
                            ' reference and its FullName must be present.
                            If Not itemFixedAssetRet.AssetAccountRef Is Nothing AndAlso Not itemFixedAssetRet.AssetAccountRef.FullName Is Nothing Then AssetAccountRef = itemFixedAssetRet.AssetAccountRef.FullName.GetValue()
                            If Not itemFixedAssetRet.AssetDesc Is Nothing Then AssetDesc = itemFixedAssetRet.AssetDesc.GetValue()
                            If Not itemFixedAssetRet.Location Is Nothing Then Location = itemFixedAssetRet.Location.GetValue()
                            If Not itemFixedAssetRet.PONumber Is Nothing Then PONumber = itemFixedAssetRet.PONumber.GetValue()
                            If Not itemFixedAssetRet.SerialNumber Is Nothing Then SerialNumber = itemFixedAssetRet.SerialNumber.GetValue()
                            If Not itemFixedAssetRet.WarrantyExpDate Is Nothing Then WarrantyExpDate = itemFixedAssetRet.WarrantyExpDate.GetValue()
                            If Not itemFixedAssetRet.Notes Is Nothing Then Notes = itemFixedAssetRet.Notes.GetValue()

                            If Not itemFixedAssetRet.AssetNumber Is Nothing Then AssetNumber = itemFixedAssetRet.AssetNumber.GetValue()
                            If Not itemFixedAssetRet.CostBasis Is Nothing Then CostBasis = itemFixedAssetRet.CostBasis.GetAsString()

                            If Not itemFixedAssetRet.YearEndAccumulatedDepreciation Is Nothing Then YearEndAccDepreciation = itemFixedAssetRet.YearEndAccumulatedDepreciation.GetAsString()
                            If Not itemFixedAssetRet.YearEndBookValue Is Nothing Then YearEndBookValue = itemFixedAssetRet.YearEndBookValue.GetAsString()

                            ' Sales information exists only for assets that have been sold;
                            ' otherwise the four sales fields stay empty.
                            If Not itemFixedAssetRet.FixedAssetSalesInfo Is Nothing Then
                                If Not itemFixedAssetRet.FixedAssetSalesInfo.SalesDesc Is Nothing Then SalesDesc = itemFixedAssetRet.FixedAssetSalesInfo.SalesDesc.GetValue()
                                If Not itemFixedAssetRet.FixedAssetSalesInfo.SalesDate Is Nothing Then SalesDate = itemFixedAssetRet.FixedAssetSalesInfo.SalesDate.GetValue()
                                If Not itemFixedAssetRet.FixedAssetSalesInfo.SalesPrice Is Nothing Then SalesPrice = itemFixedAssetRet.FixedAssetSalesInfo.SalesPrice.GetAsString()
                                If Not itemFixedAssetRet.FixedAssetSalesInfo.SalesExpense Is Nothing Then SalesExpense = itemFixedAssetRet.FixedAssetSalesInfo.SalesExpense.GetAsString()
                            End If

                            dRow = dataSet.Tables("temp").NewRow
                            ' These column names are fixed in code, so each must exist as a
                            ' FieldName row for this export type, or the DataRow throws and the
                            ' worker ends with an error.
                            dRow("QuickbooksID") = ListID
                            dRow("IsActive") = IsActive
                            dRow("DateCreated") = TimeCreated
                            dRow("LastModified") = TimeModified

                            dRow("Name") = Name
                            dRow("AcquiredAs") = AcquiredAs
                            dRow("PurchaseDescription") = PurchaseDesc
                            dRow("PurchaseDate") = PurchaseDate
                            dRow("PurchaseCost") = PurchaseCost
                            dRow("VendorOrPayee") = VendorOrPayeeName

                            dRow("AssetAccount") = AssetAccountRef
                            dRow("AssetDescription") = AssetDesc
                            dRow("Location") = Location
                            dRow("PO_Number") = PONumber
                            dRow("SerialNumber") = SerialNumber
                            dRow("WarrantyExpDate") = WarrantyExpDate
                            dRow("Notes") = Notes

                            dRow("AssetNumber") = AssetNumber
                            dRow("CostBasis") = CostBasis

                            dRow("YearEnd_AccDepreciation") = YearEndAccDepreciation
                            dRow("YearEnd_BookValue") = YearEndBookValue

                            dRow("SalesDescription") = SalesDesc
                            dRow("SalesDate") = SalesDate
                            dRow("SalesPrice") = SalesPrice
                            dRow("SalesExpense") = SalesExpense

                            ' Begin Custom Fields and Adding rows to table
                            If IncludeCustomItems = True AndAlso Not itemFixedAssetRet.DataExtRetList Is Nothing Then

                                ' \W matches any character that is not a letter, digit or
                                ' underscore, so custom field names become valid column
                                ' identifiers.
                                Dim regexName As Regex = New Regex("\W", RegexOptions.IgnoreCase)

                                For idxDataExt = 0 To itemFixedAssetRet.DataExtRetList.Count - 1
                                    dataExtName = ""
                                    dataExtValue = ""

                                    Dim dataExt As IDataExtRet = itemFixedAssetRet.DataExtRetList.GetAt(idxDataExt)

                                    If Not dataExt.DataExtName Is Nothing Then
                                        dataExtName = dataExt.DataExtName.GetValue()

                                        dataExtName = regexName.Replace(dataExtName, "_")

                                        ' For example, a custom field named "Serial No." becomes
                                        ' "Serial_No_" and then "CSTM_Serial_No_", and the prefix
                                        ' keeps it apart from the fixed columns.
                                        dataExtName = "CSTM_" & dataExtName

                                    End If

                                    If Not dataExt.DataExtValue Is Nothing Then
                                        ' An empty data-extension value is stored as an empty
                                        ' string, not read through GetValue.
                                        If dataExt.DataExtValue.IsEmpty() Then
                                            dataExtValue = ""
                                        Else
                                            dataExtValue = dataExt.DataExtValue.GetValue()
                                        End If
                                    End If

                                    ' A data extension without a name is skipped, and its value is
                                    ' discarded.
                                    If Not dataExtName Is Nothing AndAlso Not dataExtName = "" Then
                                        ' The first time a custom field name appears, it is added
                                        ' both to ExportResults as nvarchar(250) and to the
                                        ' DataTable; rows added before then hold DBNull in that
                                        ' column.
                                        If dataSet.Tables("temp").Columns.Contains(dataExtName) = False Then
                                            sql_str_getResultsTable.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dataExtName & " nvarchar(250)"
                                            sql_str_getResultsTable.ExecuteNonQuery()
                                            dataSet.Tables("temp").Columns.Add(dataExtName)
                                            dRow(dataExtName) = dataExtValue
                                        Else
                                            dRow(dataExtName) = dataExtValue
                                        End If
                                    End If
                                Next
                            End If

                            dataSet.Tables("temp").Rows.Add(dRow)

                            ' With a single asset the last index is 0, and 0 / 0 gives NaN, so
                            ' progress is reported only when there are at least two assets.
                            If itemFixedAssetCount > 0 Then
                                worker.ReportProgress(percentComplete, curStat)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If

                    Next
                    '*** End of Enumerate itemFixedAssetI
                End If
            End If
        ElseIf responseItem.StatusSeverity = "Error" Then
            ' An error status is raised as an exception, so the worker completes with e.Error set
            ' and OnWorkComplete shows the message.
            Throw New Exception(responseItem.StatusMessage)
        End If

        ' A cancelled run skips all inserts, so ExportResults keeps the reshaped columns and no
        ' rows.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            itemFixedAssetQueryRq = Nothing
            msgSetRs = Nothing
            itemFixedAssetQueryRs = Nothing
            responseItem = Nothing
            responseType = Nothing
            itemFixedAssetRetList = Nothing
            itemFixedAssetRet = Nothing
            ' Stored as the last column index so the loops below can run from 0 through dataCols.
            Dim dataCols As Integer = dataSet.Tables("temp").Columns.Count - 1
            Dim dataRows As Integer = dataSet.Tables("temp").Rows.Count

            Dim dataColsLI As Integer = dataSet.Tables("tempLI").Columns.Count - 1
            Dim dataRowsLI As Integer = dataSet.Tables("tempLI").Rows.Count

            Dim rgx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each r As DataRow In dataSet.Tables("temp").Rows
                For x As Integer = 0 To dataCols
                    If Not r(x) Is DBNull.Value Then
                        ' Each control character becomes one semicolon, so "Line1" followed by CR
                        ' and LF and then "Line2" becomes "Line1;;Line2".
                        r(x) = rgx.Replace(r(x), ";")
                        ' Commas, single quotes and pipes are removed because each value is placed
                        ' between single quotes in the comma-separated INSERT text below.
                        r(x) = Replace(r(x).ToString, ",", "")
                        r(x) = Replace(r(x).ToString, "'", "")
                        r(x) = Replace(r(x).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each r As DataRow In dataSet.Tables("tempLI").Rows
                    For x As Integer = 0 To dataColsLI
                        If Not r(x) Is DBNull.Value Then
                            r(x) = rgx.Replace(r(x), ";")
                            r(x) = Replace(r(x).ToString, ",", "")
                            r(x) = Replace(r(x).ToString, "'", "")
                            r(x) = Replace(r(x).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            Dim resultsColList As String = ""
            Dim resultsColSB As StringBuilder = New StringBuilder()

            For Each column As DataColumn In dataSet.Tables("temp").Columns
                resultsColSB.Append(column.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the trailing comma left by the loop, giving a list such as
            ' "QuickbooksID,IsActive,...".
            resultsColList = resultsColSB.ToString.TrimEnd(",")

            For Each row As DataRow In dataSet.Tables("temp").Rows

                Dim resultsRowList As String = ""
                Dim columnName As DataColumn
                Dim resultsRowSB As StringBuilder = New StringBuilder()

                For Each columnName In dataSet.Tables("temp").Columns
                    ' Every value is sent as a quoted string literal, whatever the column's
                    ' SQLType; a DBNull cell becomes '' because its ToString is empty.
                    resultsRowSB.Append("'" + row(columnName.ColumnName).ToString + "',")
                Next
                resultsRowList = resultsRowSB.ToString.TrimEnd(",")

                ' One INSERT is run per asset; its columns include any CSTM_ columns added during
                ' the loop.
                sql_str_getResultsTable.CommandText = "INSERT INTO ExportResults (" & resultsColList & ") VALUES (" & resultsRowList & ")"
                sql_str_getResultsTable.ExecuteNonQuery()
            Next

            If IncludeLineItems = True Then
                Dim resultsColListLI As String = ""
                Dim resultsColSBLI As StringBuilder = New StringBuilder()

                For Each column As DataColumn In dataSet.Tables("tempLI").Columns
                    resultsColSBLI.Append(column.ColumnName.ToString & ",")
                Next
                resultsColListLI = resultsColSBLI.ToString.TrimEnd(",")


                For Each row As DataRow In dataSet.Tables("tempLI").Rows
                    Dim resultsRowListLI As String = ""
                    Dim columnNameLI As DataColumn
                    Dim resultsRowSBLI As StringBuilder = New StringBuilder()

                    For Each columnNameLI In dataSet.Tables("tempLI").Columns
                        resultsRowSBLI.Append("'" + row(columnNameLI.ColumnName).ToString + "',")
                    Next

                    resultsRowListLI = resultsRowSBLI.ToString.TrimEnd(",")

                    sql_str_getResultsTable.CommandText = "INSERT INTO LineItemResults (" & resultsColListLI & ") VALUES (" & resultsRowListLI & ")"
                    sql_str_getResultsTable.ExecuteNonQuery()
                Next
            End If

            ' IsIncluded is compared with the text 'False'; columns marked as not included are
            ' dropped only after the data is inserted, so ExportResults keeps only the included
            ' fields.
            sql_str_getResultsTable.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            sql_reader_getResultsTable = sql_str_getResultsTable.ExecuteReader

            While sql_reader_getResultsTable.Read
                If Not sql_reader_getResultsTable.Item(0) Is DBNull.Value Then
                    sql_str_getResultsTable.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sql_reader_getResultsTable.Item(0).ToString
                    sql_str_getResultsTable.ExecuteNonQuery()
                End If
            End While

            ' The worker ends after this status, and OnWorkComplete then runs DisposeBW, which
            ' ends the QuickBooks session.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")


        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If


        ' Flush Memory
        sql_str_getResultsTable.Dispose()
        ' The reader disposed here is the last one opened: the excluded-fields reader after a
        ' finished run, or an already closed one after a cancellation.
        sql_reader_getResultsTable.Dispose()
        dataSet.Tables.Clear()
        dataSet.Dispose()


        ' Sync Code Ends Here

    End Sub

End Module
