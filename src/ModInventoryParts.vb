Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports Interop.QBFC10


Module ModInventoryParts
    Private worker As System.ComponentModel.BackgroundWorker
    Private isInitializing As Boolean = False '-- Flag set regarding state of InitializeBW execution
    Private isQBConFailure As Boolean = False '-- Flag set if error occurs final initialization steps
    Private isSQLConFailure As Boolean = False '-- Flag set if error occurs final initialization steps
    Private IsSyncFailure As Boolean = False '-- Used to record syncronization failures
    Private IsSyncSuccess As Boolean = False '-- Used to record syncronization successes
    Private IsSyncCancelled As Boolean = False '-- Used to record whether a cancel occurred (prevents freeze and allows graceful cancels between methods) 
    Private conFailMsg As String = Nothing '-- Used to record exception message from any conneciton problem
    Private IncludeLineItems As Boolean = False '-- Trigger from initialize for exportation of Line Items
    Private IncludeCustomItems As Boolean = False '-- Trigger from initialize for exportation of CustomFields
    Private StartDate As Date = Nothing '-- Used to pass actual value from Start Form's date picker
    Private EndDate As Date = Nothing '-- Used to pass actual value from Start Form's date picker

    Private FieldType As String = "Inventory Parts"  '-- Used to categorize field types for export
    ''' <summary>
    ''' Each matched character is replaced by one semicolon at 550 and 563.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]" '-- Used to remove invalid characters that may be present within Quickbooks records

    Private msgSetRq As IMsgSetRequest = Nothing
    Private SessMgr As QBSessionManager = New QBSessionManagerClass
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    Public Sub InitializeBW()
        '--------------------------------------------------------------------'
        '-- INITIALIZATION: set empty return values within data tables
        '--------------------------------------------------------------------' 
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

        ' Both flags were reset above, so an unchecked button leaves its option off for this run.
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If


        Dim sqlStmt As String
        Dim sqlParam As SqlCeParameter

        '--------------------------------------------------------------------------------'
        '-- SECTION 1: Connect to Quickbooks and send export permissions request 
        '--------------------------------------------------------------------------------'
        Dim appName As String = ""
        Dim qbVerMajor As String
        Dim qbVerMinor As Short

        '-- Application Name can be anything, no need to spoof which is applicable to vendors and employees

        appName = My.Settings.QBAppName
        qbVerMajor = My.Settings.QBRelease
        qbVerMinor = My.Settings.QBImplementation

        Try
            msgSetRq = SessMgr.CreateMsgSetRequest(qbVerMajor, qbVerMinor, 0)

            ' The empty company-file argument makes BeginSession use the file currently open in
            ' QuickBooks.
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The connection failure is persisted in settings so it outlasts this run.
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' The session may be partly open after a failure here, so teardown errors are ignored.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
                ' do nothing, we are only disconnecting here because something went wrong when connecting a moment ago
            End Try

        End Try

        ' The data file is only opened after QuickBooks succeeds. At most one of the two failure
        ' flags is set, so at most one message box is shown.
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
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex2 As Exception
                ' do nothing, the session is only ended here because the data file could not be opened
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        '-- while connected we continue, else we don't run the worker
        If isQBConFailure = False And isSQLConFailure = False Then
            '-- no denial, we are connected (qb dialogue option of "continue" allowed us to get to this point) and we can now start the bw1 worker process
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' The flag is cleared before the worker starts, so AbortBW can cancel as soon as work
            ' begins.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' EndSession must come before CloseConnection. An exception at any step skips all of the steps
    ''' after it.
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
    Public Sub AbortBW()
        '-- this method should only allow a thread abortion while the BW is NOT initializing
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' Resources are released before the user sees either outcome. OnWork never sets e.Cancel, so
    ''' the cancel outcome comes from IsSyncCancelled rather than e.Cancelled.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not (e.Error Is Nothing) Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        '-- pass reporting back to main thread
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        '-- runs in ui thread, invoked by bw being run from form shown event
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '-- thread-safe connection to ExportResults
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim cmd1 As New SqlCeCommand
        cmd1.Connection = thread_conn

        '-----------------------------------------------------------------------------'
        '-- Prep ExportResults DB to receive export data (dynamic table and columns)
        '-----------------------------------------------------------------------------'

        cmd1.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim rdr As SqlCeDataReader = cmd1.ExecuteReader
        Do While rdr.Read
            If rdr(0) IsNot DBNull.Value Then
                If rdr(0).ToString <> "RowID" Then
                    ' RowID is the only column kept across runs. Every other column is dropped
                    ' here and re-added from Fields, so the table's shape follows the current
                    ' field list.
                    cmd1.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr(0).ToString
                    cmd1.ExecuteNonQuery()

                End If
            End If
        Loop

        '-- Rebuild ExportResults target table

        rdr.Close()
        cmd1.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        rdr = cmd1.ExecuteReader

        Do While rdr.Read '-- append column to ExportResults and assign datatype
            If rdr(0) IsNot DBNull.Value Then
                ' Column name and type are taken verbatim from Fields. Each name must be a valid
                ' identifier and each SQLType a type SQL Server Compact accepts. Rows with a null
                ' name are skipped.
                cmd1.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & rdr(0).ToString & " " & rdr(1).ToString
                cmd1.ExecuteNonQuery()
            End If
        Loop

        '--empty current contents of ExportResults table
        cmd1.CommandText = "DELETE From ExportResults"
        cmd1.ExecuteNonQuery()


        If IncludeLineItems = True Then
            '-- establish LineItemResults target columns
            rdr.Close()
            cmd1.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            rdr = cmd1.ExecuteReader
            Do While rdr.Read
                If rdr(0) IsNot DBNull.Value Then
                    If rdr(0).ToString <> "RowID" Then
                        cmd1.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & rdr(0).ToString
                        cmd1.ExecuteNonQuery()

                    End If
                End If
            Loop

            '-- Rebuild LineItemResults target table
            rdr.Close()
            cmd1.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            rdr = cmd1.ExecuteReader

            Do While rdr.Read '-- create column in LineItemResults
                If rdr(0) IsNot DBNull.Value Then
                    cmd1.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & rdr(0).ToString & " " & rdr(1).ToString
                    cmd1.ExecuteNonQuery()
                End If
            Loop

            '--empty current contents of LineItemResults table
            cmd1.CommandText = "DELETE From LineItemResults"
            cmd1.ExecuteNonQuery()
        End If

        '--------------------------------------------------------------------------------------------------------------------------------------------
        '-- SECTION 2: Build QBFC Query String to retrieve-populate fields relevant to the specific query type for current selection
        '--------------------------------------------------------------------------------------------------------------------------------------------

        Dim xQuery As IItemInventoryQuery = Nothing

        Dim Info As IResponseList = Nothing
        Dim OneResponse As IResponse = Nothing
        Dim RespType As IResponseType = Nothing
        Dim OneList As IItemInventoryRetList = Nothing
        Dim OneRecord As IItemInventoryRet = Nothing

        Dim i As Integer = 0
        Dim itemsPerRun As Integer = 0


        ' With roeContinue, an error in one request does not stop the rest of the set from being
        ' processed.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        '--------------------------------------------------------------------------------------------------------------------------------------------'
        '-- SECTION 3: Send query to Quickbooks server, received XML response packet-'
        '--------------------------------------------------------------------------------------------------------------------------------------------'

        xQuery = msgSetRq.AppendItemInventoryQueryRq

        ' asAll returns inactive items as well as active ones. The IsActive column records which
        ' is which.
        xQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)


        ' '*************************'
        '-- ITEM FILTERS'
        ' '*************************'
        '-- adds all custom items
        If IncludeCustomItems = True Then
            ' Owner ID "0" asks for the public data extensions, that is, the custom fields, to be
            ' returned in DataExtRetList.
            xQuery.OwnerIDList.Add("0")
        End If

        '-----------------------------------------------------------'
        '-- Create temporary data table to hold export results
        '-----------------------------------------------------------'
        Dim ds1 As New DataSet
        ds1.Tables.Add("temp")
        ds1.Tables.Add("tempLI")
        Dim dr1 As DataRow = Nothing
        Dim dr2 As DataRow = Nothing

        ' temp gets exactly the Fields names for this FieldType. Every name assigned from 437 to
        ' 460 must be among them, or the DataRow indexer throws and the worker ends with that
        ' error shown in OnWorkComplete.
        rdr.Close()
        cmd1.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        rdr = cmd1.ExecuteReader

        Do While rdr.Read
            ds1.Tables("temp").Columns.Add(rdr(0).ToString)
        Loop

        If IncludeLineItems = True Then
            rdr.Close()
            cmd1.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr = cmd1.ExecuteReader
            Do While rdr.Read
                ds1.Tables("tempLI").Columns.Add(rdr(0).ToString)
            Loop
        End If

        '----------------------------------------------------------------------------------------------------------------------------------------------------
        '-- SECTION 4: Interogate response package from Quickbooks server using GUI tool in conjunction with Quickbooks SDK for query reference
        '-- note - not all Quickbooks server responses will be one dimensional, 
        '-- eg, if requesting transactions against VL with a max results of 10, request will return the first 10 on list if there are more than that on file if 
        '-- more than one VL included each list having maximal query lines included in result set; also within each qb response line, you can query sublists, 
        '-- and line content can be both attribute based or part of another sublist-like structure
        '----------------------------------------------------------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------------------------'
        ' ' SECTION 4: Write response details to temporary table
        '-----------------------------------------------------------------------------------'
        Dim RecordID_QB As String = Nothing
        Dim IsActive_QB As String = Nothing
        Dim TimeCreated_QB As String = Nothing
        Dim LastModified_QB As String = Nothing
        Dim ShortName_QB As String = Nothing
        Dim LongName_QB As String = Nothing
        Dim ParentName_QB As String = Nothing
        Dim Sub_Lvl_QB As String = Nothing
        Dim MfgPartNumber_QB As String = Nothing
        Dim UOM_QB As String = Nothing
        Dim SalesDesc_QB As String = Nothing
        Dim SalesTaxCode_QB As String = Nothing
        Dim SalesPrice_QB As String = Nothing
        Dim Income_Acct_QB As String = Nothing
        Dim PurchaseDesc_QB As String = Nothing
        Dim PurchaseCost_QB As String = Nothing
        Dim COGS_Acct_QB As String = Nothing
        Dim PrefVendor_QB As String = Nothing
        Dim Asset_Acct_QB As String = Nothing
        Dim ReorderPt_QB As String = Nothing
        Dim AverageCost_QB As String = Nothing
        Dim QtyOnHand As String = Nothing
        Dim QtyOnOrder As String = Nothing
        Dim QtyOnSalesOrder As String = Nothing
        Dim CSTM_FieldName As String = Nothing
        Dim CSTM_FieldValue As String = Nothing


        '*************************'
        '-- RESPONSE HANDLER'
        '*************************'

        Dim responseSet As IMsgSetResponse = SessMgr.DoRequests(msgSetRq)
        Info = responseSet.ResponseList
        ' Only one request was appended, so only the first response is read.
        OneResponse = Info.GetAt(0)

