' Exports every payment method from an accounting company file, read through a QBFC session, into
' the ExportResults table of a local SQL Server Compact data file. A Start form calls
' InitializeBW, which opens the QBFC session and the database connection. If both succeed, it
' starts a BackgroundWorker whose OnWork rebuilds the result tables from the Fields configuration,
' queries the payment methods, cleans and inserts them, and reports progress back to the form.
' OnWorkComplete tears everything down through DisposeBW and tells the form whether the export
' completed or was cancelled. All state lives in module-level fields, which every run reuses and
' resets.
Imports System
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Data
Imports Interop.QBFC10
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO

Module ModPaymentMethods
    ''' <summary>
    ''' One session manager is shared by every run. InitializeBW opens it, and DisposeBW or the
    ''' failure paths close it again.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' InitializeBW recreates this for each run, so OnWork appends exactly one query to a fresh
    ''' request set.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    Private conFailMsg As String = Nothing
    ''' <summary>
    ''' While true, AbortBW ignores cancel requests, because the worker for this run does not exist
    ''' yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private worker As BackgroundWorker
    ''' <summary>
    ''' The connection object is reused across runs: DisposeBW only closes it, and the next
    ''' InitializeBW reopens it.
    ''' </summary>
    Private thread_conn As SqlCeConnection = New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    Private StartDate As DateTime = Nothing
    Private EndDate As DateTime = Nothing
    ''' <summary>
    ''' Selects which rows of Fields and LineItemFields describe the columns for this export.
    ''' </summary>
    Private FieldType As String = "Payment Methods"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab characters, which the cleanup step
    ''' replaces with semicolons.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"

    Public Sub InitializeBW()
        Dim conSpec As String = ""
        Dim ReturnValue() As String
        Dim qbAppName As String
        Dim qbRelease As String
        Dim qbImplement As Short

        ' Every flag is reset here, so no result from a previous run can leak into this one.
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

        qbAppName = My.Settings.QBAppName
        qbRelease = My.Settings.QBRelease
        qbImplement = CShort(My.Settings.QBImplementation)

        Try
            ' The release and implementation settings must form a valid QBFC request version.
            ' Otherwise CreateMsgSetRequest throws, and the run ends through the
            ' connection-failure path below.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbRelease, qbImplement, 0)
            SessMgr.OpenConnection("", qbAppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch rbEx As Exception
            conFailMsg = rbEx.Message.ToString
            isQBConFailure = True
            ' Saving the settings here marks the connection as broken, even after the form has
            ' been closed.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each sit in their own Try, so CloseConnection still
            ' runs when there was no session to end.
            Try
                SessMgr.EndSession()
            Catch xEx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch xEx As Exception

            End Try
        End Try

        ' The database is opened only after the QBFC session succeeds, so at most one failure
        ' message is shown.
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch sqEx As Exception
                conFailMsg = sqEx.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure Then
            isInitializing = False
            ' The QBFC session is already open at this point and has to be closed here, because no
            ' worker will be created to run DisposeBW.
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch xEx As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If Not isQBConFailure And Not isSQLConFailure Then
            worker = New BackgroundWorker()
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, New DoWorkEventHandler(AddressOf OnWork)
            AddHandler worker.ProgressChanged, New ProgressChangedEventHandler(AddressOf OnProgressChanged)
            AddHandler worker.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf OnWorkComplete)
            ' The flag is cleared before RunWorkerAsync, so a cancel request that arrives once the
            ' worker exists reaches CancelAsync.
            isInitializing = False
            worker.RunWorkerAsync()
        End If
    End Sub

    Private Sub DisposeBW()
        ' All steps share one Try, so an exception in any step skips the steps after it.
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch
        End Try
    End Sub

    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        Else
            ' CancelAsync only sets CancellationPending. OnWork checks that flag once per record.
            worker.CancelAsync()
        End If
    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' An exception thrown inside OnWork, such as an error status from the request, arrives
        ' here as e.Error. Resources are released before the message box is shown.
        If e.Error IsNot Nothing Then
            DisposeBW()
            System.Windows.Forms.MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
            Exit Sub
        Else
            DisposeBW()
            ' After a normal finish, IsSyncCancelled decides which form callback runs. OnWork set
            ' it if any record saw a pending cancel.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the form's thread. Percentages must stay within the
        ' progress bar's range, and OnWork only reports values from 0 to 100.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        'Define all objects used to connect to QB
        Dim qbConGE As Boolean = True
        Dim CMD_GE As SqlCeCommand = New SqlCeCommand
        CMD_GE.Connection = thread_conn
        Dim rs As IPaymentMethodRetList = Nothing
        Dim ResponseSet As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim paymentMethod As IPaymentMethodRet = Nothing
        Dim TableCounter As Integer = 0
        Dim TableCount As Integer = 0
        Dim ColCounter As Integer = 0
        Dim ColCount As Integer = 0


        '******************************************************************************'
        'Reset ExportResults Table and Remove InActive Columns'
        CMD_GE.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        ' Every column except RowID is dropped, so the table is rebuilt from the current Fields
        ' configuration. The same command object is reused for each ALTER while this reader stays
        ' open.
        Dim reader As SqlCeDataReader = CMD_GE.ExecuteReader
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                If reader.Item(0).ToString = "RowID" Then
                Else
                    CMD_GE.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    CMD_GE.ExecuteNonQuery()
                End If
            End If
        End While
        CMD_GE.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = CMD_GE.ExecuteReader
        While reader.Read
            If reader.Item(0) IsNot DBNull.Value Then
                ' SQLType is appended as the column's type, so each Fields row must hold a type
                ' name that SQL Server Compact accepts.
                CMD_GE.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                CMD_GE.ExecuteNonQuery()
            End If
        End While
        ' Earlier exports are cleared before the new rows go in.
        CMD_GE.CommandText = "DELETE From ExportResults"
        CMD_GE.ExecuteNonQuery()

        '********************************************************************************************'

        '******************************************************************************'
        'Reset LineItemResults Table and Remove InActive Columns'
        If IncludeLineItems = True Then
            CMD_GE.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader.Close()
            reader = CMD_GE.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    If reader.Item(0).ToString = "RowID" Then
                    Else
                        CMD_GE.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader.Item(0).ToString
                        CMD_GE.ExecuteNonQuery()
                    End If
                End If
            End While
            CMD_GE.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = CMD_GE.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    CMD_GE.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                    CMD_GE.ExecuteNonQuery()
                End If
            End While
            CMD_GE.CommandText = "DELETE From LineItemResults"
            CMD_GE.ExecuteNonQuery()
        End If

        '********************************************************************************************'

        '*&*&**********************************************************************'
        'Define all Query Variables and Variable Types
        Dim orQuery As IPaymentMethodQuery = Nothing
        Dim ListID As String = Nothing
        Dim IsActive As String = Nothing
        Dim DateCreated As String = Nothing
        Dim DateModified As String = Nothing
        Dim Name As String = Nothing

        'Instantiate Query & Response Objects
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        orQuery = msgSetRq.AppendPaymentMethodQueryRq()
        ' asAll returns both active and inactive payment methods, so IsActive can be either value.
        orQuery.ORPaymentMethodListQuery.PaymentMethodListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)


        'Multi Table Dataset
        Dim ds As DataSet = New DataSet
        ds.Tables.Add("temp")
        ds.Tables.Add("tempLI")
        Dim dRow As DataRow = Nothing
        Dim dRowLI As DataRow = Nothing

        'Create Columns in Dataset
        CMD_GE.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader.Close()
        reader = CMD_GE.ExecuteReader
        While reader.Read
            ds.Tables("temp").Columns.Add(reader.Item(0).ToString)
        End While
        If IncludeLineItems = True Then
            CMD_GE.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader.Close()
            reader = CMD_GE.ExecuteReader
            While reader.Read
                ds.Tables("tempLI").Columns.Add(reader.Item(0).ToString)
            End While
        End If

        'Instantiate Return Variables
        Dim readCount As String = Nothing
        Dim currentRecord As String = Nothing
        Dim CNR As String = Nothing
        Dim CNRID As String = Nothing
        Dim retVal As String = Nothing
        Dim resVal As String = Nothing
        Dim errVal As String = Nothing
        Dim RET_TxtDetail As String = Nothing
        Dim RET_NumDetail As Int32 = Nothing
        Dim tyAssign As String = Nothing
        Dim preType As String = Nothing
        Dim taxLinelist As ITaxLineRetList = Nothing

        'Send Query & read Response Objects
        ResponseSet = SessMgr.DoRequests(msgSetRq)
        responseList = ResponseSet.ResponseList
        response = responseList.GetAt(0)
        ' Only a zero status reads records. An error status ends the run with its message. Any other
        ' status inserts nothing, and the run still ends as a completed export.
        If response.StatusCode = 0 Then
            responseType = response.Type
            If responseType.GetValue() = ENResponseType.rtPaymentMethodQueryRs Then
                rs = response.Detail
                ' TableCount is the index of the last record. For 5 records it is 4, and the loop
                ' runs from 0 to 4.
                TableCount = rs.Count - 1
                If rs.Count > 0 Then
                    Dim val As Double = Nothing
                    Dim strMessage As String = ""
                    For TableCounter = 0 To TableCount
                        ' After a cancel, the loop still visits the remaining indexes but does
                        ' nothing except set the flag, so no further rows are added.
                        If worker.CancellationPending = False Then
                            ' The integer division yields a Double. For 5 records, index 2 gives 2
                            ' / 4 * 100 = 50, with the message "record # 3 of 5". For a single
                            ' record this is 0 / 0, which gives NaN.
                            val = TableCounter / TableCount * 100
                            strMessage = "Status: Exporting record # " & (TableCounter + 1).ToString & " of " & (TableCount + 1).ToString
                            ListID = ""
                            IsActive = ""
                            DateCreated = ""
                            DateModified = ""
                            Name = ""
                            paymentMethod = rs.GetAt(TableCounter)
                            ' Each field object is Nothing when the response leaves that element
                            ' out. The value then stays as the empty string set above.
                            If paymentMethod.ListID IsNot Nothing Then ListID = paymentMethod.ListID.GetValue
                            If paymentMethod.IsActive IsNot Nothing Then IsActive = paymentMethod.IsActive.GetValue
                            If paymentMethod.TimeCreated IsNot Nothing Then DateCreated = paymentMethod.TimeCreated.GetValue
                            If paymentMethod.TimeModified IsNot Nothing Then DateModified = paymentMethod.TimeModified.GetValue
                            If paymentMethod.Name IsNot Nothing Then Name = paymentMethod.Name.GetValue


                            '****Insert Data Into Dataset****'
                            dRow = ds.Tables("temp").NewRow
                            ' The column names used here must exist among the Fields rows for this
                            ' FieldType. Otherwise the DataRow indexer throws, and the run ends
                            ' through e.Error.
                            dRow("QuickbooksID") = ListID
                            dRow("IsActive") = IsActive
                            dRow("DateCreated") = DateCreated
                            dRow("LastModified") = DateModified
                            dRow("Name") = Name
                            ds.Tables("temp").Rows.Add(dRow)
                            '***Output Status to UI***'
                            If TableCount > 0 Then
                                ' The guard skips reporting when there is one record, which keeps
                                ' CInt from receiving the NaN computed above.
                                worker.ReportProgress(CInt(val), strMessage)
                            End If

                        Else
                            'Cancel Background Operation
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            'Dispose of used Query and Response Objects
            orQuery = Nothing
            ResponseSet = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            rs = Nothing
            paymentMethod = Nothing

            'Get Number of Columns and Number of Rows
            Dim tempColCount As Integer = ds.Tables("temp").Columns.Count - 1
            Dim lineitemcolcount As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim rowcount As Integer = ds.Tables("temp").Rows.Count
            Dim lineitemrowcount As Integer = ds.Tables("tempLI").Rows.Count

            'Clean up Dataset for bad Characters
            Dim regex As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)
            For Each itm As DataRow In ds.Tables("temp").Rows
                For c = 0 To tempColCount
                    If Not itm.Item(c) Is DBNull.Value Then
                        ' Each value is cleaned in four passes. For example, "Visa, Gold's"
                        ' followed by a line break becomes "Visa, Gold's;;", then "Visa Gold's;;",
                        ' then "Visa Golds;;". Removing apostrophes keeps each value from ending
                        ' the quoted literals built below.
                        itm.Item(c) = regex.Replace(CStr(itm.Item(c)), ";")
                        itm.Item(c) = Replace(itm.Item(c).ToString, ",", "")
                        itm.Item(c) = Replace(itm.Item(c).ToString, "'", "")
                        itm.Item(c) = Replace(itm.Item(c).ToString, "|", "")
                    End If
                Next
            Next
            ' No rows are added to tempLI in this method, so for this record type the line-item
            ' cleanup and insert loops run zero times.
            If IncludeLineItems = True Then
                For Each itm As DataRow In ds.Tables("tempLI").Rows
                    For c = 0 To lineitemcolcount
                        If Not itm.Item(c) Is DBNull.Value Then
                            itm.Item(c) = regex.Replace(CStr(itm.Item(c)), ";")
                            itm.Item(c) = Replace(itm.Item(c).ToString, ",", "")
                            itm.Item(c) = Replace(itm.Item(c).ToString, "'", "")
                            itm.Item(c) = Replace(itm.Item(c).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'Create Txt Values For Insert Into
            Dim varColTxt As String = ""
            Dim sbCol As StringBuilder = New StringBuilder
            'Build the column names for "INSERT INTO" command
            For Each column As DataColumn In ds.Tables("temp").Columns
                sbCol.Append(column.ColumnName.ToString & ",")
            Next
            ' TrimEnd drops the trailing comma. For the columns QuickbooksID and Name, the result
            ' is "QuickbooksID,Name".
            varColTxt = (sbCol.ToString).TrimEnd(","c)

            'Build the Value Strings for Each Row and Execute "INSERT INTO" Command
            For Each row As DataRow In ds.Tables("temp").Rows

                Dim varRowTxt As String = ""
                Dim sbRow As StringBuilder = New StringBuilder
                For Each column As DataColumn In ds.Tables("temp").Columns
                    ' Every value, whatever its column type, is written as a single-quoted
                    ' literal. An empty field becomes ''.
                    sbRow.Append("'" & row(column.ColumnName).ToString & "',")
                Next
                varRowTxt = (sbRow.ToString).TrimEnd(","c)

                ' One INSERT runs per record, with its values in the same column order as
                ' varColTxt.
                CMD_GE.CommandText = "INSERT INTO ExportResults (" & varColTxt & ") VALUES (" & varRowTxt & ")"
                CMD_GE.ExecuteNonQuery()

            Next

            'Create Txt Values For Insert Into
            If IncludeLineItems = True Then
                Dim varColLITxt As String = ""
                Dim sbColLI As StringBuilder = New StringBuilder
                'Build the column names for "INSERT INTO" command
                For Each column As DataColumn In ds.Tables("tempLI").Columns
                    sbColLI.Append(column.ColumnName.ToString & ",")
                Next
                varColLITxt = (sbColLI.ToString).TrimEnd(","c)

                'Build the Value Strings for Each Row and Execute "INSERT INTO" Command
                For Each row As DataRow In ds.Tables("tempLI").Rows

                    Dim varRowLITxt As String = ""
                    Dim sbRowLI As StringBuilder = New StringBuilder
                    For Each column As DataColumn In ds.Tables("tempLI").Columns
                        sbRowLI.Append("'" & row(column.ColumnName).ToString & "',")
                    Next
                    varRowLITxt = (sbRowLI.ToString).TrimEnd(","c)

                    CMD_GE.CommandText = "INSERT INTO LineItemResults (" & varColLITxt & ") VALUES (" & varRowLITxt & ")"
                    CMD_GE.ExecuteNonQuery()


                Next
            End If

            'Remove Inactive Columns from Export
            CMD_GE.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            reader.Close()
            reader = CMD_GE.ExecuteReader
            While reader.Read
                If reader.Item(0) IsNot DBNull.Value Then
                    CMD_GE.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    CMD_GE.ExecuteNonQuery()
                End If
            End While


            '***Output Status to UI***'
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' Nothing is inserted after a cancel. ExportResults keeps only the rebuilt, emptied
            ' schema.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The database connection stays open here. DisposeBW closes it when the worker completes.
        CMD_GE.Dispose()
        reader.Dispose()
        ds.Tables.Clear()
        ds.Dispose()

    End Sub
End Module
