' Exports inventory assembly items from the open QuickBooks company file into two tables of a
' local SQL Server Compact file. InitializeBW opens the QuickBooks session and the database
' connection, and starts a background worker only when both succeed. OnWork runs on that worker.
' It rebuilds the ExportResults and LineItemResults columns from the Fields and LineItemFields
' lists, runs one assembly query and builds string rows in a DataSet. It then cleans the values,
' inserts them and drops the excluded columns. Progress is marshalled back to the Start form, and
' OnWorkComplete tears everything down through DisposeBW before telling Start whether the export
' completed or was cancelled.
Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Module ModInventoryAssemblies

#Region "Declarations"


    ''' <summary>
    ''' Created fresh by InitializeBW on each successful start. OnWork, AbortBW and DisposeBW all
    ''' reach it through this field, so it must exist before any of them runs.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' True only while InitializeBW is running. AbortBW ignores cancel requests during that window
    ''' because the worker may not have been created yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees CancellationPending. Read by OnWork to skip the inserts and by
    ''' OnWorkComplete to choose between ExportComplete and ExportCancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Copied from the Start form's radio buttons. When False, the LineItemResults table is neither
    ''' rebuilt nor filled.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' When True, the query also asks for custom field data, and each custom field becomes a CSTM_
    ''' column in ExportResults.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects this export's rows from Fields (by FieldType) and from LineItemFields (by
    ''' RecordType).
    ''' </summary>
    Private FieldType As String = "Inventory Assemblies"

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. The cleanup pass in OnWork turns
    ''' each one into a semicolon.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Built in InitializeBW, filled with the single query in OnWork, and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' Shared by InitializeBW (open), OnWork (DoRequests) and DisposeBW (close). Only one export
    ''' can use it at a time.
    ''' </summary>
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' Opened on the calling thread in InitializeBW, used only by OnWork on the worker thread, and
    ''' closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    ''' <summary>
    ''' Matches ChangeProgressBar so that OnProgressChanged can pass it to Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

#End Region

#Region "Initialization Functions"

    ''' <summary>
    ''' Resets every per-run flag and reads the form options. It then opens QuickBooks first and the
    ''' database second, since the database is tried only if QuickBooks succeeded. On any failure it
    ''' shows a message and calls Start.ExportCancelled instead of starting the worker.
    ''' </summary>
    Public Sub InitializeBW()
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        ' Both include flags are cleared before the radio buttons are read, so a previous run's
        ' choice never carries over.
        IncludeLineItems = False
        IncludeCustomItems = False
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim quickBooksFileName As String = ""
        Dim appName As String = My.Settings.QBAppName
        Dim qbXMLVersion As String = My.Settings.QBRelease
        Dim qbXMLCountry As Short = My.Settings.QBImplementation
        Try
            ' The request set is created before the connection opens, and it is reused for the one
            ' query that OnWork appends.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbXMLVersion, qbXMLCountry, 0)
            SessMgr.OpenConnection("", appName.ToString)
            ' Passing an empty file name lets the session attach to whichever company file is
            ' already open in QuickBooks.
            SessMgr.BeginSession("", ENOpenMode.omDontCare)

        Catch ex As Exception
            ' Any failure among the three calls lands here. The message is kept for the dialog
            ' below, and QBConOK is persisted as False in the settings.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection sit in separate Try blocks so that a failure in the
            ' first still lets the second run.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()

            Catch ex2 As Exception
            End Try
        End Try
        If isQBConFailure = False Then
            Try
                ' A failure here means a QuickBooks session is already open, so it is ended before
                ' reporting.
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex2 As Exception
                End Try
            End Try
        End If

        ' These dialogs run on the thread that called InitializeBW. ExportCancelled tells the
        ' Start form that no export will take place.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The handlers are wired before RunWorkerAsync. isInitializing is cleared just before
        ' starting, so AbortBW can cancel from then on.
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
    ''' Releases the database connection, the worker, the pending requests and the QuickbooksB
    ''' session in that order. All five steps share one Try, so an exception skips the steps after
    ''' it, and the exception is discarded.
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
    ''' Cancellation is cooperative: CancelAsync only sets CancellationPending, which OnWork checks
    ''' once per record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then

        Else
            worker.CancelAsync()
        End If
    End Sub

#End Region

#Region "Backgroundworker Task Culmination Functions and Handlers"

    ''' <summary>
    ''' Runs after OnWork ends. When an error occurred it shows the message and calls
    ''' ExportCancelled.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' An exception thrown inside OnWork arrives here as e.Error, including the explicit throw
        ' for an error-severity QuickBooks response.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' DisposeBW has already run in both branches, so Start is told the outcome only after
            ' the connections are closed.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    ''' <summary>
    ''' ReportProgress is called from the worker, and the form's controls are updated on its own
    ''' thread through Invoke. UserState always holds one of the status strings that OnWork passes.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' The percentages passed in stay between 0 and 100, which keeps them within the progress bar's
    ''' default range.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread in four stages: rebuild both result tables, query QuickBooks and
    ''' build rows in memory, clean and insert the rows, then drop the excluded columns. Any
    ''' exception ends the work and reaches OnWorkComplete through e.Error.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

#Region "QB Declarations"

        ' ExportResults is rebuilt from scratch each run. Every column except RowID is dropped,
        ' then the current field list is added back.
        Dim sqlCmd As New SqlCeCommand
        sqlCmd.Connection = thread_conn
        sqlCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim reader2 As SqlCeDataReader = sqlCmd.ExecuteReader()
        While reader2.Read
            If reader2(0) IsNot DBNull.Value Then
                If reader2(0).ToString <> "RowID" Then
                    sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader2(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End If
        End While

        reader2.Close()
        ' Each Fields row supplies a column name and its SQL type. For example, a row
        ' ('ShortName', 'nvarchar(250)') becomes "ALTER TABLE ExportResults ADD COLUMN ShortName
        ' nvarchar(250)". Every field is added here, including those marked as not included.
        sqlCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader2 = sqlCmd.ExecuteReader()

        While reader2.Read
            If reader2.Item(0) IsNot DBNull.Value Then
                sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader2.Item(0).ToString & " " & reader2.Item(1).ToString
                sqlCmd.ExecuteNonQuery()
            End If
        End While
        reader2.Close()
        ' Rows left from a previous export are removed, so the table holds only this run's
        ' results.
        sqlCmd.CommandText = "DELETE From ExportResults"
        sqlCmd.ExecuteNonQuery()


        ' LineItemResults goes through the same drop, add and clear steps, driven by the
        ' LineItemFields list.
        If IncludeLineItems = True Then
            sqlCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader2 = sqlCmd.ExecuteReader()
            While reader2.Read
                If reader2(0) IsNot DBNull.Value Then
                    If reader2(0).ToString <> "RowID" Then
                        sqlCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader2(0).ToString
                        sqlCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            reader2.Close()
            sqlCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader2 = sqlCmd.ExecuteReader()

            While reader2.Read
                If reader2.Item(0) IsNot DBNull.Value Then
                    sqlCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader2.Item(0).ToString & " " & reader2.Item(1).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While
            reader2.Close()
            sqlCmd.CommandText = "DELETE From LineItemResults"
            sqlCmd.ExecuteNonQuery()
        End If

        Dim InvQuery As IItemInventoryAssemblyQuery = Nothing
        Dim CurrentInvID As String = Nothing
        Dim InvRetList As IItemInventoryAssemblyRetList = Nothing
        Dim responseList As IResponseList = Nothing
        Dim resXML As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim responseMsgSet As IMsgSetResponse = Nothing
        Dim InvRes As IItemInventoryAssemblyRet = Nothing
        Dim i As Integer = 0

#End Region

#Region "Variable Declarations"
        Dim ParentName As String = Nothing
        Dim IsActive As String = Nothing
        Dim DateCreated As String = Nothing
        Dim DateModified As String = Nothing
        Dim ShortName As String = Nothing
        Dim LongName As String = Nothing
        Dim PurchaseDesc As String = Nothing
        Dim SalesDesc As String = Nothing
        Dim SalesPrice As String = Nothing
        Dim IncomeAccName As String = Nothing
        Dim PurchaseCost As String = Nothing
        Dim ExpenseAcc As String = Nothing
        Dim AssetAcc As String = Nothing
        Dim PrefVendor As String = Nothing
        Dim BuildPoint As String = Nothing
        Dim AverageCost As String = Nothing
        Dim QtyOnHand As String = Nothing
        Dim QtyOnOrder As String = Nothing
        Dim QtyOnSalesOrder As String = Nothing
        Dim CustomFieldName As String = Nothing
        Dim CustomFieldValue As String = Nothing
        Dim ItemName As String = Nothing
        Dim ParentQBItemID As String = Nothing
        Dim LineQty As String = Nothing

        Dim Sublevel As String = Nothing
        Dim UnitOfMeasure As String = Nothing
        Dim SalesTaxCode As String = Nothing
#End Region

#Region "Actual Procedure"
        Dim TargetRowNumber As Integer = 0
        ' With roeContinue, an error in one request does not stop the others in the set. Here the
        ' set holds only the one assembly query.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        InvQuery = msgSetRq.AppendItemInventoryAssemblyQueryRq
        ' asAll returns inactive assemblies as well as active ones. The IsActive column records
        ' which is which.
        InvQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)
        If IncludeCustomItems = True Then
            ' Requests custom field data with owner ID 0, which the custom field loop further down
            ' reads from DataExtRetList.
            InvQuery.OwnerIDList.Add("0")
        End If
        Dim dtSet As New DataSet
        dtSet.Tables.Add("temp")
        dtSet.Tables.Add("tempLI")
        Dim row As DataRow = Nothing
        Dim rowLI As DataRow = Nothing
        ' The in-memory table gets one untyped string column per field name, matching the columns
        ' just added to ExportResults. The fixed names assigned below (QuickbooksID, ShortName and
        ' so on) must appear in this list, or row.Item throws and the export fails.
        sqlCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader2 = sqlCmd.ExecuteReader()
        While reader2.Read
            dtSet.Tables.Item("temp").Columns.Add(reader2.Item(0).ToString)
        End While
        reader2.Close()

        If IncludeLineItems = True Then
            ' tempLI needs the columns ParentQBID, InventoryItem and Quantity for the line rows
            ' added below.
            sqlCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader2 = sqlCmd.ExecuteReader()
            While reader2.Read
                dtSet.Tables.Item("tempLI").Columns.Add(reader2.Item(0).ToString)
            End While
            reader2.Close()
        End If

        CurrentInvID = Nothing
        IsActive = Nothing
        DateCreated = Nothing
        DateModified = Nothing
        ShortName = Nothing
        LongName = Nothing
        ParentName = Nothing
        Sublevel = Nothing
        UnitOfMeasure = Nothing
        SalesTaxCode = Nothing
        SalesDesc = Nothing
        SalesPrice = Nothing
        IncomeAccName = Nothing
        PurchaseDesc = Nothing
        PurchaseCost = Nothing
        ExpenseAcc = Nothing
        PrefVendor = Nothing
        AssetAcc = Nothing
        BuildPoint = Nothing
        AverageCost = Nothing
        QtyOnHand = Nothing
        QtyOnOrder = Nothing
        QtyOnSalesOrder = Nothing
        ParentQBItemID = Nothing
        ItemName = Nothing
        LineQty = Nothing
        CustomFieldName = Nothing
        CustomFieldValue = Nothing


        ' Sends the request set and blocks the worker thread until QuickBooks answers. The form
        ' stays responsive because this runs off its thread.
        responseMsgSet = SessMgr.DoRequests(msgSetRq)
        responseList = responseMsgSet.ResponseList
        ' Only one request was appended, so the answer is always the first entry.
        resXML = responseList.GetAt(0)
        If resXML.StatusCode = 0 Then
            responseType = resXML.Type
            ' Only this response type is processed. Any other type, or a nonzero status code that
            ' is not an error, leaves both temp tables empty, so nothing is inserted.
            If responseType.GetValue = ENResponseType.rtItemInventoryAssemblyQueryRs Then
                InvRetList = resXML.Detail
                ' resnum is the last index. A response with zero assemblies gives -1, and the test
                ' below skips the loop.
                Dim resnum As Integer = InvRetList.Count - 1
                If (resnum + 1) > 0 Then
                    Dim ProgressPercent As Double = 0
                    Dim ProgressStat As String = ""
                    ' Progress is i / resnum * 100. With 5 records, resnum is 4, so record index 2
                    ' reports 50% as "Exporting record # 3 of 5", and the last record reports
                    ' 100%.
                    For i = 0 To resnum Step 1
                        ' Once cancellation is requested, it stays pending, so every remaining
                        ' iteration takes the Else branch and no further records are read.
                        If Not (worker.CancellationPending = True) Then
                            'Update ProgressBar1 routine. Remember, whatever is placed here will be executed for each iteration of the loop. It's a good idea to keep your database connection opening/closing outside this loop and within an inner method to avoid the same connections from being opened and closed repeatedly (wastes time and resources)
                            ProgressPercent = (i / resnum) * 100
                            ProgressStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (resnum + 1).ToString
                            ' Each field is reset to an empty string per record. Without this, a
                            ' record that lacks a field would inherit the previous record's value.
                            CurrentInvID = ""
                            IsActive = ""
                            DateCreated = ""
                            DateModified = ""
                            ShortName = ""
                            LongName = ""
                            ParentName = ""
                            Sublevel = ""
                            UnitOfMeasure = ""
                            SalesTaxCode = ""
                            SalesDesc = ""
                            SalesPrice = ""
                            IncomeAccName = ""
                            PurchaseDesc = ""
                            PurchaseCost = ""
                            ExpenseAcc = ""
                            PrefVendor = ""
                            AssetAcc = ""
                            BuildPoint = ""
                            AverageCost = ""
                            QtyOnHand = ""
                            QtyOnOrder = ""
                            QtyOnSalesOrder = ""


                            'EXECUTE PROCEDURE
                            InvRes = InvRetList.GetAt(i)
                            ' A QBFC property is Nothing when the response omits that element, so
                            ' each field keeps its empty default in that case.
                            If Not (InvRes.ListID Is Nothing) Then
                                CurrentInvID = InvRes.ListID.GetValue
                            End If
                            If Not (InvRes.IsActive Is Nothing) Then
                                IsActive = InvRes.IsActive.GetValue
                            End If
                            If Not (InvRes.TimeCreated Is Nothing) Then
                                DateCreated = InvRes.TimeCreated.GetValue
                            End If
                            If Not (InvRes.TimeModified Is Nothing) Then
                                DateModified = InvRes.TimeModified.GetValue
                            End If
                            If Not (InvRes.Name Is Nothing) Then
                                ShortName = InvRes.Name.GetValue
                            End If
                            If Not (InvRes.FullName Is Nothing) Then
                                LongName = InvRes.FullName.GetValue
                            End If
                            ' Reference fields such as the parent, unit set, tax code and accounts
                            ' are exported by their FullName. Both the reference and its FullName
                            ' must be present.
                            If Not (InvRes.ParentRef Is Nothing) Then
                                If Not (InvRes.ParentRef.FullName Is Nothing) Then
                                    ParentName = InvRes.ParentRef.FullName.GetValue
                                End If
                            End If
                            If Not (InvRes.Sublevel Is Nothing) Then
                                Sublevel = InvRes.Sublevel.GetValue
                            End If
                            If Not (InvRes.UnitOfMeasureSetRef Is Nothing) Then
                                If Not (InvRes.UnitOfMeasureSetRef.FullName Is Nothing) Then
                                    UnitOfMeasure = InvRes.UnitOfMeasureSetRef.FullName.GetValue
                                End If
                            End If

                            If Not (InvRes.SalesTaxCodeRef Is Nothing) Then
                                If Not (InvRes.SalesTaxCodeRef.FullName Is Nothing) Then
                                    SalesTaxCode = InvRes.SalesTaxCodeRef.FullName.GetValue

                                End If
                            End If
                            If Not (InvRes.SalesDesc Is Nothing) Then
                                SalesDesc = InvRes.SalesDesc.GetValue
                            End If
                            If Not (InvRes.SalesPrice Is Nothing) Then
                                ' Amount and quantity fields are read with GetAsString, so every
                                ' value entering the table is a string.
                                SalesPrice = InvRes.SalesPrice.GetAsString
                            End If
                            If Not (InvRes.IncomeAccountRef Is Nothing) Then
                                If Not (InvRes.IncomeAccountRef.FullName Is Nothing) Then
                                    IncomeAccName = InvRes.IncomeAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not (InvRes.PurchaseDesc Is Nothing) Then
                                PurchaseDesc = InvRes.PurchaseDesc.GetValue
                            End If
                            If Not (InvRes.PurchaseCost Is Nothing) Then
                                PurchaseCost = InvRes.PurchaseCost.GetAsString
                            End If
                            If Not (InvRes.COGSAccountRef Is Nothing) Then
                                If Not (InvRes.COGSAccountRef.FullName Is Nothing) Then
                                    ExpenseAcc = InvRes.COGSAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not (InvRes.PrefVendorRef Is Nothing) Then
                                If Not (InvRes.PrefVendorRef.FullName Is Nothing) Then
                                    PrefVendor = InvRes.PrefVendorRef.FullName.GetValue
                                End If
                            End If
                            If Not (InvRes.AssetAccountRef Is Nothing) Then
                                If Not (InvRes.AssetAccountRef.FullName Is Nothing) Then
                                    AssetAcc = InvRes.AssetAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not (InvRes.BuildPoint Is Nothing) Then
                                BuildPoint = InvRes.BuildPoint.GetAsString
                            End If
                            If Not (InvRes.AverageCost Is Nothing) Then
                                AverageCost = InvRes.AverageCost.GetAsString
                            End If
                            If Not (InvRes.QuantityOnHand Is Nothing) Then
                                QtyOnHand = InvRes.QuantityOnHand.GetAsString
                            End If
                            If Not (InvRes.QuantityOnOrder Is Nothing) Then
                                QtyOnOrder = InvRes.QuantityOnOrder.GetAsString
                            End If
                            If Not (InvRes.QuantityOnSalesOrder Is Nothing) Then
                                QtyOnSalesOrder = InvRes.QuantityOnSalesOrder.GetAsString
                            End If

                            ' The row is filled but only added to the table after the custom
                            ' fields, so it carries every value when it is added.
                            row = dtSet.Tables("temp").NewRow()
                            row.Item("QuickbooksID") = CurrentInvID
                            row.Item("IsActive") = IsActive
                            row.Item("DateCreated") = DateCreated
                            row.Item("LastModified") = DateModified
                            row.Item("ShortName") = ShortName
                            row.Item("LongName") = LongName
                            row.Item("ParentName") = ParentName
                            row.Item("Sublevel") = Sublevel
                            row.Item("UnitOfMeasure") = UnitOfMeasure
                            row.Item("SalesTaxCode") = SalesTaxCode
                            row.Item("SalesDesc") = SalesDesc
                            row.Item("SalesPrice") = SalesPrice
                            row.Item("IncomeAccount") = IncomeAccName
                            row.Item("PurchaseDesc") = PurchaseDesc
                            row.Item("PurchaseCost") = PurchaseCost
                            row.Item("COGS_Account") = ExpenseAcc
                            row.Item("PrefVendor") = PrefVendor
                            row.Item("AssetAccount") = AssetAcc
                            row.Item("BuildPoint") = BuildPoint
                            row.Item("AverageCost") = AverageCost
                            row.Item("QtyOnHand") = QtyOnHand
                            row.Item("QtyOnOrder") = QtyOnOrder
                            row.Item("QtyOnSalesOrder") = QtyOnSalesOrder
                            If IncludeCustomItems = True Then
                                If Not (InvRes.DataExtRetList Is Nothing) Then
                                    ' "\W" turns every non-word character into an underscore. A
                                    ' field named "Bin Loc#" becomes "CSTM_Bin_Loc_", which is
                                    ' usable as a column name.
                                    Dim regx As New Regex("\W", RegexOptions.IgnoreCase)
                                    For DataCount As Integer = 0 To (InvRes.DataExtRetList.Count - 1) Step 1
                                        CustomFieldName = ""
                                        CustomFieldValue = ""
                                        Dim CustRes As IDataExtRet = InvRes.DataExtRetList.GetAt(DataCount)
                                        If Not (CustRes.DataExtName Is Nothing) Then
                                            CustomFieldName = CustRes.DataExtName.GetValue()
                                            CustomFieldName = regx.Replace(CustomFieldName, "_")
                                            CustomFieldName = "CSTM_" & CustomFieldName
                                        End If
                                        If Not (CustRes.DataExtValue Is Nothing) Then
                                            ' An empty custom value is stored as an empty string
                                            ' rather than read through GetValue.
                                            If CustRes.DataExtValue.IsEmpty Then
                                                CustomFieldValue = ""
                                            Else
                                                CustomFieldValue = CustRes.DataExtValue.GetValue
                                            End If
                                        End If

                                        ' The first time a custom field name appears, it is added
                                        ' both to ExportResults as nvarchar(250) and to the
                                        ' in-memory table. Later assemblies just set it. Rows
                                        ' added before the column existed hold DBNull there.
                                        If CustomFieldName IsNot Nothing Then
                                            If CustomFieldName <> "" Then
                                                If Not dtSet.Tables("temp").Columns.Contains(CustomFieldName) Then
                                                    sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomFieldName & " nvarchar(250)"
                                                    sqlCmd.ExecuteNonQuery()
                                                    dtSet.Tables("temp").Columns.Add(CustomFieldName)
                                                    row.Item(CustomFieldName) = CustomFieldValue
                                                Else
                                                    row.Item(CustomFieldName) = CustomFieldValue
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            dtSet.Tables("temp").Rows.Add(row)
                            ' Line rows exist only when line items were requested and the assembly
                            ' has component lines.
                            If IncludeLineItems = True Then
                                If Not (InvRes.ItemInventoryAssemblyLineList Is Nothing) Then
                                    For lineCount As Integer = 0 To (InvRes.ItemInventoryAssemblyLineList.Count - 1) Step 1
                                        Dim LineRes As IItemInventoryAssemblyLine = InvRes.ItemInventoryAssemblyLineList.GetAt(lineCount)
                                        ParentQBItemID = ""
                                        ItemName = ""
                                        LineQty = ""
                                        ' Each line carries its parent assembly's ListID, which
                                        ' links it to the QuickbooksID column of ExportResults.
                                        If Not (InvRes.ListID Is Nothing) Then
                                            ParentQBItemID = InvRes.ListID.GetValue
                                        End If
                                        If Not (LineRes.ItemInventoryRef Is Nothing) Then
                                            If Not (LineRes.ItemInventoryRef.FullName Is Nothing) Then
                                                ItemName = LineRes.ItemInventoryRef.FullName.GetValue
                                            End If
                                        End If
                                        If Not (LineRes.Quantity Is Nothing) Then
                                            LineQty = LineRes.Quantity.GetAsString
                                        End If
                                        rowLI = dtSet.Tables("tempLI").NewRow
                                        rowLI.Item("ParentQBID") = ParentQBItemID
                                        rowLI.Item("InventoryItem") = ItemName
                                        rowLI.Item("Quantity") = LineQty

                                        dtSet.Tables("tempLI").Rows.Add(rowLI)

                                    Next
                                End If
                            End If
                            ' With a single record, resnum is 0 and the percentage above would
                            ' divide by zero, so no report is sent for that case.
                            If resnum > 0 Then
                                worker.ReportProgress(CInt(ProgressPercent), ProgressStat)
                            End If
                        Else
                            ' Rows already built stay in the DataSet but are never inserted,
                            ' because the insert stage checks this flag.
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf resXML.StatusSeverity = "Error" Then
            Throw New Exception(resXML.StatusMessage)
        End If
#End Region

#Region "Perform Refining Regex And Enter Info into Export Table"

        ' The insert stage runs only for an uncancelled export. A cancelled run leaves both result
        ' tables rebuilt but empty.
        If Not (IsSyncCancelled = True) Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            InvQuery = Nothing
            responseMsgSet = Nothing
            responseList = Nothing
            resXML = Nothing
            responseType = Nothing
            InvRetList = Nothing
            InvRes = Nothing
            ' The column counts are taken after the loop, so they include any CSTM_ columns added
            ' during it. Count minus one is the last column index.
            Dim masterColCount As Integer = dtSet.Tables("temp").Columns.Count - 1
            Dim masterRowCount As Integer = dtSet.Tables("temp").Rows.Count
            Dim masterColCountLI As Integer = dtSet.Tables("tempLI").Columns.Count - 1
            Dim masterRowCountLI As Integer = dtSet.Tables("tempLI").Rows.Count
            Dim rgxReplace As New Regex(rgxPattern, RegexOptions.IgnoreCase)
            'Regex to remove special characters

            For Each rw As Data.DataRow In dtSet.Tables.Item("temp").Rows


                For cc As Integer = 0 To masterColCount Step 1
                    ' DBNull cells, such as custom columns a record never set, are skipped, since
                    ' CStr would fail on them.
                    If rw(cc) IsNot DBNull.Value Then
                        ' Control characters become ";", and commas, apostrophes and pipes are
                        ' deleted. For example, "O'Neil, Bay|2" followed by a newline and "row"
                        ' becomes "ONeil Bay2;row". Removing apostrophes keeps each single-quoted
                        ' literal in the INSERT below intact.
                        rw(cc) = rgxReplace.Replace(CStr(rw(cc)), ";")
                        rw(cc) = Replace(rw(cc).ToString, ",", "")
                        rw(cc) = Replace(rw(cc).ToString, "'", "")
                        rw(cc) = Replace(rw(cc).ToString, "|", "")
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each rw As Data.DataRow In dtSet.Tables.Item("tempLI").Rows


                    ' Line item values get the same cleanup as the assembly values.
                    For cc As Integer = 0 To masterColCountLI Step 1
                        If rw(cc) IsNot DBNull.Value Then
                            rw(cc) = rgxReplace.Replace(CStr(rw(cc)), ";")
                            rw(cc) = Replace(rw(cc).ToString, ",", "")
                            rw(cc) = Replace(rw(cc).ToString, "'", "")
                            rw(cc) = Replace(rw(cc).ToString, "|", "")
                        End If
                    Next

                Next
            End If

            Dim ColExtString As String = ""
            Dim txtColsExt As New Text.StringBuilder

            For Each column As Data.DataColumn In dtSet.Tables.Item("temp").Columns
                txtColsExt.Append(column.ColumnName.ToString & ",")
            Next

            ' Builds the column list for the INSERT. TrimEnd drops the trailing comma, so
            ' "QuickbooksID,IsActive," becomes "QuickbooksID,IsActive".
            ColExtString = txtColsExt.ToString.TrimEnd(","c)
            For Each rw As Data.DataRow In dtSet.Tables.Item("temp").Rows
                Dim rowString As String = ""
                Dim txtRow As New Text.StringBuilder
                For Each col As Data.DataColumn In dtSet.Tables.Item("temp").Columns
                    ' Every value is written as a quoted literal in column order, so the VALUES
                    ' list lines up with the column list. A DBNull cell turns into '' through
                    ' ToString.
                    txtRow.Append("'" & rw(col.ColumnName).ToString & "',")
                Next
                rowString = txtRow.ToString.TrimEnd(","c)
                ' Each row is inserted on its own statement, and the column list is the same for
                ' every row.
                sqlCmd.CommandText = "INSERT INTO ExportResults (" & ColExtString & ") VALUES (" & rowString & ")"
                sqlCmd.ExecuteNonQuery()
            Next
            If IncludeLineItems = True Then
                Dim ColExtStringLI As String = ""
                Dim txtColsExtLI As New Text.StringBuilder

                For Each column As Data.DataColumn In dtSet.Tables.Item("tempLI").Columns
                    txtColsExtLI.Append(column.ColumnName.ToString & ",")
                Next

                ColExtStringLI = txtColsExtLI.ToString.TrimEnd(","c)
                For Each rw As Data.DataRow In dtSet.Tables.Item("tempLI").Rows
                    Dim rowString As String = ""
                    Dim txtRow As New Text.StringBuilder
                    For Each col As Data.DataColumn In dtSet.Tables.Item("tempLI").Columns
                        txtRow.Append("'" & rw(col.ColumnName).ToString & "',")
                    Next
                    rowString = txtRow.ToString.TrimEnd(","c)
                    ' Line items are inserted the same way, one statement per line row, into
                    ' LineItemResults.
                    sqlCmd.CommandText = "INSERT INTO LineItemResults (" & ColExtStringLI & ") VALUES (" & rowString & ")"
                    sqlCmd.ExecuteNonQuery()
                Next
            End If
            ' Every field was needed as a column while the rows were built and inserted. Only now
            ' are the ones marked IsIncluded = 'False' dropped from ExportResults.
            sqlCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader2 = sqlCmd.ExecuteReader()
            While reader2.Read
                If reader2.Item(0) IsNot DBNull.Value Then
                    sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader2.Item(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While
            ' The actual disconnect happens afterwards in DisposeBW, which OnWorkComplete calls
            ' once this method returns.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' Resets the bar to 0 so the form shows the cancelled state. OnWorkComplete then
            ' reports ExportCancelled.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' The command and the DataSet are released on both paths. The database connection itself
        ' stays open until DisposeBW.
        sqlCmd.Dispose()
        reader2.Dispose()
        dtSet.Tables.Clear()
        dtSet.Dispose()
#End Region

    End Sub

#End Region


End Module