#Region "MFG"

        ' An error status ends the run with its message. Any other non-zero status skips every
        ' record. Finalization still runs, leaving ExportResults with its rebuilt columns and no
        ' rows.
        If OneResponse.StatusCode = 0 Then 'Verify response not cancellation request

            '------------------------------------------------------------------------------------------------------------------------'
            '-- SECTION 5: Interogate response type after first examining its status; if all checks out append the record to the temp table
            '------------------------------------------------------------------------------------------------------------------------'

            RespType = OneResponse.Type

            If RespType.GetValue = ENResponseType.rtItemInventoryQueryRs Then

                OneList = OneResponse.Detail
                ' This holds the last index, not the count. The loop below runs from 0 to it
                ' inclusive.
                itemsPerRun = OneList.Count - 1


                If (itemsPerRun + 1) > 0 Then
                    Dim pct As Double = 0.0
                    Dim statCmt As String = ""

                    For i = 0 To itemsPerRun

                        ' Once cancel is requested, each remaining index is skipped without being
                        ' read. Rows already added to temp are never written, because Section 6
                        ' only runs when IsSyncCancelled is False. ExportResults has already been
                        ' emptied and rebuilt at this point, so a cancelled run leaves it with no
                        ' rows.
                        If worker.CancellationPending = True Then IsSyncCancelled = True : Continue For

                        ' itemsPerRun is the last index, not the count. With 5 items it is 4, so i
                        ' = 1 gives 25 and i = 4 gives 100. With a single item it is 0 and this
                        ' gives 0/0, so the report at 512 is skipped.
                        pct = (i / itemsPerRun) * 100
                        statCmt = "Status: Exporting record # " & (i + 1).ToString & " of " & (itemsPerRun + 1).ToString

                        '--clear items used in loop
                        RecordID_QB = ""
                        IsActive_QB = ""
                        TimeCreated_QB = ""
                        LastModified_QB = ""
                        ShortName_QB = ""
                        LongName_QB = ""
                        ParentName_QB = ""
                        Sub_Lvl_QB = ""
                        MfgPartNumber_QB = ""
                        UOM_QB = ""
                        SalesDesc_QB = ""
                        SalesTaxCode_QB = ""
                        SalesPrice_QB = ""
                        Income_Acct_QB = ""
                        PurchaseDesc_QB = ""
                        PurchaseCost_QB = ""
                        COGS_Acct_QB = ""
                        PrefVendor_QB = ""
                        Asset_Acct_QB = ""
                        ReorderPt_QB = ""
                        AverageCost_QB = ""
                        QtyOnHand = ""
                        QtyOnOrder = ""
                        QtyOnSalesOrder = ""

                        OneRecord = OneList.GetAt(i)

                        ' Each optional QBFC property is Nothing when QuickBooks omits it. In that
                        ' case the field stays an empty string.
                        If OneRecord.ListID Is Nothing = False Then RecordID_QB = OneRecord.ListID.GetValue

                        If OneRecord.IsActive Is Nothing = False Then IsActive_QB = OneRecord.IsActive.GetValue

                        If OneRecord.TimeCreated Is Nothing = False Then TimeCreated_QB = OneRecord.TimeCreated.GetValue
                        If OneRecord.TimeModified Is Nothing = False Then LastModified_QB = OneRecord.TimeModified.GetValue

                        If OneRecord.Name Is Nothing = False Then ShortName_QB = OneRecord.Name.GetValue
                        If OneRecord.FullName Is Nothing = False Then LongName_QB = OneRecord.FullName.GetValue

                        If OneRecord.ParentRef Is Nothing = False AndAlso OneRecord.ParentRef.FullName Is Nothing = False Then ParentName_QB = OneRecord.ParentRef.FullName.GetValue
                        If OneRecord.Sublevel Is Nothing = False Then Sub_Lvl_QB = OneRecord.Sublevel.GetValue
                        If OneRecord.ManufacturerPartNumber Is Nothing = False Then MfgPartNumber_QB = OneRecord.ManufacturerPartNumber.GetValue
                        If OneRecord.UnitOfMeasureSetRef Is Nothing = False AndAlso OneRecord.UnitOfMeasureSetRef.FullName Is Nothing = False Then UOM_QB = OneRecord.UnitOfMeasureSetRef.FullName.GetValue
                        If OneRecord.SalesTaxCodeRef Is Nothing = False AndAlso OneRecord.SalesTaxCodeRef.FullName Is Nothing = False Then SalesTaxCode_QB = OneRecord.SalesTaxCodeRef.FullName.GetValue
                        If OneRecord.SalesDesc Is Nothing = False Then SalesDesc_QB = OneRecord.SalesDesc.GetValue
                        If OneRecord.SalesPrice Is Nothing = False Then SalesPrice_QB = OneRecord.SalesPrice.GetAsString
                        If OneRecord.IncomeAccountRef Is Nothing = False AndAlso OneRecord.IncomeAccountRef.FullName Is Nothing = False Then Income_Acct_QB = OneRecord.IncomeAccountRef.FullName.GetValue
                        If OneRecord.PurchaseDesc Is Nothing = False Then PurchaseDesc_QB = OneRecord.PurchaseDesc.GetValue
                        If OneRecord.PurchaseCost Is Nothing = False Then PurchaseCost_QB = OneRecord.PurchaseCost.GetAsString
                        If OneRecord.COGSAccountRef Is Nothing = False AndAlso OneRecord.COGSAccountRef.FullName Is Nothing = False Then COGS_Acct_QB = OneRecord.COGSAccountRef.FullName.GetValue
                        If OneRecord.PrefVendorRef Is Nothing = False AndAlso OneRecord.PrefVendorRef.FullName Is Nothing = False Then PrefVendor_QB = OneRecord.PrefVendorRef.FullName.GetValue
                        If OneRecord.AssetAccountRef Is Nothing = False AndAlso OneRecord.AssetAccountRef.FullName Is Nothing = False Then Asset_Acct_QB = OneRecord.AssetAccountRef.FullName.GetValue
                        If OneRecord.ReorderPoint Is Nothing = False Then ReorderPt_QB = OneRecord.ReorderPoint.GetAsString
                        If OneRecord.AverageCost Is Nothing = False Then AverageCost_QB = OneRecord.AverageCost.GetAsString
                        If OneRecord.QuantityOnHand Is Nothing = False Then QtyOnHand = OneRecord.QuantityOnHand.GetAsString
                        If OneRecord.QuantityOnOrder Is Nothing = False Then QtyOnOrder = OneRecord.QuantityOnOrder.GetAsString
                        If OneRecord.QuantityOnSalesOrder Is Nothing = False Then QtyOnSalesOrder = OneRecord.QuantityOnSalesOrder.GetAsString

                        dr1 = ds1.Tables("temp").NewRow

                        dr1("QuickbooksID") = RecordID_QB '-- always include as reference and update target
                        dr1("IsActive") = IsActive_QB
                        dr1("DateCreated") = TimeCreated_QB
                        dr1("LastModified") = LastModified_QB
                        dr1("ShortName") = ShortName_QB
                        dr1("LongName") = LongName_QB
                        dr1("ParentName") = ParentName_QB
                        dr1("Sublevel") = Sub_Lvl_QB
                        dr1("MfgPartNumber") = MfgPartNumber_QB
                        dr1("UnitOfMeasure") = UOM_QB
                        dr1("SalesTaxCode") = SalesTaxCode_QB
                        dr1("SalesDesc") = SalesDesc_QB
                        dr1("SalesPrice") = SalesPrice_QB
                        dr1("IncomeAccount") = Income_Acct_QB
                        dr1("PurchaseDesc") = PurchaseDesc_QB
                        dr1("PurchaseCost") = PurchaseCost_QB
                        dr1("COGS_Account") = COGS_Acct_QB
                        dr1("PrefVendor") = PrefVendor_QB
                        dr1("AssetAccount") = Asset_Acct_QB
                        dr1("ReorderPoint") = ReorderPt_QB
                        dr1("AverageCost") = AverageCost_QB
                        dr1("QtyOnHand") = QtyOnHand
                        dr1("QtyOnOrder") = QtyOnOrder
                        dr1("QtyOnSalesOrder") = QtyOnSalesOrder

                        '-- process custom fieds if any, adding them to database and temp table as needed
                        If IncludeCustomItems = True AndAlso OneRecord.DataExtRetList Is Nothing = False Then
                            ' Every non-word character becomes an underscore, so "Bin #2" becomes
                            ' "Bin__2" and then "CSTM_Bin__2". Two custom names that differ only
                            ' in such characters share one column, and the later value overwrites
                            ' the earlier one.
                            Dim CleanIt As Regex = New Regex("\W", RegexOptions.IgnoreCase)

                            For u = 0 To OneRecord.DataExtRetList.Count - 1
                                CSTM_FieldName = ""
                                CSTM_FieldValue = ""

                                '-- Interogation of structure pattern continues within the list element of the DataExt list; 2 checks required; 1-is there a name object, 2-is there a value object
                                Dim oneDataExtRet As IDataExtRet = OneRecord.DataExtRetList.GetAt(u)

                                If oneDataExtRet.DataExtName Is Nothing = False Then
                                    CSTM_FieldName = oneDataExtRet.DataExtName.GetValue

                                    '--significant formatting follows for name assignment as sql table field
                                    CSTM_FieldName = CleanIt.Replace(CSTM_FieldName, "_")
                                    CSTM_FieldName = "CSTM_" & CSTM_FieldName

                                End If

                                If oneDataExtRet.DataExtValue Is Nothing = False Then
                                    If oneDataExtRet.DataExtValue.IsEmpty = True Then
                                        ' An empty custom value is stored as an empty string
                                        ' rather than read with GetValue.
                                        CSTM_FieldValue = ""
                                    Else
                                        CSTM_FieldValue = oneDataExtRet.DataExtValue.GetValue

                                    End If
                                End If


                                ' A value whose DataExt has no name is dropped.
                                If CSTM_FieldName IsNot Nothing AndAlso CSTM_FieldName <> "" Then
                                    ' The first record carrying a custom field adds its column to
                                    ' both ExportResults and temp. Earlier and later rows without
                                    ' that field hold DBNull there, which is skipped by the
                                    ' cleanup and inserted as an empty string.
                                    If ds1.Tables("temp").Columns.Contains(CSTM_FieldName) = False Then 'if custom name doesn't exist in table already
                                        'Field Name not present in temp table, implied that it is a new Custom Field
                                        'add CustomFieldName to SQL table as a new field and the destination table column
                                        cmd1.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CSTM_FieldName & " nvarchar(250)" 'SQLCE limits nvarchar storage to 4000 bytes which is well ahead of the Excel limit of 255
                                        cmd1.ExecuteNonQuery()

                                        'add CSTM_FieldName as new column to new temp data table
                                        ds1.Tables("temp").Columns.Add(CSTM_FieldName)
                                        dr1.Item(CSTM_FieldName) = CSTM_FieldValue
                                    Else
                                        dr1.Item(CSTM_FieldName) = CSTM_FieldValue
                                    End If

                                End If
                            Next
                        End If

                        ds1.Tables("temp").Rows.Add(dr1)

                        ' This guard keeps the single-item case from reporting the 0/0 result. pct
                        ' is a Double passed as an Integer percentage and is rounded on
                        ' conversion.
                        If itemsPerRun > 0 Then
                            worker.ReportProgress(pct, statCmt)
                        End If
                    Next
                End If
            End If

        ElseIf OneResponse.StatusSeverity = "Error" Then
            Throw New Exception(OneResponse.StatusMessage)
        End If
