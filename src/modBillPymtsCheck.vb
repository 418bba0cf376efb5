' Exports QuickBooks bill payments made by check within a chosen date range into a local SQL
' Server CE data file, optionally with their applied transactions and custom fields. InitializeBW
' runs on the UI thread: it reads options from the Start form, opens a QuickBooks session and the
' data-file connection, and on success starts a BackgroundWorker. That worker's OnWork does the
' export, while OnProgressChanged and OnWorkComplete report back to Start. State lives in
' module-level fields, so the session manager, request set and connection that InitializeBW opens
' are the same objects OnWork uses and DisposeBW closes. OnWork rebuilds the result tables'
' columns from the Fields and LineItemFields lists, runs one query and stages rows in an in-memory
' DataSet, then strips characters, inserts the rows and drops the columns the user excluded.
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports Interop

''' <summary>
''' Every field below is shared by all runs. InitializeBW resets the flags on each call, but the
''' session manager, request set and connection objects are created once and then reopened and
''' reused.
''' </summary>
Module ModBillPymtsCheck

    ''' <summary>
    ''' True only while InitializeBW is connecting. AbortBW ignores cancel requests during this
    ''' window because no worker is running yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    ''' <summary>
    ''' Set when creating the request set or opening the QuickBooks connection or session throws. In
    ''' that case the data file is never opened, so at most one of the two failure flags is set per
    ''' run.
    ''' </summary>
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    ''' <summary>
    ''' Holds the exception message from whichever connection step failed, and is appended to that
    ''' step's failure dialog.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancel. OnWork never sets e.Cancel, so OnWorkComplete
    ''' reads this flag to choose ExportCancelled over ExportComplete.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' StartDate and EndDate are copied from the Start form's date pickers in InitializeBW. OnWork
    ''' drops their time of day before filtering.
    ''' </summary>
    Private StartDate As New DateTime()
    Private EndDate As New DateTime()
    ''' <summary>
    ''' Mirrors RB_IncludeItems. When True, OnWork also rebuilds and fills LineItemResults and asks
    ''' QuickBooks for applied transactions.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' Mirrors RB_IncludeCustom. When True, the query requests custom fields, and OnWork may add
    ''' CSTM_ columns to ExportResults at run time.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    ''' <summary>
    ''' Key that selects this export's rows from the Fields table (column FieldType) and from
    ''' LineItemFields (column RecordType).
    ''' </summary>
    Private FieldType As String = "Bill Payments By Check"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab. Each match becomes ";" before
    ''' insert, so every value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' A new worker is created on each successful InitializeBW, and DisposeBW disposes it.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' Built in InitializeBW and filled by OnWork. DisposeBW clears its requests so that the next
    ''' run appends its query to an empty set.
    ''' </summary>
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' A single session manager lives for the module's lifetime. Each run opens and ends its own
    ''' connection and session on it.
    ''' </summary>
    Private SessMgr As New QBFC10.QBSessionManager()
    ''' <summary>
    ''' Every command in OnWork runs on this connection. InitializeBW opens it and DisposeBW closes
    ''' it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DATA_FILE_PASSWORD")

    ''' <summary>
    ''' Must be called on the UI thread, because it reads Start's controls and shows dialogs. Only
    ''' the branch with no connection failure starts the worker.
    ''' </summary>
    Public Sub InitializeBW()
        isInitializing = True
        ' Flags are reset so that a previous run's failure or cancel does not carry into this one.
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        ' The dates are read here because OnWork runs on a worker thread and does not touch the
        ' form's controls.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        '''''''''''''''''''''''''''''''''''''''''
        '   Attempting To Connect To QuickBooks '
        '''''''''''''''''''''''''''''''''''''''''

        Dim QB_REGPART As String = ""
        Dim QB_ApplicationName As String = My.Settings.QBAppName
        Dim inputQBRelease As String = My.Settings.QBRelease
        Dim QBPlatform As Short = My.Settings.QBImplementation

        ' The request set is built from the QBRelease and QBImplementation settings, and the
        ' connection is opened under the application name from settings.
        Try
            ' Create the message set request and open the session
            msgSetRq = SessMgr.CreateMsgSetRequest(inputQBRelease, QBPlatform, 0)

            SessMgr.OpenConnection("", QB_ApplicationName.ToString)
            ' An empty file path makes QuickBooks use the company file it currently has open.
            ' omDontCare accepts whichever open mode QuickBooks is already in.
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' Records the failure in the saved settings as QBConOK False, so the state persists
            ' after the application closes.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection each have their own Try, because the failure may come
            ' before either was opened, and a throw from one must not skip the other.
            Try
                SessMgr.EndSession()
            Catch exx As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
        End Try

        ' The data file is opened only after QuickBooks succeeded, so a QuickBooks failure leaves
        ' thread_conn closed.
        If isQBConFailure = False Then
            'SQL Data File Connection Section'
            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        '''''''''''''''''''''''''''''''''''''''''''
        'Determine If Connection Needs To Abort'
        '''''''''''''''''''''''''''''''''''''''''''

        If isQBConFailure Then
            ' Cleared before the dialog, because this run ends here and no worker will start.
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' This branch is reached only after QuickBooks opened successfully, so its session and
        ' connection are ended before the user is told.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch exx As Exception
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' This is the only path that creates and starts a worker. Both failure branches have
        ' already called ExportCancelled.
        If isQBConFailure = False And isSQLConFailure = False Then

            '''''''''''''''''''''''''''''''''''''''''''
            'Run Sync Background Worker To Begin Sync'
            '''''''''''''''''''''''''''''''''''''''''''

            worker = New BackgroundWorker
            worker.WorkerReportsProgress = True
            ' Cancellation support lets AbortBW's CancelAsync set CancellationPending, which
            ' OnWork polls once per record.
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete

            ' Cleared immediately before RunWorkerAsync, so any AbortBW call from this point on
            ' reaches CancelAsync.
            isInitializing = False
            worker.RunWorkerAsync()

        End If
    End Sub

    ''' <summary>
    ''' Closes the data file, disposes the worker, clears the request set, then ends the QuickBooks
    ''' session and connection, in that order. All steps share one Try, so an exception in an
    ''' earlier step skips the later ones without any message.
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
    ''' Only requests cancellation. OnWork keeps running until its record loop finishes, then the
    ''' normal completion path runs.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then

        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' e.Error is set when OnWork throws, including the exception raised for an error status from
    ''' QuickBooks. DisposeBW runs before Start is notified in every branch, so the session is
    ''' closed before the form reacts.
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
        ' Marshals the update onto Start's UI thread through Invoke, with UserState passed as the
        ' status text.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke. The percentage must be within the progress bar's
    ''' range, and OnWork only reports values from 0 to 100.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''
    'Main Program That Runs In Background Worker'
    '''''''''''''''''''''''''''''''''''''''''''''
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        Dim i As Integer
        Dim counter As Integer

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Rebuild the ExportResults table from the current field list
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        ' One command object is reused for every statement in this method, all on the connection
        ' opened in InitializeBW.
        Dim thread_cmd As New SqlCeCommand()
        thread_cmd.Connection = thread_conn

        ' Delete all columns in data file except RowID
        thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim dReader As SqlCeDataReader
        dReader = thread_cmd.ExecuteReader()
        While dReader.Read()
            If IsDBNull(dReader(0)) = False Then
                If dReader(0).ToString <> "RowID" Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dReader(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End If
        End While
        dReader.Close()

        ' Add in columns that are in the list
        thread_cmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        dReader = thread_cmd.ExecuteReader()
        While dReader.Read()
            If IsDBNull(dReader(0)) = False Then
                thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dReader(0).ToString & " " & dReader(1).ToString
                thread_cmd.ExecuteNonQuery()
            End If
        End While
        dReader.Close()

        ' Completely empty the table, since we're going to reinsert everything
        thread_cmd.CommandText = "DELETE From ExportResults"
        thread_cmd.ExecuteNonQuery()

        ' Repeat entire process for LineItemResults
        If IncludeLineItems Then

            ' The same rebuild is applied to LineItemResults, driven by LineItemFields keyed on
            ' RecordType. When line items are off, this table keeps whatever it held before.
            thread_cmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            dReader = thread_cmd.ExecuteReader()
            While dReader.Read()
                If IsDBNull(dReader(0)) = False Then
                    If dReader(0).ToString <> "RowID" Then
                        thread_cmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & dReader(0).ToString
                        thread_cmd.ExecuteNonQuery()
                    End If
                End If
            End While
            dReader.Close()

            thread_cmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            dReader = thread_cmd.ExecuteReader()
            While dReader.Read()
                If IsDBNull(dReader(0)) = False Then
                    thread_cmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & dReader(0).ToString & " " & dReader(1).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While
            dReader.Close()

            thread_cmd.CommandText = "DELETE From LineItemResults"
            thread_cmd.ExecuteNonQuery()

        End If

        'Declare important objects for QBFC connection
        Dim BillPaymentCheckRq As QBFC10.IBillPaymentCheckQuery = Nothing
        Dim BillPaymentCheckRet As QBFC10.IBillPaymentCheckRetList = Nothing
        Dim bpRet As QBFC10.IBillPaymentCheckRet = Nothing

        Dim ind As Integer = Nothing
        Dim resultCount As Integer = Nothing

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Establish Fields and Variables For Data Transfer

        Dim BillPaymentCheckQBID As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim TxnNumber As String = Nothing
        Dim Payee As String = Nothing
        Dim APAcct As String = Nothing
        Dim TxnDate As String = Nothing
        Dim BankAccount As String = Nothing
        Dim Amount As String = Nothing
        Dim RefNumber As String = Nothing
        Dim Memo As String = Nothing
        Dim PayeeAddr1 As String = Nothing
        Dim PayeeAddr2 As String = Nothing
        Dim PayeeAddr3 As String = Nothing
        Dim PayeeCity As String = Nothing
        Dim PayeeState As String = Nothing
        Dim PayeeZip As String = Nothing
        Dim PayeeCountry As String = Nothing
        Dim IsToBePrinted As String = Nothing
        Dim ParentTxnQBID As String = Nothing
        Dim TxnQBID As String = Nothing
        Dim TxnType As String = Nothing
        Dim TxnDateLI As String = Nothing
        Dim RefNumLI As String = Nothing
        Dim BalRemaining As String = Nothing
        Dim AmountLI As String = Nothing
        Dim DiscAmt As String = Nothing
        Dim DiscAcct As String = Nothing

        Dim CustomFieldName As String = Nothing
        Dim CustomFieldValue As String = Nothing

        Dim NewRowTemp As DataRow
        Dim NewRowTempLineItems As DataRow

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Create QBFC Query of All Selected Records in Date Range               '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim BillPymtRes As QBFC10.IMsgSetResponse = Nothing
        Dim resListalt As QBFC10.IResponseList = Nothing
        Dim responseorig As QBFC10.IResponse = Nothing
        Dim responsetype As QBFC10.IResponseType = Nothing
        BillPaymentCheckRet = Nothing
        bpRet = Nothing
        ind = Nothing
        resultCount = 0

        ' roeContinue tells QuickBooks to keep processing the set after a request error. Here the
        ' set holds only the one query appended next.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue
        ' The single query in the set, so its response is later read at index 0.
        BillPaymentCheckRq = msgSetRq.AppendBillPaymentCheckQueryRq()

        If IncludeCustomItems Then
            ' OwnerID "0" asks QuickBooks to return custom-field data extensions, which are read
            ' from DataExtRetList below.
            BillPaymentCheckRq.OwnerIDList.Add("0")
        End If

        If IncludeLineItems Then
            ' Controls whether each returned payment carries its AppliedToTxnRetList, which feeds
            ' the line-item rows.
            BillPaymentCheckRq.IncludeLineItems.SetValue(True)
        Else
            BillPaymentCheckRq.IncludeLineItems.SetValue(False)
        End If

        ' Filter on the selected transaction date range
        BillPaymentCheckRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(DateTime.Parse(StartDate.ToShortDateString))
        BillPaymentCheckRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(DateTime.Parse(EndDate.ToShortDateString))

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Create Temporary DataSet and Table For Temp Waiting Inserts       
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ds_temp As New DataSet
        ds_temp.Tables.Add("temp")
        ds_temp.Tables.Add("tempLI")
        NewRowTemp = Nothing
        NewRowTempLineItems = Nothing

        ' Columns are added without a type, so every staged value is a string. They follow the
        ' same Fields order used to rebuild ExportResults.
        thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        dReader = thread_cmd.ExecuteReader()
        While dReader.Read()
            ds_temp.Tables("temp").Columns.Add(dReader(0).ToString)
        End While
        dReader.Close()

        ' When line items are off, tempLI keeps zero columns and receives no rows.
        If IncludeLineItems Then
            thread_cmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            dReader = thread_cmd.ExecuteReader()
            While dReader.Read()
                ds_temp.Tables("tempLI").Columns.Add(dReader(0).ToString)
            End While
            dReader.Close()
        End If

        BillPaymentCheckQBID = Nothing
        TimeCreated = Nothing
        TimeModified = Nothing
        TxnNumber = Nothing
        Payee = Nothing
        APAcct = Nothing
        TxnDate = Nothing
        BankAccount = Nothing
        Amount = Nothing
        RefNumber = Nothing
        Memo = Nothing
        PayeeAddr1 = Nothing
        PayeeAddr2 = Nothing
        PayeeAddr3 = Nothing
        PayeeCity = Nothing
        PayeeState = Nothing
        PayeeZip = Nothing
        PayeeCountry = Nothing
        IsToBePrinted = Nothing
        ParentTxnQBID = Nothing
        TxnQBID = Nothing
        TxnType = Nothing
        TxnDateLI = Nothing
        RefNumLI = Nothing
        BalRemaining = Nothing
        AmountLI = Nothing
        DiscAmt = Nothing
        DiscAcct = Nothing
        CustomFieldName = Nothing
        CustomFieldValue = Nothing

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Execute QBFC Query                                                    '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        BillPymtRes = SessMgr.DoRequests(msgSetRq)
        resListalt = BillPymtRes.ResponseList
        responseorig = resListalt.GetAt(0)

        Dim percentage As Double
        Dim curText As String

        ' An error status ends the run with its message. Any other non-zero status skips the loop
        ' entirely. IsSyncCancelled stays False, so the tables are left empty and the run still ends
        ' in ExportComplete.
        If responseorig.StatusCode = 0 Then
            responsetype = responseorig.Type
            If responsetype.GetValue() = QBFC10.ENResponseType.rtBillPaymentCheckQueryRs Then
                BillPaymentCheckRet = responseorig.Detail

                ' Holds the last index, not the count. For example, 5 returned payments give 4,
                ' and none gives -1, which the next check skips.
                resultCount = BillPaymentCheckRet.Count - 1

                If resultCount + 1 > 0 Then
                    percentage = 0
                    curText = ""
                    ' The loop never exits early. After a cancel, each remaining iteration only
                    ' sets IsSyncCancelled and stages nothing.
                    For counter = 0 To resultCount
                        If worker.CancellationPending = False Then
                            ' For example, with 5 records, resultCount is 4; at counter 2 this
                            ' gives 2 / 4 × 100 = 50, and curText reads "record # 3 of 5". The
                            ' last record reaches 100.
                            percentage = (CDbl(counter) / CDbl(resultCount)) * 100
                            curText = "Status: Exporting record # " & (counter + 1).ToString & " of " & (resultCount + 1).ToString

                            '        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            '        ' CLEAR ALL VARIABLES TO PREVENT DUPLICATION OF LAST RECORD '
                            '        ' AS NEW VARIABLE WILL NOT POPULATE IF IT DOESN'T EXIST     '
                            '        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            BillPaymentCheckQBID = ""
                            TimeCreated = ""
                            TimeModified = ""
                            TxnNumber = ""
                            Payee = ""
                            APAcct = ""
                            TxnDate = ""
                            BankAccount = ""
                            Amount = ""
                            RefNumber = ""
                            Memo = ""
                            PayeeAddr1 = ""
                            PayeeAddr2 = ""
                            PayeeAddr3 = ""
                            PayeeCity = ""
                            PayeeState = ""
                            PayeeZip = ""
                            PayeeCountry = ""
                            IsToBePrinted = ""

                            bpRet = BillPaymentCheckRet.GetAt(counter)

                            ' Pull values from the result set for current transaction record
                            If bpRet.TxnID IsNot Nothing Then
                                BillPaymentCheckQBID = bpRet.TxnID.GetValue()
                            End If

                            If bpRet.TimeCreated IsNot Nothing Then
                                ' The DateTime returned here is converted to String implicitly by
                                ' Visual Basic, so the stored text follows the current culture's
                                ' date format.
                                TimeCreated = bpRet.TimeCreated.GetValue()
                            End If
                            If bpRet.TimeModified IsNot Nothing Then
                                TimeModified = bpRet.TimeModified.GetValue()
                            End If

                            If bpRet.TxnNumber IsNot Nothing Then
                                TxnNumber = bpRet.TxnNumber.GetValue()
                            End If
                            If bpRet.PayeeEntityRef IsNot Nothing Then
                                If bpRet.PayeeEntityRef.FullName IsNot Nothing Then
                                    Payee = bpRet.PayeeEntityRef.FullName.GetValue()
                                End If
                            End If
                            If bpRet.APAccountRef IsNot Nothing Then
                                If bpRet.APAccountRef.FullName IsNot Nothing Then
                                    APAcct = bpRet.APAccountRef.FullName.GetValue()
                                End If
                            End If
                            If bpRet.TxnDate IsNot Nothing Then
                                TxnDate = bpRet.TxnDate.GetValue()
                            End If
                            If bpRet.BankAccountRef IsNot Nothing Then
                                If bpRet.BankAccountRef.FullName IsNot Nothing Then
                                    BankAccount = bpRet.BankAccountRef.FullName.GetValue()
                                End If
                            End If
                            If bpRet.Amount IsNot Nothing Then
                                ' The amount is taken as the string form QuickBooks gives rather
                                ' than a number, since it goes into a string column.
                                Amount = bpRet.Amount.GetAsString
                            End If
                            If bpRet.RefNumber IsNot Nothing Then
                                RefNumber = bpRet.RefNumber.GetValue()
                            End If
                            If bpRet.Memo IsNot Nothing Then
                                Memo = bpRet.Memo.GetValue()
                            End If
                            ' If Address itself is absent, all seven address fields stay blank.
                            If bpRet.Address IsNot Nothing Then
                                If bpRet.Address.Addr1 IsNot Nothing Then
                                    PayeeAddr1 = bpRet.Address.Addr1.GetValue()
                                End If
                                If bpRet.Address.Addr2 IsNot Nothing Then
                                    PayeeAddr2 = bpRet.Address.Addr2.GetValue()
                                End If
                                If bpRet.Address.Addr3 IsNot Nothing Then
                                    PayeeAddr3 = bpRet.Address.Addr3.GetValue()
                                End If

                                If bpRet.Address.City IsNot Nothing Then
                                    PayeeCity = bpRet.Address.City.GetValue()
                                End If
                                If bpRet.Address.State IsNot Nothing Then
                                    PayeeState = bpRet.Address.State.GetValue()
                                End If
                                If bpRet.Address.PostalCode IsNot Nothing Then
                                    PayeeZip = bpRet.Address.PostalCode.GetValue()
                                End If

                                If bpRet.Address.Country IsNot Nothing Then
                                    PayeeCountry = bpRet.Address.Country.GetValue()
                                End If
                            End If
                            If bpRet.IsToBePrinted IsNot Nothing Then
                                ' The Boolean value is converted to "True" or "False" text.
                                IsToBePrinted = bpRet.IsToBePrinted.GetValue()
                            End If

                            ' Create new row in data table
                            NewRowTemp = ds_temp.Tables("temp").NewRow

                            NewRowTemp("QuickbooksID") = BillPaymentCheckQBID
                            NewRowTemp("DateCreated") = TimeCreated
                            NewRowTemp("LastModified") = TimeModified
                            NewRowTemp("TxnNumber") = TxnNumber
                            NewRowTemp("Payee") = Payee
                            NewRowTemp("AP_Account") = APAcct
                            NewRowTemp("TxnDate") = TxnDate
                            NewRowTemp("BankAccount") = BankAccount
                            NewRowTemp("Amount") = Amount
                            NewRowTemp("ReferenceNumber") = RefNumber
                            NewRowTemp("Memo") = Memo
                            NewRowTemp("PayeeAddress_L1") = PayeeAddr1
                            NewRowTemp("PayeeAddress_L2") = PayeeAddr2
                            NewRowTemp("PayeeAddress_L3") = PayeeAddr3
                            NewRowTemp("PayeeAddress_City") = PayeeCity
                            NewRowTemp("PayeeAddress_State") = PayeeState
                            NewRowTemp("PayeeAddress_ZIP") = PayeeZip
                            NewRowTemp("PayeeAddress_Country") = PayeeCountry
                            NewRowTemp("ToBePrinted") = IsToBePrinted

                            ' If Custom Fields In Results Establish Columns And Add Values Into Row
                            If IncludeCustomItems Then
                                If bpRet.DataExtRetList IsNot Nothing Then
                                    ' \W matches any character that is not a letter, digit or
                                    ' underscore. For example, "Job #" becomes "Job__" and then
                                    ' "CSTM_Job__". None of the fixed columns above starts with
                                    ' CSTM_.
                                    Dim AlphaOnly As New Regex("\W", RegexOptions.IgnoreCase)
                                    For ind = 0 To bpRet.DataExtRetList.Count - 1
                                        CustomFieldName = ""
                                        CustomFieldValue = ""
                                        Dim dataExtRet As QBFC10.IDataExtRet = bpRet.DataExtRetList.GetAt(ind)
                                        If dataExtRet.DataExtName IsNot Nothing Then
                                            CustomFieldName = dataExtRet.DataExtName.GetValue()
                                            CustomFieldName = AlphaOnly.Replace(CustomFieldName, "_")
                                            CustomFieldName = "CSTM_" & CustomFieldName
                                        End If
                                        If dataExtRet.DataExtValue IsNot Nothing Then
                                            ' An empty extension value is stored as a blank rather
                                            ' than read with GetValue.
                                            If dataExtRet.DataExtValue.IsEmpty = True Then
                                                CustomFieldValue = ""
                                            Else
                                                CustomFieldValue = dataExtRet.DataExtValue.GetValue()
                                            End If
                                        End If
                                        If (CustomFieldName IsNot Nothing) Then
                                            If CustomFieldName <> "" Then
                                                ' A first-seen custom name is added to both
                                                ' ExportResults (as nvarchar(250)) and temp, so the
                                                ' INSERT column list matches the table. Rows staged
                                                ' before this get DBNull in the new column, which is
                                                ' inserted as ''. Two names that map to the same
                                                ' column, such as "Job #" and "Job $", share it, and
                                                ' the later value overwrites the earlier one in the
                                                ' row.
                                                If (ds_temp.Tables("temp").Columns.Contains(CustomFieldName) = False) Then
                                                    ' Add column to queue
                                                    thread_cmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & CustomFieldName & " nvarchar(250)"
                                                    thread_cmd.ExecuteNonQuery()

                                                    ds_temp.Tables("temp").Columns.Add(CustomFieldName)

                                                    NewRowTemp(CustomFieldName) = CustomFieldValue
                                                Else
                                                    NewRowTemp(CustomFieldName) = CustomFieldValue
                                                End If
                                            End If
                                        End If
                                    Next ind
                                End If
                            End If
                            ' The row is added only after its custom columns exist, so it carries
                            ' every value set above.
                            ds_temp.Tables("temp").Rows.Add(NewRowTemp)

                            ''''''''''''''''''''''''''''''''''''''''''''''''''
                            ' PROCESS LINE ITEM INSERTS IF OPTION IS CHECKED  '
                            ''''''''''''''''''''''''''''''''''''''''''''''''''

                            If IncludeLineItems Then
                                ' Each applied transaction becomes one tempLI row. Its ParentID is
                                ' the payment's TxnID, which matches QuickbooksID in
                                ' ExportResults.
                                If bpRet.AppliedToTxnRetList IsNot Nothing Then
                                    For ind = 0 To bpRet.AppliedToTxnRetList.Count - 1
                                        Dim AppliedToTxnRet As QBFC10.IAppliedToTxnRet = bpRet.AppliedToTxnRetList.GetAt(ind)

                                        ' Each applied transaction starts from blanks, so an
                                        ' element missing on this line cannot inherit the previous
                                        ' line's value.
                                        ParentTxnQBID = ""
                                        TxnQBID = ""
                                        TxnType = ""
                                        TxnDateLI = ""
                                        RefNumLI = ""
                                        BalRemaining = ""
                                        AmountLI = ""
                                        DiscAmt = ""
                                        DiscAcct = ""

                                        ' If GetAt returns Nothing, a row of blanks is still
                                        ' staged for that index.
                                        If AppliedToTxnRet IsNot Nothing Then
                                            If bpRet.TxnID IsNot Nothing Then
                                                ParentTxnQBID = bpRet.TxnID.GetValue()
                                            End If
                                            If AppliedToTxnRet.TxnID IsNot Nothing Then
                                                TxnQBID = AppliedToTxnRet.TxnID.GetValue()
                                            End If
                                            If AppliedToTxnRet.TxnType IsNot Nothing Then
                                                TxnType = AppliedToTxnRet.TxnType.GetAsString
                                            End If
                                            If AppliedToTxnRet.TxnDate IsNot Nothing Then
                                                TxnDateLI = AppliedToTxnRet.TxnDate.GetValue
                                            End If
                                            If AppliedToTxnRet.RefNumber IsNot Nothing Then
                                                RefNumLI = AppliedToTxnRet.RefNumber.GetValue()
                                            End If
                                            If AppliedToTxnRet.BalanceRemaining IsNot Nothing Then
                                                BalRemaining = AppliedToTxnRet.BalanceRemaining.GetAsString
                                            End If
                                            If AppliedToTxnRet.Amount IsNot Nothing Then
                                                AmountLI = AppliedToTxnRet.Amount.GetAsString
                                            End If
                                            If AppliedToTxnRet.DiscountAmount IsNot Nothing Then
                                                DiscAmt = AppliedToTxnRet.DiscountAmount.GetAsString
                                            End If
                                            If AppliedToTxnRet.DiscountAccountRef IsNot Nothing Then
                                                If AppliedToTxnRet.DiscountAccountRef.FullName IsNot Nothing Then
                                                    DiscAcct = AppliedToTxnRet.DiscountAccountRef.FullName.GetValue
                                                End If
                                            End If
                                        End If

                                        ' Each column name written below must exist in
                                        ' LineItemFields for this record type, or the assignment
                                        ' throws.
                                        NewRowTempLineItems = ds_temp.Tables("tempLI").NewRow

                                        NewRowTempLineItems("ParentID") = ParentTxnQBID
                                        NewRowTempLineItems("TxnQBID") = TxnQBID
                                        NewRowTempLineItems("TxnType") = TxnType
                                        NewRowTempLineItems("TxnDate") = TxnDateLI
                                        NewRowTempLineItems("RefNumber") = RefNumLI
                                        NewRowTempLineItems("BalRemaining") = BalRemaining
                                        NewRowTempLineItems("Amount") = AmountLI
                                        NewRowTempLineItems("DiscAmt") = DiscAmt
                                        NewRowTempLineItems("DiscAcct") = DiscAcct

                                        ds_temp.Tables("tempLI").Rows.Add(NewRowTempLineItems)

                                    Next
                                End If
                            End If
                            ' With a single record, resultCount is 0, so percentage is 0 divided
                            ' by 0, which is NaN. This guard keeps CInt from receiving NaN, and a
                            ' one-record export shows no per-record progress until "Finalizing".
                            If resultCount > 0 Then
                                worker.ReportProgress(CInt(percentage), curText)
                            End If
                        Else
                            ' Set on every iteration after the cancel request, and no further
                            ' records are staged.
                            IsSyncCancelled = True
                        End If
                    Next
                End If
            End If
        ElseIf responseorig.StatusSeverity = "Error" Then
            ' The thrown exception ends OnWork and reaches OnWorkComplete as e.Error, which shows
            ' the message and cancels the export.
            Throw New Exception(responseorig.StatusMessage)
        End If

        '''''''''''''''''''''''''''''''''''''
        'Prepare Data Table For Insertions'
        '''''''''''''''''''''''''''''''''''''
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            ' Drops the QuickBooks response objects before the local insert work.
            BillPaymentCheckRq = Nothing
            BillPymtRes = Nothing
            resListalt = Nothing
            responseorig = Nothing
            responsetype = Nothing
            BillPaymentCheckRet = Nothing
            bpRet = Nothing

            ' The counts are taken after the loop, so they include any CSTM_ columns added during
            ' it. Subtracting 1 gives the last column index.
            Dim QBColCount As Integer = ds_temp.Tables("temp").Columns.Count - 1
            Dim QBRowCount As Integer = ds_temp.Tables("temp").Rows.Count

            Dim LQBColCount As Integer = ds_temp.Tables("tempLI").Columns.Count - 1
            Dim LQBRowCount As Integer = ds_temp.Tables("tempLI").Rows.Count

            Dim rgx As New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Fix data for SQL insert by replacing rogue characters
            For Each DRow As DataRow In ds_temp.Tables("temp").Rows
                For i = 0 To QBColCount
                    If IsDBNull(DRow(i)) = False Then
                        DRow(i) = rgx.Replace(DRow(i), ";")
                        DRow(i) = Replace(DRow(i).ToString, ",", "")
                        DRow(i) = Replace(DRow(i).ToString, "'", "")
                        DRow(i) = Replace(DRow(i).ToString, "|", "")
                    End If
                Next
            Next

            ' The same character stripping is applied to staged line items.
            If IncludeLineItems Then
                For Each DRow As DataRow In ds_temp.Tables("tempLI").Rows
                    For i = 0 To LQBColCount
                        If IsDBNull(DRow(i)) = False Then
                            DRow(i) = rgx.Replace(DRow(i), ";")
                            DRow(i) = Replace(DRow(i).ToString, ",", "")
                            DRow(i) = Replace(DRow(i).ToString, "'", "")
                            DRow(i) = Replace(DRow(i).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            ''''''''''''''''''''''''''''''''''''''
            'Insert New Records Into Data Table'
            ''''''''''''''''''''''''''''''''''''''

            ' Loop through each row of data table and form insert statements
            Dim ColName As String = ""
            ' The column list is built once in DataTable column order, for example
            ' "QuickbooksID,DateCreated,…". That is the same order in which each row's values are
            ' appended below.
            Dim ColNames As New Text.StringBuilder
            For Each col As DataColumn In ds_temp.Tables("temp").Columns
                ColNames.Append(col.ColumnName.ToString + ",")
            Next
            ColName = ColNames.ToString.TrimEnd(",")

            For Each ro As DataRow In ds_temp.Tables("temp").Rows
                Dim InsertValues As String = ""
                Dim Onevalue As New Text.StringBuilder
                For Each col As DataColumn In ds_temp.Tables("temp").Columns
                    ' Each value is single-quoted, and DBNull's ToString gives "", so a missing
                    ' custom value is inserted as ''.
                    Onevalue.Append("'" + ro(col.ColumnName).ToString + "',")
                Next 'loop through columns'
                InsertValues = Onevalue.ToString.TrimEnd(",")

                ' One INSERT runs per staged row, with every value sent as a string literal.
                ' Columns created with a non-character SQLType therefore rely on the data file
                ' converting that text.
                thread_cmd.CommandText = "INSERT INTO ExportResults (" & ColName & ") VALUES (" & InsertValues & ")"
                thread_cmd.ExecuteNonQuery()
            Next 'loop through rows'

            ''''''''''''''''''''''''''''''''''''''''''
            ' LINE ITEM INSERTION PROCEDURE
            ''''''''''''''''''''''''''''''''''''''''''
            If IncludeLineItems Then
                ' Loop through each row of data table and form insert statements
                Dim LColName As String = ""
                Dim LColNames As New Text.StringBuilder
                ' Builds the line-item column list from tempLI, in the same order its values are
                ' appended per row.
                For Each col As DataColumn In ds_temp.Tables("tempLI").Columns
                    LColNames.Append(col.ColumnName.ToString + ",")
                Next
                LColName = LColNames.ToString.TrimEnd(",")

                For Each ro As DataRow In ds_temp.Tables("tempLI").Rows
                    Dim LInsertValues As String = ""
                    Dim LOnevalue As New Text.StringBuilder
                    For Each col As DataColumn In ds_temp.Tables("tempLI").Columns
                        LOnevalue.Append("'" + ro(col.ColumnName).ToString + "',")
                    Next 'loop through columns'
                    LInsertValues = LOnevalue.ToString.TrimEnd(",")

                    ' One INSERT runs per applied transaction into LineItemResults.
                    thread_cmd.CommandText = "INSERT INTO LineItemResults (" & LColName & ") VALUES (" & LInsertValues & ")"
                    thread_cmd.ExecuteNonQuery()
                Next 'loop through rows'
            End If

            ' Additional cleanup step removes fields which user opted not to export
            thread_cmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            dReader = thread_cmd.ExecuteReader()
            While dReader.Read()
                If IsDBNull(dReader(0)) = False Then
                    thread_cmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dReader(0).ToString
                    thread_cmd.ExecuteNonQuery()
                End If
            End While
            dReader.Close()

            ' The QuickBooks session is still open at this point. DisposeBW ends it after
            ' OnWorkComplete fires.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            ' On cancel, ExportResults is left rebuilt but empty, because the delete ran before
            ' the query and no inserts ran.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The connection stays open here. DisposeBW closes it once the worker completes.
        thread_cmd.Dispose()
        dReader.Dispose()
        ds_temp.Tables.Clear()
        ds_temp.Dispose()

    End Sub
    ''' <summary>
    ''' Its signature matches ChangeProgressBar, so OnProgressChanged can pass that method to
    ''' Start.Invoke with the percentage and status text.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

End Module
