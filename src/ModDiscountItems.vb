' Exports every QuickBooks discount item into the ExportResults table of the local SQL Server CE
' data file, doing the slow work on a BackgroundWorker. InitializeBW runs on the UI thread: it
' copies the export options from the Start form, opens the QuickBooks session and the SQL
' connection, then starts the worker. OnWork rebuilds the result tables' columns, runs one
' discount item query, and buffers the records in an in-memory DataSet. It then cleans the values,
' inserts them, and drops the excluded columns. Progress reaches the form through
' OnProgressChanged, and OnWorkComplete releases the connections through DisposeBW before telling
' Start whether the export finished or was cancelled. All state lives in module fields shared by
' these methods, so only one export can run at a time.
Imports System.ComponentModel
Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.Text.RegularExpressions
Module ModDiscountItems
    ''' <summary>
    ''' A new instance is created on each successful InitializeBW and disposed in DisposeBW; OnWork
    ''' and AbortBW reach it through this field rather than through the event sender.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is still connecting, before the worker exists; AbortBW ignores
    ''' cancel requests during that window.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWorkComplete uses it to choose between
    ''' ExportComplete and ExportCancelled on the Start form.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the message of the last failed QuickBooks or SQL connection attempt, appended to the
    ''' failure dialog.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Selects this record type's rows from the Fields and LineItemFields configuration tables.
    ''' </summary>
    Private FieldType As String = "Discount Items"
    ''' <summary>
    ''' Matches a single newline, carriage return, tab or vertical tab; during cleaning each match
    ''' becomes one ";".
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    'Create Message Set request object
    Private msgSetRq As IMsgSetRequest = Nothing

    'Create the session manager object
    Private SessMgr As QBSessionManager = New QBSessionManagerClass()

    'setup the backend SQL Data file connection
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Prepares and starts one export run. Every outcome ends either with the worker running or
    ''' with Start.ExportCancelled called, and isInitializing is always false by then.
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
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        ' The options are copied here on the UI thread so that OnWork never touches the form's
        ' controls.
        If Start.RB_IncludeItems.Checked Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked Then IncludeCustomItems = True

        Dim ReqApp As String
        Dim ReqMode As Short
        Dim ticket As String = ""

        ReqApp = My.Settings.QBAppName
        Dim ReqVer As String = My.Settings.QBRelease
        ReqMode = My.Settings.QBImplementation

        ' In QBFC, CreateMsgSetRequest takes a country code and a qbXML major version, here taken
        ' from the QBRelease and QBImplementation settings, with 0 as the minor version.
        Try
            'Initialize the message set request object
            msgSetRq = SessMgr.CreateMsgSetRequest(ReqVer, ReqMode, 0)
            'Open connection to the file
            'Do not specify file so that the company file that is open is used
            SessMgr.OpenConnection("", ReqApp.ToString)
            'Begin the QBSessionManager session to the company file
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Saved at once so that the failed connection state persists even if the application
            ' closes before the next run.
            My.Settings.QBConOK = False
            My.Settings.Save()

            ' Each cleanup call has its own Try, so a failure while ending a session that never
            ' began still lets CloseConnection run.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception

            End Try
        End Try

        ' The data file is only opened once QuickBooks is reachable, so at most one failure dialog
        ' is shown.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        ' No worker exists on this path, so Start is returned to its idle state directly.
        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure Then
            isInitializing = False
            ' The QuickBooks session opened above must be ended here because DisposeBW only runs
            ' after a worker completes.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex As Exception

            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Both connections are open at this point. OnWork depends on that, because it uses
        ' thread_conn and SessMgr without opening them.
        If isQBConFailure = False And isSQLConFailure = False Then
            'Set the properties and start the backgroundworker
            worker = New BackgroundWorker()
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared just before the worker starts so AbortBW can cancel from this point on.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Releases everything InitializeBW opened and clears the appended query so the next run starts
    ''' with an empty message set. Because all five steps share one Try, an exception skips the
    ''' steps after it.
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
    ''' Only requests cancellation. OnWork notices it at the next record, and the result table is
    ''' then left unwritten.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then Exit Sub

        worker.CancelAsync()
    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' When OnWork throws, the error message is shown and ExportCancelled is called.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            ' Resources are released before Start is notified, in both branches, so a new export
            ' started from the form finds the connections closed.
            DisposeBW()
            If IsSyncCancelled = False Then Start.ExportComplete()
            If IsSyncCancelled = True Then Start.ExportCancelled()
        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Start.Invoke runs ChangeProgressBar on the thread that owns the Start form, so the
        ' controls are only changed on that thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' The percentage always comes from OnWork as a value between 0 and 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and uses the connections opened by InitializeBW. The schema work
    ''' happens first, then a single QuickBooks request; rows are written only after all records are
    ''' read, so a cancelled run leaves ExportResults empty.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim AccountName, CustomName, CustomValue As String
        Dim cmd As New SqlCeCommand()
        cmd.Connection = thread_conn
        cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim ItemRet As IItemDiscountRet
        Dim i As Integer
        Dim response As IResponse
        Dim TimeCreated, Description, DiscountPercent, DiscountRate As String
        Dim ds As DataSet
        Dim newRow, newRowLI As DataRow
        Dim IsActive, LastModified, LongName As String

        'Reset the export table to the configured fields
        Dim reader As SqlCeDataReader = cmd.ExecuteReader()
        ' Drops every ExportResults column except RowID, so the table's schema is rebuilt from the
        ' Fields configuration on each run.
        While reader.Read()
            If reader(0) IsNot DBNull.Value AndAlso reader(0).ToString <> "RowID" Then
                cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader(0).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

        reader.Close()
        cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader = cmd.ExecuteReader()
        While reader.Read()
            If reader(0) IsNot DBNull.Value Then
                ' FieldName becomes the column name and SQLType is used verbatim as its SQL type,
                ' for example "nvarchar(250)".
                cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader(0).ToString & " " & reader(1).ToString
                cmd.ExecuteNonQuery()
            End If
        End While

        ' Rows from the previous export are removed so the table holds only this run's results.
        cmd.CommandText = "DELETE From ExportResults"
        cmd.ExecuteNonQuery()

        ' LineItemResults gets the same rebuild and clearing from LineItemFields, but only when
        ' the line item option was chosen.
        If IncludeLineItems Then
            reader.Close()
            cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader = cmd.ExecuteReader()
            While reader.Read()
                If reader(0) IsNot DBNull.Value AndAlso reader(0).ToString <> "RowID" Then
                    cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            reader.Close()
            cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = cmd.ExecuteReader()
            While reader.Read()
                If reader(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader(0).ToString & " " & reader(1).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            cmd.CommandText = "DELETE From LineItemResults"
            cmd.ExecuteNonQuery()
        End If

        Dim ParentName As String
        Dim ItemQuery As IItemDiscountQuery = Nothing
        Dim ListID As String
        Dim ItemRetList As IItemDiscountRetList
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        response = Nothing
        Dim responseType As IResponseType = Nothing
        ItemRetList = Nothing
        ItemRet = Nothing
        i = 0
        Dim SalesTaxCode, ShortName, Sublevel As String
        Dim maxIndex As Integer = 0

        'Build the discount item query
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        ' roeContinue lets QuickBooks keep processing the message set after an error, which is
        ' then reported through the response status checked below.
        ItemQuery = msgSetRq.AppendItemDiscountQueryRq()
        ' asAll returns inactive discount items as well as active ones, which is why IsActive is
        ' exported.
        ItemQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)
        If IncludeCustomItems Then
            ' Owner ID "0" asks QuickBooks to include the items' custom field values, which fill
            ' DataExtRetList below.
            ItemQuery.OwnerIDList.Add("0")
        End If

        ' "temp" mirrors the configured ExportResults columns and collects every record in memory
        ' before anything is inserted.
        ds = New DataSet()
        ds.Tables.Add("temp")
        ds.Tables.Add("tempLI")
        newRow = Nothing
        newRowLI = Nothing

        reader.Close()
        cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader = cmd.ExecuteReader()
        While reader.Read()
            ' Columns are added with the default String type and take their names from Fields. The
            ' fixed field names written per record below must therefore exist here, or the row
            ' assignment throws and the run ends through OnWorkComplete's error branch.
            ds.Tables("temp").Columns.Add(reader(0).ToString)
        End While

        If IncludeLineItems Then
            reader.Close()
            cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = cmd.ExecuteReader()
            While reader.Read()
                ds.Tables("tempLI").Columns.Add(reader(0).ToString)
            End While
        End If

        ListID = Nothing
        IsActive = Nothing
        TimeCreated = Nothing
        LastModified = Nothing
        ShortName = Nothing
        LongName = Nothing
        ParentName = Nothing
        Sublevel = Nothing
        Description = Nothing
        SalesTaxCode = Nothing
        DiscountRate = Nothing
        DiscountPercent = Nothing
        AccountName = Nothing
        CustomName = Nothing
        CustomValue = Nothing

        'Send the request and get the response
        msgSetRs = SessMgr.DoRequests(msgSetRq)
        responseList = msgSetRs.ResponseList
        ' Only one request was appended, so the first response is the discount item query's.
        response = responseList.GetAt(0)

        Dim percent As Double
        Dim status As String
        Dim rgxCustom As Regex
        Dim dataExt As IDataExtRet
        Dim x As Integer
        Dim Columns As String
        Dim tempColCount, tempLIColCount, tempRowCount, tempLIRowCount As Integer
        Dim rgx As Regex
        Dim sbColumns As StringBuilder
        Dim colIndex As Integer
        Dim colIndexLI As Integer
        Dim Values As String
        Dim sbValues As StringBuilder
        Dim ColumnsLI As String
        Dim sbColumnsLI As StringBuilder
        Dim ValuesLI As String
        Dim sbValuesLI As StringBuilder

        ' An error status ends the run with the Quickbooks status message as its error. Any other
        ' non-zero status code skips the record loop, and the run then finishes as a normal export
        ' with an empty table.
        If response.StatusCode = 0 Then
            responseType = response.Type
            If responseType.GetValue() = ENResponseType.rtItemDiscountQueryRs Then
                ItemRetList = CType(response.Detail, IItemDiscountRetList)
                ' maxIndex is the last valid index, so an empty list gives -1 and the record loop
                ' is skipped.
                maxIndex = ItemRetList.Count - 1
                If maxIndex + 1 > 0 Then
                    percent = 0
                    status = ""
                    For i = 0 To maxIndex
                        ' Once cancellation is pending, the remaining iterations do nothing but
                        ' set IsSyncCancelled, and the buffered rows are never written.
                        If Not worker.CancellationPending Then
                            ' The percentage is computed in Double; with 5 records, maxIndex is 4,
                            ' so record i = 2 gives 2 / 4 * 100 = 50 and the last record gives
                            ' 100.
                            percent = i / maxIndex * 100
                            status = "Status: Exporting record # " & (i + 1).ToString & " of " & (maxIndex + 1).ToString

                            ' Reset for each record so that a value QuickBooks omits for this item
                            ' does not carry over from the previous item.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            LastModified = ""
                            ShortName = ""
                            LongName = ""
                            ParentName = ""
                            Sublevel = ""
                            Description = ""
                            SalesTaxCode = ""
                            DiscountRate = ""
                            DiscountPercent = ""
                            AccountName = ""

                            ItemRet = ItemRetList.GetAt(i)

                            ' QBFC returns Nothing for any element absent from the response, so
                            ' each property is checked before GetValue.
                            If ItemRet.ListID IsNot Nothing Then
                                ListID = ItemRet.ListID.GetValue()
                            End If
                            If ItemRet.IsActive IsNot Nothing Then
                                IsActive = CStr(ItemRet.IsActive.GetValue())
                            End If
                            If ItemRet.TimeCreated IsNot Nothing Then
                                TimeCreated = CStr(ItemRet.TimeCreated.GetValue())
                            End If
                            If ItemRet.TimeModified IsNot Nothing Then
                                LastModified = CStr(ItemRet.TimeModified.GetValue())
                            End If
                            If ItemRet.Name IsNot Nothing Then
                                ShortName = ItemRet.Name.GetValue()
                            End If
                            If ItemRet.FullName IsNot Nothing Then
                                LongName = ItemRet.FullName.GetValue()
                            End If
                            If ItemRet.ParentRef IsNot Nothing AndAlso ItemRet.ParentRef.FullName IsNot Nothing Then
                                ParentName = ItemRet.ParentRef.FullName.GetValue()
                            End If
                            If ItemRet.Sublevel IsNot Nothing Then
                                Sublevel = CStr(ItemRet.Sublevel.GetValue())
                            End If
                            If ItemRet.ItemDesc IsNot Nothing Then
                                Description = ItemRet.ItemDesc.GetValue()
                            End If
                            If ItemRet.SalesTaxCodeRef IsNot Nothing AndAlso ItemRet.SalesTaxCodeRef.FullName IsNot Nothing Then
                                SalesTaxCode = ItemRet.SalesTaxCodeRef.FullName.GetValue()
                            End If
                            ' ORDiscountRate holds either a fixed rate or a percentage; whichever
                            ' is missing stays an empty string.
                            If ItemRet.ORDiscountRate IsNot Nothing AndAlso ItemRet.ORDiscountRate.DiscountRate IsNot Nothing Then
                                DiscountRate = ItemRet.ORDiscountRate.DiscountRate.GetAsString()
                            End If
                            If ItemRet.ORDiscountRate IsNot Nothing AndAlso ItemRet.ORDiscountRate.DiscountRatePercent IsNot Nothing Then
                                DiscountPercent = ItemRet.ORDiscountRate.DiscountRatePercent.GetAsString()
                            End If
                            If ItemRet.AccountRef IsNot Nothing AndAlso ItemRet.AccountRef.FullName IsNot Nothing Then
                                AccountName = ItemRet.AccountRef.FullName.GetValue()
                            End If

                            newRow = ds.Tables("temp").NewRow()
                            newRow("QuickbooksID") = ListID
                            newRow("IsActive") = IsActive
                            newRow("DateCreated") = TimeCreated
                            newRow("LastModified") = LastModified
                            newRow("ShortName") = ShortName
                            newRow("LongName") = LongName
                            newRow("ParentName") = ParentName
                            newRow("Sublevel") = Sublevel
                            newRow("Description") = Description
                            newRow("SalesTaxCode") = SalesTaxCode
                            newRow("DiscountRate") = DiscountRate
                            newRow("DiscountPercent") = DiscountPercent
                            newRow("AccountName") = AccountName

                            'Custom fields
                            If IncludeCustomItems AndAlso ItemRet.DataExtRetList IsNot Nothing Then
                                ' \W matches any character that is not a letter, digit or
                                ' underscore, which keeps the custom field names usable as SQL
                                ' column names.
                                rgxCustom = New Regex("\W", RegexOptions.IgnoreCase)
                                For x = 0 To ItemRet.DataExtRetList.Count - 1
                                    CustomName = ""
                                    CustomValue = ""
                                    dataExt = ItemRet.DataExtRetList.GetAt(x)
                                    If dataExt.DataExtName IsNot Nothing Then
                                        CustomName = dataExt.DataExtName.GetValue()
                                        ' For example, a custom field named "Due Date" becomes
                                        ' "Due_Date" and then the column "CSTM_Due_Date".
                                        CustomName = rgxCustom.Replace(CustomName, "_")
                                        CustomName = "CSTM_" & CustomName
                                    End If
                                    If dataExt.DataExtValue IsNot Nothing Then
                                        If dataExt.DataExtValue.IsEmpty() Then
                                            CustomValue = ""
                                        Else
                                            CustomValue = dataExt.DataExtValue.GetValue()
                                        End If
                                    End If
                                    If CustomName IsNot Nothing AndAlso CustomName <> "" Then
                                        ' A custom field seen for the first time is added to both
                                        ' ExportResults and the DataTable. Rows buffered earlier
                                        ' hold DBNull in that column and are later inserted as
                                        ' empty strings.
                                        If Not ds.Tables("temp").Columns.Contains(CustomName) Then
                                            cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomName & " nvarchar(250)"
                                            cmd.ExecuteNonQuery()
                                            ds.Tables("temp").Columns.Add(CustomName)
                                            newRow(CustomName) = CustomValue
                                        Else
                                            newRow(CustomName) = CustomValue
                                        End If
                                    End If
                                Next
                            End If

                            ds.Tables("temp").Rows.Add(newRow)

                            ' With a single record maxIndex is 0, so percent is 0/0 (NaN), which
                            ' CInt cannot convert; progress is not reported in that case.
                            If maxIndex > 0 Then
                                worker.ReportProgress(CInt(percent), status)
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

        ' On cancellation nothing is written, and ExportResults keeps its rebuilt but empty state.
        If Not IsSyncCancelled Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ItemQuery = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            ItemRetList = Nothing
            ItemRet = Nothing

            ' These are the last column indexes, used as the upper bounds of the cleaning loops.
            tempColCount = ds.Tables("temp").Columns.Count - 1
            tempRowCount = ds.Tables("temp").Rows.Count
            tempLIColCount = ds.Tables("tempLI").Columns.Count - 1
            tempLIRowCount = ds.Tables("tempLI").Rows.Count

            'Clean the values of characters that would break the export
            rgx = New Regex(rgxPattern, RegexOptions.IgnoreCase)
            ' Every non-null value is cleaned. For example, "Line1" & vbCrLf & "O'Hara, Inc|"
            ' becomes "Line1;;OHara Inc": each control character becomes ";", and commas, single
            ' quotes and pipes are removed. Removing single quotes keeps the quoted INSERT
            ' literals below intact.
            For Each row As DataRow In ds.Tables("temp").Rows
                For colIndex = 0 To tempColCount
                    If row(colIndex) IsNot DBNull.Value Then
                        row(colIndex) = rgx.Replace(CStr(row(colIndex)), ";")
                        row(colIndex) = Replace(row(colIndex).ToString, ",", "")
                        row(colIndex) = Replace(row(colIndex).ToString, "'", "")
                        row(colIndex) = Replace(row(colIndex).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems Then
                For Each rowLI As DataRow In ds.Tables("tempLI").Rows
                    For colIndexLI = 0 To tempLIColCount
                        If rowLI(colIndexLI) IsNot DBNull.Value Then
                            rowLI(colIndexLI) = rgx.Replace(CStr(rowLI(colIndexLI)), ";")
                            rowLI(colIndexLI) = Replace(rowLI(colIndexLI).ToString, ",", "")
                            rowLI(colIndexLI) = Replace(rowLI(colIndexLI).ToString, "'", "")
                            rowLI(colIndexLI) = Replace(rowLI(colIndexLI).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Write the records to the export table
            Columns = ""
            sbColumns = New StringBuilder()
            For Each col As DataColumn In ds.Tables("temp").Columns
                sbColumns.Append(col.ColumnName.ToString & ",")
            Next
            ' TrimEnd removes the trailing comma left by the loop; for example,
            ' "QuickbooksID,IsActive," becomes "QuickbooksID,IsActive".
            Columns = sbColumns.ToString.TrimEnd(","c)

            For Each row As DataRow In ds.Tables("temp").Rows
                Values = ""
                sbValues = New StringBuilder()
                For Each col As DataColumn In ds.Tables("temp").Columns
                    ' Each value is wrapped in single quotes; a DBNull value converts to an empty
                    ' string and is stored as ''.
                    sbValues.Append("'" & row(col.ColumnName).ToString & "',")
                Next
                Values = sbValues.ToString.TrimEnd(","c)
                cmd.CommandText = "INSERT INTO ExportResults (" & Columns & ") VALUES (" & Values & ")"
                cmd.ExecuteNonQuery()
            Next

            If IncludeLineItems Then
                ColumnsLI = ""
                sbColumnsLI = New StringBuilder()
                For Each colLI As DataColumn In ds.Tables("tempLI").Columns
                    sbColumnsLI.Append(colLI.ColumnName.ToString & ",")
                Next
                ColumnsLI = sbColumnsLI.ToString.TrimEnd(","c)

                For Each rowLI As DataRow In ds.Tables("tempLI").Rows
                    ValuesLI = ""
                    sbValuesLI = New StringBuilder()
                    For Each colLI As DataColumn In ds.Tables("tempLI").Columns
                        sbValuesLI.Append("'" & rowLI(colLI.ColumnName).ToString & "',")
                    Next
                    ValuesLI = sbValuesLI.ToString.TrimEnd(","c)
                    cmd.CommandText = "INSERT INTO LineItemResults (" & ColumnsLI & ") VALUES (" & ValuesLI & ")"
                    cmd.ExecuteNonQuery()
                Next
            End If

            'Remove the columns the user excluded
            reader.Close()
            ' All configured columns are filled first, and the columns marked as not included are
            ' dropped afterwards. CSTM_ custom columns are not in Fields, so they remain.
            cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader = cmd.ExecuteReader()
            While reader.Read()
                If reader(0) IsNot DBNull.Value Then
                    cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader(0).ToString
                    cmd.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The DataSet and command are released here on both the finished and the cancelled paths;
        ' the connections themselves are closed later by DisposeBW.
        cmd.Dispose()
        reader.Dispose()
        ds.Tables.Clear()
        ds.Dispose()
    End Sub
End Module
