' Exports QuickBooks payment items into a local SQL Server Compact data file on a background
' thread, reporting progress to the Start form. InitializeBW reads options from Start, opens a
' QBFC session and the shared connection, then starts a BackgroundWorker. The worker's OnWork
' rebuilds the ExportResults (and optionally LineItemResults) columns from the Fields tables,
' queries QuickBooks, fills an in-memory DataSet, cleans and inserts its rows, and drops the
' unselected columns. Progress reaches ChangeProgressBar through OnProgressChanged and
' Start.Invoke, and OnWorkComplete calls DisposeBW before telling Start whether the run completed
' or was cancelled. Module-level flags carry state between these steps, are reset by each
' InitializeBW call, and AbortBW sets a cancellation request that OnWork checks once per record.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports Interop

Module ModPaymentItems

    ''' <summary>
    ''' Its signature matches ChangeProgressBar, so OnProgressChanged can pass ChangeProgressBar to
    ''' Start.Invoke together with the percentage and status arguments.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True from the start of InitializeBW until the worker is about to run or a connection fails;
    ''' AbortBW ignores cancel requests while it is set.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWorkComplete reads this flag, not the
    ''' event args, to choose between ExportComplete and ExportCancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    Private conFailMsg As String = Nothing
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Matched against Fields.FieldType and LineItemFields.RecordType to pick the columns for this
    ''' record kind.
    ''' </summary>
    Private FieldType As String = "Payment Items"
    ''' <summary>
    ''' Newline, carriage return, tab and vertical tab; each match is replaced with ";" when values
    ''' are cleaned before insertion.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Built in InitializeBW, given its single query in OnWork, and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' Created once when the module loads and reused by every run; each run opens and closes its
    ''' own connection and session on it.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager()
    ''' <summary>
    ''' Opened in InitializeBW, used by every command in OnWork, and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

    Public Sub InitializeBW()
        ' Every flag is reset so a previous run's failure, cancellation or options cannot carry
        ' into this one.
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
        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        '   Establish connection with Quickbooks
        Dim conInfo As String = ""
        Dim appName As String = My.Settings.QBAppName
        Dim qbVer As String = My.Settings.QBRelease
        Dim qbImp As Short = CShort(My.Settings.QBImplementation)
        ' If any of these three calls throws, the failure is recorded, QBConOK is saved as False,
        ' and EndSession and CloseConnection are each tried in their own Try so one failing does
        ' not stop the other.
        Try

            msgSetRq = SessMgr.CreateMsgSetRequest(qbVer, qbImp, 0)
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)

        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch ex_ As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex_ As Exception
            End Try
        End Try

        ' The data file is opened only after QuickBooks succeeded, so at most one failure flag is
        ' set and conFailMsg holds that one error.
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
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. " & _
                            "Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & _
                            "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The worker is never started on this path, so OnWorkComplete does not run and the
            ' form is told here instead.
            Start.ExportCancelled()
        End If

        ' On this path the QuickBooks session is already open, so it is ended and closed before
        ' the message is shown.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex_ As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & _
                             "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isQBConFailure = False And isSQLConFailure = False Then

            ' A new worker is created for every run, because DisposeBW disposes the previous one.
            worker = New BackgroundWorker()
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared just before starting, so from here on AbortBW calls CancelAsync on this
            ' worker.
            isInitializing = False
            worker.RunWorkerAsync()

        End If
    End Sub

    ''' <summary>
    ''' Releases the run's resources in order: connection, worker, queued requests, then the
    ''' QuickBooks session. All steps share one Try, so an exception at any step skips the remaining
    ''' ones and is discarded.
    ''' </summary>
    Private Sub DisposeBW()
        'clean up!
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
    ''' Only requests cancellation; OnWork notices it at the next record, and the run then ends
    ''' through OnWorkComplete with IsSyncCancelled set. While isInitializing is True the worker for
    ''' this run does not exist yet, so the request is ignored.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            'do nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Resources are released on every path before the form is told. On error, ExportCancelled
    ''' is called after the message.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' An exception thrown in OnWork, including one raised for a QuickBooks error status,
        ' arrives here as e.Error.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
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

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Start.Invoke runs ChangeProgressBar on the form's thread; UserState carries the status
        ' string that OnWork passed to ReportProgress.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' OnWork reports only values from 0 to 100, which stay within the bar's range.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It resets the result tables, sends one item-payment query, builds
    ''' rows in memory, then writes them with one INSERT per row; an exception ends the run at once
    ''' through OnWorkComplete.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim sqlCmd As SqlCeCommand = New SqlCeCommand()
        sqlCmd.Connection = thread_conn

        'reset tables
        sqlCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every ExportResults column except RowID is dropped, so each run rebuilds the table's
        ' shape from the Fields rows, removing whatever an earlier run added, including CSTM_
        ' custom columns.
        Dim myReader As SqlCeDataReader = sqlCmd.ExecuteReader()
        While myReader.Read()
            If myReader.Item(0) IsNot DBNull.Value AndAlso myReader.Item(0).ToString <> "RowID" Then
                'drop all columns
                sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & myReader.Item(0).ToString
                sqlCmd.ExecuteNonQuery()
            End If
        End While
        ' add selected columns
        sqlCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        myReader.Close()
        myReader = sqlCmd.ExecuteReader
        While myReader.Read()
            If myReader.Item(0) IsNot DBNull.Value Then
                'add column and type back
                sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & myReader.Item(0).ToString & " " & myReader.Item(1).ToString
                sqlCmd.ExecuteNonQuery()
            End If
        End While
        ' remove all rows from table
        sqlCmd.CommandText = "DELETE From ExportResults"
        sqlCmd.ExecuteNonQuery()

        ' The same drop, re-add and empty cycle, driven by LineItemFields instead of Fields.
        If IncludeLineItems = True Then
            'do the same (drop, re-add, empty) for linitem table
            sqlCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            myReader.Close()
            myReader = sqlCmd.ExecuteReader()
            While myReader.Read()
                If myReader.Item(0) IsNot DBNull.Value AndAlso myReader.Item(0).ToString <> "RowID" Then
                    'drop all columns
                    sqlCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & myReader.Item(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While
            ' add selected columns
            sqlCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            myReader.Close()
            myReader = sqlCmd.ExecuteReader
            While myReader.Read()
                If myReader.Item(0) IsNot DBNull.Value Then
                    'add column and type back
                    sqlCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & myReader.Item(0).ToString & " " & myReader.Item(1).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While
            ' remove all rows from table
            sqlCmd.CommandText = "DELETE From LineItemResults"
            sqlCmd.ExecuteNonQuery()
        End If

        '   LINE ITEM QUERY     '
        Dim ExpItemPayQuery As QBFC10.IItemPaymentQuery = Nothing
        Dim responseMsg As QBFC10.IMsgSetResponse = Nothing
        Dim responseList As QBFC10.IResponseList = Nothing
        Dim response As QBFC10.IResponse = Nothing
        Dim responseType As QBFC10.IResponseType = Nothing
        Dim ItemRetPayList As QBFC10.IItemPaymentRetList = Nothing
        Dim ItemRetPay As QBFC10.IItemPaymentRet = Nothing
        Dim rowCounter, listCounter As Integer
        rowCounter = 0
        listCounter = 0

        ' roeContinue tells QuickBooks to keep processing after an error; with only one request
        ' queued, the status check below decides the outcome.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        ' The query is only queued in msgSetRq here; nothing is sent until DoRequests.
        ExpItemPayQuery = msgSetRq.AppendItemPaymentQueryRq

        ' add filters
        ExpItemPayQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)

        ' Adding owner ID "0" asks QuickBooks to return custom-field (data extension) values with
        ' each item, which are read below through DataExtRetList.
        If IncludeCustomItems = True Then
            ExpItemPayQuery.OwnerIDList.Add("0")
        End If

        ' extract field data
        Dim MasterDataSet As DataSet = New DataSet()
        MasterDataSet.Tables.Add("temp")
        MasterDataSet.Tables.Add("tempLI")
        Dim temprow As DataRow = Nothing
        Dim templirow As DataRow = Nothing
        sqlCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        myReader.Close()
        myReader = sqlCmd.ExecuteReader
        While myReader.Read()
            MasterDataSet.Tables("temp").Columns.Add(myReader.Item(0).ToString)
        End While
        If IncludeLineItems = True Then
            sqlCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            myReader.Close()
            myReader = sqlCmd.ExecuteReader
            While myReader.Read()
                MasterDataSet.Tables("tempLI").Columns.Add(myReader.Item(0).ToString)
            End While
        End If

        ' declared here for scope, used throughout
        Dim quickbooksid As String = Nothing
        Dim active As String = Nothing
        Dim datecreated As String = Nothing
        Dim lastmod As String = Nothing
        Dim itemname As String = Nothing
        Dim itemdesc As String = Nothing
        Dim itemdeposit As String = Nothing
        Dim paymentmethod As String = Nothing

        ' Sends the queued request and waits for QuickBooks; only the first response is read,
        ' because only one request was appended.
        responseMsg = SessMgr.DoRequests(msgSetRq)
        responseList = responseMsg.ResponseList
        response = responseList.GetAt(0)
        ' An error status ends the run with its message. Any other non-zero status, another response
        ' type or an empty list leaves temp empty. The run still finalizes and reports completion,
        ' leaving only the rebuilt, empty tables.
        If response.StatusCode = 0 Then
            responseType = response.Type
            ' Detail is treated as an item-payment list only after the response type confirms it.
            If responseType.GetValue = QBFC10.ENResponseType.rtItemPaymentQueryRs Then
                ItemRetPayList = response.Detail
                ' listCounter is the last index, so an empty list gives -1, and the check on the
                ' next line skips the loop.
                listCounter = ItemRetPayList.Count - 1
                If listCounter + 1 > 0 Then
                    Dim percent As Double = 0 : Dim statustext As String = ""
                    For rowCounter = 0 To listCounter
                        ' Once cancellation is pending, each remaining iteration skips all work
                        ' and only sets IsSyncCancelled, so no further rows are added.
                        If worker.CancellationPending <> True Then
                            '#Progress#
                            percent = (rowCounter / listCounter) * 100
                            statustext = "Status: Exporting record # " & (rowCounter + 1).ToString & " of " & (listCounter + 1).ToString
                            '#End Progress#
                            quickbooksid = ""
                            active = ""
                            datecreated = ""
                            lastmod = ""
                            itemname = ""
                            itemdesc = ""
                            itemdeposit = ""
                            paymentmethod = ""
                            ItemRetPay = ItemRetPayList.GetAt(rowCounter)
                            ' Each QBFC property is Nothing when QuickBooks omitted that element,
                            ' so every read is guarded; values such as IsActive and the times are
                            ' converted to String by the assignment.
                            If Not ItemRetPay.ListID Is Nothing Then quickbooksid = ItemRetPay.ListID.GetValue
                            If Not ItemRetPay.IsActive Is Nothing Then active = ItemRetPay.IsActive.GetValue
                            If Not ItemRetPay.TimeCreated Is Nothing Then datecreated = ItemRetPay.TimeCreated.GetValue
                            If Not ItemRetPay.TimeModified Is Nothing Then lastmod = ItemRetPay.TimeModified.GetValue
                            If Not ItemRetPay.Name Is Nothing Then itemname = ItemRetPay.Name.GetValue
                            If Not ItemRetPay.ItemDesc Is Nothing Then itemdesc = ItemRetPay.ItemDesc.GetValue
                            If Not ItemRetPay.DepositToAccountRef Is Nothing Then
                                If Not ItemRetPay.DepositToAccountRef.FullName Is Nothing Then
                                    itemdeposit = ItemRetPay.DepositToAccountRef.FullName.GetValue
                                End If
                            End If
                            If Not ItemRetPay.PaymentMethodRef Is Nothing Then
                                If Not ItemRetPay.PaymentMethodRef.FullName Is Nothing Then
                                    paymentmethod = ItemRetPay.PaymentMethodRef.FullName.GetValue
                                End If
                            End If
                            temprow = MasterDataSet.Tables("temp").NewRow
                            temprow("QuickbooksID") = quickbooksid
                            temprow("IsActive") = active
                            temprow("DateCreated") = datecreated
                            temprow("LastModified") = lastmod
                            temprow("Name") = itemname
                            temprow("Description") = itemdesc
                            temprow("DepositToAcct") = itemdeposit
                            temprow("PaymentMethod") = paymentmethod
                            '   Extract Custom Field Data
                            If IncludeCustomItems = True Then
                                If Not ItemRetPay.DataExtRetList Is Nothing Then
                                    ' \W matches any character that is not a letter, digit or
                                    ' underscore.
                                    Dim DataExtRxp As Regex = New Regex("\W", RegexOptions.IgnoreCase)
                                    For i As Integer = 0 To ItemRetPay.DataExtRetList.Count - 1
                                        Dim DataExt_Name As String = ""
                                        Dim DataExt_Val As String = ""
                                        Dim ItemDataExtRet As QBFC10.IDataExtRet
                                        ItemDataExtRet = ItemRetPay.DataExtRetList.GetAt(i)
                                        ' A name such as "Due Date" becomes Due_Date and then
                                        ' CSTM_Due_Date, the form used for both the DataTable
                                        ' column and the ExportResults column.
                                        If Not ItemDataExtRet.DataExtName Is Nothing Then
                                            DataExt_Name = ItemDataExtRet.DataExtName.GetValue
                                            ' replace all illegal SQL chars in field name
                                            DataExt_Name = DataExtRxp.Replace(DataExt_Name, "_")
                                            ' flag it as a custom field
                                            DataExt_Name = "CSTM_" & DataExt_Name
                                        End If
                                        ' A value that is present but empty, and a missing value,
                                        ' both leave DataExt_Val as an empty string.
                                        If Not ItemDataExtRet.DataExtValue Is Nothing Then
                                            If ItemDataExtRet.DataExtValue.IsEmpty = True Then
                                                DataExt_Val = ""
                                            Else
                                                DataExt_Val = ItemDataExtRet.DataExtValue.GetValue
                                            End If
                                        End If
                                        If DataExt_Name IsNot Nothing AndAlso DataExt_Name <> "" Then
                                            ' The first item that carries a custom field adds its
                                            ' column to both the database table and temp. Rows
                                            ' added earlier keep DBNull there, which the cleaning
                                            ' step skips and the INSERT writes as an empty quoted
                                            ' string.
                                            If Not MasterDataSet.Tables("temp").Columns.Contains(DataExt_Name) Then
                                                '   If the field name does not already exist, add the column to the results table and to the data table
                                                sqlCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & DataExt_Name & " nvarchar(250)"
                                                sqlCmd.ExecuteNonQuery()
                                                MasterDataSet.Tables("temp").Columns.Add(DataExt_Name)
                                                temprow(DataExt_Name) = DataExt_Val
                                            Else
                                                temprow(DataExt_Name) = DataExt_Val
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            MasterDataSet.Tables("temp").Rows.Add(temprow)
                            If listCounter > 0 Then
                                worker.ReportProgress(CInt(percent), statustext)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        ' Only a run that was not cancelled writes anything; a cancelled run discards the rows
        ' built so far and leaves the rebuilt tables empty.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ExpItemPayQuery = Nothing
            responseMsg = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            ItemRetPayList = Nothing
            ItemRetPay = Nothing
            Dim i_, y_ As Integer
            ' The last column index of each table bounds the cleaning loops below.
            i_ = MasterDataSet.Tables("temp").Columns.Count - 1
            y_ = MasterDataSet.Tables("temp").Rows.Count
            Dim i__2, y_2 As Integer
            i__2 = MasterDataSet.Tables("tempLI").Columns.Count - 1
            y_2 = MasterDataSet.Tables("tempLI").Rows.Count
            ' strip line breaks and delimiter characters from the values
            Dim rgx As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)
            ' For example, "Net 30," followed by CR LF and "O'Brien" becomes "Net 30;;OBrien":
            ' each control character turns into a semicolon, then commas, apostrophes and pipes
            ' are removed. Removing apostrophes keeps the single-quoted VALUES list built below
            ' well formed.
            For Each row As DataRow In MasterDataSet.Tables("temp").Rows
                For i__ As Integer = 0 To i_
                    If row(i__) IsNot DBNull.Value Then
                        row(i__) = rgx.Replace(CStr(row(i__)), ";")
                        row(i__) = Replace(row(i__).ToString, ",", "")
                        row(i__) = Replace(row(i__).ToString, "'", "")
                        row(i__) = Replace(row(i__).ToString, "|", "")
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each row As DataRow In MasterDataSet.Tables("tempLI").Rows
                    For y__ As Integer = 0 To i__2
                        If row(y__) IsNot DBNull.Value Then
                            row(y__) = rgx.Replace(CStr(row(y__)), ";")
                            row(y__) = Replace(row(y__).ToString, ",", "")
                            row(y__) = Replace(row(y__).ToString, "'", "")
                            row(y__) = Replace(row(y__).ToString, "|", "")
                        End If
                    Next
                Next
            End If
            ' Generate SQL String to add to export data table
            Dim sqlAddString As String = "" : Dim sqlcolumndata As String = ""
            ' Column names are taken from temp in its current order, including any CSTM_ columns
            ' added during the loop, and each row's values are built in the same order, e.g. (A,B)
            ' paired with ('x','').
            Dim tempsqlColumnCount As StringBuilder = New StringBuilder()
            Dim tempsqlRowCount As StringBuilder
            ' Iterate over tables
            For Each column As DataColumn In MasterDataSet.Tables("temp").Columns
                tempsqlColumnCount.Append(column.ColumnName.ToString & ",") ' Get Column Names
            Next
            sqlAddString = tempsqlColumnCount.ToString.TrimEnd(","c) ' Trim trailing commas
            For Each row As DataRow In MasterDataSet.Tables("temp").Rows
                sqlcolumndata = ""
                tempsqlRowCount = New StringBuilder()
                For Each column As DataColumn In MasterDataSet.Tables("temp").Columns
                    tempsqlRowCount.Append("'" & row(column.ColumnName).ToString & "',") 'Get values for row
                Next
                ' Each value ends with a quote before its comma, so TrimEnd strips only the last
                ' separator.
                sqlcolumndata = tempsqlRowCount.ToString.TrimEnd(","c)
                sqlCmd.CommandText = "INSERT INTO ExportResults (" & sqlAddString & ") VALUES (" & sqlcolumndata & ")"
                sqlCmd.ExecuteNonQuery()
            Next
            ' Generate SQL String to add to export data table
            If IncludeLineItems = True Then
                Dim sqlLIAddString As String = "" : Dim templi_sqlColumnCount As StringBuilder = New StringBuilder()
                Dim sqlLIcolumndata As String
                Dim templi_sqlRowCount As StringBuilder
                ' Iterate over tables
                For Each column As DataColumn In MasterDataSet.Tables("tempLI").Columns
                    templi_sqlColumnCount.Append(column.ColumnName.ToString & ",") ' Get Column Names
                Next
                sqlLIAddString = templi_sqlColumnCount.ToString.TrimEnd(","c) ' Trim trailing commas
                For Each row As DataRow In MasterDataSet.Tables("tempLI").Rows
                    sqlLIcolumndata = ""
                    templi_sqlRowCount = New StringBuilder()
                    For Each column As DataColumn In MasterDataSet.Tables("tempLI").Columns
                        templi_sqlRowCount.Append("'" & row(column.ColumnName).ToString & "',") 'Get values for row
                    Next
                    sqlLIcolumndata = templi_sqlRowCount.ToString.TrimEnd(","c)
                    sqlCmd.CommandText = "INSERT INTO LineItemResults (" & sqlLIAddString & ") VALUES (" & sqlLIcolumndata & ")"
                    sqlCmd.ExecuteNonQuery()
                Next
            End If
            ' Party time: Update fields not selected for inclusion
            sqlCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            myReader.Close()
            myReader = sqlCmd.ExecuteReader
            While myReader.Read()
                If myReader.Item(0) IsNot DBNull.Value Then
                    'drop unselected columns
                    sqlCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & myReader.Item(0).ToString
                    sqlCmd.ExecuteNonQuery()
                End If
            End While
            'report status
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' Dispose
        sqlCmd.Dispose()
        myReader.Dispose()
        MasterDataSet.Tables.Clear()
        MasterDataSet.Dispose()

    End Sub

End Module
