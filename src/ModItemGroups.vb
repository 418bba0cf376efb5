' Exports item group records from QuickBooks through a QBFC session into a SQL Server Compact data
' file, doing the heavy work on a BackgroundWorker. InitializeBW runs on the form's thread: it
' copies the user's options, opens the QuickBooks session and then the database connection, and
' starts the worker only when both succeed. OnWork rebuilds the ExportResults and optional
' LineItemResults columns from the Fields and LineItemFields metadata tables. It then queries
' every item group, stages rows in an in-memory DataSet, scrubs and inserts them, and drops
' excluded columns. Progress reaches the form through OnProgressChanged. OnWorkComplete releases
' the shared session, message set and connection through DisposeBW, then tells the form whether
' the export completed or was cancelled.
Imports Interop.QBFC10
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Module ModItemGroups

    ''' <summary>
    ''' Created anew for each export in InitializeBW and disposed in DisposeBW after the run ends.
    ''' </summary>
    Private worker As BackgroundWorker

    ''' <summary>
    ''' True while InitializeBW is opening connections; during that window AbortBW ignores cancel
    ''' requests because no worker has been started yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Reset at the start of every InitializeBW; these decide which error dialog is shown and
    ''' whether the worker is started at all.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWorkComplete reads it to choose between
    ''' ExportComplete and ExportCancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False

    ''' <summary>
    ''' Holds the exception text from whichever connection step failed, appended to the dialog shown
    ''' to the user.
    ''' </summary>
    Private conFailMsg As String = Nothing

    ''' <summary>
    ''' Copied from the Start form's radio buttons in InitializeBW, so the worker thread reads these
    ''' fields instead of the form's controls.
    ''' </summary>
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing

    ''' <summary>
    ''' Selects the rows of the Fields and LineItemFields metadata tables that define this export's
    ''' columns; it is concatenated into every metadata query.
    ''' </summary>
    Private FieldType As String = "Item Groups"

    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; finalization replaces each match
    ''' with ";" so every stored value stays on one line.
    ''' </summary>
    Dim rgxPattern As String = "[\n\r\t\v]"

    ''' <summary>
    ''' Built in InitializeBW, filled with the item group query and sent in OnWork, then cleared in
    ''' DisposeBW.
    ''' </summary>
    Dim msgSetRq As IMsgSetRequest = Nothing

    ''' <summary>
    ''' Shared across the module: opened in InitializeBW, used by OnWork's DoRequests, ended and
    ''' closed in DisposeBW or on a database failure.
    ''' </summary>
    Dim SessMgr As New QBSessionManager
    ''' <summary>
    ''' One connection carries every command in OnWork; it is opened only after the QuickBooks
    ''' session succeeds and is closed in DisposeBW. |DataDirectory| resolves to the application's
    ''' data directory.
    ''' </summary>
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATABASE_PASSWORD")

    ''' <summary>
    ''' Must be called on the form's thread, since it reads Start's controls and shows message
    ''' boxes; it returns right after starting the worker, not after the export.
    ''' </summary>
    Public Sub InitializeBW()

        isInitializing = True

        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False


        ' Cleared before re-reading so an option chosen in a previous export does not carry over
        ' when its button is now unchecked.
        IncludeLineItems = False
        IncludeCustomItems = False

        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If
        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim msp As String = ""

        ' Application name, request release and implementation come from saved settings;
        ' CreateMsgSetRequest uses the release and implementation, OpenConnection the name.
        Dim QBApp As String = My.Settings.QBAppName
        Dim QBVersion As String = My.Settings.QBRelease
        Dim QBImplementation As Short = My.Settings.QBImplementation

        Try

            ' The message set is created first, then the connection, then the session; an
            ' exception in any of the three marks the QuickBooks failure and saves QBConOK as
            ' False.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBVersion, QBImplementation, 0)
            SessMgr.OpenConnection("", QBApp.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True

            My.Settings.QBConOK = False
            My.Settings.Save()

            ' Each cleanup call has its own Try so a failing EndSession, for example when no
            ' session began, does not skip CloseConnection.
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception

            End Try

        End Try


        ' The data file is opened only after QuickBooks succeeded, so a QuickBooks failure never
        ' leaves the database connection open.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True

            End Try

        End If


        ' isInitializing is cleared before the dialog, then the form is reset through
        ' ExportCancelled; no worker is created on this path.
        If isQBConFailure = True Then


            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()

        End If

        ' Here the QuickBooks session is already open, so it is ended and closed before reporting
        ' the database failure.
        If isSQLConFailure = True Then

            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exx As Exception

            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()

        End If

        ' isInitializing is cleared just before RunWorkerAsync, so from then on AbortBW reaches
        ' CancelAsync on a live worker.
        If isQBConFailure = False And isSQLConFailure = False Then

            worker = New BackgroundWorker()
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, New DoWorkEventHandler(AddressOf OnWork)
            AddHandler worker.ProgressChanged, New ProgressChangedEventHandler(AddressOf OnProgressChanged)
            AddHandler worker.RunWorkerCompleted, New RunWorkerCompletedEventHandler(AddressOf OnWorkComplete)

            isInitializing = False
            worker.RunWorkerAsync()

        End If



    End Sub

    ''' <summary>
    ''' All steps share one Try, so an exception at any step skips the remaining ones and is
    ''' discarded without notice.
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
    ''' CancelAsync only sets CancellationPending; OnWork checks it once per record, and the worker
    ''' still ends normally, with IsSyncCancelled set.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then

        Else
            worker.CancelAsync()
        End If


    End Sub

    ''' <summary>
    ''' Raised after OnWork returns or throws; DisposeBW runs first in both branches so connections
    ''' are released before the form is notified.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' On an error the message is shown and the export is reported as cancelled.
        If Not (e.Error Is Nothing) Then
            DisposeBW()
            Dim errMsg As String = e.Error.Message.ToString
            MessageBox.Show(errMsg)
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' With no error, IsSyncCancelled alone decides whether the form hears of completion or
            ' of cancellation.
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If

            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Control.Invoke runs ChangeProgressBar on Start's UI thread and waits for it, passing the
    ''' percentage and the status text from ReportProgress.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub


    ''' <summary>
    ''' The value must lie within the progress bar's Minimum and Maximum or the setter throws;
    ''' OnWork reports values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It resets the result tables' schemas, queries item groups, stages
    ''' rows in a DataSet, scrubs and inserts them, and finally drops excluded columns.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' One command object is reused for every statement in this method, with its CommandText
        ' replaced before each execution.
        Dim DeleteCommand As New SqlCeCommand

        DeleteCommand.Connection = thread_conn
        ' Drops every column of ExportResults except RowID, so the table can be rebuilt from the
        ' current Fields metadata.
        DeleteCommand.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim reader As SqlCeDataReader

        reader = DeleteCommand.ExecuteReader()


        Do While reader.Read
            If Not reader(0) Is DBNull.Value Then
                If reader(0).ToString <> "RowID" Then
                    DeleteCommand.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader(0).ToString
                    DeleteCommand.ExecuteNonQuery()
                End If
            End If
        Loop


        reader.Close()
        ' Re-adds one column per Fields row for this record type, using the SQLType text as
        ' written; for example, a row with FieldName Name and SQLType nvarchar(250) adds Name
        ' nvarchar(250).
        DeleteCommand.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        reader = DeleteCommand.ExecuteReader()

        Do While reader.Read
            If Not reader(0) Is DBNull.Value Then
                DeleteCommand.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & reader(0).ToString & " " & reader(1).ToString
                DeleteCommand.ExecuteNonQuery()
            End If

        Loop

        reader.Close()
        ' Removes rows left over from the previous export.
        DeleteCommand.CommandText = "DELETE From ExportResults"
        DeleteCommand.ExecuteNonQuery()

        ' Line item schema and rows are rebuilt only when line items are requested; otherwise
        ' LineItemResults keeps its previous contents.
        If IncludeLineItems = True Then

            DeleteCommand.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            reader = DeleteCommand.ExecuteReader()


            Do While reader.Read
                If Not reader(0) Is DBNull.Value Then
                    If reader(0).ToString <> "RowID" Then
                        DeleteCommand.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & reader(0).ToString
                        DeleteCommand.ExecuteNonQuery()
                    End If
                End If
            Loop

            reader.Close()
            DeleteCommand.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            reader = DeleteCommand.ExecuteReader()

            Do While reader.Read
                If Not reader(0) Is DBNull.Value Then
                    DeleteCommand.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & reader(0).ToString & " " & reader(1).ToString
                    DeleteCommand.ExecuteNonQuery()
                End If
            Loop

            reader.Close()
            DeleteCommand.CommandText = "DELETE From LineItemResults"
            DeleteCommand.ExecuteNonQuery()

        End If

        Dim query As IItemGroupQuery = Nothing
        Dim listID As String
        Dim timeCreated As String
        Dim timeModified As String
        Dim isActive As String
        Dim resp As IMsgSetResponse = Nothing
        Dim respList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim type As IResponseType = Nothing
        Dim ICRL As IItemGroupRetList = Nothing
        Dim itemret As IItemGroupRet = Nothing
        Dim idx As Integer = 0

        Dim count As Integer = 0

        msgSetRq.Attributes.OnError = ENRqOnError.roeRollback
        ' A single item group query is appended; ActiveStatus asAll returns both active and
        ' inactive groups.
        query = msgSetRq.AppendItemGroupQueryRq
        query.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        If IncludeCustomItems = True Then
            ' Asks for the data extensions of owner ID 0, which come back as each group's
            ' DataExtRetList and are read only under this same option.
            query.OwnerIDList.Add("0")
        End If

        ' temp mirrors the Fields column names and tempLI the LineItemFields names. Every name
        ' assigned below, such as QuickbooksID, must exist in that metadata or DataRow.Item throws
        ' an ArgumentException.
        Dim MyDataSet As New DataSet()
        MyDataSet.Tables.Add("temp")
        MyDataSet.Tables.Add("tempLI")
        Dim row As DataRow
        Dim LirowItem As DataRow

        DeleteCommand.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        reader = DeleteCommand.ExecuteReader()
        Do While reader.Read
            MyDataSet.Tables("temp").Columns.Add(reader(0).ToString)
        Loop
        reader.Close()


        If IncludeLineItems = True Then

            DeleteCommand.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            reader = DeleteCommand.ExecuteReader()
            Do While reader.Read
                MyDataSet.Tables("tempLI").Columns.Add(reader(0).ToString)
            Loop
            reader.Close()
        End If


        listID = Nothing
        isActive = Nothing
        timeCreated = Nothing
        timeModified = Nothing

        Dim Name As String = Nothing
        Dim Description As String = Nothing
        Dim UOM As String = Nothing
        Dim PrintItemsInGroup As String = Nothing
        Dim SpecialItemType As String = Nothing


        ' DoRequests blocks until QuickBooks answers, so the "Awaiting response" status stays
        ' visible during the wait.
        resp = SessMgr.DoRequests(msgSetRq)
        respList = resp.ResponseList
        response = respList.GetAt(0)
        ' Only the first response is examined. An error status ends the export with its message; any
        ' other nonzero status skips the loop, and finalization leaves both tables with no rows.
        If response.StatusCode = 0 Then
            type = response.Type
            If type.GetValue() = ENResponseType.rtItemGroupQueryRs Then
                ICRL = response.Detail
                ' count is the last index. With 5 groups, count is 4, idx runs 0 to 4 and curNum
                ' goes 0, 25, 50, 75, 100.
                count = ICRL.Count - 1
                Dim curNum As Double
                Dim curStat As String
                Dim rowItem As DataRow
                If (ICRL.Count > 0) Then
                    For idx = 0 To count
                        ' Once cancellation is pending, the remaining iterations only set
                        ' IsSyncCancelled; rows already staged are never written, because
                        ' finalization is skipped.
                        If Not worker.CancellationPending Then
                            curNum = (idx / count) * 100
                            curStat = "Status: Exporting record # " & (idx + 1).ToString + " of " + (count + 1).ToString

                            ' Each field is reset per group so a property missing from this group
                            ' yields "" rather than the previous group's value.
                            listID = ""
                            isActive = ""
                            timeCreated = ""
                            timeModified = ""
                            Name = ""
                            Description = ""
                            UOM = ""
                            PrintItemsInGroup = ""
                            SpecialItemType = ""

                            itemret = ICRL.GetAt(idx)

                            ' A QBFC property is Nothing when QuickBooks left it out of the
                            ' response, so each one is checked before GetValue.
                            If Not (itemret.ListID Is Nothing) Then
                                listID = itemret.ListID.GetValue
                            End If

                            If Not (itemret.IsActive Is Nothing) Then
                                isActive = itemret.IsActive.GetValue
                            End If

                            If Not (itemret.TimeCreated Is Nothing) Then
                                timeCreated = itemret.TimeCreated.GetValue
                            End If

                            If Not (itemret.TimeModified Is Nothing) Then
                                timeModified = itemret.TimeModified.GetValue
                            End If

                            If Not (itemret.Name Is Nothing) Then
                                Name = itemret.Name.GetValue
                            End If

                            If Not (itemret.ItemDesc Is Nothing) Then
                                Description = itemret.ItemDesc.GetValue
                            End If

                            If Not (itemret.UnitOfMeasureSetRef Is Nothing) Then

                                If Not (itemret.UnitOfMeasureSetRef.FullName Is Nothing) Then
                                    UOM = itemret.UnitOfMeasureSetRef.FullName.GetValue
                                End If

                            End If

                            If Not (itemret.IsPrintItemsInGroup Is Nothing) Then
                                PrintItemsInGroup = itemret.IsPrintItemsInGroup.GetValue
                            End If

                            If Not (itemret.SpecialItemType Is Nothing) Then
                                ' GetAsString returns the enumeration value as text.
                                SpecialItemType = itemret.SpecialItemType.GetAsString
                            End If

                            ' The row is not added to the table until custom fields are set, so
                            ' custom columns created below exist before Rows.Add.
                            rowItem = MyDataSet.Tables("temp").NewRow
                            rowItem.Item("QuickbooksID") = listID
                            rowItem.Item("IsActive") = isActive
                            rowItem.Item("DateCreated") = timeCreated
                            rowItem.Item("LastModified") = timeModified
                            rowItem.Item("Name") = Name
                            rowItem.Item("Description") = Description
                            rowItem.Item("UnitOfMeasure") = UOM
                            rowItem.Item("PrintItemsInGroup") = PrintItemsInGroup
                            rowItem.Item("SpecialItemType") = SpecialItemType

                            If IncludeCustomItems = True Then
                                If Not (itemret.DataExtRetList Is Nothing) Then

                                    ' Each custom field name has every non-word character replaced
                                    ' with "_" and gets a CSTM_ prefix. For example, "Bin #"
                                    ' becomes "CSTM_Bin__".
                                    Dim ParamName As String = ""
                                    Dim item As IDataExtRet
                                    Dim rgx As New Regex("\W", RegexOptions.IgnoreCase)
                                    Dim ParamValue As String = ""

                                    Dim i As Integer
                                    For i = 0 To itemret.DataExtRetList.Count - 1
                                        ParamName = ""
                                        ParamValue = ""

                                        item = itemret.DataExtRetList.GetAt(i)

                                        If Not (item.DataExtName Is Nothing) Then
                                            ParamName = item.DataExtName.GetValue
                                            ParamName = rgx.Replace(ParamName, "_")
                                            ParamName = "CSTM_" & ParamName
                                        End If

                                        If Not (item.DataExtValue Is Nothing) Then
                                            ' An empty data extension is stored as "", the same as
                                            ' a missing value.
                                            If item.DataExtValue.IsEmpty = True Then
                                                ParamValue = ""
                                            Else
                                                ParamValue = item.DataExtValue.GetValue
                                            End If
                                        End If

                                        ' A custom field whose name is missing leaves ParamName as
                                        ' "", and its value is dropped.
                                        If ParamName Is Nothing Then
                                        ElseIf ParamName = "" Then

                                        Else

                                            ' The first time a custom field name appears, an
                                            ' nvarchar(250) column is added to both ExportResults
                                            ' and temp so the final INSERT lines up. Earlier rows
                                            ' hold DBNull there, which ToString writes as ''.
                                            If MyDataSet.Tables("temp").Columns.Contains(ParamName) = False Then
                                                DeleteCommand.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & ParamName & " " & "nvarchar(250)"
                                                DeleteCommand.ExecuteNonQuery()
                                                MyDataSet.Tables("temp").Columns.Add(ParamName)
                                                rowItem.Item(ParamName) = ParamValue
                                            Else
                                                rowItem.Item(ParamName) = ParamValue
                                            End If
                                        End If

                                    Next

                                End If
                            End If

                            MyDataSet.Tables("temp").Rows.Add(rowItem)

                            If IncludeLineItems = True Then
                                ' Each line row repeats the group's ListID as ParentQBID, which
                                ' links it to the QuickbooksID column of ExportResults.
                                If Not itemret.ItemGroupLineList Is Nothing Then
                                    Dim item As IItemGroupLine
                                    Dim g As Integer
                                    Dim LIparentQBID As String = Nothing
                                    Dim LIitemName As String = Nothing
                                    Dim LIQuantity As String = Nothing
                                    Dim lineUOM As String = Nothing
                                    For g = 0 To itemret.ItemGroupLineList.Count - 1

                                        item = itemret.ItemGroupLineList.GetAt(g)

                                        LIparentQBID = ""
                                        LIitemName = ""
                                        LIQuantity = ""
                                        lineUOM = ""

                                        If Not (itemret.ListID Is Nothing) Then
                                            LIparentQBID = itemret.ListID.GetValue
                                        End If

                                        If Not (item.ItemRef Is Nothing) Then
                                            If Not (item.ItemRef.FullName Is Nothing) Then
                                                LIitemName = item.ItemRef.FullName.GetValue
                                            End If
                                        End If

                                        If Not (item.Quantity Is Nothing) Then
                                            ' The quantity is taken as text through GetAsString,
                                            ' so it needs no numeric conversion before staging.
                                            LIQuantity = item.Quantity.GetAsString
                                        End If

                                        If Not (item.UnitOfMeasure Is Nothing) Then
                                            lineUOM = item.UnitOfMeasure.GetValue
                                        End If

                                        LirowItem = MyDataSet.Tables("tempLI").NewRow
                                        LirowItem.Item("ParentQBID") = LIparentQBID
                                        LirowItem.Item("ItemName") = LIitemName
                                        LirowItem.Item("Quantity") = LIQuantity
                                        LirowItem.Item("UnitOfMeasure") = lineUOM

                                        MyDataSet.Tables("tempLI").Rows.Add(LirowItem)

                                    Next

                                End If

                            End If

                            ' With a single group count is 0 and idx / count is 0 / 0, which is
                            ' NaN, so progress is reported only when count is above zero.
                            If count > 0 Then
                                worker.ReportProgress(curNum, curStat)
                            End If
                        Else
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf response.StatusSeverity = "Error" Then
            ' The exception leaves OnWork, and BackgroundWorker hands it to OnWorkComplete as
            ' e.Error, where the message is shown.
            Throw New Exception(response.StatusMessage)
        End If

        ' Finalization runs only for an uncancelled export, which covers a nonzero status that is
        ' not an error.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            query = Nothing
            resp = Nothing
            respList = Nothing
            response = Nothing
            type = Nothing
            ICRL = Nothing
            itemret = Nothing

            Dim x As Integer
            Dim y As Integer

            Dim colCount As Integer = 0
            Dim rowCount As Integer = 0
            Dim colCountLI As Integer = 0
            Dim rowCountLI As Integer = 0

            ' colCount is the last column index, so the scrub loop visits every column, including
            ' custom ones added during the loop.
            colCount = MyDataSet.Tables("temp").Columns.Count - 1

            rowCount = MyDataSet.Tables("temp").Rows.Count

            colCountLI = MyDataSet.Tables("tempLI").Columns.Count - 1

            rowCountLI = MyDataSet.Tables("tempLI").Rows.Count

            ' Each value has control characters turned into ";", then commas, apostrophes and
            ' pipes removed. For example, "Kit, large's|v2" plus a newline and "A" becomes "Kit
            ' largesv2;A". Removing apostrophes keeps each quoted literal in the INSERT text
            ' intact.
            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each row In MyDataSet.Tables("temp").Rows

                For x = 0 To colCount
                    If Not row(x) Is DBNull.Value Then
                        row(x) = rgx.Replace(row(x), ";")

                        row(x) = Replace(row(x).ToString, ",", "")
                        row(x) = Replace(row(x).ToString, "'", "")
                        row(x) = Replace(row(x).ToString, "|", "")

                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each LirowItem In MyDataSet.Tables("tempLI").Rows

                    For y = 0 To colCountLI
                        If Not LirowItem(y) Is DBNull.Value Then
                            LirowItem(y) = rgx.Replace(LirowItem(y), ";")

                            LirowItem(y) = Replace(LirowItem(y).ToString, ",", "")
                            LirowItem(y) = Replace(LirowItem(y).ToString, "'", "")
                            LirowItem(y) = Replace(LirowItem(y).ToString, "|", "")

                        End If
                    Next
                Next
            End If

            ' The column list is built once, and each row's values follow the same column order,
            ' each quoted as text. TrimEnd drops the single trailing comma, because scrubbed
            ' values end in a quote.
            Dim TempString As String = ""
            Dim ColumnString As New System.Text.StringBuilder

            For Each column As DataColumn In MyDataSet.Tables("temp").Columns
                ColumnString.Append(column.ColumnName.ToString & ",")
            Next

            TempString = ColumnString.ToString.TrimEnd(",")

            Dim tempString2 As String = ""
            Dim ValueString As New System.Text.StringBuilder

            For Each row2 As DataRow In MyDataSet.Tables("temp").Rows
                tempString2 = ""
                ValueString = New System.Text.StringBuilder

                For Each column2 As DataColumn In MyDataSet.Tables("temp").Columns
                    ValueString.Append("'" & row2.Item(column2.ColumnName).ToString & "',")
                Next

                tempString2 = ValueString.ToString.TrimEnd(",")

                DeleteCommand.CommandText = "INSERT INTO ExportResults (" & TempString & ") VALUES (" & tempString2 & ")"
                DeleteCommand.ExecuteNonQuery()
            Next

            ' Line item rows are written the same way, using the tempLI column order.
            If IncludeLineItems = True Then
                Dim TempStringLI As String = ""
                Dim ColumnStringLI As New System.Text.StringBuilder

                For Each columnLI As DataColumn In MyDataSet.Tables("tempLI").Columns
                    ColumnStringLI.Append(columnLI.ColumnName.ToString & ",")
                Next

                TempStringLI = ColumnStringLI.ToString.TrimEnd(",")

                Dim tempString3 As String = ""
                Dim ValueStringLI As New System.Text.StringBuilder

                For Each row3 As DataRow In MyDataSet.Tables("tempLI").Rows
                    tempString3 = ""
                    ValueStringLI = New System.Text.StringBuilder

                    For Each column2 As DataColumn In MyDataSet.Tables("tempLI").Columns
                        ValueStringLI.Append("'" & row3.Item(column2.ColumnName).ToString & "',")
                    Next

                    tempString3 = ValueStringLI.ToString.TrimEnd(",")

                    DeleteCommand.CommandText = "INSERT INTO LineItemResults (" & TempStringLI & ") VALUES (" & tempString3 & ")"
                    DeleteCommand.ExecuteNonQuery()
                Next
            End If

            ' Columns marked IsIncluded = 'False' are still fetched and staged but dropped after
            ' the inserts. CSTM_ columns have no Fields row, so they always remain.
            DeleteCommand.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = '" & "False'"
            reader = DeleteCommand.ExecuteReader()
            Do While reader.Read
                If Not reader(0) Is DBNull.Value Then
                    DeleteCommand.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & reader(0).ToString
                    DeleteCommand.ExecuteNonQuery()
                End If

            Loop

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' A cancelled run writes nothing, leaving the result tables with their rebuilt columns
            ' and no rows.
            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        ' Only local objects are released here; the connection, session and message set stay open
        ' until DisposeBW runs in OnWorkComplete.
        DeleteCommand.Dispose()
        reader.Dispose()
        MyDataSet.Tables.Clear()
        MyDataSet.Dispose()

    End Sub

    ''' <summary>
    ''' Its signature matches ChangeProgressBar so Control.Invoke can pass the percentage and status
    ''' text through to it.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

End Module