#End Region


        '-----------------------------------------------------------------------------------------------------------------------------------------------------------'
        '-- SECTION 6: Perform any final formatting and transfer the full data table to the results tables with final cleanup
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------'

        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' Dropping the QBFC references before the long insert phase leaves the response
            ' objects unreachable from here.
            xQuery = Nothing
            responseSet = Nothing
            Info = Nothing
            OneResponse = Nothing
            RespType = Nothing
            OneList = Nothing
            OneRecord = Nothing

            ' colCnt is the last column index and is used as an inclusive loop bound.
            Dim colCnt As Integer = ds1.Tables("temp").Columns.Count - 1
            Dim rowCnt As Integer = ds1.Tables("temp").Rows.Count
            Dim colCntLI As Integer = ds1.Tables("tempLI").Columns.Count - 1
            Dim rowCntLI As Integer = ds1.Tables("tempLI").Rows.Count

            '--Cleanup Regex Formatting
            Dim WashRegEx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            '-- purge commas from results
            For Each ro As DataRow In ds1.Tables("temp").Rows
                For i = 0 To colCnt
                    If ro(i) IsNot DBNull.Value Then
                        ' Each of \n, \r, \t and \v is replaced one for one, so a CRLF becomes two
                        ' semicolons: "a\r\nb" becomes "a;;b".
                        ro(i) = WashRegEx.Replace(ro(i), ";") 'replace carriage return line feeds from results with semicolon
                        ro(i) = Replace(ro(i).ToString, ",", "") '-- removes commas so sql command doesn't register empty fields as sep commas
                        ' Values are wrapped in single quotes at 587, so a quote left in a value
                        ' would end the literal early.
                        ro(i) = Replace(ro(i).ToString, "'", "")
                        ro(i) = Replace(ro(i).ToString, "|", "")
                    End If
                Next
            Next

            '-- conditional code block regarding line items
            If IncludeLineItems = True Then
                For Each ro2 As DataRow In ds1.Tables("tempLI").Rows
                    For i = 0 To colCntLI
                        If ro2(i) IsNot DBNull.Value Then
                            ro2(i) = WashRegEx.Replace(ro2(i), ";")
                            ro2(i) = Replace(ro2(i).ToString, ",", "")
                            ro2(i) = Replace(ro2(i).ToString, "'", "")
                            ro2(i) = Replace(ro2(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If


            Dim finalStr As String = ""

            Dim cols As New System.Text.StringBuilder
            For Each dc As DataColumn In ds1.Tables("temp").Columns
                cols.Append(dc.ColumnName.ToString & ",")
            Next
            ' TrimEnd drops only the trailing separator, so "A,B," becomes "A,B".
            finalStr = cols.ToString.TrimEnd(",")
            '-- one insert for each row

            For Each ro As DataRow In ds1.Tables("temp").Rows '-- row by row analysis
                Dim vals As String = ""
                Dim fieldValues As New System.Text.StringBuilder

                For Each dc As DataColumn In ds1.Tables("temp").Columns
                    ' Every value goes in as a quoted text literal, including empty strings for
                    ' absent QuickBooks fields. Each column's SQLType must accept that text.
                    fieldValues.Append("'" & ro(dc.ColumnName).ToString & "',")
                Next

                vals = fieldValues.ToString.TrimEnd(",")

                ' The column list and the value list walk the same Columns collection, so their
                ' order matches.
                cmd1.CommandText = "INSERT INTO ExportResults (" & finalStr & ") VALUES (" & vals & ")"
                cmd1.ExecuteNonQuery()
            Next

            '-- one insert statement built with n field params mapped to n iterated values
            If IncludeLineItems = True Then
                Dim finalStrLI As String = ""

                Dim colsLI As New System.Text.StringBuilder
                For Each dc As DataColumn In ds1.Tables("tempLI").Columns
                    colsLI.Append(dc.ColumnName.ToString & ",")
                Next
                finalStrLI = colsLI.ToString.TrimEnd(",")
                For Each ro As DataRow In ds1.Tables("tempLI").Rows '-- row by row analysis
                    Dim valsLI As String = ""
                    Dim fieldValuesLI As New System.Text.StringBuilder


                    For Each dc As DataColumn In ds1.Tables("tempLI").Columns
                        fieldValuesLI.Append("'" & ro(dc.ColumnName).ToString & "',")
                    Next

                    valsLI = fieldValuesLI.ToString.TrimEnd(",")

                    cmd1.CommandText = "INSERT INTO LineItemResults (" & finalStrLI & ") VALUES (" & valsLI & ")"
                    cmd1.ExecuteNonQuery()

                Next
            End If

            ' Excluded fields are still fetched and inserted, then their columns are dropped
            ' afterwards. IsIncluded is compared as the text 'False'.
            rdr.Close()
            cmd1.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"  'only specify is negated selection, handle rest by default
            rdr = cmd1.ExecuteReader

            Do While rdr.Read
                If rdr(0) IsNot DBNull.Value Then
                    cmd1.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr(0).ToString
                    cmd1.ExecuteNonQuery()
                End If
            Loop


            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")


        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If


        cmd1.Dispose()
        rdr.Dispose()
        ds1.Tables.Clear()
        ds1.Dispose()

    End Sub
End Module
