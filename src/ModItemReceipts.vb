Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' Exports item receipts in the chosen date range into ExportResults and, if asked,
''' LineItemResults. All state here is module-level and reused across runs, so InitializeBW resets
''' the flags each time.
''' </summary>
Module ModItemReceipts

#Region "Variables, Properties & Constructors"

    ''' <summary>
    ''' Used with Start.Invoke so progress updates reach the form's controls on the thread that owns
    ''' them.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private worker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' True while InitializeBW is still connecting. AbortBW ignores cancel requests in that window
    ''' because this run's worker does not exist yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Decides at completion whether the form gets ExportComplete or ExportCancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False

    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing

    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    Private FieldType As String = "Item Receipts"

    ''' <summary>
    ''' Each character matched here is replaced with ";" before the rows are inserted.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    Private msgSetRq As Interop.QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every run. DisposeBW ends its session and closes its connection
    ''' after each run.
    ''' </summary>
    Private SessMgr As New Interop.QBFC10.QBSessionManager
    Private thread_conn As SqlCeConnection = _
            New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

#End Region 'Variables, Properties & Constructors

#Region "Backgroundworker Structure"

    ''' <summary>
    ''' Copies the form's settings, connects to QuickBooks and then to the local database, and
    ''' starts the worker only if both opened. The date range and options are copied here so OnWork
    ''' never reads the form's controls directly.
    ''' </summary>
    Public Sub InitializeBW()

#Region "Initialization"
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

        'set include line items to true if the checkbox is selected
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        'set include custom items to true if the checkbox is selected
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

#End Region 'Initialization

#Region "Quickbooks Connectivity Check"

        Dim appName As String
        Dim supportedQBXMLVersion As String
        Dim qbXMLMajorVers As Short

        'setup Connection Parameters to Quickbooks
        Dim appID As String = ""

        appName = My.Settings.QBAppName
        supportedQBXMLVersion = My.Settings.QBRelease
        qbXMLMajorVers = My.Settings.QBImplementation

        'try to connect
        Try
            msgSetRq = SessMgr.CreateMsgSetRequest(supportedQBXMLVersion, qbXMLMajorVers, 0)

            SessMgr.OpenConnection(appID, appName.ToString)
            SessMgr.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare)
        Catch Excep As Exception
            conFailMsg = Excep.Message.ToString
            isQBConFailure = True
            ' The failed connection is saved in settings, so it is still recorded after a restart.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may only be partly open at this point, so errors from this cleanup are
            ' ignored.
            Try
                SessMgr.EndSession()
            Catch e As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch e As Exception
            End Try
        End Try

        'try to connect
        If isQBConFailure = False Then
            ' The database is tried only after QuickBooks connected. So conFailMsg holds at most
            ' one message, and at most one of the two failure branches below runs.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If
#End Region 'Quickbooks Connectivity Check

#Region "Initiate Backgroundworker Thread"

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, _
                            "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch e As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, _
                            "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared before RunWorkerAsync so any cancel request from here on reaches the worker.
            isInitializing = False
            worker.RunWorkerAsync()
        End If

