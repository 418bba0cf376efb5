' Exports the service items from QuickBooks, through the QBFC library, into the local SQL Server
' Compact tables ExportResults and, when requested, LineItemResults. InitializeBW runs on the
' form's thread. It copies the options from the Start form into module fields, opens the QBFC
' session and the database connection, and starts a BackgroundWorker only if both succeed. OnWork
' rebuilds the result tables from the Fields and LineItemFields definitions, sends one
' ItemServiceQuery, and stages each returned service in an in-memory DataTable. It then scrubs the
' text and inserts the rows with parameterized INSERTs. OnProgressChanged and OnWorkComplete
' report back to the form, and DisposeBW closes the connection, worker and session after each
' worker run.
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Text
Imports Interop.QBFC10


Module ModServices

    ''' <summary>
    ''' A new worker is created by each successful InitializeBW. AbortBW and OnWork both use this
    ''' field, so it is Nothing until the first export starts.
    ''' </summary>
    Dim worker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' True while InitializeBW is opening connections. AbortBW drops any cancel request that
    ''' arrives while this is set.
    ''' </summary>
    Dim isInitializing As Boolean = False
    ''' <summary>
    ''' This flag and isSQLConFailure are set by InitializeBW when opening the QBFC session or the
    ''' database fails. Either one keeps the worker from starting and shows the matching message
    ''' with conFailMsg.
    ''' </summary>
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set inside OnWork's record loop when a cancel is seen. OnWork then skips the writes, and
    ''' OnWorkComplete reports the export as cancelled instead of complete.
    ''' </summary>
    Dim IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the exception text from whichever connection step failed, and is appended to the
    ''' message box as Details.
    ''' </summary>
    Dim conFailMsg As String = Nothing

    ''' <summary>
    ''' Copied from the form's radio buttons at start. IncludeLineItems adds the LineItemResults
    ''' rebuild, and IncludeCustomItems requests custom fields, which may add CSTM_ columns.
    ''' </summary>
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    Dim StartDate As Date = Nothing
    Dim EndDate As Date = Nothing
    ''' <summary>
    ''' Selects which Fields rows (by FieldType) and LineItemFields rows (by RecordType) define the
    ''' export columns. Every definition query in OnWork filters on this value.
    ''' </summary>
    Dim FieldType As String = "Services"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each such character in a staged
    ''' value is replaced by a semicolon before insert.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Created in InitializeBW. OnWork appends the single service query to it, and DisposeBW clears
    ''' it.
    ''' </summary>
    Dim msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager is kept for the module's lifetime. Each export opens and begins a
    ''' session on it, and DisposeBW or the failure paths end and close it.
    ''' </summary>
    Dim SessMgr As New QBSessionManager

    ''' <summary>
    ''' Shared by three methods: InitializeBW opens it, OnWork runs every command on it, and
    ''' DisposeBW closes it. |DataDirectory| resolves to the application's data directory.
    ''' </summary>
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    ''' <summary>
    ''' Must run on the form's thread, because it reads Start's controls directly and shows message
    ''' boxes. The worker is started only after both the QBFC session and the database connection
    ''' are open.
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

        ' OnWork reads these copied values rather than the controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True

        Dim result_Field As String = ""

        Dim sAN As String = My.Settings.QBAppName
        Dim sV As String = My.Settings.QBRelease
        Dim sI As Short = My.Settings.QBImplementation

        Try
            msgSetRq = SessMgr.CreateMsgSetRequest(sV, sI, 0)

            ' Actually connect to Quickbooks 
            SessMgr.OpenConnection("", sAN.ToString)
            ' The request set is created before connecting. OpenConnection takes an application ID
            ' (empty here) and the application name. BeginSession with an empty path attaches to
            ' the company file currently open in QuickBooks, and omDontCare accepts whichever open
            ' mode it is in.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            ' A failure here also saves QBConOK as False in the user settings, so the failed state
            ' is still recorded after a restart.
            conFailMsg = ex.Message.ToString()  'technical message
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each have their own Try, so a failure ending a
            ' session that never began still lets the connection close.
            Try
                SessMgr.EndSession()
            Catch ee As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ee As Exception
                'do nothing, just cleanup
            End Try
        End Try

        ' The database is opened only after QBFC succeeds. If opening it fails, the already open
        ' QBFC session is ended and closed here, because no worker will run DisposeBW.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()

            Catch ex As Exception
                conFailMsg = ex.Message.ToString()  'technical message
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ee As Exception
                    'do nothing, just cleanup
                End Try
            End Try
        End If

        ' At most one of the two failure branches is taken, since the database is tried only after
        ' QBFC succeeds. Either branch returns control to the form through Start.ExportCancelled.
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your " _
                & "connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting " _
                & "section of the User's Guide for more information." + vbCrLf + vbCrLf + "Details: " + conFailMsg,
                "IxbeBex Info",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

            Start.ExportCancelled()
        End If

        If isSQLConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbCrLf + vbCrLf + "Details: " + conFailMsg,
                "IxbeBex Info",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

            Start.ExportCancelled()
        End If

        ' Progress reporting and cancellation are enabled because OnWork calls ReportProgress and
        ' AbortBW calls CancelAsync. Both calls throw InvalidOperationException on a worker
        ' without these settings.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared just before RunWorkerAsync, so AbortBW can cancel from this point on.
            isInitializing = False

            worker.RunWorkerAsync()
        End If

    End Sub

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
    ''' Called from the form to stop an export. It does nothing while InitializeBW is still
    ''' connecting. Otherwise it only requests cancellation, which OnWork notices at the start of
    ''' each record-loop iteration.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then
        Else
            worker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs after OnWork returns or throws, and calls DisposeBW on both paths before the form is
    ''' notified.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' On a worker exception, the message is shown and ExportCancelled is called.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
            Exit Sub
        Else
            DisposeBW()
        End If

        ' IsSyncCancelled is set only inside the record loop. So a cancel that arrives after the
        ' loop, or when no services come back, still ends as ExportComplete.
        If IsSyncCancelled = False Then Start.ExportComplete()
        If IsSyncCancelled = True Then Start.ExportCancelled()


    End Sub


    ''' <summary>
    ''' Start.Invoke runs ChangeProgressBar on the thread that owns the form and waits for it to
    ''' finish. e.UserState carries the status text that was passed to ReportProgress.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    Private Delegate Sub ChangeProgressBarHandler(percentage As Integer, curStat As String)
    ''' <summary>
    ''' The percentage must lie within the progress bar's Minimum to Maximum range, or assigning
    ''' Value throws.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and uses only module fields and thread_conn. It works in order:
    ''' reshape the tables, query, stage, scrub, insert, then prune. Any exception escapes to
    ''' OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)


        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim sCmd = New SqlCeCommand
        sCmd.Connection = thread_conn

        ' Drops every ExportResults column except RowID, including CSTM_ columns added by an
        ' earlier run, so the table can be rebuilt from the current Fields list.
        sCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim reader1 = sCmd.ExecuteReader
        While reader1.Read
            If reader1.Item(0) IsNot System.DBNull.Value Then
                If reader1.Item(0).ToString <> "RowID" Then
                    sCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader1.Item(0).ToString
                    sCmd.ExecuteNonQuery()
                End If
            End If
        End While

        ' Each Fields row for this FieldType is re-added with its stored SQLType. For example,
        ' FieldName ShortName with SQLType nvarchar(250) becomes ADD COLUMN ShortName
        ' nvarchar(250).
        sCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader1.Close()
        reader1 = sCmd.ExecuteReader
        While reader1.Read
            If reader1.Item(0) IsNot System.DBNull.Value Then
                sCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader1.Item(0).ToString & " " & reader1.Item(1).ToString
                sCmd.ExecuteNonQuery()
            End If
        End While
        ' Old result rows are removed right after the reshape. A run cancelled later therefore
        ' leaves ExportResults empty, with the new column set.
        sCmd.CommandText = "DELETE From ExportResults"
        sCmd.ExecuteNonQuery()

        ' The same drop, re-add and empty steps run on LineItemResults only when line items were
        ' requested. Otherwise that table keeps its previous shape and rows.
        If IncludeLineItems = True Then
            sCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader1.Close()
            reader1 = sCmd.ExecuteReader
            While reader1.Read
                If reader1.Item(0) IsNot System.DBNull.Value Then
                    If reader1.Item(0).ToString <> "RowID" Then
                        sCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader1.Item(0).ToString
                        sCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            sCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader1.Close()
            reader1 = sCmd.ExecuteReader
            While reader1.Read
                If reader1.Item(0) IsNot System.DBNull.Value Then
                    sCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader1.Item(0).ToString & " " & reader1.Item(1).ToString
                    sCmd.ExecuteNonQuery()
                End If
            End While
            sCmd.CommandText = "DELETE From LineItemResults"
            sCmd.ExecuteNonQuery()
        End If

        'we have everything we need now to pass over to the QB requester
        Dim reqSrvQ As IItemServiceQuery = Nothing
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim respList As IResponseList = Nothing

        Dim rawMsg As IResponse = Nothing
        Dim respType As IResponseType = Nothing
        Dim rs As IItemServiceRetList = Nothing

        Dim ret As IItemServiceRet = Nothing

        Dim x As Integer = 0
        Dim RecCount As Integer = 0

        ' Create the Request Message 
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        ' Exactly one ItemServiceQuery is appended. roeContinue tells QuickBooks to keep
        ' processing after an error, and the outcome is read from the first response below.
        reqSrvQ = msgSetRq.AppendItemServiceQueryRq()
        ' asAll returns both active and inactive services, whereas the default filter returns only
        ' active ones.
        reqSrvQ.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        If IncludeCustomItems = True Then
            ' Owner ID "0" asks for custom-field values to come back with each item; the loop
            ' reads them from DataExtRetList.
            reqSrvQ.OwnerIDList.Add("0")
        End If

        'Prepare Data storage
        Dim dset As New DataSet
        ' "temp" stages service rows and "tempLI" stages line-item rows. Their columns come from
        ' the same field lists used for the table reshape, so the staged names match the table
        ' columns.
        dset.Tables.Add("temp")
        dset.Tables.Add("tempLI")
        Dim drow As DataRow = Nothing
        Dim drowLI As DataRow = Nothing

        ' Columns added by name only are String-typed, so every staged value is text. They are
        ' added in query order, which also fixes the INSERT column order.
        sCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader1.Close()
        reader1 = sCmd.ExecuteReader
        While reader1.Read
            dset.Tables("temp").Columns.Add(reader1.Item(0).ToString)
        End While

        If IncludeLineItems = True Then
            sCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader1.Close()
            reader1 = sCmd.ExecuteReader
            While reader1.Read
                dset.Tables("tempLI").Columns.Add(reader1.Item(0).ToString)
            End While
        End If

        Dim tmpListID As String = Nothing
        Dim tmpActive As String = Nothing
        Dim tmpTimeCreated As String = Nothing
        Dim tmpTimeModified As String = Nothing
        Dim tmpName As String = Nothing
        Dim tmpFullName As String = Nothing
        Dim tmpParent As String = Nothing
        Dim tmpSublevel As String = Nothing
        Dim tmpUOM As String = Nothing
        Dim tmpTaxCode As String = Nothing

        Dim tmpSoP_Desc As String = Nothing
        Dim tmpSoP_Price As String = Nothing
        Dim tmpSoP_PricePer As String = Nothing
        Dim tmpSoP_Account As String = Nothing
        Dim tmpSaP_SDesc As String = Nothing
        Dim tmpSaP_SPrice As String = Nothing
        Dim tmpSaP_IAccount As String = Nothing
        Dim tmpSaP_PDesc As String = Nothing
        Dim tmpSaP_PCost As String = Nothing
        Dim tmpSaP_EAccount As String = Nothing
        Dim tmpSaP_PV As String = Nothing

        Dim tmpName2 As String = Nothing
        Dim tmpValue2 As String = Nothing

        ' BEGIN THE SYNC
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        ' DoRequests sends the whole request set and blocks the worker thread until QuickBooks
        ' answers.
        respList = msgSetRs.ResponseList
        ' What most developers fail to do is look at what actually came back from QB.  Iterating through the response
        ' list and checking the status code/info and the details of the response is a great way to see what actually happened.
        '   This is also great for troubleshooting.
        rawMsg = respList.GetAt(0)
        ' Only the first response is examined, since only one request is appended. An error
        ' status ends the run with its message. Any other non-zero status writes no rows but
        ' still runs the finalize steps below.
        If rawMsg.StatusCode = 0 Then
            ' Get the actual response object for the current request exposed as a property of the response
            ' message.
            respType = rawMsg.Type
            If respType.GetValue = ENResponseType.rtItemServiceQueryRs Then
                rs = rawMsg.Detail      'watch how many details polymorphically come back in this object
                ' RecCount is the last index, not the count. For example, 5 services give RecCount
                ' 4, so the test RecCount + 1 > 0 simply means Count > 0.
                RecCount = rs.Count - 1  ' Returned by Zero-based array calibration 
                If RecCount + 1 > 0 Then

                    ' Values to report back in the status Bar
                    Dim percentComplete As Double = 0
                    Dim statusText As String = ""

                    ' The loop always runs to RecCount. After a cancel, each remaining iteration
                    ' only sets IsSyncCancelled, and rows already staged are never written.
                    For x = 0 To RecCount
                        If Not (worker.CancellationPending = True) Then

                            ' With 5 services, x = 2 gives (2 / 4) * 100 = 50 and the status
                            ' "record # 3 of 5", and the last record reaches 100. With one service
                            ' RecCount is 0 and the division yields NaN, but that value is never
                            ' reported because the ReportProgress call needs RecCount > 0.
                            percentComplete = ((x / RecCount) * 100)
                            statusText = "Status: Exporting record # " & (x + 1).ToString & " of " & (RecCount + 1).ToString
                            ' Every holding value is reset to "" each iteration, so a field absent
                            ' from one service does not carry over the previous service's value.
                            tmpListID = ""
                            tmpActive = ""
                            tmpTimeCreated = ""
                            tmpTimeModified = ""
                            tmpName = ""
                            tmpFullName = ""
                            tmpParent = ""
                            tmpSublevel = ""
                            tmpUOM = ""
                            tmpTaxCode = ""

                            tmpSoP_Desc = ""
                            tmpSoP_Price = ""
                            tmpSoP_PricePer = ""
                            tmpSoP_Account = ""
                            tmpSaP_SDesc = ""
                            tmpSaP_SPrice = ""
                            tmpSaP_IAccount = ""
                            tmpSaP_PDesc = ""
                            tmpSaP_PCost = ""
                            tmpSaP_EAccount = ""
                            tmpSaP_PV = ""

                            ret = rs.GetAt(x)

                            ' Each QBFC element is checked for Nothing before GetValue, because
                            ' optional elements absent from the response come back as Nothing.
                            If ret.ListID IsNot Nothing Then tmpListID = ret.ListID.GetValue
                            ' CStr turns the Boolean into "True" or "False" and the dates into
                            ' culture-formatted text, matching the all-text staging columns.
                            If ret.IsActive IsNot Nothing Then tmpActive = CStr(ret.IsActive.GetValue)
                            If ret.TimeCreated IsNot Nothing Then tmpTimeCreated = CStr(ret.TimeCreated.GetValue)
                            If ret.TimeModified IsNot Nothing Then tmpTimeModified = CStr(ret.TimeModified.GetValue)

                            If ret.Name IsNot Nothing Then tmpName = ret.Name.GetValue
                            If ret.FullName IsNot Nothing Then tmpFullName = ret.FullName.GetValue
                            If ret.ParentRef IsNot Nothing Then
                                If ret.ParentRef.FullName IsNot Nothing Then
                                    tmpParent = ret.ParentRef.FullName.GetValue
                                End If
                            End If
                            If ret.Sublevel IsNot Nothing Then tmpSublevel = CStr(ret.Sublevel.GetValue)
                            If ret.UnitOfMeasureSetRef IsNot Nothing Then
                                If ret.UnitOfMeasureSetRef.FullName IsNot Nothing Then tmpUOM = ret.UnitOfMeasureSetRef.FullName.GetValue
                            End If
                            If ret.SalesTaxCodeRef IsNot Nothing Then
                                If ret.SalesTaxCodeRef.FullName IsNot Nothing Then tmpTaxCode = ret.SalesTaxCodeRef.FullName.GetValue
                            End If

                            ' Whichever of SalesOrPurchase and SalesAndPurchase is present fills
                            ' its SoP_ or SaP_ values. A group that is absent stays as empty
                            ' strings, and amounts are kept as text through GetAsString.
                            If ret.ORSalesPurchase IsNot Nothing Then
                                If ret.ORSalesPurchase.SalesOrPurchase IsNot Nothing Then
                                    If ret.ORSalesPurchase.SalesOrPurchase.Desc IsNot Nothing Then tmpSoP_Desc = ret.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                    If ret.ORSalesPurchase.SalesOrPurchase.ORPrice IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesOrPurchase.ORPrice.Price IsNot Nothing Then tmpSoP_Price = ret.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetAsString
                                    End If
                                    If ret.ORSalesPurchase.SalesOrPurchase.ORPrice IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent IsNot Nothing Then tmpSoP_PricePer = ret.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent.GetAsString
                                    End If
                                    If ret.ORSalesPurchase.SalesOrPurchase.AccountRef IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName IsNot Nothing Then tmpSoP_Account = ret.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName.GetValue
                                    End If
                                End If
                                If ret.ORSalesPurchase.SalesAndPurchase IsNot Nothing Then
                                    If ret.ORSalesPurchase.SalesAndPurchase.SalesDesc IsNot Nothing Then tmpSaP_SDesc = ret.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                    If ret.ORSalesPurchase.SalesAndPurchase.SalesPrice IsNot Nothing Then tmpSaP_SPrice = ret.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetAsString
                                    If ret.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName IsNot Nothing Then tmpSaP_IAccount = ret.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName.GetValue
                                    End If
                                    If ret.ORSalesPurchase.SalesAndPurchase.PurchaseDesc IsNot Nothing Then tmpSaP_PDesc = ret.ORSalesPurchase.SalesAndPurchase.PurchaseDesc.GetValue
                                    If ret.ORSalesPurchase.SalesAndPurchase.PurchaseCost IsNot Nothing Then tmpSaP_PCost = ret.ORSalesPurchase.SalesAndPurchase.PurchaseCost.GetAsString
                                    If ret.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName IsNot Nothing Then tmpSaP_EAccount = ret.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName.GetValue
                                    End If
                                    If ret.ORSalesPurchase.SalesAndPurchase.PrefVendorRef IsNot Nothing Then
                                        If ret.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName IsNot Nothing Then tmpSaP_PV = ret.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName.GetValue
                                    End If
                                End If
                            End If

                            ' Every column name assigned here must exist in Fields for this
                            ' FieldType. DataRow indexing by an unknown name throws
                            ' ArgumentException, which ends the export through e.Error.
                            drow = dset.Tables("temp").NewRow
                            drow("QuickbooksID") = tmpListID
                            drow("IsActive") = tmpActive
                            drow("DateCreated") = tmpTimeCreated
                            drow("LastModified") = tmpTimeModified
                            drow("ShortName") = tmpName
                            drow("LongName") = tmpFullName
                            drow("ParentName") = tmpParent
                            drow("Sublevel") = tmpSublevel
                            drow("UnitOfMeasure") = tmpUOM
                            drow("SalesTaxCode") = tmpTaxCode

                            drow("SoP_Description") = tmpSoP_Desc
                            drow("SoP_Price") = tmpSoP_Price
                            drow("SoP_PricePercent") = tmpSoP_PricePer
                            drow("SoP_Account") = tmpSoP_Account
                            drow("SaP_SalesDesc") = tmpSaP_SDesc
                            drow("SaP_SalesPrice") = tmpSaP_SPrice
                            drow("SaP_IncomeAcct") = tmpSaP_IAccount
                            drow("SaP_PurchaseDesc") = tmpSaP_PDesc
                            drow("SaP_PurchaseCost") = tmpSaP_PCost
                            drow("SaP_ExpenseAcct") = tmpSaP_EAccount
                            drow("SaP_PrefVendor") = tmpSaP_PV

                            ' Custom fields become columns on demand. The first service carrying a
                            ' given field adds it to ExportResults as nvarchar(250) and to the
                            ' staging table, and earlier rows keep DBNull in that column.
                            If IncludeCustomItems = True Then
                                If ret.DataExtRetList IsNot Nothing Then
                                    Dim rgx = New Regex("\W", RegexOptions.IgnoreCase)
                                    For CstIdx = 0 To ret.DataExtRetList.Count - 1
                                        tmpName2 = ""
                                        tmpValue2 = ""
                                        '  Iterate through each element of the list 
                                        Dim dataExtRet As IDataExtRet = ret.DataExtRetList.GetAt(CstIdx)

                                        If dataExtRet.DataExtName IsNot Nothing Then
                                            tmpName2 = dataExtRet.DataExtName.GetValue
                                            ' \W matches anything other than letters, digits and
                                            ' underscore. So a field named "Due Date" becomes
                                            ' "Due_Date" and then "CSTM_Due_Date", which contains
                                            ' only word characters and can go straight into ALTER
                                            ' TABLE.
                                            tmpName2 = rgx.Replace(tmpName2, "_")
                                            tmpName2 = "CSTM_" & tmpName2
                                        End If
                                        If dataExtRet.DataExtValue IsNot Nothing Then
                                            ' An empty value and a missing value both stage as "".
                                            If dataExtRet.DataExtValue.IsEmpty Then
                                                tmpValue2 = ""
                                            Else
                                                tmpValue2 = dataExtRet.DataExtValue.GetValue
                                            End If
                                        End If

                                        ' A data extension without a name is skipped entirely, and
                                        ' its value is discarded.
                                        If tmpName2 IsNot Nothing AndAlso tmpName2 <> "" Then
                                            ' The check uses the staging table, not the database.
                                            ' That works because the database lost all CSTM_
                                            ' columns at the start of this run, so both hold the
                                            ' same custom columns.
                                            If dset.Tables("temp").Columns.Contains(tmpName2) = False Then
                                                'we have a custom field not yet in the list
                                                sCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & tmpName2 & " nvarchar(250)"
                                                sCmd.ExecuteNonQuery()
                                                dset.Tables("temp").Columns.Add(tmpName2)
                                                drow(tmpName2) = tmpValue2
                                            Else
                                                'we already added this column from a previous item, just assign value
                                                drow(tmpName2) = tmpValue2
                                            End If
                                        End If
                                    Next

                                End If
                            End If

                            dset.Tables("temp").Rows.Add(drow)
                            ' No progress is reported for a single service; the finalize report at
                            ' 100 follows instead.
                            If RecCount > 0 Then
                                worker.ReportProgress(CInt(percentComplete), statusText)
                            End If

                        Else
                            IsSyncCancelled = True
                        End If
                    Next x

                End If
            End If
        ElseIf rawMsg.StatusSeverity = "Error" Then
            Throw New Exception(rawMsg.StatusMessage)
        End If

        ' Scrubbing, inserting and pruning run only when not cancelled. A cancelled run leaves the
        ' result tables reshaped and empty.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            reqSrvQ = Nothing
            msgSetRs = Nothing
            respList = Nothing
            rawMsg = Nothing
            respType = Nothing
            rs = Nothing
            ret = Nothing

            ' numCol is the last column index, so the inner loops visit columns 0 through numCol
            ' inclusive.
            Dim numCol As Integer = dset.Tables("temp").Columns.Count - 1
            Dim numRows As Integer = dset.Tables("temp").Rows.Count

            Dim numColLI As Integer = dset.Tables("tempLI").Columns.Count - 1
            Dim numRowsLI As Integer = dset.Tables("tempLI").Rows.Count

            ' For example, "A\r\nO'Brien, Inc|X" becomes "A;;O'Brien, Inc|X" and then "A;;OBrien
            ' IncX". DBNull cells from late-added custom columns are left untouched.
            Dim rgx2 = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each expRow As DataRow In dset.Tables("temp").Rows
                For i As Integer = 0 To numCol
                    If expRow.Item(i) IsNot System.DBNull.Value Then
                        expRow.Item(i) = rgx2.Replace(expRow.Item(i), ";")
                        expRow.Item(i) = Replace(expRow.Item(i).ToString, ",", "")
                        expRow.Item(i) = Replace(expRow.Item(i).ToString, "'", "")
                        expRow.Item(i) = Replace(expRow.Item(i).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each expRowLI As DataRow In dset.Tables("tempLI").Rows
                    For i As Integer = 0 To numColLI
                        If expRowLI.Item(i) IsNot System.DBNull.Value Then
                            expRowLI.Item(i) = rgx2.Replace(expRowLI.Item(i), ";")
                            expRowLI.Item(i) = Replace(expRowLI.Item(i).ToString, ",", "")
                            expRowLI.Item(i) = Replace(expRowLI.Item(i).ToString, "'", "")
                            expRowLI.Item(i) = Replace(expRowLI.Item(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If


            ' BEGIN WRITING TO THE DATABASE
            Dim sqlFields As String = ""
            ' The column list is built once from the staging table, so it includes the CSTM_
            ' columns added during the loop, in the order they were added.
            Dim fieldList As New StringBuilder
            For Each c As DataColumn In dset.Tables("temp").Columns
                fieldList.Append(c.ColumnName.ToString & ",")
            Next
            sqlFields = fieldList.ToString.TrimEnd(",")

            For Each r As DataRow In dset.Tables("temp").Rows
                Dim sqlValues As String = ""
                Dim valList As New StringBuilder
                ' Clearing per row restarts the numbering at @p0. ToString turns DBNull into "",
                ' so every value is bound as text and converting it to the column's SQLType is
                ' left to the database.
                sCmd.Parameters.Clear()
                For Each c As DataColumn In dset.Tables("temp").Columns
                    ' Parameters.Count is read before each add, so both calls produce the same
                    ' name. For three columns the VALUES text is "@p0,@p1,@p2", and @p0 to @p2
                    ' hold the row's values in column order.
                    valList.Append("@p" & sCmd.Parameters.Count.ToString & ",")
                    sCmd.Parameters.AddWithValue("@p" & sCmd.Parameters.Count.ToString, r(c.ColumnName).ToString)
                Next
                sqlValues = valList.ToString.TrimEnd(",")
                sCmd.CommandText = "INSERT INTO ExportResults (" & sqlFields & ") VALUES (" & sqlValues & ")"
                sCmd.ExecuteNonQuery()
            Next
            sCmd.Parameters.Clear()

            If IncludeLineItems = True Then
                Dim sqlFieldsLI As String = ""
                Dim fieldListLI As New StringBuilder
                For Each c As DataColumn In dset.Tables("tempLI").Columns
                    fieldListLI.Append(c.ColumnName.ToString & ",")
                Next
                sqlFieldsLI = fieldListLI.ToString.TrimEnd(",")

                For Each r As DataRow In dset.Tables("tempLI").Rows
                    Dim sqlValues As String = ""
                    Dim valList As New StringBuilder
                    sCmd.Parameters.Clear()
                    For Each c As DataColumn In dset.Tables("tempLI").Columns
                        valList.Append("@p" & sCmd.Parameters.Count.ToString & ",")
                        sCmd.Parameters.AddWithValue("@p" & sCmd.Parameters.Count.ToString, r(c.ColumnName).ToString)
                    Next
                    sqlValues = valList.ToString.TrimEnd(",")
                    sCmd.CommandText = "INSERT INTO LineItemResults (" & sqlFieldsLI & ") VALUES (" & sqlValues & ")"
                    sCmd.ExecuteNonQuery()
                Next
                sCmd.Parameters.Clear()
            End If

            ' Columns marked IsIncluded = 'False' are filled like the others and dropped only
            ' after the rows are written. ExportResults then keeps the included fields, RowID and
            ' any CSTM_ columns, since those never appear in Fields.
            sCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader1.Close()
            reader1 = sCmd.ExecuteReader
            While reader1.Read
                If reader1.Item(0) IsNot System.DBNull.Value Then
                    sCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader1.Item(0).ToString
                    sCmd.ExecuteNonQuery()
                End If
            End While

            ' This status is shown before OnWorkComplete runs DisposeBW, which does the actual
            ' disconnect.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If


        sCmd.Dispose()
        ' reader1 refers only to the last reader opened; each earlier reader is closed before it is
        ' replaced.
        reader1.Dispose()
        ' The staging tables are discarded here, so the export results remain only in the database
        ' tables.
        dset.Tables.Clear()
        dset.Dispose()
    End Sub

End Module
