' Exports every sales tax group from the open QuickBooks company file into the local SQL Server
' Compact tables ExportResults and, optionally, LineItemResults, with the slow work on a
' background thread. InitializeBW copies the export options from the Start form, opens the
' QuickBooks session and then the database connection, and starts a new BackgroundWorker only if
' both succeed. OnWork rebuilds the table columns from the Fields definitions, queries the groups,
' buffers rows in in-memory DataTables, strips delimiter characters and inserts the rows. Progress
' goes to the form through OnProgressChanged. OnWorkComplete calls DisposeBW to release the
' connection, session and worker, then tells the form whether the export finished or was
' cancelled.
Imports Interop.QBFC10
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Module ModSalesTaxGroups

    ''' <summary>
    ''' Created anew by each successful InitializeBW, so it stays Nothing until the first run gets
    ''' past both connection checks.
    ''' </summary>
    Private worker As BackgroundWorker

    ''' <summary>
    ''' True while InitializeBW is setting up, so AbortBW ignores a cancel request that arrives
    ''' before a worker exists for this run.
    ''' </summary>
    Private isInitializing As Boolean = False

    ''' <summary>
    ''' Set by InitializeBW to choose which failure message to show and whether to start the worker
    ''' at all.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False

    ''' <summary>
    ''' IsSyncCancelled is set by OnWork when it sees a pending cancellation, and OnWorkComplete
    ''' reads it to choose between ExportComplete and ExportCancelled.
    ''' </summary>
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False

    ''' <summary>
    ''' Holds the exception message from whichever connection step failed, shown after "Details:" in
    ''' the failure message box.
    ''' </summary>
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' Copied from the form's radio buttons in InitializeBW, so OnWork reads module fields rather
    ''' than form controls from the worker thread.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False

    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    ''' <summary>
    ''' Key for Fields.FieldType and LineItemFields.RecordType, selecting which column definitions
    ''' belong to this export.
    ''' </summary>
    Private FieldType As String = "Sales Tax Groups"
    ''' <summary>
    ''' Matches line feed, carriage return, tab and vertical tab, each replaced with a semicolon
    ''' during finalizing so every exported value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Created in InitializeBW, given the group query in OnWork and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager shared by every run; it is opened in InitializeBW and closed either on a
    ''' failed initialization or in DisposeBW.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' The worker's only database connection. InitializeBW opens it and DisposeBW closes it, so it
    ''' stays open across the whole of OnWork.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Same signature as ChangeProgressBar, so Start.Invoke can run that method on the form's UI
    ''' thread.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ''' <summary>
    ''' Must run on the UI thread: it reads form controls, shows message boxes and calls
    ''' Start.ExportCancelled directly when a connection fails.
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

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim appName As String
        Dim qbResponse As Short
        Dim connectMsg = ""

        appName = My.Settings.QBAppName
        Dim qbReleaseString As String = My.Settings.QBRelease
        Dim qbImplementationCode As Short = CType(My.Settings.QBImplementation, Short)

        Try
            ' The message set is built from the configured release and implementation values, then
            ' the connection and session open in that order. An empty company file name targets
            ' the file already open in QuickBooks, and omDontCare accepts either single- or
            ' multi-user mode.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbReleaseString, qbImplementationCode, 0)
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            ' The failure is persisted in QBConOK. EndSession and CloseConnection each get their
            ' own Try, so a failure to end a session that never began still lets the close run.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception

            End Try
        End Try

        ' The database is tried only after QuickBooks succeeds, so at most one failure flag is set
        ' per call.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        ' isInitializing is cleared before the modal message so a later AbortBW is not permanently
        ' ignored.
        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The QuickBooks session is already open at this point, so it is ended before reporting
        ' that the database failed.
        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exx As Exception

            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Handlers are attached to a new worker each run. isInitializing is cleared just before
        ' RunWorkerAsync, so from then on AbortBW reaches CancelAsync.
        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker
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
    ''' One Try covers all steps, so the first step that throws skips the ones after it, and the
    ''' error is dropped silently.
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
    ''' A cancel during initialization does nothing. Otherwise it only requests cancellation, which
    ''' OnWork checks once per record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Both branches release resources through DisposeBW before notifying the form. An exception
    ''' from OnWork, such as the QuickBooks status message it throws, arrives here as e.Error and is
    ''' shown to the user.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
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
        ' ReportProgress is called from OnWork, so the UserState status string and percentage are
        ' handed to the form through Invoke.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and uses thread_conn, msgSetRq and SessMgr, all prepared by
    ''' InitializeBW.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim sqlQuery As New SqlCeCommand
        sqlQuery.Connection = thread_conn

        ' Every ExportResults column except RowID is dropped, so the columns added next come only
        ' from the Fields definitions for this export type.
        sqlQuery.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim sqlReader As SqlCeDataReader = sqlQuery.ExecuteReader
        While sqlReader.Read
            If sqlReader(0) IsNot DBNull.Value Then
                If sqlReader(0).ToString <> "RowID" Then
                    sqlQuery.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sqlReader(0).ToString
                    sqlQuery.ExecuteNonQuery()
                End If
            End If
        End While
        sqlReader.Close()
        ' One column is added per Fields row, using SQLType as the SQL column type.
        sqlQuery.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        sqlReader = sqlQuery.ExecuteReader
        While sqlReader.Read
            If sqlReader(0) IsNot DBNull.Value Then
                sqlQuery.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & sqlReader(0).ToString & " " & sqlReader(1).ToString
                sqlQuery.ExecuteNonQuery()
            End If
        End While
        ' Old rows are removed so the table holds only this run's groups.
        sqlQuery.CommandText = "DELETE From ExportResults"
        sqlQuery.ExecuteNonQuery()

        ' LineItemResults is rebuilt the same way from LineItemFields, but only when line items
        ' were requested.
        If IncludeLineItems = True Then
            sqlReader.Close()
            sqlQuery.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            sqlReader = sqlQuery.ExecuteReader
            While sqlReader.Read
                If sqlReader(0) IsNot DBNull.Value Then
                    If sqlReader(0).ToString <> "RowID" Then
                        sqlQuery.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & sqlReader(0).ToString
                        sqlQuery.ExecuteNonQuery()
                    End If
                End If
            End While
            sqlReader.Close()
            sqlQuery.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            sqlReader = sqlQuery.ExecuteReader
            While sqlReader.Read
                If sqlReader(0) IsNot DBNull.Value Then
                    sqlQuery.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & sqlReader(0).ToString & " " & sqlReader(1).ToString
                    sqlQuery.ExecuteNonQuery()
                End If
            End While
            sqlQuery.CommandText = "DELETE From LineItemResults"
            sqlQuery.ExecuteNonQuery()
        End If

        Dim qbItemSalesTaxGroupQuery As IItemSalesTaxGroupQuery = Nothing
        Dim itemGroupListID As String
        Dim itemGroupIsActive As String
        Dim itemGroupTimeCreated As String
        Dim itemGroupTimeModified As String
        Dim itemGroupQBEditSequence As String
        Dim itemGroupName As String
        Dim itemGroupDescription As String
        Dim custfieldName As String
        Dim custfieldValue As String
        Dim itemSalesTaxRefListID As String
        Dim itemSalesTaxRefFullName As String
        Dim msgSetResponse As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim resp As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim itemSalesTaxGroupRetList As IItemSalesTaxGroupRetList = Nothing
        Dim itemSalesTaxGroupRet As IItemSalesTaxGroupRet = Nothing
        Dim index As Integer = 0
        Dim count As Integer = 0
        ' With roeContinue, QuickBooks still processes later requests after an error; this set
        ' holds only the one query.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        qbItemSalesTaxGroupQuery = msgSetRq.AppendItemSalesTaxGroupQueryRq
        ' asAll returns inactive groups as well as active ones.
        qbItemSalesTaxGroupQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)
        If IncludeCustomItems = True Then
            ' Owner ID "0" asks QuickBooks to include the public custom fields (DataExtRet
            ' entries) with each group.
            qbItemSalesTaxGroupQuery.OwnerIDList.Add("0")
        End If
        Dim dsExportData As New DataSet
        dsExportData.Tables.Add("temp")
        dsExportData.Tables.Add("tempLI")
        Dim dtrow As DataRow = Nothing
        Dim dtrowLI As DataRow = Nothing
        sqlReader.Close()
        ' The in-memory column names match the SQL column names, so the INSERT later can use
        ' DataColumn names directly. Every Fields row is included here, even ones dropped at the
        ' end.
        sqlQuery.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        sqlReader = sqlQuery.ExecuteReader
        While sqlReader.Read
            dsExportData.Tables("temp").Columns.Add(sqlReader(0).ToString)
        End While
        If IncludeLineItems = True Then
            sqlReader.Close()
            sqlQuery.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            sqlReader = sqlQuery.ExecuteReader
            While sqlReader.Read
                dsExportData.Tables("tempLI").Columns.Add(sqlReader(0).ToString)
            End While
        End If
        itemGroupListID = Nothing
        itemGroupIsActive = Nothing
        itemGroupTimeCreated = Nothing
        itemGroupTimeModified = Nothing
        itemGroupName = Nothing
        itemGroupDescription = Nothing
        itemSalesTaxRefListID = Nothing
        itemSalesTaxRefFullName = Nothing
        custfieldName = Nothing
        custfieldValue = Nothing
        ' The request is sent synchronously, and the worker thread blocks until QuickBooks
        ' answers.
        msgSetResponse = SessMgr.DoRequests(msgSetRq)
        responseList = msgSetResponse.ResponseList
        ' Index 0 is the response to the single query appended above.
        resp = responseList.GetAt(0)
        ' An error status ends the run with the status message from Quickbooks. Any other non-zero
        ' status skips reading the groups entirely. The finalize block below still runs with empty
        ' tables and reports completion.
        If resp.StatusCode = 0 Then
            responseType = resp.Type
            Select Case responseType.GetValue
                Case ENResponseType.rtItemSalesTaxGroupQueryRs
                    itemSalesTaxGroupRetList = resp.Detail
                    ' count holds the last index, not the total; for example, 5 groups give count
                    ' = 4 and the loop runs 0 to 4.
                    count = itemSalesTaxGroupRetList.Count - 1
                    If count + 1 > 0 Then
                        Dim calcVar As Double = Nothing
                        Dim statusVar As String = ""
                        For index = 0 To count
                            ' Cancellation is checked once per record. After it is requested, the
                            ' remaining iterations only set IsSyncCancelled.
                            If worker.CancellationPending = False Then
                                ' For example, with count = 4 and index = 2 this gives 50, and the
                                ' last record gives 100. With a single group, count is 0 and the
                                ' Double division gives NaN, which is why the progress report
                                ' below is guarded by count > 0.
                                calcVar = (index / count) * 100
                                statusVar = "Status: Exporting record # " & (index + 1).ToString & " of " & (count + 1).ToString

                                ' Fields are reset per record so a value missing from one group
                                ' does not carry over from the previous group.
                                itemGroupListID = ""
                                itemGroupIsActive = ""
                                itemGroupTimeCreated = ""
                                itemGroupTimeModified = ""
                                itemGroupName = ""
                                itemGroupDescription = ""

                                itemSalesTaxGroupRet = itemSalesTaxGroupRetList.GetAt(index)

                                ' GET MAIN FIELDS 
                                If itemSalesTaxGroupRet.ListID IsNot Nothing Then
                                    ' Each optional element is Nothing when QuickBooks omits it,
                                    ' and the field then stays an empty string.
                                    itemGroupListID = itemSalesTaxGroupRet.ListID.GetValue
                                End If
                                If itemSalesTaxGroupRet.IsActive IsNot Nothing Then
                                    itemGroupIsActive = itemSalesTaxGroupRet.IsActive.GetValue
                                End If
                                If itemSalesTaxGroupRet.TimeCreated IsNot Nothing Then
                                    ' The Boolean and DateTime values are converted to strings
                                    ' implicitly when they are assigned.
                                    itemGroupTimeCreated = itemSalesTaxGroupRet.TimeCreated.GetValue
                                End If
                                If itemSalesTaxGroupRet.TimeModified IsNot Nothing Then
                                    itemGroupTimeModified = itemSalesTaxGroupRet.TimeModified.GetValue
                                End If
                                If itemSalesTaxGroupRet.Name IsNot Nothing Then
                                    itemGroupName = itemSalesTaxGroupRet.Name.GetValue
                                End If
                                If itemSalesTaxGroupRet.ItemDesc IsNot Nothing Then
                                    itemGroupDescription = itemSalesTaxGroupRet.ItemDesc.GetValue
                                End If
                                ' Setting these columns by name requires Fields rows with exactly
                                ' these names for this type; otherwise the DataRow indexer throws.
                                dtrow = dsExportData.Tables("temp").NewRow
                                dtrow("QuickbooksID") = itemGroupListID
                                dtrow("IsActive") = itemGroupIsActive
                                dtrow("DateCreated") = itemGroupTimeCreated
                                dtrow("LastModified") = itemGroupTimeModified
                                dtrow("Name") = itemGroupName
                                dtrow("Description") = itemGroupDescription

                                ' GET Custom Fields
                                If IncludeCustomItems = True Then
                                    If itemSalesTaxGroupRet.DataExtRetList IsNot Nothing Then
                                        ' \W turns every non-word character into an underscore,
                                        ' then CSTM_ is prefixed; for example, "Tax Region #"
                                        ' becomes "CSTM_Tax_Region__".
                                        Dim rgx As New System.Text.RegularExpressions.Regex("\W", RegexOptions.IgnoreCase)
                                        Dim custfieldindex As Integer = 0
                                        For custfieldindex = 0 To itemSalesTaxGroupRet.DataExtRetList.Count - 1
                                            custfieldName = ""
                                            custfieldValue = ""
                                            Dim DataExtRet As IDataExtRet = itemSalesTaxGroupRet.DataExtRetList.GetAt(custfieldindex)
                                            ' Process the data ext row data ...
                                            If DataExtRet.DataExtName IsNot Nothing Then
                                                custfieldName = DataExtRet.DataExtName.GetValue
                                                custfieldName = rgx.Replace(custfieldName, "_")
                                                custfieldName = "CSTM_" & custfieldName
                                            End If
                                            If DataExtRet.DataExtValue IsNot Nothing Then
                                                ' An element that is present but empty gives an
                                                ' empty string rather than calling GetValue.
                                                If DataExtRet.DataExtValue.IsEmpty = True Then
                                                    custfieldValue = ""
                                                Else
                                                    custfieldValue = DataExtRet.DataExtValue.GetValue
                                                End If
                                            End If
                                            ' The first time a custom field name appears, it is
                                            ' added both to ExportResults as nvarchar(250) and to
                                            ' the in-memory table. Rows buffered earlier hold
                                            ' DBNull in that column.
                                            If custfieldName IsNot Nothing AndAlso custfieldName <> "" Then
                                                If dsExportData.Tables("temp").Columns.Contains(custfieldName) = False Then
                                                    sqlQuery.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & custfieldName & " nvarchar(250)"
                                                    sqlQuery.ExecuteNonQuery()
                                                    dsExportData.Tables("temp").Columns.Add(custfieldName)
                                                    dtrow.Item(custfieldName) = custfieldValue
                                                Else
                                                    dtrow.Item(custfieldName) = custfieldValue
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                ' The row is added only after its custom fields are set, so each
                                ' buffered row is complete.
                                dsExportData.Tables("temp").Rows.Add(dtrow)

                                If IncludeLineItems = True Then
                                    ' Each tax item reference becomes one line item row.
                                    ' ParentQBID takes the group's own ListID, which matches that
                                    ' group's QuickbooksID in ExportResults.
                                    If itemSalesTaxGroupRet.ItemSalesTaxRefList IsNot Nothing Then
                                        Dim idx As Integer = 0
                                        For idx = 0 To itemSalesTaxGroupRet.ItemSalesTaxRefList.Count - 1
                                            Dim itemSalesTaxRef As IQBBaseRef = itemSalesTaxGroupRet.ItemSalesTaxRefList.GetAt(idx)
                                            itemSalesTaxRefListID = ""
                                            itemSalesTaxRefFullName = ""
                                            If itemSalesTaxGroupRet.ListID IsNot Nothing Then
                                                itemSalesTaxRefListID = itemSalesTaxGroupRet.ListID.GetValue
                                            End If
                                            If itemSalesTaxRef.FullName IsNot Nothing Then
                                                itemSalesTaxRefFullName = itemSalesTaxRef.FullName.GetValue
                                            End If
                                            dtrowLI = dsExportData.Tables("tempLI").NewRow
                                            dtrowLI("ParentQBID") = itemSalesTaxRefListID
                                            dtrowLI("SalesTaxItem") = itemSalesTaxRefFullName
                                            dsExportData.Tables("tempLI").Rows.Add(dtrowLI)
                                        Next
                                    End If
                                End If
                                ' Progress is skipped when there is only one group, where calcVar
                                ' is NaN. Otherwise calcVar is converted to Integer when it is
                                ' passed.
                                If count > 0 Then
                                    worker.ReportProgress(calcVar, statusVar)
                                End If
                            Else
                                IsSyncCancelled = True
                            End If
                        Next
                    End If

            End Select
        ElseIf resp.StatusSeverity = "Error" Then
            Throw New Exception(resp.StatusMessage)
        End If

        ' The tables are written only if the run was not cancelled. A cancelled run leaves both
        ' tables empty, with their rebuilt columns.
        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")
            qbItemSalesTaxGroupQuery = Nothing
            msgSetResponse = Nothing
            responseList = Nothing
            resp = Nothing
            responseType = Nothing
            itemSalesTaxGroupRetList = Nothing
            itemSalesTaxGroupRet = Nothing

            ' colInd and colIndLI are the last column indexes used by the cleanup loops.
            Dim colInd As Integer = dsExportData.Tables("temp").Columns.Count - 1
            Dim rwInd As Integer = dsExportData.Tables("temp").Rows.Count
            Dim colIndLI As Integer = dsExportData.Tables("tempLI").Columns.Count - 1
            Dim rwIndLI As Integer = dsExportData.Tables("tempLI").Rows.Count
            Dim rgx As New System.Text.RegularExpressions.Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Each non-null value has control characters turned into ";", then commas, apostrophes
            ' and pipes removed; for example, "A,B'C|D" plus a newline and "E" becomes "ABCD;E".
            ' Removing apostrophes keeps each value from ending its quoted literal early in the
            ' INSERT text below.
            For Each row As DataRow In dsExportData.Tables("temp").Rows
                Dim i As Integer = 0
                For i = 0 To colInd
                    If row(i) IsNot DBNull.Value Then
                        row(i) = rgx.Replace(row(i), ";")
                        row(i) = Replace(row(i).ToString, ",", "", 1, -1, CompareMethod.Binary)
                        row(i) = Replace(row(i).ToString, "'", "", 1, -1, CompareMethod.Binary)
                        row(i) = Replace(row(i).ToString, "|", "", 1, -1, CompareMethod.Binary)
                    End If
                Next
            Next
            If IncludeLineItems = True Then
                For Each row As DataRow In dsExportData.Tables("tempLI").Rows
                    Dim i As Integer = 0
                    For i = 0 To colIndLI
                        If row(i) IsNot DBNull.Value Then
                            row(i) = rgx.Replace(row(i), ";")
                            row(i) = Replace(row(i).ToString, ",", "", 1, -1, CompareMethod.Binary)
                            row(i) = Replace(row(i).ToString, "'", "", 1, -1, CompareMethod.Binary)
                            row(i) = Replace(row(i).ToString, "|", "", 1, -1, CompareMethod.Binary)
                        End If
                    Next
                Next
            End If
            Dim stringQuery As String = ""
            Dim sq As New StringBuilder
            ' Builds the column list for the INSERT, such as "QuickbooksID,IsActive,Name", with
            ' the trailing comma trimmed.
            For Each column As DataColumn In dsExportData.Tables("temp").Columns
                sq.Append(column.ColumnName.ToString & ",")
            Next
            stringQuery = sq.ToString.TrimEnd(",")
            For Each row As DataRow In dsExportData.Tables("temp").Rows
                Dim stringValues As String = ""
                Dim sv As New StringBuilder
                For Each column As DataColumn In dsExportData.Tables("temp").Columns
                    ' Each value is wrapped in single quotes. DBNull converts to an empty string,
                    ' so a custom column a row lacks is inserted as ''.
                    sv.Append("'" & row(column.ColumnName).ToString & "',")
                Next
                stringValues = sv.ToString.TrimEnd(",")
                ' Rows are inserted one statement at a time, in the same column order as
                ' stringQuery.
                sqlQuery.CommandText = "INSERT INTO ExportResults (" & stringQuery & ") VALUES (" & stringValues & ")"
                sqlQuery.ExecuteNonQuery()
            Next
            If IncludeLineItems = True Then
                Dim LIstringQuery As String = ""
                Dim LIsq As New StringBuilder
                For Each column As DataColumn In dsExportData.Tables("tempLI").Columns
                    LIsq.Append(column.ColumnName.ToString & ",")
                Next
                LIstringQuery = LIsq.ToString.TrimEnd(",")
                ' Line item rows are written the same way into LineItemResults.
                For Each row As DataRow In dsExportData.Tables("tempLI").Rows
                    Dim LIstringValues As String = ""
                    Dim LIsv As New StringBuilder
                    For Each column As DataColumn In dsExportData.Tables("tempLI").Columns
                        LIsv.Append("'" & row(column.ColumnName).ToString & "',")
                    Next
                    LIstringValues = LIsv.ToString.TrimEnd(",")
                    sqlQuery.CommandText = "INSERT INTO LineItemResults (" & LIstringQuery & ") VALUES (" & LIstringValues & ")"
                    sqlQuery.ExecuteNonQuery()
                Next
            End If
            sqlReader.Close()
            ' Columns whose Fields rows have IsIncluded 'False' are dropped after the insert.
            ' CSTM_ custom columns have no Fields row, so they always remain.
            sqlQuery.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            sqlReader = sqlQuery.ExecuteReader
            While sqlReader.Read
                If sqlReader(0) IsNot DBNull.Value Then
                    sqlQuery.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & sqlReader(0).ToString
                    sqlQuery.ExecuteNonQuery()
                End If
            End While
            ' Disconnecting itself happens later in DisposeBW, called from OnWorkComplete.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' A cancelled run reports 0 percent; OnWorkComplete then calls Start.ExportCancelled.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' Only the command, reader and DataSet are released here; thread_conn stays open until
        ' DisposeBW closes it.
        sqlQuery.Dispose()
        sqlReader.Dispose()
        dsExportData.Tables.Clear()
        dsExportData.Dispose()
    End Sub

End Module
