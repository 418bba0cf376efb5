''' <summary>
''' Exports all QuickBooks Other Charge items, active and inactive, into the ExportResults table of
''' a local SQL Server Compact data file, and first reshapes that table to match the field list
''' stored for "Other Charges". InitializeBW must be called first. It reads the options from the
''' Start form, opens the QuickBooks session and the data-file connection, and starts a
''' BackgroundWorker only when both succeed. The worker's DoWork handler, OnWork, runs the query and
''' writes the rows. Progress goes back to Start's progress bar and status label through
''' OnProgressChanged, and AbortBW requests cancellation. OnWorkComplete releases the session,
''' connection and worker through DisposeBW, then tells Start whether the export completed or was
''' cancelled.
''' </summary>
Module ModOtherCharges
    ''' <summary>
    ''' Created anew by each successful InitializeBW and disposed in DisposeBW. AbortBW and OnWork
    ''' both reach it through this field.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is setting up. AbortBW ignores cancel requests while it is set, and
    ''' it is cleared just before the worker starts.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when opening the QuickBooks session fails; isSQLConFailure is set when opening the data
    ''' file fails. Either one stops InitializeBW from starting the worker.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation. OnWorkComplete reads this flag, not the
    ''' event's Cancelled property, to choose between ExportCancelled and ExportComplete, because
    ''' OnWork never sets e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the exception text from the last failed connection attempt, which InitializeBW appends
    ''' to its message box.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Copied from the Start form's radio buttons on each InitializeBW. IncludeLineItems makes
    ''' OnWork rebuild LineItemResults, and IncludeCustomItems makes it request and export custom
    ''' fields.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key into the Fields and LineItemFields tables. OnWork reads the names, SQL types and
    ''' IsIncluded flags of the rows whose FieldType or RecordType equals this text.
    ''' </summary>
    Private FieldType As String = "Other Charges"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. OnWork replaces each match with a
    ''' semicolon so that every stored value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Request set created by InitializeBW for the QuickBooks release and implementation held in
    ''' the settings. OnWork appends its single query to it, and DisposeBW clears it.
    ''' </summary>
    Private msgSetRq As Interop.QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves the module's whole lifetime. Each run opens a connection and
    ''' session on it, and DisposeBW ends both so the next run can open them again.
    ''' </summary>
    Private SessMgr As New Interop.QBFC10.QBSessionManager
    ''' <summary>
    ''' Connection to the local data file. It is opened by InitializeBW on the calling thread, used
    ''' by OnWork on the worker thread, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    ''' <summary>
    ''' Prepares and starts one export run. The flags are reset first because the module keeps them
    ''' between runs. The QuickBooks connection is attempted next, and the data file is opened only
    ''' if that worked. Each failure shows its own message and calls Start.ExportCancelled instead
    ''' of starting the worker.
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
        ' The options are copied from the Start form into module fields here, before the worker
        ' exists.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If
        Dim EmptySetting As String = ""
        Dim AppNameSetting As String = My.Settings.QBAppName
        Dim QBReleaseSetting As String = My.Settings.QBRelease
        Dim QBImplementationSetting As Short = My.Settings.QBImplementation

        Try
            ' The message set is built before the connection opens. If any of these three calls
            ' throws, the catch below marks QuickBooks as unreachable.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBReleaseSetting, QBImplementationSetting, 0)
            SessMgr.OpenConnection(EmptySetting, AppNameSetting.ToString)
            SessMgr.BeginSession(EmptySetting, Interop.QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' QBConOK is cleared and saved so the stored setting reflects the failed connection.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection sit in separate Try blocks, so a failure to end a
            ' session that never began does not stop the connection from being closed.
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
        End Try
        ' The data file is opened only after QuickBooks is connected. If opening it fails, the
        ' QuickBooks session just opened is ended and closed again, both inside one Try.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch exx As Exception
                End Try
            End Try
        End If
        ' isInitializing is cleared on each failure path as well, so the module does not stay in
        ' its initializing state after an abandoned run.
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
        ' The worker is created only when both connections are open. Handlers are attached to the
        ' new instance on each run. isInitializing is cleared just before RunWorkerAsync so that
        ' AbortBW can call CancelAsync from then on.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New System.ComponentModel.BackgroundWorker()
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Releases everything one run opened: the data-file connection, the worker, the queued
    ''' requests, and the QuickBooks session and connection. All steps share one Try, so an
    ''' exception in one step skips the steps after it and is discarded.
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
    ''' Requests cancellation of a running export. OnWork checks the request once per record, so the
    ''' record being processed finishes before rows stop being added.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        End If
        worker.CancelAsync()
    End Sub
    ''' <summary>
    ''' Runs when OnWork returns or throws. An exception from OnWork, such as the QuickBooks error
    ''' status it raises, arrives in e.Error; it is shown as a plain message and reported to Start
    ''' as a cancellation. Otherwise IsSyncCancelled decides which Start method is called. DisposeBW
    ''' runs first in both branches, so the session and connection are closed before Start is told.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, _
    ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            DisposeBW()
            System.Windows.Forms.MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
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
    ''' Uses Invoke to run ChangeProgressBar on the thread that owns the Start form. It passes the
    ''' percentage, plus the status text carried in UserState.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    ''' <summary>
    ''' Its signature matches ChangeProgressBar so that Control.Invoke can call it with both
    ''' arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Updates the bar and the status label. The percentage must lie within the bar's Minimum and
    ''' Maximum, or setting Value throws.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
    ''' <summary>
    ''' Worker body. It first rebuilds ExportResults, and LineItemResults when line items are
    ''' included, so their columns match the configured field lists. It then sends one Other Charge
    ''' query to QuickBooks, copies each returned item into an in-memory row and strips separator
    ''' characters. Finally it inserts the rows with parameterised INSERTs and drops the columns
    ''' marked as not included. Exceptions are not caught here and reach OnWorkComplete as e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, _
    ByVal e As System.ComponentModel.DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim thread_cmd1 As New System.Data.SqlServerCe.SqlCeCommand
        thread_cmd1.Connection = thread_conn
        ' Every column of ExportResults except RowID is dropped, so no column from an earlier run
        ' or another layout remains before the configured ones are added again.
        thread_cmd1.CommandText = ("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'")
        Dim cntr1 As System.Data.SqlServerCe.SqlCeDataReader = thread_cmd1.ExecuteReader
        While cntr1.Read
            If cntr1(0) Is DBNull.Value Then

            Else
                If cntr1(0).ToString <> "RowID" Then
                    thread_cmd1.CommandText = ("ALTER TABLE ExportResults DROP COLUMN " + cntr1(0).ToString)
                    thread_cmd1.ExecuteNonQuery()
                End If
            End If
        End While
        cntr1.Close()
        ' Each configured field becomes a column with the SQL type stored beside it. For example,
        ' a row with FieldName ShortName and SQLType nvarchar(250) yields ALTER TABLE
        ' ExportResults ADD COLUMN ShortName nvarchar(250).
        thread_cmd1.CommandText = ("SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'")
        cntr1 = thread_cmd1.ExecuteReader
        While cntr1.Read
            If cntr1(0) Is DBNull.Value Then

            Else
                thread_cmd1.CommandText = ("ALTER TABLE ExportResults ADD COLUMN " + cntr1(0).ToString + " " + cntr1(1).ToString)
                thread_cmd1.ExecuteNonQuery()
            End If
        End While
        cntr1.Close()
        ' Old rows are removed so the table holds only this run's results. This happens before
        ' QuickBooks is queried, so a later cancellation or error leaves the table empty.
        thread_cmd1.CommandText = ("DELETE From ExportResults")
        thread_cmd1.ExecuteNonQuery()

        ' LineItemResults is rebuilt the same way from LineItemFields, keyed by RecordType instead
        ' of FieldType.
        If IncludeLineItems = True Then
            thread_cmd1.CommandText = ("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'")
            cntr1 = thread_cmd1.ExecuteReader
            While cntr1.Read
                If cntr1(0) Is DBNull.Value Then

                Else
                    If cntr1(0).ToString <> "RowID" Then
                        thread_cmd1.CommandText = ("ALTER TABLE LineItemResults DROP COLUMN " + cntr1(0).ToString)
                        thread_cmd1.ExecuteNonQuery()
                    End If
                End If
            End While
            cntr1.Close()
            thread_cmd1.CommandText = ("SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'")
            cntr1 = thread_cmd1.ExecuteReader
            While cntr1.Read
                If cntr1(0) Is DBNull.Value Then

                Else
                    thread_cmd1.CommandText = ("ALTER TABLE LineItemResults ADD COLUMN " + cntr1(0).ToString + " " + cntr1(1).ToString)
                    thread_cmd1.ExecuteNonQuery()
                End If
            End While
            cntr1.Close()
            thread_cmd1.CommandText = ("DELETE From LineItemResults")
            thread_cmd1.ExecuteNonQuery()
        End If

        Dim QBItemOtherChargeQueryRq As Interop.QBFC10.IItemOtherChargeQuery = Nothing
        Dim QBItemOtherChargeQueryResult As Interop.QBFC10.IItemOtherChargeRetList
        Dim QBResponseSet As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim QBResponseList As Interop.QBFC10.IResponseList = Nothing
        Dim QBResponse As Interop.QBFC10.IResponse = Nothing
        Dim QBResponseType As Interop.QBFC10.IResponseType = Nothing
        Dim QBItemOtherChargeQueryResult_Ind As Interop.QBFC10.IItemOtherChargeRet = Nothing
        Dim cnt As Integer = 0
        Dim QBDataExtResult_Ind As Interop.QBFC10.IDataExtRet = Nothing
        Dim Temp_DT As New DataSet

        Dim QB_ListID As String
        Dim QB_IsActive As String
        Dim QB_TimeCreated As String
        Dim QB_TimeModified As String
        Dim QB_Name As String
        Dim QB_FullName As String
        Dim QB_ParentFullName As String
        Dim QB_Sublevel As String
        Dim QB_SalesTaxCodeName As String
        Dim QB_SpecialItemType As String
        Dim QB_Sop_Desc As String
        Dim QB_Sop_Price As String
        Dim QB_Sop_PricePercent As String
        Dim QB_Sop_AccountName As String
        Dim QB_Sap_SalesDesc As String
        Dim QB_Sap_SalesPrice As String
        Dim QB_Sap_IncomeAccount As String
        Dim QB_Sap_PurchaseDesc As String
        Dim QB_Sap_PurchaseCost As String
        Dim QB_Sap_ExpenseAccount As String
        Dim QB_Sap_PrefVendor As String
        Dim QB_CustomFieldName As String
        Dim QB_CustomFieldValue As String

        Dim QBendIndex As Integer = 0
        ' The on-error rule is set on the request set before the query is appended and before
        ' DoRequests sends it.
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeRollback

        ' Only one query is appended, so the response list read below holds one response, which
        ' GetAt(0) takes.
        QBItemOtherChargeQueryRq = msgSetRq.AppendItemOtherChargeQueryRq()
        ' asAll returns inactive items as well as active ones, and IsActive is exported so the two
        ' can be told apart.
        QBItemOtherChargeQueryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(Interop.QBFC10.ENActiveStatus.asAll)
        ' Owner ID 0 is added so the returned items carry the data extensions that the
        ' custom-field loop later reads from DataExtRetList.
        If IncludeCustomItems = True Then
            QBItemOtherChargeQueryRq.OwnerIDList.Add("0")
        End If

        ' temp collects one row per item, with a column for every field listed in Fields; tempLI
        ' gets the LineItemFields columns. The column names of temp become the INSERT column list,
        ' so they must match the columns just added to ExportResults.
        Temp_DT.Tables.Add("temp")
        Temp_DT.Tables.Add("tempLI")
        Dim Temp_dr As DataRow = Nothing
        Dim Temp_drLI As DataRow = Nothing
        Dim cntr As System.Data.SqlServerCe.SqlCeDataReader
        thread_cmd1.CommandText = ("SELECT FieldName From Fields Where FieldType = '" & FieldType & "'")
        cntr = thread_cmd1.ExecuteReader
        While cntr.Read
            Temp_DT.Tables("temp").Columns.Add(cntr(0).ToString)
        End While
        cntr.Close()
        If IncludeLineItems = True Then
            thread_cmd1.CommandText = ("SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'")
            cntr = thread_cmd1.ExecuteReader
            While cntr.Read
                Temp_DT.Tables("tempLI").Columns.Add(cntr(0).ToString)
            End While
            cntr.Close()
        End If

        QB_ListID = Nothing
        QB_IsActive = Nothing
        QB_TimeCreated = Nothing
        QB_TimeModified = Nothing
        QB_Name = Nothing
        QB_FullName = Nothing
        QB_ParentFullName = Nothing
        QB_Sublevel = Nothing
        QB_SalesTaxCodeName = Nothing
        QB_SpecialItemType = Nothing
        QB_Sop_Desc = Nothing
        QB_Sop_Price = Nothing
        QB_Sop_PricePercent = Nothing
        QB_Sop_AccountName = Nothing
        QB_Sap_SalesDesc = Nothing
        QB_Sap_SalesPrice = Nothing
        QB_Sap_IncomeAccount = Nothing
        QB_Sap_PurchaseDesc = Nothing
        QB_Sap_PurchaseCost = Nothing
        QB_Sap_ExpenseAccount = Nothing
        QB_Sap_PrefVendor = Nothing
        QB_CustomFieldName = Nothing
        QB_CustomFieldValue = Nothing

        ' DoRequests sends the request set and waits for QuickBooks to answer. The "awaiting
        ' response" status was reported at the start to cover this wait.
        QBResponseSet = SessMgr.DoRequests(msgSetRq)
        QBResponseList = QBResponseSet.ResponseList
        QBResponse = QBResponseList.GetAt(0)

        ' An error status ends the run with its message. Any other non-zero status adds no rows, and
        ' the run still ends as a completed export.
        If QBResponse.StatusCode = 0 Then
            QBResponseType = QBResponse.Type
            If QBResponseType.GetValue = Interop.QBFC10.ENResponseType.rtItemOtherChargeQueryRs Then
                QBItemOtherChargeQueryResult = QBResponse.Detail
                ' QBendIndex is the last index, Count - 1. With no items it is -1, and the test
                ' below skips the loop.
                QBendIndex = QBItemOtherChargeQueryResult.Count - 1
                If QBendIndex + 1 > 0 Then
                    Dim ProgressMade As Double = 0
                    Dim ProgressCurrent As String = ""
                    For cnt = 0 To QBendIndex
                        If worker.CancellationPending = False Then
                            ' Progress is the record index divided by the last index. With 5 items
                            ' QBendIndex is 4, so index 2 gives 50 and the last index gives 100.
                            ' With one item this is 0/0, which is why progress is reported only
                            ' when QBendIndex is greater than 0.
                            ProgressMade = (cnt / QBendIndex) * 100
                            ProgressCurrent = "Status: Exporting record # " & (cnt + 1).ToString & " of " & (QBendIndex + 1).ToString

                            ' Every field is reset to an empty string for each item. A value that
                            ' QuickBooks omits for this item is therefore written as empty rather
                            ' than carried over from the previous item.
                            QB_ListID = ""
                            QB_IsActive = ""
                            QB_TimeCreated = ""
                            QB_TimeModified = ""
                            QB_Name = ""
                            QB_FullName = ""
                            QB_ParentFullName = ""
                            QB_Sublevel = ""
                            QB_SalesTaxCodeName = ""
                            QB_SpecialItemType = ""
                            QB_Sop_Desc = ""
                            QB_Sop_Price = ""
                            QB_Sop_PricePercent = ""
                            QB_Sop_AccountName = ""
                            QB_Sap_SalesDesc = ""
                            QB_Sap_SalesPrice = ""
                            QB_Sap_IncomeAccount = ""
                            QB_Sap_PurchaseDesc = ""
                            QB_Sap_PurchaseCost = ""
                            QB_Sap_ExpenseAccount = ""
                            QB_Sap_PrefVendor = ""

                            QBItemOtherChargeQueryResult_Ind = QBItemOtherChargeQueryResult.GetAt(cnt)

                            ' Each QBFC element is Nothing when QuickBooks did not return it, so
                            ' it is tested before GetValue is called. Nested references such as
                            ' ParentRef.FullName are tested one level at a time.
                            If QBItemOtherChargeQueryResult_Ind.ListID Is Nothing Then
                            Else
                                QB_ListID = QBItemOtherChargeQueryResult_Ind.ListID.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.IsActive Is Nothing Then
                            Else
                                QB_IsActive = QBItemOtherChargeQueryResult_Ind.IsActive.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.TimeCreated Is Nothing Then
                            Else
                                QB_TimeCreated = QBItemOtherChargeQueryResult_Ind.TimeCreated.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.TimeModified Is Nothing Then
                            Else
                                QB_TimeModified = QBItemOtherChargeQueryResult_Ind.TimeModified.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.Name Is Nothing Then
                            Else
                                QB_Name = QBItemOtherChargeQueryResult_Ind.Name.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.FullName Is Nothing Then
                            Else
                                QB_FullName = QBItemOtherChargeQueryResult_Ind.FullName.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.ParentRef Is Nothing Then
                            Else
                                If QBItemOtherChargeQueryResult_Ind.ParentRef.FullName Is Nothing Then
                                Else
                                    QB_ParentFullName = QBItemOtherChargeQueryResult_Ind.ParentRef.FullName.GetValue
                                End If
                            End If

                            If QBItemOtherChargeQueryResult_Ind.Sublevel Is Nothing Then
                            Else
                                QB_Sublevel = QBItemOtherChargeQueryResult_Ind.Sublevel.GetValue
                            End If

                            If QBItemOtherChargeQueryResult_Ind.SalesTaxCodeRef Is Nothing Then
                            Else
                                If QBItemOtherChargeQueryResult_Ind.SalesTaxCodeRef.FullName Is Nothing Then
                                Else
                                    QB_SalesTaxCodeName = QBItemOtherChargeQueryResult_Ind.SalesTaxCodeRef.FullName.GetValue
                                End If
                            End If

                            If QBItemOtherChargeQueryResult_Ind.SpecialItemType Is Nothing Then
                            Else
                                ' GetAsString stores the enumeration's text form.
                                QB_SpecialItemType = QBItemOtherChargeQueryResult_Ind.SpecialItemType.GetAsString
                            End If

                            ' ORSalesPurchase carries either a SalesOrPurchase block or a
                            ' SalesAndPurchase block. Both are tested here and below, and the
                            ' fields of whichever block is absent stay empty.
                            If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase Is Nothing Then
                            Else
                                If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase Is Nothing Then
                                Else
                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.Desc Is Nothing Then
                                    Else
                                        QB_Sop_Desc = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                    End If

                                    ' ORPrice carries either a fixed Price or a PricePercent, so
                                    ' at most one of those two fields receives a value.
                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice.Price Is Nothing Then
                                        Else
                                            QB_Sop_Price = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetAsString
                                        End If
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent Is Nothing Then
                                        Else
                                            QB_Sop_PricePercent = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent.GetAsString
                                        End If
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.AccountRef Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName Is Nothing Then
                                        Else
                                            QB_Sop_AccountName = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName.GetValue
                                        End If
                                    End If
                                End If
                            End If

                            If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase Is Nothing Then
                            Else
                                If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase Is Nothing Then
                                Else
                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.SalesDesc Is Nothing Then
                                    Else
                                        QB_Sap_SalesDesc = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.SalesPrice Is Nothing Then
                                    Else
                                        QB_Sap_SalesPrice = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetAsString
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName Is Nothing Then
                                        Else
                                            QB_Sap_IncomeAccount = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName.GetValue
                                        End If
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PurchaseDesc Is Nothing Then
                                    Else
                                        QB_Sap_PurchaseDesc = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PurchaseDesc.GetValue
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PurchaseCost Is Nothing Then
                                    Else
                                        QB_Sap_PurchaseCost = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PurchaseCost.GetAsString
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName Is Nothing Then
                                        Else
                                            QB_Sap_ExpenseAccount = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName.GetValue
                                        End If
                                    End If

                                    If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PrefVendorRef Is Nothing Then
                                    Else
                                        If QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName Is Nothing Then
                                        Else
                                            QB_Sap_PrefVendor = QBItemOtherChargeQueryResult_Ind.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName.GetValue
                                        End If
                                    End If
                                End If
                            End If

                            ' Each assignment addresses a column by name, so Fields must list all
                            ' of these names for this field type. If one is missing, the indexer
                            ' throws and the run ends through e.Error.
                            Temp_dr = Temp_DT.Tables("temp").NewRow
                            Temp_dr("QuickbooksID") = QB_ListID
                            Temp_dr("IsActive") = QB_IsActive
                            Temp_dr("DateCreated") = QB_TimeCreated
                            Temp_dr("LastModified") = QB_TimeModified
                            Temp_dr("ShortName") = QB_Name
                            Temp_dr("LongName") = QB_FullName
                            Temp_dr("ParentName") = QB_ParentFullName
                            Temp_dr("Sublevel") = QB_Sublevel
                            Temp_dr("SalesTaxCode") = QB_SalesTaxCodeName
                            Temp_dr("SpecialItemType") = QB_SpecialItemType
                            Temp_dr("SoP_Description") = QB_Sop_Desc
                            Temp_dr("SoP_Price") = QB_Sop_Price
                            Temp_dr("SoP_PricePercent") = QB_Sop_PricePercent
                            Temp_dr("SoP_Account") = QB_Sop_AccountName
                            Temp_dr("SaP_SalesDesc") = QB_Sap_SalesDesc
                            Temp_dr("SaP_SalesPrice") = QB_Sap_SalesPrice
                            Temp_dr("SaP_IncomeAcct") = QB_Sap_IncomeAccount
                            Temp_dr("SaP_PurchaseDesc") = QB_Sap_PurchaseDesc
                            Temp_dr("SaP_PurchaseCost") = QB_Sap_PurchaseCost
                            Temp_dr("SaP_ExpenseAcct") = QB_Sap_ExpenseAccount
                            Temp_dr("SaP_PrefVendor") = QB_Sap_PrefVendor

                            If IncludeCustomItems = True Then
                                If QBItemOtherChargeQueryResult_Ind.DataExtRetList Is Nothing Then
                                Else
                                    ' Custom field names become column names: each non-word
                                    ' character turns into an underscore and CSTM_ is prefixed.
                                    ' For example, "Due Date" becomes CSTM_Due_Date.
                                    Dim rgx As New Text.RegularExpressions.Regex("\W", Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For intEst = 0 To QBItemOtherChargeQueryResult_Ind.DataExtRetList.Count - 1
                                        QB_CustomFieldName = ""
                                        QB_CustomFieldValue = ""
                                        QBDataExtResult_Ind = QBItemOtherChargeQueryResult_Ind.DataExtRetList.GetAt(intEst)
                                        If QBDataExtResult_Ind.DataExtName Is Nothing Then
                                        Else
                                            QB_CustomFieldName = QBDataExtResult_Ind.DataExtName.GetValue
                                            QB_CustomFieldName = rgx.Replace(QB_CustomFieldName, "_")
                                            QB_CustomFieldName = "CSTM_" & QB_CustomFieldName
                                        End If
                                        If QBDataExtResult_Ind.DataExtValue Is Nothing Then
                                        Else
                                            ' An empty data extension value is stored as an empty
                                            ' string instead of being read with GetValue.
                                            If QBDataExtResult_Ind.DataExtValue.IsEmpty = True Then
                                                QB_CustomFieldValue = ""
                                            Else
                                                QB_CustomFieldValue = QBDataExtResult_Ind.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' A data extension without a name leaves
                                        ' QB_CustomFieldName as an empty string, and that
                                        ' extension is skipped.
                                        If QB_CustomFieldName Is Nothing Then
                                        Else
                                            If QB_CustomFieldName = "" Then
                                            Else
                                                ' The first item carrying a new custom field adds it
                                                ' as an nvarchar(250) column to both ExportResults
                                                ' and temp. Rows added earlier hold DBNull in that
                                                ' column, which is written as an empty string at
                                                ' insert time.
                                                If Temp_DT.Tables("temp").Columns.Contains(QB_CustomFieldName) Then
                                                    Temp_dr(QB_CustomFieldName) = QB_CustomFieldValue
                                                Else
                                                    thread_cmd1.CommandText = ("ALTER TABLE ExportResults ADD COLUMN " + QB_CustomFieldName + " nvarchar(250)")
                                                    thread_cmd1.ExecuteNonQuery()
                                                    Temp_DT.Tables("temp").Columns.Add(QB_CustomFieldName)
                                                    Temp_dr(QB_CustomFieldName) = QB_CustomFieldValue
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            ' The row is added whether or not the item had custom fields, so temp
                            ' holds exactly one row per processed item.
                            Temp_DT.Tables("temp").Rows.Add(Temp_dr)

                            If QBendIndex > 0 Then
                                worker.ReportProgress(CInt(ProgressMade), ProgressCurrent)
                            End If
                        Else
                            ' Once cancellation is requested, each remaining iteration only sets
                            ' this flag and builds no row; the loop still runs through QBendIndex.
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf QBResponse.StatusSeverity = "Error" Then
            Throw New Exception(QBResponse.StatusMessage)
        End If

        ' Rows are written only when the run was not cancelled. A cancelled run leaves
        ' ExportResults with its rebuilt columns but no rows.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' References to the QuickBooks request and response objects are dropped before the
            ' database work starts.
            QBItemOtherChargeQueryRq = Nothing
            QBResponseSet = Nothing
            QBResponseList = Nothing
            QBResponse = Nothing
            QBResponseType = Nothing
            QBItemOtherChargeQueryResult = Nothing
            QBItemOtherChargeQueryResult_Ind = Nothing

            ' These counts are last column indexes, used as the upper bounds of the cleaning loops
            ' below.
            Dim ColumnCount As Integer = Temp_DT.Tables("temp").Columns.Count - 1
            Dim RowCount As Integer = Temp_DT.Tables("temp").Rows.Count
            Dim ColumnCountLI As Integer = Temp_DT.Tables("tempLI").Columns.Count - 1
            Dim RowCountLI As Integer = Temp_DT.Tables("tempLI").Rows.Count

            ' Each non-null value is cleaned: control characters become semicolons, and commas,
            ' apostrophes and pipes are removed. For example, "Fee, late" followed by CR LF and
            ' "note's" becomes "Fee late;;notes", with CR and LF each giving its own semicolon.
            Dim rgxReturns As New Text.RegularExpressions.Regex(rgxPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each dr1 As DataRow In Temp_DT.Tables("temp").Rows
                For i = 0 To ColumnCount
                    If dr1(i) Is DBNull.Value Then
                    Else
                        dr1(i) = rgxReturns.Replace(CStr(dr1(i)), ";")
                        dr1(i) = Replace(dr1(i).ToString, ",", "")
                        dr1(i) = Replace(dr1(i).ToString, "'", "")
                        dr1(i) = Replace(dr1(i).ToString, "|", "")
                    End If
                Next
            Next
            ' Line-item rows are cleaned the same way when line items are included.
            If IncludeLineItems = True Then
                For Each drLI As DataRow In Temp_DT.Tables("tempLI").Rows
                    For i = 0 To ColumnCountLI
                        If drLI(i) Is DBNull.Value Then
                        Else
                            drLI(i) = rgxReturns.Replace(CStr(drLI(i)), ";")
                            drLI(i) = Replace(drLI(i).ToString, ",", "")
                            drLI(i) = Replace(drLI(i).ToString, "'", "")
                            drLI(i) = Replace(drLI(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            ' strSQL is the comma-separated list of temp's column names in column order, shared by
            ' every INSERT below.
            Dim strSQL As String = ""
            Dim sbColumnNameArg As System.Text.StringBuilder = New System.Text.StringBuilder()
            For Each dcItem As System.Data.DataColumn In Temp_DT.Tables("temp").Columns
                sbColumnNameArg.Append(dcItem.ColumnName.ToString + ",")
            Next
            strSQL = sbColumnNameArg.ToString.TrimEnd(","c)

            Dim currentString As String
            Dim InsertCommand As System.Text.StringBuilder
            For Each drItem As System.Data.DataRow In Temp_DT.Tables("temp").Rows
                currentString = ""
                InsertCommand = New System.Text.StringBuilder()
                ' Parameters are cleared for each row, so their names restart at @p0 and follow
                ' column order. With columns a, b and c the command is INSERT INTO ExportResults
                ' (a,b,c) VALUES (@p0,@p1,@p2). Each value is passed as its ToString text, so
                ' DBNull becomes an empty string.
                thread_cmd1.Parameters.Clear()
                For Each dcItem As System.Data.DataColumn In Temp_DT.Tables("temp").Columns
                    Dim paramName As String = "@p" & thread_cmd1.Parameters.Count.ToString
                    InsertCommand.Append(paramName + ",")
                    thread_cmd1.Parameters.AddWithValue(paramName, drItem(dcItem.ColumnName).ToString)
                Next
                currentString = InsertCommand.ToString.TrimEnd(","c)
                thread_cmd1.CommandText = "INSERT INTO ExportResults (" + strSQL + ") VALUES (" + currentString + ")"
                thread_cmd1.ExecuteNonQuery()
            Next
            thread_cmd1.Parameters.Clear()

            ' LineItemResults is filled from tempLI using the same parameterised pattern.
            If IncludeLineItems = True Then
                Dim strSQLLI As String = ""
                Dim sbColumnNameArgLI As System.Text.StringBuilder = New System.Text.StringBuilder()
                For Each dcItem As System.Data.DataColumn In Temp_DT.Tables("tempLI").Columns
                    sbColumnNameArgLI.Append(dcItem.ColumnName.ToString + ",")
                Next
                strSQLLI = sbColumnNameArgLI.ToString.TrimEnd(","c)

                Dim currentStringLI As String
                Dim InsertCommandLI As System.Text.StringBuilder
                For Each drItem As System.Data.DataRow In Temp_DT.Tables("tempLI").Rows
                    currentStringLI = ""
                    InsertCommandLI = New System.Text.StringBuilder()
                    thread_cmd1.Parameters.Clear()
                    For Each dcItem As System.Data.DataColumn In Temp_DT.Tables("tempLI").Columns
                        Dim paramNameLI As String = "@p" & thread_cmd1.Parameters.Count.ToString
                        InsertCommandLI.Append(paramNameLI + ",")
                        thread_cmd1.Parameters.AddWithValue(paramNameLI, drItem(dcItem.ColumnName).ToString)
                    Next
                    currentStringLI = InsertCommandLI.ToString.TrimEnd(","c)
                    thread_cmd1.CommandText = "INSERT INTO LineItemResults (" + strSQLLI + ") VALUES (" + currentStringLI + ")"
                    thread_cmd1.ExecuteNonQuery()
                Next
                thread_cmd1.Parameters.Clear()
            End If

            ' Columns whose IsIncluded is 'False' are dropped only after the rows are inserted.
            ' The INSERT column list can therefore match temp in full, while the final table keeps
            ' only the included fields.
            thread_cmd1.CommandText = ("SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'")
            cntr = thread_cmd1.ExecuteReader
            While cntr.Read
                If cntr(0) Is DBNull.Value Then
                Else
                    thread_cmd1.CommandText = ("ALTER TABLE ExportResults DROP COLUMN " + cntr(0).ToString)
                    thread_cmd1.ExecuteNonQuery()
                End If
            End While
            cntr.Close()

            ' This status is reported before returning; the actual disconnect happens in
            ' DisposeBW, which OnWorkComplete calls.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' On cancellation the percentage goes back to 0 along with the cancelled status.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' The command, the last reader and the DataSet are released here, while the data-file
        ' connection stays open until DisposeBW closes it.
        thread_cmd1.Dispose()
        cntr.Dispose()
        Temp_DT.Tables.Clear()
        Temp_DT.Dispose()
    End Sub
End Module
