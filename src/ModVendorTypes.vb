Option Explicit On

Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions


Module ModVendorTypes

    ''' <summary>
    ''' The signature matches ChangeProgressBar so it can be passed to Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private worker As System.ComponentModel.BackgroundWorker  'The Background Worker
    Dim isInitializing As Boolean = False 'To track initialization. Initialization occurs in the UI thread.
    Dim isQBConFailure As Boolean = False 'To track failure to establish connection. Happens in UI thread.
    Dim isSQLConFailure As Boolean = False 'To track SQLDB connection failure. Happened in UI thread.
    Dim IsSyncFailure As Boolean = False 'To track if/when others interrupt Sync
    Dim IsSyncSuccess As Boolean = False 'No interruption
    Dim IsSyncCancelled As Boolean = False 'Track User Abort
    ''' <summary>
    ''' This single connection is shared by every command in OnWork for the whole export.
    ''' </summary>
    Private thread_conn As New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    Dim conFailMsg As String = Nothing
    Dim StartDate As System.DateTime
    Dim EndDate As System.DateTime
    Dim FieldType As String = "Vendor Types"


    'Boiler Plate SDK Code starts here:
    Dim rgxPattern As String = "[\n\r\t\v]"

    Dim msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' This session manager lives as long as the module. A session is begun in InitializeBW and
    ''' ended in DisposeBW.
    ''' </summary>
    Dim SessMgr As QBSessionManager = New QBSessionManager
    'Boiler Plate SDK Code ends here.

    Public Sub InitializeBW()

        'Initialize Control Variables
        isInitializing = True
        ' Module state survives between exports, so every flag is reset before each run.
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        'Include Custom Items?

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        Dim QBAppName As String
        Dim QBImplementation As Short
        Dim ConFile As String = ""


        'Attempt Connection with Quickbooks.

        'Boiler Plate SDK Code starts here:
        QBAppName = My.Settings.QBAppName
        Dim QBMinorVers As String = My.Settings.QBRelease
        QBImplementation = CShort(My.Settings.QBImplementation)

        Try

            ' The request set must exist before the session opens. Any failure in these three
            ' calls marks the QuickBooks connection as failed and saves QBConOK as False.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBMinorVers, QBImplementation, 0)

            SessMgr.OpenConnection(ConFile, QBAppName.ToString)
            SessMgr.BeginSession(ConFile, ENOpenMode.omDontCare)

        Catch Exc As Exception
            conFailMsg = Exc.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may never have begun, so ending it can throw. Its errors are ignored,
            ' and the first message kept in conFailMsg is what gets shown.
            Try
                SessMgr.EndSession()
            Catch errLCV As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch errLCV As Exception
            End Try
        End Try
        'Boiler Plate SDK Code ends here.

        'Attempt SQL Opening
        If isQBConFailure = False Then
            ' The database is opened only when QuickBooks connected, so conFailMsg always holds
            ' the first failure.
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If


        'Handle Failures

        If isQBConFailure = True Then
            'Fail Initial Connection with Quickbooks.
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            'Fail Initial Database Connection.
            isInitializing = False
            Try
                SessMgr.EndSession()
            Catch errLCV As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch errLCV As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The worker is created only when both connections are open. On failure,
        ' Start.ExportCancelled has already been called above.
        If isQBConFailure = False And isSQLConFailure = False Then

            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' The flag is cleared before the worker starts, so AbortBW can cancel from this point
            ' on.
            isInitializing = False

            worker.RunWorkerAsync()

        End If


    End Sub

    'New Dispose logic.
    Private Sub DisposeBW()

        Try
            thread_conn.Close()
            worker.Dispose()  'Dispose of the worker.
            msgSetRq.ClearRequests()

            'Boiler Plate SDK Code starts here:
            SessMgr.EndSession()
            SessMgr.CloseConnection()
            'Boiler Plate SDK Code ends here.

        Catch ex As Exception
            'Ignore disposal errors. Moving on.
        End Try

    End Sub

    Public Sub AbortBW()

        ' During initialization the worker for this run has not been created yet, so there is
        ' nothing to cancel.
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If

    End Sub

    ''' <summary>
    ''' Connections and the session are released first in both branches. After an error the
    ''' message is shown and ExportCancelled is called.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        If e.Error IsNot Nothing Then
            'Dispose of objects if there was an error
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            'Dispose of objects if there was no error
            DisposeBW()
            If IsSyncCancelled = False Then
                'Run this if the export completed WITHOUT intervention
                Start.ExportComplete()
            End If

            If IsSyncCancelled = True Then
                'Run if the export was cancelled by the user.
                Start.ExportCancelled()
            End If

        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        ' Invoke runs ChangeProgressBar on Start's thread. e.UserState is passed as curStat, so
        ' every ReportProgress call must supply a String.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})

    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        ' Values stay within 0 to 100, matching the percentages reported by OnWork.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub


    ''' <summary>
    ''' This runs on the worker thread and uses thread_conn, which InitializeBW opened. The
    ''' connection is closed later by DisposeBW, not here.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Set up Initial ExportResults Schema. Drop/Recreate All Columns for this Export.

        Dim InToSQl As New SqlCeCommand
        InToSQl.Connection = thread_conn

        InToSQl.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'" 'Get All column names.
        Dim DB_reader As SqlCeDataReader = InToSQl.ExecuteReader()

        ' Every column except RowID is dropped, so the table is rebuilt from Fields on each run.
        While DB_reader.Read() = True
            If Not ((IsDBNull(DB_reader(0))) OrElse (DB_reader(0).ToString = "RowID")) Then
                InToSQl.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & DB_reader(0).ToString
                InToSQl.ExecuteNonQuery()
            End If
        End While
        DB_reader.Close()


        ' SQLType is appended as written after the column name, so it must be a valid SQL Server
        ' Compact column type.
        InToSQl.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'" 'Get SQLType and Field Names to add to new ExportResults Table. 
        DB_reader = InToSQl.ExecuteReader()
        While DB_reader.Read() = True
            If Not IsDBNull(DB_reader(0)) Then
                InToSQl.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & DB_reader(0).ToString & " " & DB_reader(1).ToString
                InToSQl.ExecuteNonQuery()
            End If
        End While
        DB_reader.Close()

        ' The delete runs after the rebuild, so no rows from an earlier run reach this export.
        InToSQl.CommandText = "DELETE From ExportResults" 'If older data has not been cleared from the Results Table, do it now.
        InToSQl.ExecuteNonQuery()

        'If Line Item reporting, configure it here.

        If IncludeLineItems = True Then

            InToSQl.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'" 'Get All Column names.
            DB_reader = InToSQl.ExecuteReader()

            While DB_reader.Read() = True
                If Not ((IsDBNull(DB_reader(0))) OrElse (DB_reader(0).ToString = "RowID")) Then
                    InToSQl.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & DB_reader(0).ToString
                    InToSQl.ExecuteNonQuery()
                End If
            End While
            DB_reader.Close()

            ' LineItemFields keys on RecordType where Fields uses FieldType.
            InToSQl.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'" 'Get SQLType and Field Names to add to new LineItemResults Table. 
            DB_reader = InToSQl.ExecuteReader()

            While DB_reader.Read() = True
                If Not IsDBNull(DB_reader(0)) Then
                    InToSQl.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & DB_reader(0).ToString & " " & DB_reader(1).ToString
                    InToSQl.ExecuteNonQuery()
                End If
            End While
            DB_reader.Close()

            InToSQl.CommandText = "DELETE From LineItemResults" 'If older data has not been cleared from the Results Table, do it now.
            InToSQl.ExecuteNonQuery()

        End If

        'Set up Variables and Query Filters
        'Initialize Request Variables
        Dim rqVendorTypeQuery As IVendorTypeQuery = Nothing
        Dim rsVendorTypeRet As IVendorTypeRet
        Dim rsVendorTypeRetList As IVendorTypeRetList = Nothing
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim icount As Integer = 0

        Dim ListID As String
        Dim TimeCreated As String
        Dim TimeModified As String
        Dim IsActive As String
        Dim ShortName As String
        Dim LongName As String
        Dim ParentName As String
        Dim Sublevel As String


        'Set Up QB Query Filters

        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        rqVendorTypeQuery = msgSetRq.AppendVendorTypeQueryRq

        'Set ListQueryFilter
        rqVendorTypeQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        Dim records As DataSet
        records = New DataSet
        records.Tables.Add("temp")
        records.Tables.Add("tempLI") 'Extra Table for Line Items Export.
        Dim InfoRow As DataRow = Nothing
        Dim LI_InfoRow As DataRow = Nothing

        'Dynamically get list of columns from Fields Table
        InToSQl.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        DB_reader = InToSQl.ExecuteReader()
        While DB_reader.Read() = True

            ' These column names come from Fields in table order. The row is later filled by the
            ' fixed names QuickbooksID, IsActive, DateCreated, LastModified, ShortName, LongName,
            ' ParentName and Sublevel, so Fields must hold each of them for this type. Otherwise
            ' the DataRow indexer throws and the worker ends with an error.
            records.Tables("temp").Columns.Add(DB_reader(0).ToString)

        End While
        DB_reader.Close()

        'Dynamically get list of columns from LI Fields Table if LI Reporting is On
        If IncludeLineItems = True Then

            InToSQl.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            DB_reader = InToSQl.ExecuteReader()
            While DB_reader.Read() = True

                records.Tables("tempLI").Columns.Add(DB_reader(0).ToString)

            End While
            DB_reader.Close()

        End If

        ListID = Nothing
        IsActive = Nothing
        TimeCreated = Nothing
        TimeModified = Nothing
        ShortName = Nothing
        LongName = Nothing
        ParentName = Nothing
        Sublevel = Nothing

        msgSetRs = SessMgr.DoRequests(msgSetRq)

        responseList = msgSetRs.ResponseList
        ' Only one request was appended, so the first response is the vendor type query.
        response = responseList.GetAt(0)

        ' An error status ends the run with its message. Any other nonzero status skips the fetch,
        ' but the flow still goes on to finalize. ExportResults is left with the rebuilt columns and
        ' no rows.
        If response.StatusCode = 0 Then

            ' responseType is a unique identifier for the kind of response we requested 
            ' For this response, the unique id is an IResponseType with the value 
            ' rtVendorTypeQueryRs 
            responseType = response.Type

            If responseType.GetValue = ENResponseType.rtVendorTypeQueryRs Then

                rsVendorTypeRetList = response.Detail

                Dim i As Integer = 0

                'Look for Records in our QB Response List
                Dim RecordCount As Integer = rsVendorTypeRetList.Count - 1

                If RecordCount + 1 > 0 Then

                    Dim percentage As Double = 0
                    Dim currMessage As String = ""

                    For i = 0 To RecordCount

                        'Check to see if user aborted sync.
                        If worker.CancellationPending = False Then

                            ' i over the last index gives an even spread. For 5 records
                            ' RecordCount is 4, so i = 2 gives 50 and the last record gives 100.
                            ' With one record this is 0/0, which is NaN.
                            percentage = 100 * ((CDbl(i)) / (CDbl(RecordCount)))
                            currMessage = "Status: Exporting record # " & (i + 1).ToString & " of " & (RecordCount + 1).ToString

                            'Initialize Response Variables prior to each iteration. This ensures no changes carry over between records when something is left Nothing on one iteration.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            ShortName = ""
                            LongName = ""
                            ParentName = ""
                            Sublevel = ""

                            rsVendorTypeRet = rsVendorTypeRetList.GetAt(i)

                            'Get available records one at a time. This builds from the outer to the inner elements of each GET query that was available.
                            If Not rsVendorTypeRet.ListID Is Nothing Then
                                ListID = rsVendorTypeRet.ListID.GetValue
                            End If

                            If Not rsVendorTypeRet.IsActive Is Nothing Then
                                ' IsActive is Boolean and is stored through implicit conversion,
                                ' giving "True" or "False". TimeCreated, TimeModified and Sublevel
                                ' are also converted to text here.
                                IsActive = rsVendorTypeRet.IsActive.GetValue
                            End If

                            If Not rsVendorTypeRet.TimeCreated Is Nothing Then
                                TimeCreated = rsVendorTypeRet.TimeCreated.GetValue
                            End If

                            If Not rsVendorTypeRet.TimeModified Is Nothing Then
                                TimeModified = rsVendorTypeRet.TimeModified.GetValue
                            End If

                            If Not rsVendorTypeRet.Name Is Nothing Then
                                ShortName = rsVendorTypeRet.Name.GetValue
                            End If

                            If Not rsVendorTypeRet.FullName Is Nothing Then
                                LongName = rsVendorTypeRet.FullName.GetValue
                            End If

                            ' Top-level types have no ParentRef, so ParentName stays empty for
                            ' them.
                            If Not rsVendorTypeRet.ParentRef Is Nothing Then
                                If Not rsVendorTypeRet.ParentRef.FullName Is Nothing Then
                                    ParentName = rsVendorTypeRet.ParentRef.FullName.GetValue
                                End If
                            End If

                            If Not rsVendorTypeRet.Sublevel Is Nothing Then
                                Sublevel = rsVendorTypeRet.Sublevel.GetValue
                            End If

                            'Create new row in our Records Table to save this entry as USD format.
                            InfoRow = records.Tables("temp").NewRow

                            'Fill the row with the values we received from Quickbooks
                            InfoRow("QuickbooksID") = ListID
                            InfoRow("IsActive") = IsActive
                            InfoRow("DateCreated") = TimeCreated
                            InfoRow("LastModified") = TimeModified
                            InfoRow("ShortName") = ShortName
                            InfoRow("LongName") = LongName
                            InfoRow("ParentName") = ParentName
                            InfoRow("Sublevel") = Sublevel


                            'End of dynamically grabbed info table

                            'Add the row to our Records Table
                            records.Tables("temp").Rows.Add(InfoRow)

                            ' Skipping the report when there is a single record keeps CInt from
                            ' being handed the NaN percentage.
                            If RecordCount > 0 Then
                                worker.ReportProgress(CInt(percentage), currMessage)
                            End If

                        Else
                            'Flag the sync as cancelled if the User aborts.
                            IsSyncCancelled = True

                        End If

                    Next

                End If


            End If

        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        'Update ProgressBar to 100% now that the sync is complete.
        If IsSyncCancelled = False Then

            ' 100 is reported before the inserts begin, so the bar stays full while rows are
            ' written.
            worker.ReportProgress(100, "Status: Finalizing ...")
            rqVendorTypeQuery = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            rsVendorTypeRetList = Nothing
            rsVendorTypeRet = Nothing

            'Now, go to SQL and insert all of these records into our SQL Table

            'Build SQL string to insert new row
            Dim ColCount As Integer = records.Tables("temp").Columns.Count - 1
            Dim RowCount As Integer = records.Tables("temp").Rows.Count
            Dim LI_ColCount As Integer = records.Tables("tempLI").Columns.Count - 1
            Dim LI_RowCount As Integer = records.Tables("tempLI").Rows.Count


            'Set up RegEx to remove unwanted chars...
            Dim myRegEx As New System.Text.RegularExpressions.Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each Record As DataRow In records.Tables("temp").Rows

                Dim y As Integer = 0 'Added just in case. Hmm. Was this not needed, or am I missing something? Testing needed.

                For y = 0 To ColCount
                    If Not IsDBNull(Record(y)) Then
                        ' Control characters become ";", then commas, single quotes and pipes are
                        ' removed. For example, "A,B'C" followed by a tab and "D" ends as "ABC;D".
                        Record(y) = myRegEx.Replace(Record(y), ";")

                        Record(y) = Replace(Record(y).ToString, ",", "")
                        Record(y) = Replace(Record(y).ToString, "'", "") 'Remove quote for SQL Insertion as we are qualifying strings with the same marks.
                        Record(y) = Replace(Record(y).ToString, "|", "") 'Remove Pipe characters for future Filtering buggies.
                    End If
                Next

            Next

            If IncludeLineItems = True Then
                For Each Record As DataRow In records.Tables("tempLI").Rows

                    Dim y As Integer = 0 'Added just in case. Hmm. Was this not needed, or am I missing something? Testing needed.

                    For y = 0 To LI_ColCount
                        If Not IsDBNull(Record(y)) Then
                            Record(y) = myRegEx.Replace(Record(y), ";")

                            Record(y) = Replace(Record(y).ToString, ",", "")
                            Record(y) = Replace(Record(y).ToString, "'", "") 'Remove quote for SQL Insertion as we are qualifying strings with the same marks.
                            Record(y) = Replace(Record(y).ToString, "|", "") 'Remove Pipe characters for future Filtering buggies.
                        End If
                    Next

                Next
            End If

            Dim ColNames As String = ""
            Dim sbColNames As New System.Text.StringBuilder

            For Each col As DataColumn In records.Tables("temp").Columns
                sbColNames.Append(col.ColumnName.ToString & ",")
            Next
            ' The trailing comma is trimmed, giving for example
            ' "QuickbooksID,IsActive,DateCreated".
            ColNames = sbColNames.ToString.TrimEnd(New Char() {CChar(",")})

            For Each SQLRow As DataRow In records.Tables("temp").Rows

                Dim Values As String = ""
                Dim sbValues As New System.Text.StringBuilder
                For Each col As DataColumn In records.Tables("temp").Columns
                    ' Every value goes in as a quoted string literal, whatever its SQLType. Each
                    ' type defined in Fields must therefore accept the text form of the stored
                    ' value, or the insert throws.
                    sbValues.Append("'" & SQLRow(col.ColumnName).ToString & "',")
                Next

                Values = sbValues.ToString.TrimEnd(New Char() {CChar(",")})

                InToSQl.CommandText = "INSERT INTO ExportResults (" & ColNames & ") VALUES (" & Values & ")"
                InToSQl.ExecuteNonQuery()

            Next

            'Handle Line Items Here:

            If IncludeLineItems = True Then

                Dim liColNames As String = ""
                Dim sbLIColNames As New System.Text.StringBuilder

                For Each col As DataColumn In records.Tables("tempLI").Columns
                    sbLIColNames.Append(col.ColumnName.ToString & ",")
                Next

                liColNames = sbLIColNames.ToString.TrimEnd(New Char() {CChar(",")})

                For Each SQLRow As DataRow In records.Tables("tempLI").Rows

                    Dim liValues As String = ""
                    Dim sbLIValues As New System.Text.StringBuilder

                    For Each col As DataColumn In records.Tables("tempLI").Columns

                        sbLIValues.Append("'" & SQLRow(col.ColumnName).ToString & "',")

                    Next

                    liValues = sbLIValues.ToString.TrimEnd(New Char() {CChar(",")})
                    InToSQl.CommandText = "INSERT INTO LineItemResults (" & liColNames & ") VALUES (" & liValues & ")"
                    InToSQl.ExecuteNonQuery()

                Next

            End If

            'End of Line Items Export Processing.


            'Drop any excluded columns before export completes

            InToSQl.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'" 'Get Field Names of excluded columns to drop from the ExportResults Table. 
            DB_reader = InToSQl.ExecuteReader()
            While DB_reader.Read() = True
                If Not IsDBNull(DB_reader(0)) Then
                    InToSQl.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & DB_reader(0).ToString
                    InToSQl.ExecuteNonQuery()
                End If
            End While


            'All done, dispose.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        InToSQl.Dispose()
        DB_reader.Dispose()
        records.Tables.Clear()
        records.Dispose()

    End Sub


End Module
