' Exports item-subtotal list records from a QBFC10 session into the ExportResults table of a local
' SQL Server CE data file, with the work done on a BackgroundWorker so the Start form stays
' responsive. InitializeBW must be called first: it reads the options and dates from the Start
' form, opens the QBFC session and the SQL connection, and starts the worker only if both succeed.
' OnWork rebuilds the result-table columns from the Fields metadata, sends one query, buffers the
' returned rows in an in-memory DataSet, and then inserts them. Progress goes back to the form
' through OnProgressChanged. OnWorkComplete releases everything through DisposeBW and tells the
' form whether the export completed or was cancelled. All run state lives in module-level fields,
' which each InitializeBW call resets.
Imports Interop

Module ModSubtotals

    ''' <summary>
    ''' Created fresh by each InitializeBW call that gets both connections open; its handlers are
    ''' attached to that instance only.
    ''' </summary>
    Private worker As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True while InitializeBW is opening connections, so AbortBW ignores cancel requests before
    ''' the new worker exists.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' The two connection flags choose which error dialog InitializeBW shows. The sync flags are
    ''' set by OnWork on the worker thread and read by OnWorkComplete after the worker ends.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the latest exception message or QBFC status message, which is appended to the error
    ''' dialogs.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Copied from the Start form's date pickers on each InitializeBW call.
    ''' </summary>
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key that selects the rows of Fields (by FieldType) and LineItemFields (by RecordType)
    ''' defining the result columns for this export.
    ''' </summary>
    Private FieldType As String = "Subtotals"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each match is replaced with ";" so a
    ''' cell value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Built in InitializeBW, filled with a single query in OnWork, and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager for the module's lifetime; its connection and session are opened and
    ''' closed on each run.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Lets the worker's progress updates be marshalled onto the Start form's thread through
    ''' Start.Invoke.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' Shared by OnWork's command; opened in InitializeBW and closed in DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = <DATA_FILE_PASSWORD>")

    Public Sub InitializeBW()

        ' Set before anything else so that an abort arriving during connection setup is ignored.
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

        ' Both flags were reset to False above and become True only when the matching option is
        ' checked.
        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True

        Dim strQBAppName As String = ""
        Dim strQBAppID As String = My.Settings.QBAppName
        Dim strQBAppRel As String = My.Settings.QBRelease
        Dim strQBAppImp As Short = CShort(My.Settings.QBImplementation)

        Try
            ' The request set is created from the release and implementation settings, then the
            ' connection uses the app ID. BeginSession with an empty file name attaches to
            ' whichever company file is currently open.
            msgSetRq = SessMgr.CreateMsgSetRequest(strQBAppRel, strQBAppImp, 0)
            SessMgr.OpenConnection("", strQBAppID.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            ' A failure in any of the three steps records the message and persists QBConOK as
            ' False. The session and connection are then closed in separate Try blocks, so a throw
            ' from one (for example, when no session began) does not skip the other.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try

        ' The SQL connection is tried only after QBFC succeeds, so at most one of the two failure
        ' flags is set per run.
        If Not isQBConFailure Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The QBFC session is already open at this point, so it is ended and closed before the
        ' failure is reported.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' isInitializing is cleared just before RunWorkerAsync so that AbortBW can reach this
        ' worker.
        If Not isQBConFailure And Not isSQLConFailure Then
            worker = New ComponentModel.BackgroundWorker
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
    ''' All steps share one Try, so a throw in any step silently skips the steps after it. The SQL
    ''' connection is closed first and the QBFC session is torn down last.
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
    ''' Only requests cancellation. OnWork checks CancellationPending once per record, so a cancel
    ''' takes effect between records and not during the schema rebuild or the insert phase.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' DisposeBW runs before any dialog, so connections are released whatever the outcome.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As ComponentModel.RunWorkerCompletedEventArgs)

        ' On a worker error the message is shown and ExportCancelled is called.
        If e.Error IsNot Nothing Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If IsSyncFailure = True Then
                MessageBox.Show("IxbeBex received an error from Quickbooks and is unable to complete your export." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The two conditions are complements, so exactly one of ExportComplete or
            ' ExportCancelled is called on a run without a worker error.
            If IsSyncCancelled = False And IsSyncFailure = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Or IsSyncFailure = True Then
                Start.ExportCancelled()
            End If
        End If

    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ComponentModel.ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the form's thread and blocks the caller until it
        ' finishes. UserState carries the status text.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' OnWork passes values from 0 to 100 only.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread in five steps: rebuild the result schemas, query QBFC, buffer the
    ''' rows in a DataSet, clean and insert them, and drop the excluded columns.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As ComponentModel.DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim SqlTextCmd As New SqlServerCe.SqlCeCommand
        SqlTextCmd.Connection = thread_conn
        SqlTextCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'" 'Drop all existing columns (other than the "RowID" primary key), otherwise we'll have tons of duplicates (instead of deleting and re-creating the table, since there are lots of relations and constraints to deal with)
        Dim reader As SqlServerCe.SqlCeDataReader = SqlTextCmd.ExecuteReader()
        While reader.Read()
            If reader.Item(0) IsNot DBNull.Value Then
                ' RowID is kept so that the primary key and its relations survive the rebuild.
                If reader.Item(0).ToString <> ("RowID") Then
                    SqlTextCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    SqlTextCmd.ExecuteNonQuery()
                End If
            End If
        End While
        reader.Close()

        ' Each Fields row is re-added as its name plus its stored SQL type. Columns marked as not
        ' included are created too; they are filled and then dropped at the end of the run.
        SqlTextCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        reader = SqlTextCmd.ExecuteReader()
        While reader.Read()
            If reader.Item(0) IsNot DBNull.Value Then
                SqlTextCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                SqlTextCmd.ExecuteNonQuery()
            End If
        End While
        reader.Close()

        SqlTextCmd.CommandText = "DELETE From ExportResults" 'Clear the contents from previous exports
        SqlTextCmd.ExecuteNonQuery()

        ' When line items are not requested, LineItemResults keeps the columns and rows left by
        ' the previous export.
        If IncludeLineItems = True Then 'Drop existing columns in LineItemResults
            SqlTextCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader = SqlTextCmd.ExecuteReader()
            While reader.Read()
                If reader.Item(0) IsNot DBNull.Value Then
                    If reader.Item(0).ToString <> ("RowID") Then
                        SqlTextCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader.Item(0).ToString
                        SqlTextCmd.ExecuteNonQuery()
                    End If
                End If
            End While
            reader.Close()
            SqlTextCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = SqlTextCmd.ExecuteReader()
            While reader.Read() 'Add new columns for Line Items
                If reader.Item(0) IsNot DBNull.Value Then
                    SqlTextCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader.Item(0).ToString & " " & reader.Item(1).ToString
                    SqlTextCmd.ExecuteNonQuery()
                End If
            End While
            reader.Close()
            SqlTextCmd.CommandText = "DELETE From LineItemResults" 'Clear the contents from previous exports
            SqlTextCmd.ExecuteNonQuery()
        End If

        Dim gReqType As QBFC10.IItemSubtotalQuery = Nothing
        Dim gResponseSet As QBFC10.IMsgSetResponse = Nothing
        Dim gResponseList As QBFC10.IResponseList = Nothing
        Dim gResponse As QBFC10.IResponse = Nothing
        Dim gRespType As QBFC10.IResponseType = Nothing
        Dim gRetList As QBFC10.IItemSubtotalRetList = Nothing
        Dim gItm As QBFC10.IItemSubtotalRet = Nothing
        Dim gRetCount As Integer = Nothing
        Dim i As Integer = 0

        ' roeContinue lets QBFC keep processing later requests after an error; only one request is
        ' appended here.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        gReqType = msgSetRq.AppendItemSubtotalQueryRq()

        gReqType.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll) 'Include both active and inactive items

        ' Owner ID "0" asks QBFC to return the public data extensions (custom fields) with each
        ' item.
        If IncludeCustomItems = True Then gReqType.OwnerIDList.Add("0")

        ' "temp" gets one column per Fields row. These names must match ExportResults columns,
        ' because the INSERT uses them directly as the column list.
        Dim ds As New DataSet
        ds.Tables.Add("temp")
        ds.Tables.Add("tempLI")

        Dim myDR As DataRow = Nothing
        Dim myDRLI As DataRow = Nothing
        ' The column order here sets the column order of the INSERT statement built later.
        SqlTextCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader = SqlTextCmd.ExecuteReader()
        While (reader.Read())
            ds.Tables("temp").Columns.Add(reader.Item(0).ToString)
        End While
        reader.Close()
        If IncludeLineItems = True Then
            SqlTextCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = SqlTextCmd.ExecuteReader()
            While (reader.Read())
                ds.Tables("tempLI").Columns.Add(reader.Item(0).ToString)
            End While
            reader.Close()
        End If

        Dim Itm_QBID As String = Nothing : Dim Itm_IsActive As String = Nothing : Dim Itm_TimeCreated As String = Nothing : Dim Itm_TimeModified As String = Nothing : Dim Itm_Name As String = Nothing : Dim Itm_Description As String = Nothing : Dim Itm_Type As String = Nothing
        Dim cstmVal As String = Nothing : Dim cstmMtch As String = Nothing

        ' DoRequests blocks the worker thread until QBFC replies. Only the first response is read,
        ' because only one request was appended.
        gResponseSet = SessMgr.DoRequests(msgSetRq)
        gResponseList = gResponseSet.ResponseList
        gResponse = gResponseList.GetAt(0)

        Dim Per As Double
        Dim curStat As String

        ' A non-zero status skips all records; an error severity marks the run as failed, so
        ' nothing is finalized and the error is shown.
        If gResponse.StatusCode = 0 Then
            gRespType = gResponse.Type           'Check if custom data was retrieved
            ' Only a response of type rtItemSubtotalQueryRs is read; any other type leaves the
            ' result tables empty and the export still finishes as complete.
            If gRespType.GetValue = QBFC10.ENResponseType.rtItemSubtotalQueryRs Then
                gRetList = gResponse.Detail
                ' Holds the last index, not the count; for example, 5 items give 4 and the loop
                ' runs from 0 to 4.
                gRetCount = gRetList.Count() - 1
                If gRetCount + 1 > 0 Then
                    Per = 0
                    curStat = ""
                    For i = 0 To gRetCount
                        ' Once cancellation is pending, each remaining iteration only sets
                        ' IsSyncCancelled. Rows already buffered are discarded because
                        ' finalization is skipped.
                        If Not worker.CancellationPending Then
                            ' For example, with 5 items (gRetCount = 4), i = 2 gives 2 / 4 * 100 =
                            ' 50, and the last record gives 100. With a single item this is 0 / 0,
                            ' which is why progress is reported below only when gRetCount > 0.
                            Per = (i / gRetCount) * 100
                            curStat = "Status: Exporting record # " & (i + 1).ToString & " of " & (gRetCount + 1).ToString

                            ' Reset per item so a field missing on this item does not carry over
                            ' the previous item's value.
                            Itm_QBID = "" : Itm_IsActive = "" : Itm_TimeCreated = "" : Itm_TimeModified = "" : Itm_Name = "" : Itm_Description = "" : Itm_Type = ""
                            gItm = gRetList.GetAt(i)

                            'STANDARD FIELDS
                            If gItm.ListID IsNot Nothing Then Itm_QBID = CType(gItm.ListID.GetValue, String)
                            ' Each QBFC element is Nothing when absent from the response; absent
                            ' fields stay as empty strings.
                            If gItm.IsActive IsNot Nothing Then Itm_IsActive = CType(gItm.IsActive.GetValue, String)
                            If gItm.TimeCreated IsNot Nothing Then Itm_TimeCreated = CType(gItm.TimeCreated.GetValue, String)
                            If gItm.TimeModified IsNot Nothing Then Itm_TimeModified = CType(gItm.TimeModified.GetValue, String)
                            If gItm.Name IsNot Nothing Then Itm_Name = CType(gItm.Name.GetValue, String)
                            If gItm.ItemDesc IsNot Nothing Then Itm_Description = CType(gItm.ItemDesc.GetValue, String)
                            ' GetAsString gives the enumeration's text name rather than its
                            ' numeric value.
                            If gItm.SpecialItemType IsNot Nothing Then Itm_Type = CType(gItm.SpecialItemType.GetAsString, String)

                            myDR = ds.Tables("temp").NewRow()

                            ' These columns must exist among the Subtotals rows of Fields, or the
                            ' DataRow indexer throws.
                            myDR("QuickbooksID") = Itm_QBID
                            myDR("IsActive") = Itm_IsActive
                            myDR("DateCreated") = Itm_TimeCreated
                            myDR("LastModified") = Itm_TimeModified
                            myDR("Name") = Itm_Name
                            myDR("Description") = Itm_Description
                            myDR("SpecialItemType") = Itm_Type

                            'CUSTOM FIELDS
                            If IncludeCustomItems = True Then
                                If gItm.DataExtRetList IsNot Nothing Then
                                    ' \W matches every non-word character. For example, a field
                                    ' named "Bin Loc." becomes "Bin_Loc_" and then
                                    ' "CSTM_Bin_Loc_".
                                    Dim rgxNoSpecialChars As New System.Text.RegularExpressions.Regex("\W", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For iCustomField = 0 To gItm.DataExtRetList.Count - 1
                                        cstmVal = "" : cstmMtch = ""
                                        With gItm.DataExtRetList.GetAt(iCustomField)
                                            If .DataExtName IsNot Nothing Then
                                                cstmVal = .DataExtName.GetValue
                                                cstmVal = rgxNoSpecialChars.Replace(cstmVal, "_") 'SQLCE column names cannot contain special characters.
                                                cstmVal = "CSTM_" & cstmVal 'Add CSTM_ to beginning of all the custom fields, for better clarity when used in exports
                                            End If

                                            ' An absent or empty extension value is stored as an
                                            ' empty string.
                                            If .DataExtValue IsNot Nothing Then
                                                If .DataExtValue.IsEmpty = True Then
                                                    cstmMtch = ""
                                                Else
                                                    cstmMtch = .DataExtValue.GetValue
                                                End If
                                            End If
                                        End With
                                        ' cstmVal stays empty when the extension has no name, and
                                        ' such entries are skipped.
                                        If cstmVal IsNot Nothing Then
                                            If cstmVal <> "" Then
                                                ' The first item carrying a given custom field adds
                                                ' the column to both ExportResults and "temp", and
                                                ' later items reuse it. Rows added earlier hold
                                                ' DBNull in the new column, which becomes an empty
                                                ' string at insert time through ToString.
                                                If Not ds.Tables("temp").Columns.Contains(cstmVal) Then
                                                    SqlTextCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & cstmVal & " nvarchar(250)"
                                                    SqlTextCmd.ExecuteNonQuery()
                                                    ds.Tables("temp").Columns.Add(cstmVal)
                                                    myDR(cstmVal) = cstmMtch
                                                Else
                                                    myDR(cstmVal) = cstmMtch
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ds.Tables("temp").Rows.Add(myDR)

                            ' Skipped for a single record, where Per would be the result of 0 / 0.
                            If gRetCount > 0 Then worker.ReportProgress(CInt(Per), curStat)
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf gResponse.StatusSeverity = "Error" Then
            IsSyncFailure = True
            conFailMsg = gResponse.StatusMessage
        End If

        ' Finalization runs only when the run was neither cancelled nor failed. Otherwise
        ' ExportResults keeps its rebuilt columns but no rows.
        If IsSyncCancelled = False And IsSyncFailure = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' Drops the QBFC object references before the long insert phase.
            gReqType = Nothing : gResponseSet = Nothing : gResponseList = Nothing : gResponse = Nothing : gRespType = Nothing : gRetList = Nothing : gItm = Nothing
            ' Last column index, used as the upper bound of the cleaning loop.
            Dim headerPropCt As Integer = ds.Tables("temp").Columns.Count() - 1
            Dim headerPropCtLI As Integer = ds.Tables("tempLI").Columns.Count() - 1
            Dim totalRows As Integer = ds.Tables("temp").Rows.Count
            Dim totalRowsLI As Integer = ds.Tables("tempLI").Rows.Count

            Dim rgxReplace As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Cleans each non-null cell in order. For example, "Sub, total" followed by CR LF and
            ' "A|B" becomes "Sub, total;;A|B" after the regex, "Sub total;;A|B" after the comma
            ' pass, and "Sub total;;AB" after the pipe pass.
            For Each itm As DataRow In ds.Tables("temp").Rows
                For j = 0 To headerPropCt
                    If itm(j) IsNot DBNull.Value Then
                        itm(j) = rgxReplace.Replace(itm(j), ";") 'this strips carriage returns or other unwanted characters
                        itm(j) = Replace(itm(j).ToString, ",", "") 'strip commas (cause problems with SQL)
                        itm(j) = Replace(itm(j).ToString, "'", "") 'strip apostrophes (single-quotes)
                        itm(j) = Replace(itm(j).ToString, "|", "") 'strip pipes
                    End If
                Next
            Next
            If IncludeLineItems Then
                For Each litm As DataRow In ds.Tables("tempLI").Rows
                    For j = 0 To headerPropCtLI
                        If litm(j) IsNot DBNull.Value Then
                            litm(j) = rgxReplace.Replace(litm(j), ";") 'this strips carriage returns or other unwanted characters
                            litm(j) = Replace(litm(j).ToString, ",", "") 'strip commas (cause problems with SQL)
                            litm(j) = Replace(litm(j).ToString, "'", "") 'strip apostrophes (single-quotes)
                            litm(j) = Replace(litm(j).ToString, "|", "") 'strip pipes
                        End If
                    Next
                Next
            End If

            Dim headIns As String = ""
            Dim sb As New System.Text.StringBuilder
            ' Column names are joined with commas; custom columns come last because they were
            ' appended during the item loop.
            For Each dataC As DataColumn In ds.Tables("temp").Columns
                sb.Append(dataC.ColumnName.ToString & ",")
            Next
            headIns = sb.ToString().TrimEnd(","c)

            Dim valIns As String = ""
            For Each dataR As DataRow In ds.Tables("temp").Rows
                valIns = ""
                Dim sbV As New System.Text.StringBuilder
                ' The same command is reused for every row, so its parameters are cleared each
                ' time. Placeholders @p0, @p1, ... line up by position with headIns; for example,
                ' three columns give "@p0,@p1,@p2".
                SqlTextCmd.Parameters.Clear()
                Dim pIdx As Integer = 0
                For Each dataC As DataColumn In ds.Tables("temp").Columns
                    sbV.Append("@p" & pIdx.ToString & ",")
                    ' Every value is passed as text. DBNull cells become empty strings, so each
                    ' column receives a value.
                    SqlTextCmd.Parameters.AddWithValue("@p" & pIdx.ToString, dataR.Item(dataC.ColumnName).ToString)
                    pIdx += 1
                Next
                valIns = sbV.ToString().TrimEnd(","c)
                SqlTextCmd.CommandText = "INSERT INTO ExportResults (" & headIns & ") VALUES (" & valIns & ")"
                SqlTextCmd.ExecuteNonQuery()
            Next
            ' Cleared so that the metadata query and the DROP commands below run without leftover
            ' parameters.
            SqlTextCmd.Parameters.Clear()

            ' Builds the same column-list and placeholder INSERT for each "tempLI" row into
            ' LineItemResults.
            If IncludeLineItems Then
                Dim headInsLI As String = ""
                Dim sbLI As New System.Text.StringBuilder
                For Each dataC As DataColumn In ds.Tables("tempLI").Columns
                    sbLI.Append(dataC.ColumnName.ToString & ",")
                Next
                headInsLI = sbLI.ToString().TrimEnd(","c)

                Dim valInsLI As String = ""
                For Each dataRLI As DataRow In ds.Tables("tempLI").Rows
                    valInsLI = ""
                    Dim sbVLI As New System.Text.StringBuilder
                    SqlTextCmd.Parameters.Clear()
                    Dim pIdxLI As Integer = 0
                    For Each dataC As DataColumn In ds.Tables("tempLI").Columns
                        sbVLI.Append("@p" & pIdxLI.ToString & ",")
                        SqlTextCmd.Parameters.AddWithValue("@p" & pIdxLI.ToString, dataRLI.Item(dataC.ColumnName).ToString)
                        pIdxLI += 1
                    Next
                    valInsLI = sbVLI.ToString().TrimEnd(","c)
                    SqlTextCmd.CommandText = "INSERT INTO LineItemResults (" & headInsLI & ") VALUES (" & valInsLI & ")"
                    SqlTextCmd.ExecuteNonQuery()
                Next
                SqlTextCmd.Parameters.Clear()
            End If

            ' Excluded columns are dropped only after the insert, so ExportResults ends with
            ' RowID, the included fields and any custom columns.
            SqlTextCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'" 'Drop all unwanted columns
            reader = SqlTextCmd.ExecuteReader()
            While (reader.Read())
                If reader.Item(0) IsNot DBNull.Value Then
                    SqlTextCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader.Item(0).ToString
                    SqlTextCmd.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' Reached on cancel or QBFC failure.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        ' The connection itself stays open here; DisposeBW closes it.
        SqlTextCmd.Dispose()
        ' Only the last reader assigned is disposed here.
        reader.Dispose()
        ' Releases the buffered rows once they have been written or discarded.
        ds.Tables.Clear()
        ds.Dispose()

    End Sub

End Module
