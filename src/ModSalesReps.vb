Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlServerCe
Imports Interop.QBFC10
Imports System.Text


''' <summary>
''' Runs the sales rep export on a BackgroundWorker. It rebuilds ExportResults from the saved Fields
''' settings, cleans each value and inserts it as a row.
''' </summary>
Module ModSalesReps

    Private worker As BackgroundWorker

    '   AN IMPORTANT NOTE ON THE rgxPattern REGULAR EXPRESSION:

    '   If you need to do any tweaking to the regular expression pattern within rgxPattern, I would strongly 
    '   suggest setting up a testing environment. Regex is a pain in the butt to debug, and won't throw any
    '   errors even if your pattern is returning wonky results. 

    '   Pattern which DOES work for removing newlines, tabs and vertical lines.

    Private rgxPattern As String = "[\n\r\t\v]"

    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    Private IsSyncCancelled As Boolean = False
    Private IncludeLineItems As Boolean
    Private IncludeCustomItems As Boolean

    Private conFailMsg As String = Nothing
    Private StartDate As Date
    Private EndDate As Date
    ''' <summary>
    ''' Selects which rows of Fields and LineItemFields describe this export.
    ''' </summary>
    Private FieldType As String = "Sales Reps"

    'Variables for Quickbooks.
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every run and is reopened in each InitializeBW.
    ''' </summary>
    Private SessMgr As New QBSessionManager

    'Variables for SQL
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = DATABASE_PASSWORD_PLACEHOLDER")

    Public Sub InitializeBW()

        ' Keeps AbortBW from touching worker while the connections are being set up.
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

        Dim strAppName As String

        Dim applicationLoginID As String = ""
        Dim applicationPassword As String = ""

        'QB settings
        strAppName = My.Settings.QBAppName
        Dim strQBversion As String = My.Settings.QBRelease
        Dim intImplementationLevel As Short = My.Settings.QBImplementation

        Try
            ' The request version and implementation level come from settings and must match what
            ' the company file's SDK accepts.
            msgSetRq = SessMgr.CreateMsgSetRequest(strQBversion, intImplementationLevel, 0)
            SessMgr.OpenConnection(applicationLoginID, strAppName.ToString)
            SessMgr.BeginSession(applicationPassword, ENOpenMode.omDontCare)
        Catch ex As Exception
            ' A failed connection is remembered in the saved settings as QBConOK = False.
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may never have opened, so errors from ending or closing it are ignored.
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try

        ' The local file is opened only once the Quickbooks connection has succeeded, so a
        ' Quickbooks failure leaves thread_conn closed.
        If isQBConFailure = False Then
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch
                End Try
            End Try

        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isQBConFailure = False And isSQLConFailure = False Then
            worker = New BackgroundWorker

            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True

            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared only after worker is built and wired up, just before it starts.
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    Private Sub DisposeBW()

        ' One Try covers every step, so the first exception stops the remaining cleanup and is
        ' swallowed.
        Try
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch ex As Exception

        End Try

    End Sub

    Public Sub AbortBW()
        ' While InitializeBW is still running, worker may not exist yet or may belong to a
        ' previous run, so cancel requests are ignored until it is started.
        If isInitializing = False Then
            worker.CancelAsync()
        End If
    End Sub

    'Work complete, update program status and clean up.
    Private Sub OnWorkComplete( _
        ByVal sender As Object, _
        ByVal e As RunWorkerCompletedEventArgs)

        ' Both branches release the connections before the UI is told the outcome.
        If Not e.Error Is Nothing Then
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

    Private Sub OnProgressChanged( _
        ByVal sender As Object, _
        ByVal e As ProgressChangedEventArgs)
        ' Invoke runs ChangeProgressBar on the thread that owns Start, so the controls are only
        ' changed there.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' perc stays within 0 to 100. A Value outside the bar's Minimum to Maximum range throws.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' Just killing some time while the end user asks himself why he is
        ' just sitting there staring at his screen.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        'Clean up unwanted fields from the export table
        Dim cmdClean As New SqlCeCommand
        cmdClean.Connection = thread_conn
        cmdClean.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"

        Dim rdr_Columns4Del As SqlCeDataReader = cmdClean.ExecuteReader()

        While rdr_Columns4Del.Read
            If rdr_Columns4Del(0) IsNot DBNull.Value Then

                ' Every column except RowID is dropped first, so the ADD COLUMN pass below never
                ' collides with a column left over from an earlier export.
                If Not rdr_Columns4Del(0).ToString = "RowID" Then
                    cmdClean.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + rdr_Columns4Del(0).ToString
                    cmdClean.ExecuteNonQuery()
                End If

            End If
        End While

        'Make sure all needed fields are in the export table
        rdr_Columns4Del.Close()
        cmdClean.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        rdr_Columns4Del = cmdClean.ExecuteReader()

        While rdr_Columns4Del.Read
            If rdr_Columns4Del(0) IsNot DBNull.Value Then
                ' Column name and type come straight from the Fields rows for FieldType. Two rows
                ' with the same FieldName would make the second ADD fail.
                cmdClean.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + rdr_Columns4Del(0).ToString + " " + rdr_Columns4Del(1).ToString
                cmdClean.ExecuteNonQuery()
            End If
        End While

        'Empty export table before putting in new info.
        cmdClean.CommandText = "DELETE From ExportResults"
        cmdClean.ExecuteNonQuery()

        If IncludeLineItems = True Then
            rdr_Columns4Del.Close()
            cmdClean.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"

            rdr_Columns4Del = cmdClean.ExecuteReader()

            While rdr_Columns4Del.Read
                If rdr_Columns4Del(0) IsNot DBNull.Value Then

                    If Not rdr_Columns4Del(0).ToString = "RowID" Then
                        cmdClean.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + rdr_Columns4Del(0).ToString
                        cmdClean.ExecuteNonQuery()
                    End If

                End If
            End While

            'Make sure all needed fields are in the export table
            rdr_Columns4Del.Close()
            cmdClean.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr_Columns4Del = cmdClean.ExecuteReader()

            While rdr_Columns4Del.Read
                If rdr_Columns4Del(0) IsNot DBNull.Value Then
                    cmdClean.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + rdr_Columns4Del(0).ToString + " " + rdr_Columns4Del(1).ToString
                    cmdClean.ExecuteNonQuery()
                End If
            End While

            'Empty export table before putting in new info.
            cmdClean.CommandText = "DELETE From LineItemResults"
            cmdClean.ExecuteNonQuery()
        End If

        'Declare all variables so I don't get confused and can find these later
        'NBNB BEGIN QB variables 
        Dim rqRq As ISalesRepQuery = Nothing
        Dim respMsgSet As IMsgSetResponse = Nothing
        Dim streamList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim typeResp As IResponseType = Nothing
        Dim retList As ISalesRepRetList = Nothing
        Dim ret As ISalesRepRet = Nothing
        Dim index3 As Integer = 0
        Dim linecount As Integer = 0

        ' roeContinue lets the session keep processing after a request error instead of stopping.
        ' Here it only matters for the single query appended below.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        rqRq = msgSetRq.AppendSalesRepQueryRq

        'Set the active status filter.
        rqRq.ORListQuery.ListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)

        'NBNB END QB variables

        'NBNB BEGIN SQL variables

        'Datasets temp tables to store results from Quickbooks until they can be cleaned and ready for export into local sqlCE DB

        Dim ds As New DataSet
        ds.Tables.Add("temp")           'stores the results from the query yet to be cleaned.
        ds.Tables.Add("tempLI")         'stores line items list

        Dim dr_NewRow As DataRow = Nothing          'Used only as a variable
        Dim dr_NewLIRow As DataRow = Nothing        'used only as a variable

        'NBNB END SQL variables
        'NBNB BEGIN Variables for actual QB statement
        Dim strIDstr3 As String = Nothing
        Dim strTimeCreate3 As String = Nothing
        Dim strTimeModified3 As String = Nothing
        Dim strInitials3 As String = Nothing
        Dim strName3 As String = Nothing
        Dim strActive3 As String = Nothing

        'NBNB END variables for actual QB statement

        '_______________________________________________________
        '_______________________________________________________

        'For export Table

        rdr_Columns4Del.Close()
        cmdClean.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        rdr_Columns4Del = cmdClean.ExecuteReader()

        'Add to the temporary table, which wil be used to CLEAN the fields from the products and create the rows
        'to export into SQLCE table. 

        While rdr_Columns4Del.Read
            ' The temp columns follow the Fields order, and that order is also used for the INSERT
            ' column list and values.
            ds.Tables("temp").Columns.Add(rdr_Columns4Del(0).ToString)
        End While

        'Do the same for Line Items
        If IncludeLineItems = True Then
            rdr_Columns4Del.Close()
            cmdClean.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            rdr_Columns4Del = cmdClean.ExecuteReader()

            While rdr_Columns4Del.Read
                ds.Tables("tempLI").Columns.Add(rdr_Columns4Del(0).ToString)
            End While

        End If

        'NBNB BEGIN Variables for sub cancelable work

        'NBNB BEGIN QB variables
        strName3 = Nothing
        strIDstr3 = Nothing
        strActive3 = Nothing
        strTimeCreate3 = Nothing
        strTimeModified3 = Nothing
        strInitials3 = Nothing

        'NBNB END QB variables

        'Time to stream results from request!
        respMsgSet = SessMgr.DoRequests(msgSetRq)

        ' (trust but verify) Copy the response list

        streamList = respMsgSet.ResponseList

        ' Copy the response and the status code out

        response = streamList.GetAt(0)

        ' An error status ends the export with its message. Any other nonzero status still falls
        ' through to finalizing, so the export completes with zero rows rather than failing.
        If response.StatusCode = 0 Then
            typeResp = response.Type

            If typeResp.GetValue() = ENResponseType.rtSalesRepQueryRs Then
                retList = response.Detail
                ' linecount is the last index, so an empty list gives -1 and the loop below is
                ' skipped.
                linecount = retList.Count - 1

                If linecount + 1 > 0 Then
                    Dim perc As Double = 0

                    Dim status As String = ""

                    For index3 = 0 To linecount

                        'This thread will halt if not checked regularly for a a pending cancellation.
                        If worker.CancellationPending = False Then

                            ' Progress is the zero-based index over the last index, so the last
                            ' record reaches 100. For example, with 5 records linecount is 4, and
                            ' record 3 (index 2) gives 2 / 4 * 100 = 50. With one record this is 0
                            ' / 0, which is NaN.
                            perc = index3 / linecount * 100

                            'NBNB BEGIN - FOR UPDATING STATUS

                            status = "Status: Exporting record # " & (index3 + 1).ToString & " of " & (linecount + 1).ToString

                            'NBNB END - FOR UPDATING STATUS

                            strIDstr3 = ""
                            strActive3 = ""
                            strTimeCreate3 = ""
                            strTimeModified3 = ""
                            strInitials3 = ""
                            strName3 = ""

                            ret = retList.GetAt(index3)

                            ' Absent optional fields come back as Nothing and leave the empty
                            ' string. IsActive and the time stamps are turned into text at this
                            ' point.
                            If Not (ret.ListID Is Nothing) Then
                                strIDstr3 = ret.ListID.GetValue()
                            End If

                            If Not (ret.IsActive Is Nothing) Then
                                strActive3 = ret.IsActive.GetValue()
                            End If

                            If Not (ret.TimeCreated Is Nothing) Then
                                strTimeCreate3 = ret.TimeCreated.GetValue()
                            End If

                            If Not (ret.TimeModified Is Nothing) Then
                                strTimeModified3 = ret.TimeModified.GetValue()
                            End If

                            If Not (ret.Initial Is Nothing) Then
                                strInitials3 = ret.Initial.GetValue()
                            End If

                            If Not (ret.SalesRepEntityRef Is Nothing) Then
                                If Not (ret.SalesRepEntityRef.FullName Is Nothing) Then
                                    strName3 = ret.SalesRepEntityRef.FullName.GetValue()
                                End If
                            End If

                            'Write this to a datarow in the datastore ds.temp so they can be cleaned and put into the apropriate
                            'datarow object

                            dr_NewRow = ds.Tables("temp").NewRow
                            'Add information here to datarow so that it can later be cleaned by the regex function pool.

                            dr_NewRow("QuickbooksID") = strIDstr3
                            dr_NewRow("IsActive") = strActive3
                            dr_NewRow("DateCreated") = strTimeCreate3
                            dr_NewRow("LastModified") = strTimeModified3
                            dr_NewRow("Initials") = strInitials3
                            dr_NewRow("Name") = strName3

                            ds.Tables("temp").Rows.Add(dr_NewRow)

                            ' With a single record linecount is 0 and perc is NaN, which cannot be
                            ' passed as a progress value, so that case reports nothing here.
                            If linecount > 0 Then
                                worker.ReportProgress(perc, status)
                            End If


                        Else
                            ' Cancellation does not leave the loop. The remaining iterations only
                            ' skip their work, and the flag is set again on each one.
                            IsSyncCancelled = True
                        End If

                    Next

                End If

            End If

        ElseIf response.StatusSeverity = "Error" Then
            Throw New Exception(response.StatusMessage)
        End If

        ' Clean up the fields and make SQL safe

        If Not IsSyncCancelled Then

            ' Set to 100 here because a single record never reported progress inside the loop.
            worker.ReportProgress(100, "Status: Finalizing ...")

            'NBNB BEGIN QB variables
            rqRq = Nothing
            respMsgSet = Nothing
            streamList = Nothing
            response = Nothing
            typeResp = Nothing
            retList = Nothing
            ret = Nothing
            'NBNB END QB variables

            Dim varColCount As Integer = ds.Tables("temp").Columns.Count - 1
            Dim varRowCount As Integer = ds.Tables("temp").Rows.Count

            Dim varLIColCount As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim varLIRowCount As Integer = ds.Tables("tempLI").Rows.Count

            Dim stringCounter As Integer = 0
            Dim stringCounterLI As Integer = 0

            '   For some reason, the VB.net replace function seems to screw up HARD (like it just flat out
            '   ignore anything not specified for searching) when it come to trying to strip out those 
            '   pesky symbols from the numpad. Probably has something to do with the fact they are the
            '   byte equivalent of newlines and the like. Anyhoo, short form, we use a regular expression
            '   pool to pass our data through and have it replace any of those problem characters with a 
            '   semicolon. Not REALLY sure why it works but the VB.net replace function DOESN'T, but 
            '   I'm just glad it does. If you ever notice something is hinky during an export, make sure 
            '   the problem doesn't lie within this bit of code, as it is the biggest per line culprit for
            '   causing delay on larger inventory lists.

            Dim nameReplaceRegx As New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Each newline, carriage return, tab or vertical tab becomes ";" one character at a
            ' time. After that, commas, apostrophes and pipes are removed. For example, "O'Brien,
            ' J" + CRLF + "East|1" becomes "OBrien J;;East1".
            For Each row As DataRow In ds.Tables("temp").Rows
                For stringCounter = 0 To varColCount
                    If Not row(stringCounter) Is DBNull.Value Then
                        'You will require a Regex like that below for certain fields.
                        row(stringCounter) = nameReplaceRegx.Replace(row(stringCounter), ";")

                        'But the rest you'll want to put through to the Effing Standard Replace function wich does a
                        'marvellous job of cleaning things up.
                        row(stringCounter) = Replace(row(stringCounter).ToString, ",", "")
                        row(stringCounter) = Replace(row(stringCounter).ToString, "'", "")
                        row(stringCounter) = Replace(row(stringCounter).ToString, "|", "")

                    End If
                Next
            Next

            If IncludeLineItems = True Then
                For Each row As DataRow In ds.Tables("tempLI").Rows
                    For stringCounterLI = 0 To varLIColCount
                        If Not row(stringCounterLI) Is DBNull.Value Then
                            'You will require a Regex like that below for certain fields.
                            row(stringCounterLI) = nameReplaceRegx.Replace(row(stringCounterLI), ";")

                            'But the rest you'll want to put through to the Effing Standard Replace function wich does a
                            'marvellous job of cleaning things up.
                            row(stringCounterLI) = Replace(row(stringCounterLI).ToString, ",", "")
                            row(stringCounterLI) = Replace(row(stringCounterLI).ToString, "'", "")
                            row(stringCounterLI) = Replace(row(stringCounterLI).ToString, "|", "")

                        End If
                    Next
                Next
            End If

            'Get the Columns which are actually in the temp table, used in the creation of the select/insert statement
            Dim sourceColumns As String = ""
            Dim sc As New StringBuilder
            For Each Column As DataColumn In ds.Tables("temp").Columns
                sc.Append(Column.ColumnName.ToString & ",")
            Next
            ' Drops the trailing comma, turning "QuickbooksID,IsActive," into
            ' "QuickbooksID,IsActive".
            sourceColumns = sc.ToString.TrimEnd(CChar(","))

            For Each row As DataRow In ds.Tables("temp").Rows
                Dim varValues As String = ""
                Dim sv As New StringBuilder
                For Each Column As DataColumn In ds.Tables("temp").Columns
                    ' Every value goes in as a quoted text literal, whatever the column's SQLType.
                    ' Apostrophes were stripped above so that a value cannot close its own quotes.
                    sv.Append("'" & row(Column.ColumnName).ToString & "',")
                Next
                varValues = sv.ToString.TrimEnd(CChar(","))


                cmdClean.CommandText = "INSERT INTO ExportResults (" & sourceColumns & ") VALUES (" & varValues & ")"
                cmdClean.ExecuteNonQuery()
            Next

            'Get the columns for Line Items.
            If IncludeLineItems = True Then

                Dim sourceLIColumns As String = ""
                Dim scLI As New StringBuilder
                For Each Column As DataColumn In ds.Tables("tempLI").Columns
                    scLI.Append(Column.ColumnName.ToString & ",")
                Next
                sourceLIColumns = scLI.ToString.TrimEnd(CChar(","))

                For Each row As DataRow In ds.Tables("tempLI").Rows
                    Dim varLIValues As String = ""
                    Dim sv As New StringBuilder
                    For Each Column As DataColumn In ds.Tables("tempLI").Columns
                        sv.Append("'" & row(Column.ColumnName).ToString & "',")
                    Next
                    varLIValues = sv.ToString.TrimEnd(CChar(","))

                    cmdClean.CommandText = "INSERT INTO LineItemResults (" & sourceLIColumns & ") VALUES (" & varLIValues & ")"
                    cmdClean.ExecuteNonQuery()
                Next

            End If

            'Delete unwanted columns.

            rdr_Columns4Del.Close()
            cmdClean.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            rdr_Columns4Del = cmdClean.ExecuteReader()

            While rdr_Columns4Del.Read
                If rdr_Columns4Del(0) IsNot DBNull.Value Then
                    cmdClean.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + rdr_Columns4Del(0).ToString
                    cmdClean.ExecuteNonQuery()
                End If
            End While

            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' ExportResults has already been emptied at this point, so a cancelled export leaves
            ' no rows behind.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        cmdClean.Dispose()
        rdr_Columns4Del.Dispose()
        ds.Tables.Clear()
        ds.Dispose()

    End Sub

End Module
