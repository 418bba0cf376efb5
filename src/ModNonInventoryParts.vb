' Exports QuickBooks non-inventory part items into the ExportResults table of a local SQL Server
' Compact data file, with the query running on a BackgroundWorker. InitializeBW must run first on
' the UI thread: it reads the option controls on the Start form, opens the QuickBooks session and
' the SQL connection, and only then starts the worker. OnWork rebuilds the result tables from the
' Fields and LineItemFields definitions, sends one item query, and collects each returned item
' into an in-memory DataSet. It then scrubs the values and inserts them row by row. Progress
' reaches the form through OnProgressChanged, and OnWorkComplete releases the shared session,
' connection and worker through DisposeBW before telling the form whether the export finished or
' was cancelled.
Imports QBFC10 = Interop.QBFC10

Module ModNonInventoryParts
    ''' <summary>
    ''' A new worker is created on each successful InitializeBW. AbortBW and OnWork both reach it
    ''' through this field.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Shared QuickBooks session. It is opened in InitializeBW, used by OnWork through DoRequests,
    ''' and closed either by DisposeBW or on the InitializeBW failure paths.
    ''' </summary>
    Private SessMgr As QBFC10.QBSessionManager = New QBFC10.QBSessionManagerClass
    ''' <summary>
    ''' Created on every InitializeBW with the configured SDK version. OnWork appends its single
    ''' item query to it, and DisposeBW clears the requests afterwards.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' True while InitializeBW is running, so that AbortBW does not touch a worker that has not
    ''' been started for this run.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set only inside OnWork. OnWorkComplete reads it to choose between ExportComplete and
    ''' ExportCancelled on the form.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Opened on the UI thread in InitializeBW, used by every command in OnWork on the worker
    ''' thread, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Filter value matched against Fields.FieldType and LineItemFields.RecordType, so only the
    ''' definitions for this record kind shape the result tables.
    ''' </summary>
    Private FieldType As String = "Non-Inventory Parts"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. The finalizing step replaces each
    ''' one with a semicolon.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    Public Sub InitializeBW()
        ' All per-run flags are reset here because the module keeps them between exports. Without
        ' the reset, a cancel or failure from an earlier run would leak into this one.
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
        ' Each radio button turns on one optional part of the export: line item tables or custom
        ' data extension columns.
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True

        'INITIALIZE QB CONNECTION 
        'THIS MUST ALL BE DONE HERE BECAUSE WE CANNOT ACCESS THE UI THREAD INSIDE A BACKGROUND WORKER
        Dim AppID As String
        Dim country As String = ""
        Dim MjVer As String = My.MySettings.Default.QBRelease
        Dim MnVer As Short = CShort(My.MySettings.Default.QBImplementation)
        AppID = My.MySettings.Default.QBAppName
        Try
            ' Creating the request is inside the Try, so a bad version setting counts as a
            ' QuickBooks connection failure like the open and begin calls.
            msgSetRq = SessMgr.CreateMsgSetRequest(MjVer, MnVer, 0)
            SessMgr.OpenConnection("", AppID.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' The saved QBConOK setting is written as False so that the failed state persists
            ' beyond this run.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.MySettings.Default.QBConOK = False
            My.MySettings.Default.Save()
            ' Cleanup is best effort. Each call has its own Try so a failing EndSession does not
            ' prevent CloseConnection.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
                'ignore exception for now as we don't care if it goes through or not
            End Try
        End Try

        'INITIALIZE SQL CONNECTION 
        If Not isQBConFailure Then
            ' The data file is opened only after QuickBooks succeeded, so at most one failure
            ' message is shown per attempt.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        'IF THERE IS A CONNECTION FAILURE THEN FALLOUT OF BW
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' At this point the QuickBooks session is already open, so it is closed before reporting
        ' the data file failure.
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

        ' The worker is built and started only when both connections are open. On either failure
        ' the form has already received ExportCancelled and no worker exists for this run.
        If Not isQBConFailure And Not isSQLConFailure Then

            'DEFINE BACKGROUND WORKER
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            'START BACKGROUND WORKER
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' One Try wraps every step. If an early step throws, the later ones are skipped silently: for
    ''' example, a failing worker.Dispose leaves the QuickBooks session open.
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
        ' Cancellation is cooperative. CancelAsync only sets CancellationPending, which OnWork
        ' checks once per returned record.
        If isInitializing Then
            'do nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' On a worker error the message is shown and ExportCancelled is called on the form.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' An exception thrown inside OnWork, such as the one raised for an error response from
        ' QuickBooks, arrives here as e.Error.
        If (e.Error IsNot Nothing) Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
        Else
            ' Resources are released before the form is notified, so the form may start another
            ' export right away.
            DisposeBW()
            If Not IsSyncCancelled Then Start.ExportComplete()
            If IsSyncCancelled Then Start.ExportCancelled()
        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' The status text travels in e.UserState and the update is marshalled onto the Start
        ' form's thread through Invoke.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' Percentages reported by OnWork stay within 0 to 100, which keeps this assignment inside
        ' the progress bar's default range.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' This is reported before the blocking DoRequests call, so the bar sits at 0 with this
        ' text until QuickBooks answers.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ") 'CAN'T UPDATE PROGRESS BAR ABOUT THIS POINT

        'DECLARE BASIC VARIABLES
        Dim cmd_Get As New SqlServerCe.SqlCeCommand
        Dim rdr As SqlServerCe.SqlCeDataReader
        cmd_Get.Connection = thread_conn
        Dim row As DataRow
        Dim responseNode As QBFC10.IResponse = Nothing

        'DETERMINE WHICH FIELDS TO EXPORT
        cmd_Get.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        rdr = cmd_Get.ExecuteReader()
        While rdr.Read()
            If rdr(0) IsNot DBNull.Value Then
                If rdr(0).ToString <> "RowID" Then
                    cmd_Get.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr(0).ToString
                    cmd_Get.ExecuteNonQuery()
                End If
            End If
        End While
        rdr.Close()
        cmd_Get.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        rdr = cmd_Get.ExecuteReader()
        While rdr.Read()
            If rdr(0) IsNot DBNull.Value Then
                cmd_Get.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & rdr(0).ToString & " " & rdr(1).ToString
                cmd_Get.ExecuteNonQuery()
            End If
        End While
        rdr.Close()
        cmd_Get.CommandText = "DELETE From ExportResults"
        cmd_Get.ExecuteNonQuery()

        'DELETE OLD LINE ITEM FIELDS
        If IncludeLineItems Then
            cmd_Get.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            rdr = cmd_Get.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then
                    If rdr(0).ToString <> "RowID" Then
                        cmd_Get.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & rdr(0).ToString
                        cmd_Get.ExecuteNonQuery()
                    End If
                End If
            End While
            rdr.Close()
            cmd_Get.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            rdr = cmd_Get.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then
                    cmd_Get.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & rdr(0).ToString & " " & rdr(1).ToString
                    cmd_Get.ExecuteNonQuery()
                End If
            End While
            rdr.Close()
            cmd_Get.CommandText = "DELETE From LineItemResults"
            cmd_Get.ExecuteNonQuery()
        End If

        Dim queryRq As QBFC10.IItemNonInventoryQuery = Nothing
        Dim responseSet As QBFC10.IMsgSetResponse = Nothing
        Dim responseList As QBFC10.IResponseList = Nothing
        Dim respType As QBFC10.IResponseType = Nothing
        Dim retList As QBFC10.IItemNonInventoryRetList = Nothing
        Dim qbObject As QBFC10.IItemNonInventoryRet = Nothing
        Dim i As Integer = 0
        Dim progress As Double
        Dim curStatus As String
        Dim listID As String
        Dim timeCreated As String
        Dim timeModified As String
        Dim isActive As String
        Dim name As String
        Dim fullName As String
        Dim parentName As String
        Dim sublevel As String
        Dim unitOfMeasure As String
        Dim salestaxcode As String
        Dim sopDescription As String
        Dim sopPrice As String
        Dim sopPricePercent As String
        Dim sopAccount As String
        Dim sapSalesDesc As String
        Dim sapSalesPrice As String
        Dim sapIncomeAcct As String
        Dim sapPurchaseDesc As String
        Dim sapPurchaseCost As String
        Dim sapExpenseAcct As String
        Dim sapPrefVendor As String
        Dim MFGPartNumber As String
        Dim CustomTransName As String
        Dim CustomTransValue As String
        Dim numAccts As Integer = 0
        Dim arrCount As Integer

        'SET ERROR BEHAVIOR
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue

        'BUILD QUERY STRING
        queryRq = msgSetRq.AppendItemNonInventoryQueryRq
        ' asAll returns both active and inactive items. The IsActive value is exported so the two
        ' can be told apart.
        queryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)
        ' Adding owner ID "0" makes QuickBooks include data extension entries in each item's
        ' DataExtRetList, which the custom-field block reads later.
        If IncludeCustomItems Then queryRq.OwnerIDList.Add("0")

        'PREPARE DATARECORD BUILDERS
        Dim tempDS As New DataSet
        tempDS.Tables.Add("temp")
        tempDS.Tables.Add("tempLI")
        Dim myrow As DataRow = Nothing
        Dim myrowLI As DataRow = Nothing

        'ADD COLUMNS TO DATASET TO CORRESPOND TO SELECTED FIELDS
        cmd_Get.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        rdr = cmd_Get.ExecuteReader()
        While rdr.Read()
            tempDS.Tables("temp").Columns.Add(rdr(0).ToString)
        End While
        rdr.Close()

        If IncludeLineItems Then
            cmd_Get.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr = cmd_Get.ExecuteReader()
            While rdr.Read()
                tempDS.Tables("tempLI").Columns.Add(rdr(0).ToString)
            End While
            rdr.Close()
        End If

        listID = Nothing
        isActive = Nothing
        timeCreated = Nothing
        timeModified = Nothing
        name = Nothing
        fullName = Nothing
        parentName = Nothing
        sublevel = Nothing
        MFGPartNumber = Nothing
        unitOfMeasure = Nothing
        salestaxcode = Nothing
        sopDescription = Nothing
        sopPrice = Nothing
        sopPricePercent = Nothing
        sopAccount = Nothing
        sapSalesDesc = Nothing
        sapSalesPrice = Nothing
        sapIncomeAcct = Nothing
        sapPurchaseDesc = Nothing
        sapPurchaseCost = Nothing
        sapExpenseAcct = Nothing
        sapPrefVendor = Nothing
        CustomTransName = Nothing
        CustomTransValue = Nothing

        'EXECUTE QUERY
        responseSet = SessMgr.DoRequests(msgSetRq)
        responseList = responseSet.ResponseList
        'GET SINGLE RESPONSE
        responseNode = responseList.GetAt(0)
        'LOAD RESULT INTO RESPLIST
        If responseNode.StatusCode = 0 Then
            respType = responseNode.Type
            If (respType.GetValue = QBFC10.ENResponseType.rtItemNonInventoryQueryRs) Then
                retList = responseNode.Detail
                ' numAccts holds the last index, not the count. For example, 4 returned items give
                ' numAccts = 3 and a loop over i = 0 to 3.
                numAccts = retList.Count - 1
                If numAccts + 1 > 0 Then
                    'PROCESS EACH RESPONSE IN RESPLIST
                    progress = 0
                    curStatus = ""
                    For i = 0 To (numAccts) Step +1
                        'CANCEL OPERATION IF REQUESTED BY USER
                        If worker.CancellationPending Then
                            IsSyncCancelled = True
                        Else
                            'REPORT PROGRESS
                            progress = CDbl(i) / CDbl(numAccts) * 100
                            curStatus = "Status: Exporting record # " & (i + 1).ToString & " of " & (numAccts + 1).ToString
                            ' Every field is reset to an empty string for each item, so a value
                            ' missing on this item does not carry over from the previous one.
                            listID = ""
                            isActive = ""
                            timeCreated = ""
                            timeModified = ""
                            name = ""
                            fullName = ""
                            parentName = ""
                            sublevel = ""
                            MFGPartNumber = ""
                            unitOfMeasure = ""
                            salestaxcode = ""
                            sopDescription = ""
                            sopPrice = ""
                            sopPricePercent = ""
                            sopAccount = ""
                            sapSalesDesc = ""
                            sapSalesPrice = ""
                            sapIncomeAcct = ""
                            sapPurchaseDesc = ""
                            sapPurchaseCost = ""
                            sapExpenseAcct = ""
                            sapPrefVendor = ""

                            'PARSE RESULTS TO RETRIEVE ELEMENTS
                            qbObject = retList.GetAt(i)
                            If (qbObject.ListID Is Nothing) = False Then 'MUST USE QB CUSTOM ID IT SEEMS
                                listID = qbObject.ListID.GetValue
                            End If
                            If (qbObject.IsActive Is Nothing) = False Then
                                isActive = qbObject.IsActive.GetValue
                            End If
                            If (qbObject.TimeCreated Is Nothing) = False Then
                                timeCreated = qbObject.TimeCreated.GetValue
                            End If
                            If (qbObject.TimeModified Is Nothing) = False Then
                                timeModified = qbObject.TimeModified.GetValue
                            End If
                            If (qbObject.Name Is Nothing) = False Then
                                name = qbObject.Name.GetValue
                            End If
                            If (qbObject.FullName Is Nothing) = False Then
                                fullName = qbObject.FullName.GetValue
                            End If
                            ' Reference fields are read through their FullName. A missing
                            ' reference or name leaves the column as an empty string rather than
                            ' failing.
                            If (qbObject.ParentRef Is Nothing) = False Then
                                If (qbObject.ParentRef.FullName Is Nothing) = False Then
                                    parentName = qbObject.ParentRef.FullName.GetValue
                                End If
                            End If
                            If (qbObject.Sublevel Is Nothing) = False Then
                                sublevel = qbObject.Sublevel.GetValue
                            End If
                            If (qbObject.ManufacturerPartNumber Is Nothing) = False Then
                                MFGPartNumber = qbObject.ManufacturerPartNumber.GetValue
                            End If
                            If (qbObject.UnitOfMeasureSetRef Is Nothing) = False Then
                                If (qbObject.UnitOfMeasureSetRef.FullName Is Nothing) = False Then
                                    unitOfMeasure = qbObject.UnitOfMeasureSetRef.FullName.GetValue
                                End If
                            End If
                            If (qbObject.SalesTaxCodeRef Is Nothing) = False Then
                                If (qbObject.SalesTaxCodeRef.FullName Is Nothing) = False Then
                                    salestaxcode = qbObject.SalesTaxCodeRef.FullName.GetValue
                                End If
                            End If

                            'EXTRACT DATA FOR SALES AND PURCHASE
                            If (qbObject.ORSalesPurchase Is Nothing) = False Then
                                If (qbObject.ORSalesPurchase.SalesOrPurchase Is Nothing) = False Then
                                    If (qbObject.ORSalesPurchase.SalesOrPurchase.Desc Is Nothing) = False Then
                                        sopDescription = qbObject.ORSalesPurchase.SalesOrPurchase.Desc.GetValue
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice.Price Is Nothing) = False Then
                                            sopPrice = qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice.Price.GetAsString()
                                        End If
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent Is Nothing) = False Then
                                            sopPricePercent = qbObject.ORSalesPurchase.SalesOrPurchase.ORPrice.PricePercent.GetAsString()
                                        End If
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesOrPurchase.AccountRef Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName Is Nothing) = False Then
                                            sopAccount = qbObject.ORSalesPurchase.SalesOrPurchase.AccountRef.FullName.GetValue()
                                        End If
                                    End If
                                End If
                            End If
                            If (qbObject.ORSalesPurchase Is Nothing) = False Then
                                If (qbObject.ORSalesPurchase.SalesAndPurchase Is Nothing) = False Then
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.SalesDesc Is Nothing) = False Then
                                        sapSalesDesc = qbObject.ORSalesPurchase.SalesAndPurchase.SalesDesc.GetValue
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.SalesPrice Is Nothing) = False Then
                                        sapSalesPrice = qbObject.ORSalesPurchase.SalesAndPurchase.SalesPrice.GetAsString()
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName Is Nothing) = False Then
                                            sapIncomeAcct = qbObject.ORSalesPurchase.SalesAndPurchase.IncomeAccountRef.FullName.GetValue()
                                        End If
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.PurchaseDesc Is Nothing) = False Then
                                        sapPurchaseDesc = qbObject.ORSalesPurchase.SalesAndPurchase.PurchaseDesc.GetValue
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.PurchaseCost Is Nothing) = False Then
                                        sapPurchaseCost = qbObject.ORSalesPurchase.SalesAndPurchase.PurchaseCost.GetAsString()
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName Is Nothing) = False Then
                                            sapExpenseAcct = qbObject.ORSalesPurchase.SalesAndPurchase.ExpenseAccountRef.FullName.GetValue()
                                        End If
                                    End If
                                    If (qbObject.ORSalesPurchase.SalesAndPurchase.PrefVendorRef Is Nothing) = False Then
                                        If (qbObject.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName Is Nothing) = False Then
                                            sapPrefVendor = qbObject.ORSalesPurchase.SalesAndPurchase.PrefVendorRef.FullName.GetValue()
                                        End If
                                    End If
                                End If
                            End If

                            'CREATE NEW ROW
                            myrow = tempDS.Tables("temp").NewRow

                            'ADD REGULAR FIELDS FIRST
                            myrow("QuickbooksID") = listID
                            myrow("IsActive") = isActive
                            myrow("DateCreated") = timeCreated
                            myrow("LastModified") = timeModified
                            myrow("ShortName") = name
                            myrow("LongName") = fullName
                            myrow("ParentName") = parentName
                            myrow("Sublevel") = sublevel
                            myrow("MfgPartNumber") = MFGPartNumber
                            myrow("UnitOfMeasure") = unitOfMeasure
                            myrow("SalesTaxCode") = salestaxcode
                            myrow("SoP_Description") = sopDescription
                            myrow("SoP_Price") = sopPrice
                            myrow("SoP_PricePercent") = sopPricePercent
                            myrow("SoP_Account") = sopAccount
                            myrow("SaP_SalesDesc") = sapSalesDesc
                            myrow("SaP_SalesPrice") = sapSalesPrice
                            myrow("SaP_IncomeAcct") = sapIncomeAcct
                            myrow("SaP_PurchaseDesc") = sapPurchaseDesc
                            myrow("SaP_PurchaseCost") = sapPurchaseCost
                            myrow("SaP_ExpenseAcct") = sapExpenseAcct
                            myrow("SaP_PrefVendor") = sapPrefVendor

                            'NEXT ADD DYNAMIC CUSTOM FIELDS IF ANY
                            'OUTPUT STRING WILL BE CUSTOM FIELDS
                            If IncludeCustomItems Then
                                If (qbObject.DataExtRetList Is Nothing) = False Then
                                    ' \W matches every non-word character, so an extension named
                                    ' "Color Code" becomes column CSTM_Color_Code.
                                    Dim RegexObj As New Text.RegularExpressions.Regex("\W", Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For arrCount = 0 To qbObject.DataExtRetList.Count - 1 Step +1
                                        CustomTransName = ""
                                        CustomTransValue = ""
                                        Dim clItem As QBFC10.IDataExtRet = qbObject.DataExtRetList.GetAt(arrCount)
                                        If (clItem.DataExtName Is Nothing) = False Then
                                            CustomTransName = clItem.DataExtName.GetValue
                                            CustomTransName = RegexObj.Replace(CustomTransName, "_")
                                            CustomTransName = "CSTM_" & CustomTransName
                                        End If
                                        If (clItem.DataExtValue Is Nothing) = False Then
                                            ' An extension that is present but empty is stored as
                                            ' an empty string rather than reading its value.
                                            If clItem.DataExtValue.IsEmpty = True Then
                                                CustomTransValue = ""
                                            Else
                                                CustomTransValue = clItem.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' Entries without a name are skipped, since they cannot
                                        ' form a column.
                                        If Not CustomTransName Is Nothing Then
                                            If CustomTransName <> "" Then
                                                ' A first-seen custom name is added both to
                                                ' ExportResults as nvarchar(250) and to the temp
                                                ' table. Rows added before it hold DBNull there,
                                                ' which is later inserted as ''.
                                                If Not tempDS.Tables("temp").Columns.Contains(CustomTransName) Then
                                                    'CREATE NEW COLUM IF IT DOESN'T EXIST
                                                    cmd_Get.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomTransName & " nvarchar(250)"
                                                    cmd_Get.ExecuteNonQuery()
                                                    tempDS.Tables("temp").Columns.Add(CustomTransName)
                                                    myrow(CustomTransName) = CustomTransValue
                                                Else
                                                    'OTHERWISE ADD DATA TO THE NEXT AVAILABLE CELL IN THIS COLUMN
                                                    myrow(CustomTransName) = CustomTransValue
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            'APPEND THE ROW TO THE TABLE
                            tempDS.Tables("temp").Rows.Add(myrow)

                            'IF THERE IS MORE THEN ONE RECORD THEN BEGIN REPORTING PROGRESS
                            If numAccts > 0 Then worker.ReportProgress(CInt(progress), curStatus)
                        End If
                    Next
                End If
            End If
        ElseIf responseNode.StatusSeverity = "Error" Then
            ' The exception ends OnWork and reaches OnWorkComplete as e.Error. The result tables
            ' stay emptied from the earlier DELETE.
            Throw New Exception(responseNode.StatusMessage)
        End If

        ' Finalizing runs only when the loop was not cancelled. A cancelled run leaves both result
        ' tables empty, because they were cleared before the query.
        If Not IsSyncCancelled Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            'NULL OUT EVERYTHING
            queryRq = Nothing
            responseSet = Nothing
            responseList = Nothing
            responseNode = Nothing
            respType = Nothing
            retList = Nothing
            qbObject = Nothing
            Dim maxcount As Integer = tempDS.Tables("temp").Columns.Count - 1
            Dim maxcountLI As Integer = tempDS.Tables("tempLI").Columns.Count - 1
            Dim maxrow As Integer = tempDS.Tables("temp").Rows.Count
            Dim maxrowLI As Integer = tempDS.Tables("tempLI").Rows.Count
            ' Line breaks and tabs become semicolons, so "a\r\nb" becomes "a;;b".
            Dim rgx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex(rgxPattern, Text.RegularExpressions.RegexOptions.IgnoreCase)

            'LOOP THROUGH EACH DATASET AND REPLACE COMMA AND EVERY EXTRA CHARACTER WITH SPACES
            For Each row In tempDS.Tables("temp").Rows
                For a = 0 To maxcount
                    If row(a) IsNot DBNull.Value Then
                        'REMOVE NEW LINES
                        row(a) = rgx.Replace(row(a), ";")
                        'REMOVE COMMAS
                        row(a) = Replace(row(a).ToString, ",", "")
                        'REMOVE QUOTES
                        row(a) = Replace(row(a).ToString, "'", "")
                        'REMOVE PIPES
                        row(a) = Replace(row(a).ToString, "|", "")
                    End If

                Next
            Next
            If IncludeLineItems Then
                ' Line item rows get the same scrubbing because they are inserted the same way.
                For Each row In tempDS.Tables("tempLI").Rows
                    For a = 0 To maxcountLI
                        If row(a) IsNot DBNull.Value Then
                            row(a) = rgx.Replace(row(a), ";")
                            row(a) = Replace(row(a).ToString, ",", "")
                            row(a) = Replace(row(a).ToString, "'", "")
                            row(a) = Replace(row(a).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'LOOP THROUGH EACH DATASET AND EXPORT EACH ROW
            Dim columnsEX As String = ""
            Dim valuesEX As String
            Dim myColumn As DataColumn = Nothing
            Dim myColumnLI As DataColumn = Nothing
            Dim exportRow As DataRow = Nothing
            Dim exportRowLI As DataRow = Nothing

            ' The column list follows the temp table's column order, and TrimEnd drops the last
            ' comma, so "A,B," becomes "A,B". The VALUES list is built in the same order.
            Dim sbD As New Text.StringBuilder
            For Each myColumn In tempDS.Tables("temp").Columns
                sbD.Append(myColumn.ColumnName.ToString & ",")
            Next
            columnsEX = sbD.ToString.TrimEnd(",")
            ' One INSERT is sent per row. DBNull.ToString yields an empty string, so custom
            ' columns that a row never received are inserted as ''.
            For Each exportRow In tempDS.Tables("temp").Rows
                valuesEX = ""
                Dim sbV As New Text.StringBuilder
                For Each myColumn In tempDS.Tables("temp").Columns
                    sbV.Append("'" & exportRow(myColumn.ColumnName).ToString & "',")
                Next
                valuesEX = sbV.ToString.TrimEnd(",")
                cmd_Get.CommandText = "INSERT INTO ExportResults (" & columnsEX & ") VALUES (" & valuesEX & ")"
                cmd_Get.ExecuteNonQuery()
            Next

            'REPEAT SAME FOR LINE ITEMS IF ANY
            If IncludeLineItems Then
                Dim valuesEXLI As String
                columnsEX = ""
                Dim sbDLI As New Text.StringBuilder
                For Each myColumnLI In tempDS.Tables("tempLI").Columns
                    sbDLI.Append(myColumnLI.ColumnName.ToString & ",")
                Next
                columnsEX = sbDLI.ToString.TrimEnd(",")
                For Each exportRowLI In tempDS.Tables("tempLI").Rows
                    valuesEXLI = ""
                    Dim sbR As New Text.StringBuilder
                    For Each myColumnLI In tempDS.Tables("tempLI").Columns
                        sbR.Append("'" & exportRowLI(myColumnLI.ColumnName).ToString & "',")
                    Next
                    valuesEXLI = sbR.ToString.TrimEnd(",")
                    cmd_Get.CommandText = "INSERT INTO LineItemResults (" & columnsEX & ") VALUES (" & valuesEXLI & ")"
                    cmd_Get.ExecuteNonQuery()
                Next
            End If

            'IF NOT INCLUDING FIELD THEN DELETE FROM RESULTS
            cmd_Get.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            rdr = cmd_Get.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then
                    cmd_Get.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & rdr(0).ToString
                    cmd_Get.ExecuteNonQuery()
                End If
            End While

            ' This is the last progress update. OnWorkComplete then ends the QuickBooks session
            ' through DisposeBW.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' The bar returns to 0, and OnWorkComplete sees IsSyncCancelled and calls
            ' ExportCancelled.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        'RELEASE RESOURCES
        cmd_Get.Dispose()
        rdr.Dispose()
        tempDS.Tables.Clear()
        tempDS.Dispose()

    End Sub

End Module
