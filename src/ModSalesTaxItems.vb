' Exports every QuickBooks sales tax item, active and inactive, into the ExportResults table of a
' local SQL Server Compact data file, driven from the Start form. InitializeBW opens the
' QuickBooks session and the database connection. It then starts a BackgroundWorker whose OnWork
' rebuilds the result table's columns from the Fields table, runs one ItemSalesTaxQuery, copies
' each item into an in-memory DataTable, cleans the text and inserts it row by row. Progress
' reaches the form through ReportProgress and Invoke. OnWorkComplete releases the shared session,
' request set and connection through DisposeBW before telling the form whether the export
' completed or was cancelled.
Imports Microsoft.Office.Interop.Excel
Imports Interop.QBFC10
Imports System.Windows.Forms
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Text.RegularExpressions


Module ModSalesTaxItems

#Region "Declarations"

    ''' <summary>
    ''' Created anew on each successful InitializeBW call, with its three handlers attached; AbortBW
    ''' and OnWork both reach it through this field.
    ''' </summary>
    Private worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True only while InitializeBW is opening connections, so AbortBW ignores a cancel request
    ''' before any worker has been started.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the exception text of whichever connection attempt failed, shown to the user after the
    ''' "Details:" label.
    ''' </summary>
    Private conFailMsg As String = Nothing

    ''' <summary>
    ''' Copied from the Start form's radio buttons at the start of each run, so the worker thread
    ''' never reads the form controls for these choices.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False

    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing

    ''' <summary>
    ''' Key used to pick this record type's rows from the Fields and LineItemFields tables; it must
    ''' match the stored FieldType and RecordType text exactly.
    ''' </summary>
    Private FieldType As String = "Sales Tax Items"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab characters; the cleansing step
    ''' replaces each one with a semicolon.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Built in InitializeBW and filled in OnWork with a single query; DisposeBW clears its
    ''' requests after the run.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    Private SessMgr As QBSessionManager = New QBSessionManager()
    ''' <summary>
    ''' One connection shared by the whole module: InitializeBW opens it on the calling thread, the
    ''' worker uses it, and DisposeBW closes it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")



#End Region


    ''' <summary>
    ''' Entry point for an export; it must finish opening both connections before the worker starts,
    ''' because OnWork assumes the session and database connection are already open.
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

        ' The dates are captured here together with the other form values, before any work leaves
        ' the form's thread.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim QBXMLMsg As String = ""
        Dim qbAppName As String = My.Settings.QBAppName
        Dim qbAppRelease As String = My.Settings.QBRelease
        Dim qbAppImplementation As Short = CType(My.Settings.QBImplementation, Short)

        Try
            ' The request set must be created with the configured release and implementation
            ' before the connection is opened; the last argument is an identifier value passed as
            ' 0.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbAppRelease, qbAppImplementation, 0)
            SessMgr.OpenConnection("", qbAppName.ToString)
            SessMgr.BeginSession("", Interop.QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' A failure at any of the three steps lands here, and the saved QBConOK setting is
            ' cleared so the rest of the application can see the connection is not working.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Each cleanup call has its own Try, so a failing EndSession does not stop
            ' CloseConnection from being attempted.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try
        End Try

        ' The database is opened only after QuickBooks succeeded, so at most one failure flag is
        ' set and at most one message appears.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                ' The QuickBooks session is already open here, so it is ended on a best effort basis.
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex2 As Exception
                End Try
            End Try
        End If

        ' After a failure the form is told through ExportCancelled, and no worker is created for
        ' this run.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your " & _
                            "connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section " & _
                            "of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to " & _
                            "proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The initializing flag is cleared just before RunWorkerAsync, so from here on AbortBW
        ' forwards cancel requests to the new worker.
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
    ''' All steps share one Try, so an exception in an early step skips the later ones; the order
    ''' closes the database, then the worker, then the QuickBooks request set and session.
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
    ''' CancelAsync only sets CancellationPending; OnWork checks that flag once per record, so the
    ''' export stops at the next record, not immediately.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then

            'do nothing

        Else

            worker.CancelAsync()

        End If

    End Sub

    ''' <summary>
    ''' Resources are released before the form is notified. On an error the message is shown and
    ''' ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' An exception thrown inside OnWork, such as a QuickBooks error status, arrives here
        ' through e.Error instead of crashing the worker thread.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' IsSyncCancelled is set only inside OnWork's record loop, so a run that was cancelled
            ' before any record was read still counts as complete.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Start.Invoke runs ChangeProgressBar on the form's thread, passing the percentage and
        ' status text given to ReportProgress.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' The percentage must lie within the progress bar's range; OnWork only ever reports values
    ''' from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread: rebuild the result table schemas, query QuickBooks, fill the temp
    ''' DataTables, then clean and insert the rows unless cancelled.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim thread_Command As New SqlCeCommand
        thread_Command.Connection = thread_conn

#Region "Determine Fields to Add to ExportResults Database"

        ' Every column of ExportResults except RowID is dropped, so the table keeps its key while
        ' its data columns are rebuilt from scratch on each run.
        thread_Command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim thread_Reader As SqlCeDataReader = thread_Command.ExecuteReader

        While thread_Reader.Read()
            If thread_Reader.Item(0) IsNot DBNull.Value Then
                If thread_Reader.Item(0).ToString <> "RowID" Then
                    thread_Command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_Reader.Item(0).ToString
                    thread_Command.ExecuteNonQuery()
                End If
            End If
        End While

        thread_Reader.Close()
        ' Each Fields row of this record type adds a column named by FieldName with the SQL type
        ' stored in SQLType, for example a row of Name and nvarchar(250) adds "Name
        ' nvarchar(250)".
        thread_Command.CommandText = ("SELECT FieldName, SQLType From Fields " & _
                                    "Where FieldType = '" & FieldType & "'")
        thread_Reader = thread_Command.ExecuteReader
        While thread_Reader.Read()
            If thread_Reader.Item(0) IsNot DBNull.Value Then
                thread_Command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & _
                    thread_Reader.Item(0).ToString & " " & thread_Reader.Item(1).ToString
                thread_Command.ExecuteNonQuery()
            End If
        End While

        ' Rows from any earlier export are removed, so ExportResults holds only this run's
        ' records.
        thread_Command.CommandText = ("DELETE From ExportResults")
        thread_Command.ExecuteNonQuery()

#End Region

#Region "Determine Fields to Add to LineItems Database"

        ' The line item table is rebuilt the same way, using the LineItemFields table, and only
        ' when the user chose to include line items.
        If IncludeLineItems = True Then

            thread_Reader.Close()
            thread_Command.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_Reader = thread_Command.ExecuteReader

            While thread_Reader.Read()
                If thread_Reader.Item(0) IsNot DBNull.Value Then
                    If thread_Reader.Item(0).ToString <> "RowID" Then
                        thread_Command.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_Reader.Item(0).ToString
                        thread_Command.ExecuteNonQuery()
                    End If
                End If
            End While

            thread_Reader.Close()
            thread_Command.CommandText = ("SELECT LineItemField, SQLType From LineItemFields " & _
                                        "Where RecordType = '" & FieldType & "'")
            thread_Reader = thread_Command.ExecuteReader
            While thread_Reader.Read()
                If thread_Reader.Item(0) IsNot DBNull.Value Then
                    thread_Command.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & _
                        thread_Reader.Item(0).ToString & " " & thread_Reader.Item(1).ToString
                    thread_Command.ExecuteNonQuery()
                End If
            End While

            thread_Command.CommandText = ("DELETE From LineItemResults")
            thread_Command.ExecuteNonQuery()

        End If
#End Region

#Region "Declarations"
        Dim request As Interop.QBFC10.IItemSalesTaxQuery = Nothing
        Dim qbRespSet As Interop.QBFC10.IMsgSetResponse = Nothing
        Dim qbRespList As Interop.QBFC10.IResponseList = Nothing
        Dim qbResp As Interop.QBFC10.IResponse = Nothing
        Dim respType As Interop.QBFC10.IResponseType = Nothing
        Dim retList As Interop.QBFC10.IItemSalesTaxRetList = Nothing
        Dim ret As Interop.QBFC10.IItemSalesTaxRet = Nothing

        Dim line_index As Integer = 0
        Dim LineItemCount As Integer = 0

        ' With roeContinue, QuickBooks carries on past a failing request instead of stopping the
        ' set; only the first response is read below.
        msgSetRq.Attributes.OnError = Interop.QBFC10.ENRqOnError.roeContinue

#End Region

        request = msgSetRq.AppendItemSalesTaxQueryRq()
        ' asAll returns active and inactive sales tax items alike.
        request.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        If IncludeCustomItems = True Then
            ' Owner ID "0" asks QuickBooks to return the items' public custom fields, which the
            ' loop below reads from DataExtRetList.
            request.OwnerIDList.Add("0")
        End If

#Region "Create temp datatable"

        ' The temp table gets one column per Fields row of this type, so the column names assigned
        ' in the record loop must all exist in Fields or the assignment throws.
        Dim MyDataset As New Data.DataSet
        MyDataset.Tables.Add("temp")
        MyDataset.Tables.Add("tempLI")
        Dim temprow As Data.DataRow = Nothing
        Dim templirow As Data.DataRow = Nothing
        thread_Reader.Close()
        thread_Command.CommandText = ("SELECT FieldName From Fields " & _
                                    "Where FieldType = '" & FieldType & "'")
        thread_Reader = thread_Command.ExecuteReader
        ' These columns carry no type, so every value is held as text until the insert step.
        While thread_Reader.Read()
            MyDataset.Tables("temp").Columns.Add(thread_Reader.Item(0).ToString)
        End While

        If IncludeLineItems = True Then
            thread_Reader.Close()
            thread_Command.CommandText = ("SELECT LineItemField From LineItemFields " & _
                                    "Where RecordType = '" & FieldType & "'")
            thread_Reader = thread_Command.ExecuteReader
            While thread_Reader.Read()
                MyDataset.Tables("tempLI").Columns.Add(thread_Reader.Item(0).ToString)
            End While
        End If
#End Region

#Region "Query"

        'Declare Local Vars
        Dim ListID As String = Nothing
        ' Each value is reset to an empty string per record, so a field QuickBooks leaves out is
        ' written as empty text rather than carrying over from the previous item.
        Dim IsActive As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim Name As String = Nothing
        Dim ItemDesc As String = Nothing
        Dim TaxRate As String = Nothing
        Dim TaxVendorRef As String = Nothing
        Dim CustomField1 As String = Nothing
        Dim CustomField1Value As String = Nothing

        'Send the request and get the response from QuickBooks
        qbRespSet = SessMgr.DoRequests(msgSetRq)

        'Declare progress values
        Dim percentage As Double
        Dim curStat As String

        'Determine the validity of the response from QuickBooks
        qbRespList = qbRespSet.ResponseList
        ' Only one request was appended, so the response list is read at index 0.
        qbResp = qbRespList.GetAt(0)

        ' An error status ends the run with its message. Any other nonzero status skips the loop.
        ' The tables then stay empty, and the run still finishes as complete rather than cancelled.
        If qbResp.StatusCode = 0 Then

            'Get the response type
            respType = qbResp.Type

            If respType.GetValue = ENResponseType.rtItemSalesTaxQueryRs Then

                retList = qbResp.Detail
                ' LineItemCount holds the last index, not the count: 5 items give 4, and the loop
                ' runs from 0 to 4.
                LineItemCount = retList.Count - 1

                If (LineItemCount + 1) > 0 Then

                    percentage = 0.00
                    curStat = ""

                    For line_index = 0 To LineItemCount
                        If worker.CancellationPending <> True Then
                            ' With 5 items, index 2 gives 2 / 4 * 100 = 50 percent and the text
                            ' "record # 3 of 5"; the last index always gives 100.
                            percentage = CDbl(line_index / LineItemCount) * 100
                            curStat = "Status: Exporting record # " & (line_index + 1).ToString & " of " & (LineItemCount + 1).ToString
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            Name = ""
                            ItemDesc = ""
                            TaxRate = ""
                            TaxVendorRef = ""

                            ' Every QuickBooks field is checked for Nothing before GetValue,
                            ' because optional fields absent from the response are returned as
                            ' Nothing.
                            ret = retList.GetAt(line_index)

                            If ret.ListID Is Nothing = False Then
                                ListID = ret.ListID.GetValue
                            End If
                            If ret.IsActive Is Nothing = False Then
                                IsActive = ret.IsActive.GetValue
                            End If
                            If ret.TimeCreated Is Nothing = False Then
                                TimeCreated = ret.TimeCreated.GetValue
                            End If
                            If ret.TimeModified Is Nothing = False Then
                                TimeModified = ret.TimeModified.GetValue
                            End If
                            If ret.Name Is Nothing = False Then
                                Name = ret.Name.GetValue
                            End If
                            If ret.ItemDesc Is Nothing = False Then
                                ItemDesc = ret.ItemDesc.GetValue
                            End If
                            If ret.TaxRate Is Nothing = False Then
                                ' GetAsString keeps the tax rate in QuickBooks' own text form,
                                ' matching the text-only temp columns.
                                TaxRate = ret.TaxRate.GetAsString
                            End If
                            If ret.TaxVendorRef Is Nothing = False Then
                                ' Only the agency's full name is exported; when the reference or
                                ' its name is missing, the field stays empty.
                                If ret.TaxVendorRef.FullName Is Nothing = False Then
                                    TaxVendorRef = ret.TaxVendorRef.FullName.GetValue
                                End If
                            End If


                            ' These eight column names must match FieldName values in the Fields
                            ' table, because the DataTable only has columns created from that
                            ' table.
                            temprow = MyDataset.Tables("temp").NewRow
                            temprow.Item("QuickbooksID") = ListID
                            temprow.Item("IsActive") = IsActive
                            temprow.Item("DateCreated") = TimeCreated
                            temprow.Item("LastModified") = TimeModified
                            temprow.Item("Name") = Name
                            temprow.Item("Description") = ItemDesc
                            temprow.Item("TaxRate") = TaxRate
                            temprow.Item("TaxAgency") = TaxVendorRef

                            If IncludeCustomItems = True Then
                                If ret.DataExtRetList Is Nothing = False Then

                                    Dim re As Regex
                                    ' \W matches any character that is not a letter, digit or
                                    ' underscore, so a custom field named "Region Code" becomes
                                    ' column CSTM_Region_Code.
                                    re = New Regex("\W", RegexOptions.IgnoreCase)

                                    For custom_field_inex = 0 To ret.DataExtRetList.Count - 1

                                        CustomField1 = ""
                                        CustomField1Value = ""
                                        Dim qbDataExtRet As Interop.QBFC10.IDataExtRet = ret.DataExtRetList.GetAt(custom_field_inex)

                                        ' The CSTM_ prefix sets custom columns apart from the
                                        ' fixed ones; a field without a name leaves CustomField1
                                        ' empty and is skipped below.
                                        If qbDataExtRet.DataExtName Is Nothing = False Then
                                            CustomField1 = qbDataExtRet.DataExtName.GetValue
                                            CustomField1 = re.Replace(CustomField1, "_")
                                            CustomField1 = "CSTM_" & CustomField1
                                        End If

                                        If qbDataExtRet.DataExtValue Is Nothing = False Then

                                            ' An empty value is stored as an empty string instead
                                            ' of calling GetValue on it.
                                            If qbDataExtRet.DataExtValue.IsEmpty() = True Then
                                                CustomField1Value = ""
                                            Else
                                                CustomField1Value = qbDataExtRet.DataExtValue.GetValue()
                                            End If

                                        End If

                                        If CustomField1 IsNot Nothing Then
                                            If CustomField1 <> "" Then

                                                ' The first record to carry a given custom field
                                                ' adds the column to both ExportResults and the temp
                                                ' table, as nvarchar(250); later records just fill
                                                ' it, and earlier rows keep the DataTable's default
                                                ' for that column.
                                                If (MyDataset.Tables("temp").Columns.Contains(CustomField1)) = False Then
                                                    thread_Command.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomField1 & " nvarchar(250)"
                                                    thread_Command.ExecuteNonQuery()
                                                    MyDataset.Tables("temp").Columns.Add(CustomField1)
                                                    temprow.Item(CustomField1) = CustomField1Value
                                                Else
                                                    temprow.Item(CustomField1) = CustomField1Value
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ' The row is added only after its custom fields are set, so a newly
                            ' added custom column does not have to exist when NewRow is called.
                            MyDataset.Tables("temp").Rows.Add(temprow)

                            ' With a single record LineItemCount is 0, the division above has no
                            ' usable result, and no progress is reported for it.
                            If LineItemCount > 0 Then
                                worker.ReportProgress(CInt(percentage), curStat)
                            End If
                        Else
                            ' Once cancellation is pending, the remaining iterations add no rows
                            ' and only keep setting the flag, so the loop still runs to its end.
                            IsSyncCancelled = True
                        End If
                    Next

                End If

            End If

        ElseIf qbResp.StatusSeverity = "Error" Then
            Throw New Exception(qbResp.StatusMessage)
        End If

        ' On cancellation the cleaning and inserting steps are skipped; the export tables keep the
        ' rebuilt schema but no rows, because they were emptied earlier.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            request = Nothing
            qbRespSet = Nothing
            qbRespList = Nothing
            qbResp = Nothing
            respType = Nothing
            retList = Nothing
            ret = Nothing

#End Region

#Region "ETL Process"

            ' The column counts are stored as last indexes, matching the inclusive For loops
            ' below.
            Dim ColumnCount As Integer = MyDataset.Tables("temp").Columns.Count - 1
            Dim RowCount As Integer = MyDataset.Tables("temp").Rows.Count
            Dim LIColumnCount As Integer = MyDataset.Tables("tempLI").Columns.Count - 1
            Dim LIRowCount As Integer = MyDataset.Tables("tempLI").Rows.Count


            'Cleanse Data
            Dim re As Regex
            re = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Each value has control characters turned into semicolons, then commas, apostrophes
            ' and pipes removed: "a,b'c|d" plus a newline becomes "abcd;".
            For Each dr As Data.DataRow In MyDataset.Tables("temp").Rows
                For colCount = 0 To ColumnCount
                    If dr(colCount) IsNot DBNull.Value Then
                        dr(colCount) = re.Replace(dr(colCount), ";")
                        dr(colCount) = Replace(dr(colCount).ToString, ",", "")
                        dr(colCount) = Replace(dr(colCount).ToString, "'", "")
                        dr(colCount) = Replace(dr(colCount).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each dr As Data.DataRow In MyDataset.Tables("tempLI").Rows
                    For colCount = 0 To LIColumnCount
                        If dr(colCount) IsNot DBNull.Value Then
                            dr(colCount) = re.Replace(dr(colCount), ";")
                            dr(colCount) = Replace(dr(colCount).ToString, ",", "")
                            dr(colCount) = Replace(dr(colCount).ToString, "'", "")
                            dr(colCount) = Replace(dr(colCount).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Get columns
            Dim columns As String = ""
            Dim sb As New StringBuilder
            For Each datacol As Data.DataColumn In MyDataset.Tables("temp").Columns
                sb.Append(datacol.ColumnName.ToString() & ",")
            Next
            ' The trailing comma left by the loop is trimmed, so "QuickbooksID,IsActive," becomes
            ' "QuickbooksID,IsActive".
            columns = sb.ToString().TrimEnd(",")

            'Get data rows
            For Each dr As Data.DataRow In MyDataset.Tables("temp").Rows
                Dim values As String = ""
                Dim datarows As New StringBuilder
                ' Parameters are cleared per row so the numbering restarts at @p0 for every
                ' insert.
                thread_Command.Parameters.Clear()

                For Each datacol As Data.DataColumn In MyDataset.Tables("temp").Columns
                    ' The name is built from the current count before the parameter is added, so
                    ' the placeholder and parameter always agree: three columns give VALUES
                    ' (@p0,@p1,@p2).
                    datarows.Append("@p" & thread_Command.Parameters.Count.ToString() & ",")
                    ' Values are passed as strings, including DBNull, which becomes an empty
                    ' string through ToString.
                    thread_Command.Parameters.AddWithValue("@p" & thread_Command.Parameters.Count.ToString(), dr(datacol.ColumnName).ToString())
                Next

                values = datarows.ToString().TrimEnd(",")
                thread_Command.CommandText = "INSERT INTO ExportResults (" & columns & ") VALUES (" & values & ")"
                thread_Command.ExecuteNonQuery()

            Next
            thread_Command.Parameters.Clear()

            ' Line item rows are written the same way, with the LineItemResults columns taken from
            ' the tempLI table.
            If IncludeLineItems = True Then

                'Get columns
                Dim LIcolumns As String = ""
                Dim LIsb As New StringBuilder
                For Each datacol As Data.DataColumn In MyDataset.Tables("tempLI").Columns
                    LIsb.Append(datacol.ColumnName.ToString() & ",")
                Next
                LIcolumns = LIsb.ToString().TrimEnd(",")

                'Get data rows
                For Each dr As Data.DataRow In MyDataset.Tables("tempLI").Rows
                    Dim values As String = ""
                    Dim datarows As New StringBuilder
                    thread_Command.Parameters.Clear()

                    For Each datacol As Data.DataColumn In MyDataset.Tables("tempLI").Columns
                        datarows.Append("@p" & thread_Command.Parameters.Count.ToString() & ",")
                        thread_Command.Parameters.AddWithValue("@p" & thread_Command.Parameters.Count.ToString(), dr(datacol.ColumnName).ToString())
                    Next

                    values = datarows.ToString().TrimEnd(",")
                    thread_Command.CommandText = "INSERT INTO LineItemResults (" & LIcolumns & ") VALUES (" & values & ")"
                    thread_Command.ExecuteNonQuery()

                Next
                thread_Command.Parameters.Clear()

            End If

            thread_Reader.Close()
            ' Columns the user has excluded are dropped only after the insert, because the temp
            ' table and insert statement include every column of this type; custom CSTM_ columns
            ' are not in Fields and always stay.
            thread_Command.CommandText = ("SELECT FieldName From Fields " & _
                                    "Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'")
            thread_Reader = thread_Command.ExecuteReader
            While thread_Reader.Read()
                If thread_Reader.Item(0) IsNot DBNull.Value Then
                    thread_Command.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_Reader.Item(0).ToString
                    thread_Command.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            worker.ReportProgress(0, "Status: Export Cancelled ...")


        End If

        ' The command, reader and dataset are released here on both the completed and the
        ' cancelled paths; the connection and session are left for DisposeBW.
        thread_Command.Dispose()
        thread_Reader.Dispose()
        MyDataset.Tables.Clear()
        MyDataset.Dispose()

#End Region

    End Sub

End Module
