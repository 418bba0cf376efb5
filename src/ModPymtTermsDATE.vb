Imports Interop.QBFC10
Imports System.Data.SqlServerCe
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel

''' <summary>
''' All export state lives in module-level fields shared by InitializeBW and the worker, so only one
''' export can run at a time.
''' </summary>
Module ModPymtTermsDATE


    'define background worker and its reporters
    Private worker As BackgroundWorker
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

    ' bgw requirement flags
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private conFailMsg As String = Nothing


    'define sync query parameters
    Private StartDate As Date = New Date
    Private EndDate As Date = New Date

    'define record types
    Private FieldType As String = "Payment Terms (Date-Driven)"

    'define regex parameters to be used in removing unwanted characters from string
    Private rgxPattern As String = "[\n\r\t\v]"

    'establish quickbooks sessionmanager object
    Private msgSetRq As IMsgSetRequest = Nothing
    Private SessMgr As New QBSessionManager
    ''' <summary>
    ''' A single connection is reused across exports. It is opened in InitializeBW and closed in
    ''' DisposeBW.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")


    ''' <summary>
    ''' Form values are read here, before the worker starts, so OnWork never touches the form's
    ''' controls directly. The SQL connection is attempted only if the Quickbooks session opened, so
    ''' at most one failure flag is set and only one message is shown.
    ''' </summary>
    Public Sub InitializeBW()

        'set flags
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        'get input parameters from Forms
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked = True Then
            IncludeCustomItems = True
        End If

        'ESTABLISH QUICKBOOKS CONNECTION
        Dim qbCompanyFile, qbRelease As String
        Dim qbImplementation As Short

        ' This value is replaced on the next line by the saved setting.
        qbCompanyFile = "" 'de fault
        qbCompanyFile = My.Settings.QBAppName
        qbRelease = My.Settings.QBRelease
        qbImplementation = My.Settings.QBImplementation

        Try

            msgSetRq = SessMgr.CreateMsgSetRequest(qbRelease, qbImplementation, 0)
            SessMgr.OpenConnection("", qbCompanyFile.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch mainException As Exception
            conFailMsg = mainException.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Cleanup after a failed connect. The session may never have begun, so errors from
            ' ending it are ignored.
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception

            End Try
        End Try

        'ESTABLISH SQL CONNECTION
        If isQBConFailure = False Then

            Try
                thread_conn.Open()
            Catch mainException As Exception
                conFailMsg = mainException.Message.ToString
                isSQLConFailure = True
            End Try

        End If

        'PROCEED CONDITIONALLY BASED ON CONNECTION STATUS FLAGS
        If isQBConFailure = True Then
            ' Cleared so later cancel requests are no longer ignored by AbortBW.
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch ex As Exception

            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The worker is created and started only when both connections are open.
        If isQBConFailure = False And isSQLConFailure = False Then
            'spawn new bgw instance and pass the sync action to it. setup delegate objects to service async events raised by background worker.
            worker = New BackgroundWorker

            With worker
                .WorkerReportsProgress = True
                .WorkerSupportsCancellation = True
            End With
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            'update flag
            isInitializing = False

            'call the worker async worker method
            worker.RunWorkerAsync()
        End If

    End Sub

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
    ''' While InitializeBW is still running the worker has not been started, so a cancel request is
    ''' ignored.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            'do nothing
        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Exceptions thrown inside OnWork arrive here as e.Error. Cleanup runs before the message or
    ''' the form callback on both paths.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        If (e.Error IsNot Nothing) Then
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
        ' Progress is marshalled through Start.Invoke because the progress bar and label belong to
        ' the form's thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        ' percentage must lie within the progress bar's range. OnWork reports from 0 to 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Runs on the worker thread and uses the session and connection opened by InitializeBW. Steps
    ''' 1 to 6 must stay in order because the tracking tables are rebuilt before the temp columns
    ''' are read from the same Fields rows.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' NOW BUILD THE XML MESSAGE SET, CONNECT TO QB AND EXECUTE THE XML MESSAGE SET
        'NOW CONNECT TO THE DATABASE
        ' 1. PREPARE DATABASE FOR THE EXPORT

        Dim thread_dbCmd As New SqlCeCommand

        With thread_dbCmd
            .Connection = thread_conn
            .CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        End With

        Dim colRead As SqlCeDataReader = thread_dbCmd.ExecuteReader()

        ' Every column except RowID is dropped, so the table holds only its key before the
        ' selected fields are added back.
        While (colRead.Read)
            If colRead(0) IsNot DBNull.Value Then
                If colRead(0).ToString <> "RowID" Then
                    thread_dbCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & colRead(0).ToString
                    thread_dbCmd.ExecuteNonQuery()
                End If
            End If
        End While

        'REPLICATE EXACT FIELDS IN THE ExportResults TRACKING TABLE AS THE FIELD SELECTION OF THE EXPORT
        thread_dbCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        ' Every field of this type is added here, not only the selected ones. Deselected columns
        ' are dropped after the insert, so until then the table has the full field list plus
        ' RowID.
        colRead.Close()
        colRead = thread_dbCmd.ExecuteReader

        While (colRead.Read)
            If colRead(0) IsNot DBNull.Value Then
                ' FieldName and SQLType are placed into the statement as they are, so each must be
                ' a valid column name and a valid SQL Server Compact type.
                thread_dbCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & colRead(0).ToString & " " & colRead(1).ToString
                thread_dbCmd.ExecuteNonQuery()
            End If
        End While

        'EMPTY THE ExportResults TRACKING TABLE
        thread_dbCmd.CommandText = "DELETE From ExportResults"
        thread_dbCmd.ExecuteNonQuery()

        'AS WELL AS THE LineItemResults TRACKING TABLE IF APPLICABLE
        If IncludeLineItems = True Then

            thread_dbCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            colRead.Close()
            colRead = thread_dbCmd.ExecuteReader()

            While (colRead.Read)
                If colRead(0) IsNot DBNull.Value Then
                    If colRead(0).ToString <> "RowID" Then
                        thread_dbCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & colRead(0).ToString
                        thread_dbCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            'REPLICATE EXACT FIELDS IN THE LineItemResults TRACKING TABLE AS THE FIELD SELECTION OF THE EXPORT
            thread_dbCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            colRead.Close()
            colRead = thread_dbCmd.ExecuteReader

            While (colRead.Read)
                If colRead(0) IsNot DBNull.Value Then
                    thread_dbCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & colRead(0).ToString & " " & colRead(1).ToString
                    thread_dbCmd.ExecuteNonQuery()
                End If
            End While

            'EMPTY THE LineItemResults TRACKING TABLE
            thread_dbCmd.CommandText = "DELETE From LineItemResults"
            thread_dbCmd.ExecuteNonQuery()
        End If

        ' 2. ESTABLISH THE XML MESSAGE SET
        Dim termsQuery As ITermsQuery = Nothing
        Dim termsRet As IORTermsRet = Nothing

        Dim termsRes As IResponse = Nothing
        Dim termsResType As IResponseType = Nothing
        Dim termsRetList As IORTermsRetList = Nothing
        Dim msgSetResponse As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing

        'initialize the counter variable
        Dim curRecord As Integer = 0
        Dim recCount As Integer = 0

        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue 'continue processing even if an error occurs 

        termsQuery = msgSetRq.AppendTermsQueryRq

        'FILTER THE QUERY WITH ACTIVE STATUS 
        termsQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        '3. PREPARE THE DATASET 
        Dim ds As New DataSet
        ds.Tables.Add("temp")
        ds.Tables.Add("tempLI")

        Dim myRow As DataRow = Nothing
        Dim myRowItem As DataRow = Nothing

        'SET DATABASE COMMAND TO DYNAMICALLY READ FIELD NAMES
        thread_dbCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        colRead.Close()
        colRead = thread_dbCmd.ExecuteReader

        While (colRead.Read)
            ds.Tables("temp").Columns.Add(colRead(0).ToString)    ' add each column which is selected to the temp datatable
        End While

        If IncludeLineItems = True Then
            thread_dbCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            colRead.Close()
            colRead = thread_dbCmd.ExecuteReader

            While (colRead.Read)
                ds.Tables("tempLI").Columns.Add(colRead(0).ToString)    ' add each column which is selected to the temp datatable
            End While

        End If

        '4. QUERY QUICKBOOKS

        'declare recordname
        Dim ListID As String = Nothing
        Dim IsActive As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim NameQB As String = Nothing
        Dim DiscPct As String = Nothing

        Dim DiscDOM As String = Nothing
        Dim DueNextMonthFlag As String = Nothing
        Dim DayOfMonthDue As String = Nothing


        '5. GET A RESPONSE FROM QUICKBOOKS 
        'EXECUTE THE MESSAGE SET REQUEST
        msgSetResponse = SessMgr.DoRequests(msgSetRq)

        'POPULATE THE RESPONSE LIST
        responseList = msgSetResponse.ResponseList

        'GET THE RESPONSE 
        termsRes = responseList.GetAt(0)

        'CHECK STATUS CODE OF THE RESPONSE 
        If termsRes.StatusCode = 0 Then
            'GET THE RESPONSE TYPE IN ORDER TO LOCATE QUERY RESULTS
            termsResType = termsRes.Type

            'NOW POPULATE QUICKBOOKS INFO INTO THE DATASET
            ' CAST RESULTS TO IORTERMSRETLIST, IF APPLICABLE 
            If termsResType.GetValue = ENResponseType.rtTermsQueryRs Then
                'check that the records exist or not
                termsRetList = termsRes.Detail
                ' recCount is the last index, not the count. With 3 terms returned, recCount is 2
                ' and the loop runs 0 to 2.
                recCount = termsRetList.Count - 1

                'SET VARIABLES FOR THE BGW PROGRESS NOTIFICATION
                Dim curPercent As Double = 0
                Dim curCount As String = ""

                If recCount + 1 > 0 Then

                    For curRecord = 0 To recCount
                        ' Cancellation is checked once per record. After it is seen, the remaining
                        ' iterations only set the flag again, and rows already collected are never
                        ' written because step 6 is skipped.
                        If worker.CancellationPending = False Then
                            ' report our new progress percentages
                            curPercent = (CDbl(curRecord) / CDbl(recCount)) * 100
                            curCount = "Status: Exporting record # " & (curRecord + 1).ToString & " of " & (recCount + 1).ToString

                            ' Reset per record so a field missing from this entry is written as an
                            ' empty string rather than the previous record's value.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            NameQB = ""
                            DiscPct = ""

                            DiscDOM = ""
                            DueNextMonthFlag = ""
                            DayOfMonthDue = ""

                            'now get the record from quickbooks using the collection
                            termsRet = termsRetList.GetAt(curRecord)


                            'CASTED CODE TO EXTRACT QUICKBOOKS DATA
                            If Not termsRet.DateDrivenTermsRet Is Nothing Then
                                'append ID value iff it is actually populated

                                If Not termsRet.DateDrivenTermsRet.ListID Is Nothing Then
                                    ListID = termsRet.DateDrivenTermsRet.ListID.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.IsActive Is Nothing Then
                                    IsActive = termsRet.DateDrivenTermsRet.IsActive.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.TimeCreated Is Nothing Then
                                    TimeCreated = termsRet.DateDrivenTermsRet.TimeCreated.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.TimeModified Is Nothing Then
                                    TimeModified = termsRet.DateDrivenTermsRet.TimeModified.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.Name Is Nothing Then
                                    NameQB = termsRet.DateDrivenTermsRet.Name.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.DayOfMonthDue Is Nothing Then
                                    DayOfMonthDue = termsRet.DateDrivenTermsRet.DayOfMonthDue.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.DueNextMonthDays Is Nothing Then
                                    ' Stores the DueNextMonthDays value, which is written to the
                                    ' DueOnPadding column.
                                    DueNextMonthFlag = termsRet.DateDrivenTermsRet.DueNextMonthDays.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.DiscountDayOfMonth Is Nothing Then
                                    DiscDOM = termsRet.DateDrivenTermsRet.DiscountDayOfMonth.GetValue
                                End If

                                If Not termsRet.DateDrivenTermsRet.DiscountPct Is Nothing Then
                                    DiscPct = termsRet.DateDrivenTermsRet.DiscountPct.GetAsString
                                End If

                                'CREATE ROW FOR THE DATATABLE
                                myRow = ds.Tables("temp").NewRow()

                                'REPLICATE VALUES RETRIEVED FROM QB 

                                myRow("QuickbooksID") = ListID
                                myRow("IsActive") = IsActive
                                myRow("DateCreated") = TimeCreated
                                myRow("LastModified") = TimeModified
                                myRow("Name") = NameQB
                                myRow("DueOnDay") = DayOfMonthDue
                                myRow("DueOnPadding") = DueNextMonthFlag
                                myRow("DiscOnDay") = DiscDOM
                                myRow("DiscRate") = DiscPct


                                'ADD THE ROW TO THE DATA TABLE
                                ds.Tables("temp").Rows.Add(myRow)

                            End If

                            'update the bgw progress with status update
                            If recCount > 0 Then
                                worker.ReportProgress(curPercent, curCount)
                            End If
                        Else
                            ' indicate that this export was canceled by the user
                            IsSyncCancelled = True
                        End If
                    Next
                End If

            End If

        ElseIf termsRes.StatusSeverity = "Error" Then
            Throw New Exception(termsRes.StatusMessage)
        End If

        '6. NOW WRITE OUT THE RECORDS RETRIEVED TO THE DATABASE

        If IsSyncCancelled = False Then

            'indicate export job continues to completion with no further user intervention
            worker.ReportProgress(100, "Status: Finalizing ...")

            'RELEASE UNMANAGED XML OBJECTS
            termsQuery = Nothing
            msgSetResponse = Nothing
            responseList = Nothing
            termsRes = Nothing
            termsResType = Nothing
            termsRetList = Nothing
            termsRet = Nothing

            ' ncols is the last column index, used as the inclusive bound of the loop below.
            Dim ncols As Integer = ds.Tables("temp").Columns.Count - 1
            Dim nopco As Integer = ds.Tables("temp").Rows.Count
            Dim ncolsLI As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim nopcoLI As Integer = ds.Tables("tempLI").Rows.Count
            Dim myColName As String = ""
            Dim myRowItems As String = ""

            Dim rgxEngine As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            'SANITIZE THE RESULTS USING THE REGEX ENGINE 
            For Each tempRow As DataRow In ds.Tables("temp").Rows
                For j = 0 To ncols
                    If tempRow(j) IsNot DBNull.Value Then
                        tempRow(j) = rgxEngine.Replace(tempRow(j), ";")
                        tempRow(j) = Replace(tempRow(j).ToString, ",", "")
                        tempRow(j) = Replace(tempRow(j).ToString, "'", "")
                        tempRow(j) = Replace(tempRow(j).ToString, "|", "")
                    End If
                Next
            Next

            'SANITIZE LINE ITEM RESULTS IF APPLICABLE 
            If IncludeLineItems = True Then

                For Each tempRow As DataRow In ds.Tables("tempLI").Rows
                    For j = 0 To ncolsLI
                        If tempRow(j) IsNot DBNull.Value Then
                            tempRow(j) = rgxEngine.Replace(tempRow(j), ";")
                            tempRow(j) = Replace(tempRow(j).ToString, ",", "")
                            tempRow(j) = Replace(tempRow(j).ToString, "'", "")
                            tempRow(j) = Replace(tempRow(j).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'BUILD COLUMNNAME STRING FOR ITEM SHEET EXPORT 
            myColName = ""
            ' The column list and each row's value list both iterate the temp columns in the same
            ' order, so values line up with columns by position.
            Dim sb As New StringBuilder
            For Each col As DataColumn In ds.Tables("temp").Columns
                sb.Append(col.ColumnName.ToString & ",")
            Next
            myColName = sb.ToString.TrimEnd(","c)

            ' ADD VALUES TO THE TRACKING TABLE
            For Each rw As DataRow In ds.Tables("temp").Rows
                myRowItems = ""
                Dim sbRow As New StringBuilder

                For Each col As DataColumn In ds.Tables("temp").Columns
                    ' Every value is sent as a quoted text literal, including empty strings for
                    ' missing fields, and the target column's SQLType must accept it in that form.
                    sbRow.Append("'" & rw(col.ColumnName).ToString & "',")
                Next
                myRowItems = sbRow.ToString.TrimEnd(","c)
                thread_dbCmd.CommandText = "INSERT INTO ExportResults (" & myColName & ") VALUES (" & myRowItems & ")"
                thread_dbCmd.ExecuteNonQuery()
            Next

            'ADD TO LineItemResults IF APPLICABLE 
            If IncludeLineItems = True Then
                Dim myRowItemsLI As String = ""
                Dim myColNameLI As String = ""
                Dim sbLI As New StringBuilder

                For Each col As DataColumn In ds.Tables("tempLI").Columns
                    sbLI.Append(col.ColumnName.ToString & ",")
                Next
                myColNameLI = sbLI.ToString.TrimEnd(","c)

                'NOW POPULATE COLUMN VALUES
                For Each rw As DataRow In ds.Tables("tempLI").Rows
                    myRowItemsLI = ""
                    Dim sbRowLI As New StringBuilder

                    For Each col As DataColumn In ds.Tables("tempLI").Columns
                        sbRowLI.Append("'" & rw(col.ColumnName).ToString & "',")
                    Next
                    myRowItemsLI = sbRowLI.ToString.TrimEnd(","c)
                    thread_dbCmd.CommandText = "INSERT INTO LineItemResults (" & myColNameLI & ") VALUES (" & myRowItemsLI & ")"
                    thread_dbCmd.ExecuteNonQuery()
                Next

            End If

            'now drop columns based on the entries in the deselected fields
            ' DROP TABLE STRUCTURE OF ALL FIELDS WHICH HAVE BEEN DESELECTED BY THE USER TO REDUCE TABLE CLUTTER 
            thread_dbCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            colRead.Close()
            colRead = thread_dbCmd.ExecuteReader

            Do While (colRead.Read)
                If colRead(0) IsNot DBNull.Value Then
                    ' Only ExportResults is trimmed here. LineItemResults keeps every column added
                    ' for it.
                    thread_dbCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & colRead(0).ToString
                    thread_dbCmd.ExecuteNonQuery()
                End If
            Loop

            '7. REPORT SUCCESS AND EXIT FROM QUICKBOOKS BEFORE EXITING FROM THE EXPORT FORM TO THE MAIN UI 
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' Step 1 has already rebuilt and emptied the tracking tables, so a cancelled export
            ' leaves ExportResults empty with every field's column present.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        thread_dbCmd.Dispose()
        colRead.Dispose()
        ds.Tables.Clear()
        ds.Dispose()

    End Sub

End Module