#End Region 'Initiate Backgroundworker Thread

    End Sub

    ''' <summary>
    ''' Errors are ignored, and the first failing step ends the cleanup, so the later steps are
    ''' skipped.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            'Close the database connection
            thread_conn.Close()
            worker.Dispose()

            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch e As Exception
        End Try
    End Sub 'DisposeBW

    ''' <summary>
    ''' Cancellation is cooperative: OnWork checks CancellationPending once per receipt.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
            Exit Sub
        End If
    End Sub 'AbortBW

    ''' <summary>
    ''' Connections are released before the form is told the outcome. When OnWork threw, the
    ''' error text is shown and ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub 'OnWorkComplete

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Invoke is synchronous, so the worker waits until the form has applied the update.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub 'OnProgressChanged

    ''' <summary>
    ''' percentage must lie within the bar's Minimum and Maximum or setting Value throws. OnWork
    ''' sends values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub 'ChangeProgressBar

    ''' <summary>
    ''' Order matters. Both result tables are rebuilt from the field settings and emptied, then the
    ''' receipts are read into in-memory tables. Values are then cleaned and inserted, and only
    ''' after that are the columns not chosen for export dropped.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

#Region "Initialize SQL command"
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim cmd As New SqlCeCommand
        cmd.Connection = thread_conn
        'Following command selects all the COLUMN NAMES from the table "ExportResults"
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
#End Region 'Initialize SQL command

#Region "Cleanup Any Column Names Containing No Value (if any are present)"
        'Execute a SQLreader to create a file listing result columns from the table
        Dim reader As SqlCeDataReader = cmd.ExecuteReader

        'Set up a loop to reset the ExportResults table by dropping its columns
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                'Clean-up iterations (drop every column except RowID)
                If reader.Item(0).ToString <> "RowID" Then
                    ' RowID is never dropped, so the table keeps at least one column while every
                    ' other column is rebuilt.
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End If
        End While
#End Region 'Cleanup Any Column Names Containing No Value (if any are present)

#Region "Assemble field names into table"

        'Now assemble the list of fields that are supposed to be exported (* CONFIGURED BY USER IN IXBEBEX/UTILITIES/FIELDS *) selected for inclusion
        reader.Close()
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        'Use a second loop to add the fields from the "fields" table to the "export results" table. 
        reader = cmd.ExecuteReader

        ' Each configured FieldName becomes a column typed by its SQLType text, which must be a
        ' type name SQL Server Compact accepts. Every field of this type is added, including
        ' fields not chosen for export; those are dropped after the insert.
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                'Add the field to the ExportResults table with its configured SQL type
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

#End Region 'Assemble field names into table

#Region "Cleanup table of any existing rows"
        'Cleanup any rows existing in the table before starting
        cmd.CommandText = "DELETE From ExportResults"
        ' Rows are deleted after the schema reset, so the table starts every run empty, even a run
        ' that is later cancelled.
        cmd.ExecuteNonQuery()
#End Region 'Cleanup table of any existing rows

#Region "LineItemResults Table Cleanup"
        'Cleanup the LineItemResults Table as well 
        If IncludeLineItems = True Then
            ' LineItemResults is rebuilt only when line items are requested. Otherwise it keeps
            ' the previous run's columns and rows.
            reader.Close()
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            'Execute a SQLreader to create a file listing result columns from the table
            reader = cmd.ExecuteReader

            'Set up a loop to reset the LineItemResults table by dropping its columns
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    'Clean-up iterations (drop every column except RowID)
                    If reader.Item(0).ToString <> "RowID" Then
                        cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader.Item(0).ToString
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End While

            'Now assemble the list of fields that are supposed to be exported (* CONFIGURED BY USER IN IXBEBEX/UTILITIES/FIELDS *) selected for inclusion
            reader.Close()
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            'Use a second loop to add the fields from the "fields" table to the "line item results" table. 
            reader = cmd.ExecuteReader

            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    'Add the field to the LineItemResults table with its configured SQL type
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            'Cleanup any rows still present in the table...
            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()
        End If
#End Region 'LinteItem Detail Setup


#Region "Create Query Request object"

        'Initialize variables
        Dim IRQ As Interop.QBFC10.IItemReceiptQuery = Nothing
        Dim IRlist As Interop.QBFC10.IItemReceiptRetList
        Dim msgSetResponse As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim RSList As Interop.QBFC10.IResponseList = Nothing
        Dim response As Interop.QBFC10.IResponse = Nothing
        Dim rsType As Interop.QBFC10.IResponseType = Nothing
        Dim IRetList As Interop.QBFC10.IItemReceiptRetList = Nothing
        Dim IR As Interop.QBFC10.IItemReceiptRet = Nothing
        Dim count As Integer = 0
        Dim responseDetails As String
        Dim recCount As Integer = 0

        ' roeContinue lets QuickBooks go on with the remaining requests in the set after an error;
        ' this set holds a single query.
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeContinue
        IRQ = msgSetRq.AppendItemReceiptQueryRq()

#Region "Specify Data to Include"
        'Do not include linked transactions for older QB versions
        If My.Settings.QBVersionIndex <> 0 Then
            IRQ.IncludeLinkedTxns.SetValue(False)
        End If

        'Include custom fields
        If IncludeCustomItems = True Then IRQ.OwnerIDList.Add("0")

        'Determine whether line items should be included in the result set
        If IncludeLineItems = True Then
            'If the user wants line items included, do it!
            IRQ.IncludeLineItems.SetValue(True)
        Else
            'If the user doesn't want line items included, do not include them
            IRQ.IncludeLineItems.SetValue(False)
        End If

        ' The round trip through ToShortDateString drops the time of day, so the filter covers
        ' whole days. For example, a picker value of 3:45 PM on a date becomes midnight of that
        ' date. Both the formatting and the parse use the current culture.
        IRQ.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        IRQ.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

#End Region 'Specify Data to Include
#End Region 'Create Query Request object

#Region "Build Datatables to store data returned from Quickbooks"
        'Initialize a dataset to store the results, create a table and add a column from the table field
        Dim ds As New DataSet
        'Add main table
        ds.Tables.Add("temp")
        'Add Line Item Table
        ds.Tables.Add("tempLI")
        Dim dr As DataRow = Nothing
        Dim dLI As DataRow = Nothing

        'Now assemble the list of fields that are supposed to be exported (* CONFIGURED BY USER IN IXBEBEX/UTILITIES/FIELDS *)selected for inclusion
        reader.Close()
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"

        reader = cmd.ExecuteReader
        'Create the table columns based off the fields (Main Table)
        While reader.Read
            ' These columns are untyped, so every value is held as a string. Each name assigned
            ' below (QuickbooksID, Vendor, Memo and the rest) must be a configured field for this
            ' type, or the assignment throws.
            ds.Tables("temp").Columns.Add(reader.Item(0).ToString)
        End While

        'Loop through LineItem detail and assemble Columns
        If IncludeLineItems = True Then
            'Now assemble the list of fields that are supposed to be exported (* CONFIGURED BY USER IN IXBEBEX/UTILITIES/FIELDS *)selected for inclusion
            reader.Close()
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = cmd.ExecuteReader

            'Add the columns to the LineItem Table
            While reader.Read
                ' Likewise, the line item names assigned below (ParentQBID, ItemType and the rest)
                ' must be configured in LineItemFields. When line items are off, this table has no
                ' columns and is never filled.
                ds.Tables("tempLI").Columns.Add(reader.Item(0).ToString)
            End While
        End If
#End Region 'Build Datatables to store results

#Region "Upload data from Quickbooks to IxbeBex data structure"

        Dim ItmID As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim TxnNum As String = Nothing
        Dim ItmFullName As String = Nothing
        Dim CJAcct As String = Nothing
        Dim TxDate As String = Nothing

        Dim TotAmount As String = Nothing
        Dim RefNum As String = Nothing
        Dim vMemo As String = Nothing

        Dim ChrgLInQBID As String = Nothing
        Dim ChrgLInTpe As String = Nothing
        Dim ChrgLineQBID As String = Nothing
        Dim ChrgLineItmName As String = Nothing
        Dim ChrgLineDesc As String = Nothing

        Dim ChrgLineQty As String = Nothing
        Dim ChrgLineUnOfMeas As String = Nothing
        Dim ChrgLineCost As String = Nothing
        Dim ChrgLineAmount As String = Nothing
        Dim ChrgLineCust As String = Nothing
        Dim ChrgLineClass As String = Nothing
        Dim ChrgLineBillStat As String = Nothing
        Dim cstmDataExtName As String = Nothing
        Dim cstmDataExtValue As String = Nothing

        'Now add the records to the datatable (we'll loop to the datatable population section momentarily)
            'Start assembling the request and execute
            msgSetResponse = SessMgr.DoRequests(msgSetRq)

            'Instantiate the response list (in our case the response will include only one object - Item Receipt Query) interface 
            RSList = msgSetResponse.ResponseList

            'Retrieve the response interface
            response = RSList.GetAt(0)

            ' The request set holds one query, so the response list has one entry. An error status
            ' ends the run with its message. Any other nonzero status code, a warning included,
            ' leaves both tables empty, and the run still ends as complete.
            Dim responseStatusCode As Integer = 0
            Dim percentComplete As Double = Nothing
            Dim userState As String = Nothing
            Dim ifields As Integer = 0


#Region "response status check"
            'Evaluate the StatusCode of the response.  If the StatusCode is 0, then the request
            'was processed successfully.

            'check the status code of the response
            If response.StatusCode = 0 Then

                rsType = response.Type

                'rsType value should be 1179 if the response is a ItemReceipt return.
                If rsType.GetValue = Interop.QBFC10.ENResponseType.rtItemReceiptQueryRs Then
                    'Response value obtained from the Response Interface object is a reference to an Item Receipt return.
                    IRetList = response.Detail

                    'response is a ItemReceiptRetList, count the response details
                    recCount = IRetList.Count - 1

                    ' recCount is the last index, not the count. For example, 5 receipts give
                    ' recCount 4. Index 2 reports (2 / 4) * 100 = 50 percent and "record # 3 of
                    ' 5", and the last index reaches 100.
                    If recCount + 1 > 0 Then

                        percentComplete = 0
                        userState = ""

                        'Set up the loop to include the ItemReceipts one by one
                        For count = 0 To recCount
                            ' After a cancel the loop still runs to recCount, but each remaining
                            ' pass only sets IsSyncCancelled.
                            If Not worker.CancellationPending Then

                                'Upload the data to the IxbeBex data structure for each ItemReceipt iteration
                                percentComplete = (count / recCount) * 100
                                userState = "Status: Exporting record # " & (count + 1).ToString & " of " & (recCount + 1).ToString

                                'Reset sql string inputs
                                ItmID = ""
                                ' These variables outlive each pass. Without the reset, a field
                                ' missing from one receipt would carry the previous receipt's
                                ' value.
                                TimeCreated = ""
                                TimeModified = ""
                                TxnNum = ""
                                ItmFullName = ""
                                CJAcct = ""
                                TxDate = ""

                                TotAmount = ""
                                RefNum = ""
                                vMemo = ""

                                'Set the Item ReceiptRet
                                IR = IRetList.GetAt(count)

                                'Most Return data can be assumed present, but it's always best to verify that it exists
                                If IR.TxnID IsNot Nothing Then ItmID = IR.TxnID.GetValue
                                ' Missing fields stay "", not DBNull, so they are inserted as
                                ' empty strings.
                                If IR.TimeCreated IsNot Nothing Then TimeCreated = IR.TimeCreated.GetValue
                                If IR.TimeModified IsNot Nothing Then TimeModified = IR.TimeModified.GetValue

                                If IR.TxnNumber IsNot Nothing Then TxnNum = IR.TxnNumber.GetValue

                                If IR.VendorRef IsNot Nothing Then
                                    If IR.VendorRef.FullName IsNot Nothing Then ItmFullName = IR.VendorRef.FullName.GetValue
                                End If

                                If IR.APAccountRef IsNot Nothing Then
                                    If IR.APAccountRef.FullName IsNot Nothing Then CJAcct = IR.APAccountRef.FullName.GetValue
                                End If

                                If IR.TxnDate IsNot Nothing Then TxDate = IR.TxnDate.GetValue

                                ' GetAsString keeps the amount as text, so no floating point
                                ' conversion takes place here.
                                If IR.TotalAmount IsNot Nothing Then TotAmount = IR.TotalAmount.GetAsString

                                If IR.RefNumber IsNot Nothing Then RefNum = IR.RefNumber.GetValue
                                If IR.Memo IsNot Nothing Then vMemo = IR.Memo.GetValue

                                dr = ds.Tables("temp").NewRow

                                dr.Item("QuickbooksID") = ItmID
                                dr.Item("DateCreated") = TimeCreated
                                dr.Item("LastModified") = TimeModified

                                dr.Item("TxnNumber") = TxnNum
                                dr.Item("Vendor") = ItmFullName
                                dr.Item("AP_Account") = CJAcct
                                dr.Item("TxnDate") = TxDate
                                dr.Item("TotalAmount") = TotAmount
                                dr.Item("ReferenceNumber") = RefNum


                                dr.Item("Memo") = vMemo

                                'Handle Custom Items
                                If IncludeCustomItems = True Then
                                    If IR.DataExtRetList IsNot Nothing Then
                                        'Instatiate a new regex object to replace potentially noncompilant characters in the field names
                                        Dim rgx As New Regex("\W", RegexOptions.IgnoreCase)

                                        For ifields = 0 To IR.DataExtRetList.Count - 1
                                            Dim dataExtRet As Interop.QBFC10.IDataExtRet = Nothing

                                            cstmDataExtName = ""
                                            cstmDataExtValue = ""

                                            dataExtRet = IR.DataExtRetList.GetAt(ifields)

                                            If dataExtRet.DataExtName IsNot Nothing Then
                                                cstmDataExtName = dataExtRet.DataExtName.GetValue

                                                'Prepare the cleaned data extension name
                                                cstmDataExtName = rgx.Replace(cstmDataExtName, "_")
                                                ' Every non-word character becomes "_", and the
                                                ' prefix keeps custom columns apart from configured
                                                ' ones and starts the name with a letter. For
                                                ' example, "Ship Date" becomes "CSTM_Ship_Date". Two
                                                ' custom fields that clean to the same name share
                                                ' one column, and the later value wins.
                                                cstmDataExtName = "CSTM_" & cstmDataExtName

                                            End If

                                            If dataExtRet.DataExtValue IsNot Nothing Then
                                                If dataExtRet.DataExtValue.IsEmpty Then
                                                    cstmDataExtValue = ""
                                                Else
                                                    cstmDataExtValue = dataExtRet.DataExtValue.GetValue
                                                End If
                                            End If

                                            ' A custom field without a name is skipped, together
                                            ' with its value.
                                            If cstmDataExtName IsNot Nothing AndAlso cstmDataExtName <> "" Then

                                                'Verify that the column exists in the table, add it to the table and ExportResults db if it doesn't
                                                If Not ds.Tables("temp").Columns.Contains(cstmDataExtName) Then
                                                    ' On first sight a custom field is added to both
                                                    ' ExportResults and the in-memory table, so the two
                                                    ' column lists stay in step for the insert. Receipts
                                                    ' that lack the field hold DBNull there, which is
                                                    ' inserted as an empty string. Custom columns hold
                                                    ' at most 250 characters.
                                                    cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & cstmDataExtName & " nvarchar(250)"
                                                    cmd.ExecuteNonQuery()
                                                    ds.Tables("temp").Columns.Add(cstmDataExtName)
                                                    dr.Item(cstmDataExtName) = cstmDataExtValue
                                                Else
                                                    dr.Item(cstmDataExtName) = cstmDataExtValue

                                                End If
                                            End If
                                        Next ifields
                                    End If
                                End If

                                'If this point is reached without an Exception thrown, then this ItemReceipt Record has been successfully added to the datatable
                                ds.Tables("temp").Rows.Add(dr)

                                'Process LineItems
                                If IncludeLineItems = True Then
                                    ' Every line row carries the receipt's TxnID as ParentQBID.
                                    If IR.ORItemLineRetList IsNot Nothing Then

                                        Dim ilic As Integer = Nothing
                                        Dim ORLineRet As Interop.QBFC10.IORItemLineRet = Nothing

                                        For ilic = 0 To IR.ORItemLineRetList.Count - 1

                                            'Loop Through the ReceiptsRetList and collect Receipt LineItems
                                            ORLineRet = IR.ORItemLineRetList.GetAt(ilic)

                                            'Reset strings
                                            ChrgLInQBID = ""
                                            ChrgLInTpe = ""
                                            ChrgLineQBID = ""
                                            ChrgLineItmName = ""
                                            ChrgLineDesc = ""

                                            ChrgLineQty = ""
                                            ChrgLineUnOfMeas = ""
                                            ChrgLineCost = ""
                                            ChrgLineAmount = ""
                                            ChrgLineCust = ""
                                            ChrgLineClass = ""
                                            ChrgLineBillStat = ""


                                            ' A line that is neither an item line nor a group line
                                            ' still produces a row, with all fields empty.
                                            If ORLineRet.ItemLineRet IsNot Nothing Then

                                                If IR.TxnID IsNot Nothing Then ChrgLInQBID = IR.TxnID.GetValue
                                                ChrgLInTpe = "LineItem"

                                                If ORLineRet.ItemLineRet.TxnLineID IsNot Nothing Then ChrgLineQBID = ORLineRet.ItemLineRet.TxnLineID.GetValue
                                                If ORLineRet.ItemLineRet.ItemRef IsNot Nothing Then
                                                    If ORLineRet.ItemLineRet.ItemRef.FullName IsNot Nothing Then ChrgLineItmName = ORLineRet.ItemLineRet.ItemRef.FullName.GetValue
                                                End If

                                                If ORLineRet.ItemLineRet.Desc IsNot Nothing Then ChrgLineDesc = ORLineRet.ItemLineRet.Desc.GetValue

                                                If ORLineRet.ItemLineRet.Quantity IsNot Nothing Then ChrgLineQty = ORLineRet.ItemLineRet.Quantity.GetAsString
                                                If ORLineRet.ItemLineRet.UnitOfMeasure IsNot Nothing Then ChrgLineUnOfMeas = ORLineRet.ItemLineRet.UnitOfMeasure.GetValue
                                                If ORLineRet.ItemLineRet.Cost IsNot Nothing Then ChrgLineCost = ORLineRet.ItemLineRet.Cost.GetAsString
                                                If ORLineRet.ItemLineRet.Amount IsNot Nothing Then ChrgLineAmount = ORLineRet.ItemLineRet.Amount.GetAsString

                                                If ORLineRet.ItemLineRet.CustomerRef IsNot Nothing Then
                                                    If ORLineRet.ItemLineRet.CustomerRef.FullName IsNot Nothing Then ChrgLineCust = ORLineRet.ItemLineRet.CustomerRef.FullName.GetValue
                                                End If

                                                If ORLineRet.ItemLineRet.ClassRef IsNot Nothing Then
                                                    If ORLineRet.ItemLineRet.ClassRef.FullName IsNot Nothing Then ChrgLineClass = ORLineRet.ItemLineRet.ClassRef.FullName.GetValue
                                                End If

                                                If ORLineRet.ItemLineRet.BillableStatus IsNot Nothing Then ChrgLineBillStat = ORLineRet.ItemLineRet.BillableStatus.GetAsString

                                            ElseIf ORLineRet.ItemGroupLineRet IsNot Nothing Then
                                                If IR.TxnID IsNot Nothing Then ChrgLInQBID = IR.TxnID.GetValue
                                                ChrgLInTpe = "GroupedLineItem"

                                                If ORLineRet.ItemGroupLineRet.TxnLineID IsNot Nothing Then ChrgLineQBID = ORLineRet.ItemGroupLineRet.TxnLineID.GetValue
                                                If ORLineRet.ItemGroupLineRet.ItemGroupRef IsNot Nothing Then
                                                    If ORLineRet.ItemGroupLineRet.ItemGroupRef.FullName IsNot Nothing Then ChrgLineItmName = ORLineRet.ItemGroupLineRet.ItemGroupRef.FullName.GetValue
                                                End If

                                                If ORLineRet.ItemGroupLineRet.Desc IsNot Nothing Then ChrgLineDesc = ORLineRet.ItemGroupLineRet.Desc.GetValue
                                                If ORLineRet.ItemGroupLineRet.Quantity IsNot Nothing Then ChrgLineQty = ORLineRet.ItemGroupLineRet.Quantity.GetAsString
                                                If ORLineRet.ItemGroupLineRet.UnitOfMeasure IsNot Nothing Then ChrgLineUnOfMeas = ORLineRet.ItemGroupLineRet.UnitOfMeasure.GetValue
                                                ' Grouped lines carry no cost, customer, class or
                                                ' billable status here, so a fixed placeholder marks
                                                ' those fields.
                                                ChrgLineCost = "N/A - Grouped Item"
                                                If ORLineRet.ItemGroupLineRet.TotalAmount IsNot Nothing Then ChrgLineAmount = ORLineRet.ItemGroupLineRet.TotalAmount.GetAsString
                                                ChrgLineCust = "N/A - Grouped Item"
                                                ChrgLineClass = "N/A - Grouped Item"
                                                ChrgLineBillStat = "N/A - Grouped Item"

                                            End If

                                            dLI = ds.Tables("tempLI").NewRow

                                            dLI.Item("ParentQBID") = ChrgLInQBID
                                            dLI.Item("ItemType") = ChrgLInTpe
                                            dLI.Item("QuickbooksID") = ChrgLineQBID
                                            dLI.Item("ItemName") = ChrgLineItmName
                                            dLI.Item("Description") = ChrgLineDesc
                                            dLI.Item("Quantity") = ChrgLineQty
                                            dLI.Item("UnitOfMeasure") = ChrgLineUnOfMeas
                                            dLI.Item("ItemCost") = ChrgLineCost
                                            dLI.Item("TotalAmount") = ChrgLineAmount
                                            dLI.Item("Customer") = ChrgLineCust
                                            dLI.Item("Class") = ChrgLineClass
                                            dLI.Item("BillableStatus") = ChrgLineBillStat

                                            ds.Tables("tempLI").Rows.Add(dLI)

                                        Next ilic

                                    End If
                                    'Process ExpenseLineItems
                                    If IR.ExpenseLineRetList IsNot Nothing Then

                                        Dim elic As Integer = Nothing
                                        Dim ExpLineRet As Interop.QBFC10.IExpenseLineRet = Nothing

                                        For elic = 0 To IR.ExpenseLineRetList.Count - 1
                                            'Loop Through the ExpenseLineRetList and collect Expense LineItems
                                            ExpLineRet = IR.ExpenseLineRetList.GetAt(elic)

                                            'Reset strings
                                            ChrgLInQBID = ""
                                            ChrgLInTpe = ""
                                            ChrgLineQBID = ""
                                            ChrgLineItmName = ""
                                            ChrgLineDesc = ""

                                            ChrgLineQty = ""
                                            ChrgLineUnOfMeas = ""
                                            ChrgLineCost = ""
                                            ChrgLineAmount = ""
                                            ChrgLineCust = ""
                                            ChrgLineClass = ""
                                            ChrgLineBillStat = ""

                                            ' A missing expense line still produces a row with all
                                            ' fields empty.
                                            If ExpLineRet IsNot Nothing Then

                                                If IR.TxnID IsNot Nothing Then ChrgLInQBID = IR.TxnID.GetValue
                                                ChrgLInTpe = "ExpenseLineItem"

                                                If ExpLineRet.TxnLineID IsNot Nothing Then ChrgLineQBID = ExpLineRet.TxnLineID.GetValue
                                                If ExpLineRet.AccountRef IsNot Nothing Then
                                                    If ExpLineRet.AccountRef.FullName IsNot Nothing Then ChrgLineItmName = ExpLineRet.AccountRef.FullName.GetValue
                                                End If

                                                If ExpLineRet.Memo IsNot Nothing Then ChrgLineDesc = ExpLineRet.Memo.GetValue

                                                ChrgLineQty = "N/A - Expense Item"
                                                ChrgLineUnOfMeas = "N/A - Expense Item"
                                                ChrgLineCost = "N/A - Expense Item"

                                                If ExpLineRet.Amount IsNot Nothing Then ChrgLineAmount = ExpLineRet.Amount.GetAsString

                                                If ExpLineRet.CustomerRef IsNot Nothing Then
                                                    If ExpLineRet.CustomerRef.FullName IsNot Nothing Then ChrgLineCust = ExpLineRet.CustomerRef.FullName.GetValue
                                                End If

                                                If ExpLineRet.ClassRef IsNot Nothing Then
                                                    If ExpLineRet.ClassRef.FullName IsNot Nothing Then ChrgLineClass = ExpLineRet.ClassRef.FullName.GetValue
                                                End If

                                                If ExpLineRet.BillableStatus IsNot Nothing Then ChrgLineBillStat = ExpLineRet.BillableStatus.GetAsString

                                            End If

                                            dLI = ds.Tables("tempLI").NewRow

                                            dLI.Item("ParentQBID") = ChrgLInQBID
                                            dLI.Item("ItemType") = ChrgLInTpe
                                            dLI.Item("QuickbooksID") = ChrgLineQBID
                                            dLI.Item("ItemName") = ChrgLineItmName
                                            dLI.Item("Description") = ChrgLineDesc
                                            dLI.Item("Quantity") = ChrgLineQty
                                            dLI.Item("UnitOfMeasure") = ChrgLineUnOfMeas
                                            dLI.Item("ItemCost") = ChrgLineCost
                                            dLI.Item("TotalAmount") = ChrgLineAmount
                                            dLI.Item("Customer") = ChrgLineCust
                                            dLI.Item("Class") = ChrgLineClass
                                            dLI.Item("BillableStatus") = ChrgLineBillStat


                                            ds.Tables("tempLI").Rows.Add(dLI)
                                        Next elic


                                    End If
                                End If

                                ' With a single receipt recCount is 0, so no per-record progress
                                ' is reported.
                                If (recCount > 0) Then
                                    Dim CurProg As Integer = percentComplete
                                    worker.ReportProgress(CurProg, userState)
                                End If

                            Else
                                'break the loop per user request
                                IsSyncCancelled = True
                            End If
                        Next count
                    End If
                End If
            ElseIf response.StatusSeverity = "Error" Then
                Throw New Exception(response.StatusMessage)
            End If
#End Region 'response status check

#Region "Add/clean-up SQL Datatables from dataset to SQL"
            ' A cancelled run writes nothing. Both tables were emptied at the start, so they stay
            ' empty.
            If IsSyncCancelled = False Then

                worker.ReportProgress(100, "Status: Finalizing ...")

                'Once all iterations are complete, release the Quickbooks objects
                IRQ = Nothing
                msgSetResponse = Nothing
                RSList = Nothing
                response = Nothing
                rsType = Nothing
                IRetList = Nothing
                IR = Nothing

                'Get some stats on the tables
                Dim CurColCount As Integer = ds.Tables("temp").Columns.Count - 1
                Dim CurRowCount As Integer = ds.Tables("temp").Rows.Count


                Dim CurliColCount As Integer = ds.Tables("tempLI").Columns.Count - 1
                Dim CurliRowCount As Integer = ds.Tables("tempLI").Rows.Count


                ' Cleanup runs before the insert because each value is placed between single
                ' quotes in the INSERT text, so apostrophes must be gone. For example, "O'Brien,
                ' Inc.|A" becomes "OBrien Inc.A", and "Line1" followed by CR LF and "Line2"
                ' becomes "Line1;;Line2".
                Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

                For Each dataRow As DataRow In ds.Tables("temp").Rows

                    For i As Integer = 0 To CurColCount
                        If Not dataRow.Item(i) Is DBNull.Value Then
                            'Parse and clean up data
                            dataRow.Item(i) = rgx.Replace(dataRow.Item(i), ";")
                            dataRow.Item(i) = Replace(dataRow.Item(i).ToString, ",", "")
                            dataRow.Item(i) = Replace(dataRow.Item(i).ToString, "'", "")
                            dataRow.Item(i) = Replace(dataRow.Item(i).ToString, "|", "")
                        End If
                    Next i
                Next dataRow

                'Clean up the line item table
                If IncludeLineItems = True Then
                    For Each dataRow As DataRow In ds.Tables("tempLI").Rows

                        For i As Integer = 0 To CurliColCount
                            If Not dataRow.Item(i) Is DBNull.Value Then
                                'Parse and clean up data
                                dataRow.Item(i) = rgx.Replace(dataRow.Item(i), ";")
                                dataRow.Item(i) = Replace(dataRow.Item(i).ToString, ",", "")
                                dataRow.Item(i) = Replace(dataRow.Item(i).ToString, "'", "")
                                dataRow.Item(i) = Replace(dataRow.Item(i).ToString, "|", "")
                            End If
                        Next i
                    Next dataRow
                End If


                'Now, assemble the database table with fields as presented in the datatable
                Dim SqlFldList As String = ""
                Dim SQLFieldName As New StringBuilder

                ' Columns follow the in-memory table's order: configured fields first, then custom
                ' fields in the order they were first seen. The names match ExportResults because
                ' both lists were built the same way.
                For Each dataColumn As DataColumn In ds.Tables("temp").Columns
                    SQLFieldName.Append(dataColumn.ColumnName.ToString + ",")
                Next dataColumn
                ' TrimEnd drops the trailing comma, so "A,B," becomes "A,B".
                SqlFldList = SQLFieldName.ToString.TrimEnd(",")

                'Define variable to hold the values list for the SQL query
                Dim SqlValsList As String

                'Convert dataset to SQL table and run query to export to SQL
                For Each dataRow As DataRow In ds.Tables("temp").Rows

                    SqlValsList = ""
                    Dim SQLValues As New StringBuilder

                    For Each dataColumn As DataColumn In ds.Tables("temp").Columns
                        ' Every value is sent as a quoted literal, and the database converts it to
                        ' the column's SQLType; DBNull becomes ''. A value that does not convert
                        ' makes the insert throw, which ends the run through OnWorkComplete's
                        ' error branch.
                        SQLValues.Append("'" + dataRow.Item(dataColumn.ColumnName).ToString + "',")
                    Next dataColumn

                    SqlValsList = SQLValues.ToString.TrimEnd(",")

                    cmd.CommandText = "INSERT INTO ExportResults (" + SqlFldList + ") VALUES (" + SqlValsList + ")"
                    cmd.ExecuteNonQuery()

                Next dataRow

                'Convert dataset Line item table to SQL table and run query to export to SQL
                If IncludeLineItems = True Then

                    'Now, assemble the database table with fields as presented in the datatable
                    Dim LISqlFldList As String = ""
                    Dim LISQLFieldName As New StringBuilder

                    For Each dataColumn As DataColumn In ds.Tables("tempLI").Columns
                        LISQLFieldName.Append(dataColumn.ColumnName.ToString + ",")
                    Next dataColumn
                    LISqlFldList = LISQLFieldName.ToString.TrimEnd(",")

                    'Define variable to hold the values list for the SQL query
                    Dim LISqlValsList As String

                    For Each dataRow As DataRow In ds.Tables("tempLI").Rows

                        LISqlValsList = ""
                        Dim LISQLValues As New StringBuilder

                        For Each dataColumn As DataColumn In ds.Tables("tempLI").Columns
                            ' Built by the same rules as the ExportResults insert.
                            LISQLValues.Append("'" + dataRow.Item(dataColumn.ColumnName).ToString + "',")
                        Next dataColumn

                        LISqlValsList = LISQLValues.ToString.TrimEnd(",")

                        cmd.CommandText = "INSERT INTO LineItemResults (" + LISqlFldList + ") VALUES (" + LISqlValsList + ")"
                        cmd.ExecuteNonQuery()

                    Next dataRow
                End If


                'Set up a loop to clean up the ExportResults table by deleting any columns which are NOT selected as EXPORTABLE FIELDS
                reader.Close()
                cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
                'Use a second loop condition to check the "fields" table for items not selected for export. 
                reader = cmd.ExecuteReader

                While reader.Read
                    If reader.Item(0) IsNot DBNull.Value Then
                        'If the item exists in the ExportResults table but IS NOT selected in the exportable fields, drop it
                        cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                        cmd.ExecuteNonQuery()
                    End If
                End While

                worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

            Else

                'Clean-up for CancelRequested
                worker.ReportProgress(0, "Status: Export Cancelled ...")

            End If
#End Region 'Add SQL Table to SQL Server

#Region "Cleanup Datasets and Close Connections"
            'Close the DR reader
            cmd.Dispose()
            ' thread_conn stays open here; DisposeBW closes it once the worker completes.
            reader.Dispose()

            'Close the dataset
            ds.Tables.Clear()
            ds.Dispose()
#End Region 'Cleanup Datasets and Close Connections

#End Region 'Upload data from Quickbooks to IxbeBex data structure
    End Sub 'OnWork

    'End of Export Routine

#End Region 'Backgroundworker Structure

End Module
