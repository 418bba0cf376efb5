' Exports every employee record from a QuickBooks company file into a local SQL Server Compact
' table, doing the work on a BackgroundWorker so the Start form stays responsive. InitializeBW
' opens the QBFC session first and then the database connection. It reports any failure through a
' message box and Start.ExportCancelled, and it starts the worker only when both connections
' succeed. OnWork rebuilds the result table schema from the Fields tables, sends one employee
' query, stages the rows in an in-memory DataSet, cleans them and inserts them. Progress flows
' back to the form through OnProgressChanged, and OnWorkComplete releases everything through
' DisposeBW before telling Start whether the export finished or was cancelled. The module-level
' flags are reset by each InitializeBW, so they describe only the most recent run.
Imports System.Text.RegularExpressions
Imports System.Data.SqlServerCe
Imports Interop

Module ModEmployees


    ''' <summary>
    ''' A new instance is created on every successful InitializeBW; it stays Nothing until the first
    ''' run gets that far.
    ''' </summary>
    Dim worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Signature matches ChangeProgressBar so Start.Invoke can marshal progress updates onto the
    ''' form's thread.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    ''' <summary>
    ''' True from the start of InitializeBW until the worker is about to run, so AbortBW knows not
    ''' to touch the worker yet.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWorkComplete reads it because OnWork
    ''' never sets e.Cancel.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Holds the exception text of whichever connection step failed last, for the message box shown
    ''' by InitializeBW.
    ''' </summary>
    Private conFailMsg As String = Nothing
    Private IncludeLineItems As Boolean = False
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Key used to select this record type's rows from the Fields and LineItemFields tables.
    ''' </summary>
    Private FieldType As String = "Employees"
    ''' <summary>
    ''' Matches newline, carriage return, tab and vertical tab; the finalizing step turns each into
    ''' a semicolon so a value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    ''' <summary>
    ''' Built in InitializeBW, filled with the employee query in OnWork, and cleared in DisposeBW.
    ''' </summary>
    Dim msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager reused across runs; each run opens and later ends its own session on it.
    ''' </summary>
    Dim SessMgr As New QBFC10.QBSessionManager
    ''' <summary>
    ''' Shared connection: opened in InitializeBW, used by OnWork on the worker thread, and closed
    ''' in DisposeBW.
    ''' </summary>
    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = DB_PASSWORD_PLACEHOLDER")

    ''' <summary>
    ''' Entry point called from the Start form to begin an export. Connections are opened here on
    ''' the caller's thread, and the worker is launched only after both succeed.
    ''' </summary>
    Public Sub InitializeBW()
        ' Stays True until the worker is created, so a cancel request that arrives during setup is
        ' ignored.
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False
        IncludeLineItems = False
        IncludeCustomItems = False

        ' Form options are copied into module fields here, on the UI thread, because OnWork runs
        ' on another thread and reads only these fields.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked Then
            IncludeLineItems = True
        End If

        If Start.RB_IncludeCustom.Checked Then
            IncludeCustomItems = True
        End If

        Dim QBAppName As String
        Dim QBMajorRelease As String
        Dim QBImplementation As Short
        Dim QBTicket As String = ""
        ' Application name, SDK release and implementation come from saved settings, so they can
        ' be changed without touching this code.
        QBAppName = My.Settings.QBAppName
        QBMajorRelease = My.Settings.QBRelease
        QBImplementation = My.Settings.QBImplementation

        Try
            ' The request set is created before the connection is opened, and with the same
            ' release settings. A failure in any of these three calls lands in the same Catch.
            msgSetRq = SessMgr.CreateMsgSetRequest(QBMajorRelease, QBImplementation, 0)
            SessMgr.OpenConnection("", QBAppName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failed state is persisted so other parts of the program can see that the last
            ' connection attempt failed.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' Best-effort teardown: each call has its own Try, so closing the connection is still
            ' attempted when EndSession throws because no session began.
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
        End Try

        ' The database is opened only after the QBFC session succeeded, so at most one connection
        ' failure is reported per run.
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
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' The QBFC session is already open at this point, so it is ended and closed before the
        ' user is told about the database failure.
        If isSQLConFailure Then
            isInitializing = False
            Try
                SessMgr.EndSession()
                SessMgr.CloseConnection()
            Catch
            End Try
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." + vbNewLine + vbNewLine + "Details: " + conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        ' Both flags must be False; in every other case Start.ExportCancelled has already been
        ' called above.
        If Not isQBConFailure And Not isSQLConFailure Then
            ' A fresh worker gets fresh handlers, so handlers from earlier runs are never attached
            ' to it.
            worker = New System.ComponentModel.BackgroundWorker
            worker.WorkerReportsProgress = True
            worker.WorkerSupportsCancellation = True
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared just before RunWorkerAsync, so AbortBW can call CancelAsync from this point
            ' on.
            isInitializing = False
            worker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Releases the run's resources in a fixed order: database, worker, request set, session,
    ''' connection. All steps share one Try, so an exception skips every step after it.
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
    ''' Called by the form to request cancellation; it only sets the worker's pending flag, and
    ''' OnWork checks that flag once per employee.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing Then
            '' DO NOTHING: Can't run CancelAsync before initialization.

        Else
            worker.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs when OnWork returns or throws. Resources are always released first, then Start is told
    ''' which way the run ended.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' Any exception from OnWork arrives here, including the one thrown for an error status
        ' from the employee query.
        If (e.Error IsNot Nothing) Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
            Start.ExportCancelled()
        Else
            DisposeBW()
            ' IsSyncCancelled decides the outcome, because OnWork records cancellation in the flag
            ' rather than in e.Cancel.
            If Not IsSyncCancelled Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled Then
                Start.ExportCancelled()
            End If
        End If

    End Sub

    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        ' Invoke runs ChangeProgressBar on the thread that owns Start and waits for it to finish.
        ' UserState carries the status text passed to ReportProgress.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It rebuilds the result table columns, queries all employees,
    ''' stages them in a DataSet, then cleans and bulk-inserts them. Cancellation stops the staging
    ''' and skips the insert, but the tables have already been emptied by then.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' This status stays on screen until the first record is staged, which covers the wait for
        ' the query response.
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        Dim delCmd As New SqlCeCommand
        delCmd.Connection = thread_conn
        ' First pass: drop every ExportResults column except RowID, so the table keeps only its
        ' key before the current field list is applied.
        delCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim rdr As SqlCeDataReader
        rdr = delCmd.ExecuteReader()
        While rdr.Read()
            If rdr(0) IsNot DBNull.Value Then

                If Not rdr(0).ToString = "RowID" Then
                    delCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + rdr(0).ToString
                    delCmd.ExecuteNonQuery()
                End If
            End If
        End While

        ' Second pass: re-add one column per Fields row for this record type, using the SQL type
        ' stored with it. Fields holds both names and types.
        delCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" + FieldType + "'"
        rdr.Close()
        rdr = delCmd.ExecuteReader()
        While rdr.Read()
            If rdr(0) IsNot DBNull.Value Then
                delCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + rdr(0).ToString + " " + rdr(1).ToString
                delCmd.ExecuteNonQuery()
            End If
        End While

        ' Old rows are removed before any new data arrives, so a cancelled or failed run leaves
        ' ExportResults empty rather than stale.
        delCmd.CommandText = "DELETE From ExportResults"
        delCmd.ExecuteNonQuery()

        ' The same drop, re-add and clear sequence, applied to LineItemResults and driven by
        ' LineItemFields, only when the user chose to include items.
        If IncludeLineItems Then
            delCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            rdr.Close()
            rdr = delCmd.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then

                    If Not rdr(0).ToString = "RowID" Then
                        delCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " + rdr(0).ToString
                        delCmd.ExecuteNonQuery()
                    End If
                End If
            End While

            delCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" + FieldType + "'"
            rdr.Close()
            rdr = delCmd.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then
                    delCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " + rdr(0).ToString + " " + rdr(1).ToString
                    delCmd.ExecuteNonQuery()
                End If
            End While

            delCmd.CommandText = "DELETE From LineItemResults"
            delCmd.ExecuteNonQuery()
        End If

        Dim EmployeeQuery As QBFC10.IEmployeeQuery = Nothing
        Dim tmpID As String
        Dim ListID As String
        Dim IsActive As String
        Dim TimeCreated As String
        Dim TimeModified As String
        Dim Name As String
        Dim Salutation As String
        Dim FirstName As String
        Dim MiddleName As String
        Dim LastName As String
        Dim EmployeeAddressAddr1 As String
        Dim EmployeeAddressAddr2 As String
        Dim EmployeeAddressCity As String
        Dim EmployeeAddressState As String
        Dim EmployeeAddressPostalCode As String
        Dim PrintAs As String
        Dim Phone As String
        Dim Mobile As String
        Dim Pager As String
        Dim PagerPin As String
        Dim AltPhone As String
        Dim Fax As String
        Dim EMail As String
        Dim EmployeeType As String
        Dim Gender As String
        Dim HireDate As String
        Dim ReleasedDate As String
        Dim BirthDate As String
        Dim AccountNumber As String
        Dim Notes As String
        Dim EmployeeRet As QBFC10.IEmployeeRet
        Dim EmployeeRetList As QBFC10.IEmployeeRetList = Nothing
        Dim ResponseList As QBFC10.IResponseList = Nothing
        Dim rsQBPSetResponse As QBFC10.IMsgSetResponse = Nothing
        Dim Response As QBFC10.IResponse = Nothing
        Dim rstype As QBFC10.IResponseType = Nothing
        Dim iLoop As Integer
        Dim loopCount As Integer = 0

        ' roeStop makes QuickBooks stop processing the request set at the first error. There is a
        ' single request here.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeStop
        EmployeeQuery = msgSetRq.AppendEmployeeQueryRq()
        ' asAll returns inactive employees as well as active ones; IsActive in each row tells them
        ' apart.
        EmployeeQuery.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)

        If IncludeCustomItems Then
            ' Owner ID "0" asks QuickBooks to return custom field values, which fill
            ' DataExtRetList on each employee.
            EmployeeQuery.OwnerIDList.Add("0")
        End If

        ' "temp" mirrors ExportResults and "tempLI" mirrors LineItemResults; rows are staged here
        ' before any INSERT is issued.
        Dim myDataSet As System.Data.DataSet = New System.Data.DataSet()
        myDataSet.Tables.Add("temp")
        myDataSet.Tables.Add("tempLI")
        Dim dr As System.Data.DataRow = Nothing
        Dim drLI As System.Data.DataRow = Nothing
        ' Staging columns come from the same Fields rows as the table columns above, so the names
        ' line up for the INSERT built later.
        delCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "'"
        rdr.Close()
        rdr = delCmd.ExecuteReader()

        While rdr.Read()
            myDataSet.Tables("temp").Columns.Add(rdr(0).ToString())
        End While

        If IncludeLineItems Then
            delCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" + FieldType + "'"
            rdr.Close()
            rdr = delCmd.ExecuteReader()

            While rdr.Read()
                myDataSet.Tables("tempLI").Columns.Add(rdr(0).ToString())
            End While
        End If


        ' Every field variable is given a value here, so none is read unassigned before the loop
        ' overwrites it.
        ListID = Nothing
        IsActive = Nothing
        TimeCreated = Nothing
        TimeModified = Nothing
        Name = Nothing
        Salutation = Nothing
        FirstName = Nothing
        MiddleName = Nothing
        LastName = Nothing
        EmployeeAddressAddr1 = Nothing
        EmployeeAddressAddr2 = Nothing
        EmployeeAddressCity = Nothing
        EmployeeAddressState = Nothing
        EmployeeAddressPostalCode = Nothing
        PrintAs = Nothing
        Phone = Nothing
        Mobile = Nothing
        Pager = Nothing
        PagerPin = Nothing
        AltPhone = Nothing
        Fax = Nothing
        EMail = Nothing
        EmployeeType = Nothing
        Gender = Nothing
        HireDate = Nothing
        ReleasedDate = Nothing
        BirthDate = Nothing
        AccountNumber = Nothing
        Notes = Nothing
        tmpID = Nothing

        Dim QBVersion As String = Nothing
        Dim SplitTime As String = Nothing
        Dim EnumerateMsg As String
        Dim CurStat As String
        Dim StatBar As Double

        EnumerateMsg = Nothing

        Dim newIdx As Integer = 0
        Dim newIdxLI As Integer = 0
        Dim StatOut As Integer = 0
        Dim isItemExists As Boolean = False

        Dim CustomName As String = Nothing
        Dim CustomValue As String = Nothing


        ' The request set is sent synchronously; OnWork blocks here until QuickBooks answers.
        rsQBPSetResponse = SessMgr.DoRequests(msgSetRq)

        ResponseList = rsQBPSetResponse.ResponseList
        ' Only one request was appended, so the first response is the only one.
        Response = ResponseList.GetAt(0)
        ' An error status ends the run with its message. Any other nonzero status skips the loop.
        ' Finalizing still runs, so ExportResults ends up rebuilt but empty.
        If Response.StatusCode = 0 Then

            rstype = Response.Type


            ' The type check ensures Detail can be treated as an employee list.
            If rstype.GetValue() = QBFC10.ENResponseType.rtEmployeeQueryRs Then

                EmployeeRetList = Response.Detail
                ' loopCount holds the last index, not the count. For 5 employees it is 4, and the
                ' loop below runs from 0 to 4.
                loopCount = EmployeeRetList.Count - 1
                If loopCount + 1 > 0 Then
                    StatBar = 0
                    CurStat = ""

                    For iLoop = 0 To loopCount

                        ' Once cancellation is pending, the remaining iterations only set
                        ' IsSyncCancelled and stage nothing further.
                        If Not worker.CancellationPending Then
                            ' Percent done by index. With 5 employees (loopCount 4), iLoop 2 gives
                            ' 2/4*100 = 50, and the last record gives 100.
                            StatBar = (iLoop / loopCount) * 100
                            ' Shows a one-based position. For iLoop 2 of 5 employees the text
                            ' reads "record # 3 of 5".
                            CurStat = "Status: Exporting record # " + (iLoop + 1).ToString + " of " + (loopCount + 1).ToString

                            ' Every field is reset to an empty string, so a value missing from
                            ' this employee never carries over from the previous one.
                            ListID = ""
                            IsActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            Name = ""
                            Salutation = ""
                            FirstName = ""
                            MiddleName = ""
                            LastName = ""
                            EmployeeAddressAddr1 = ""
                            EmployeeAddressAddr2 = ""
                            EmployeeAddressCity = ""
                            EmployeeAddressState = ""
                            EmployeeAddressPostalCode = ""
                            PrintAs = ""
                            Phone = ""
                            Mobile = ""
                            Pager = ""
                            PagerPin = ""
                            AltPhone = ""
                            Fax = ""
                            EMail = ""
                            EmployeeType = ""
                            Gender = ""
                            HireDate = ""
                            ReleasedDate = ""
                            BirthDate = ""
                            AccountNumber = ""
                            Notes = ""
                            tmpID = ""

                            QBVersion = ""
                            SplitTime = ""
                            EnumerateMsg = ""
                            newIdx = 0
                            newIdxLI = 0
                            StatOut = 0
                            isItemExists = False

                            EmployeeRet = EmployeeRetList.GetAt(iLoop)

                            ' Each optional QBFC property is Nothing when QuickBooks omitted it,
                            ' so every read is guarded and a missing value stays "".
                            If Not EmployeeRet.ListID Is Nothing Then
                                ListID = EmployeeRet.ListID.GetValue
                            End If


                            If Not EmployeeRet.IsActive Is Nothing Then
                                IsActive = EmployeeRet.IsActive.GetValue
                            End If


                            If Not EmployeeRet.TimeCreated Is Nothing Then
                                TimeCreated = EmployeeRet.TimeCreated.GetValue
                            End If


                            If Not EmployeeRet.TimeModified Is Nothing Then
                                TimeModified = EmployeeRet.TimeModified.GetValue
                            End If


                            If Not EmployeeRet.Name Is Nothing Then
                                Name = EmployeeRet.Name.GetValue
                            End If


                            If Not EmployeeRet.Salutation Is Nothing Then
                                Salutation = EmployeeRet.Salutation.GetValue
                            End If


                            If Not EmployeeRet.FirstName Is Nothing Then
                                FirstName = EmployeeRet.FirstName.GetValue
                            End If


                            If Not EmployeeRet.MiddleName Is Nothing Then
                                MiddleName = EmployeeRet.MiddleName.GetValue
                            End If


                            If Not EmployeeRet.LastName Is Nothing Then
                                LastName = EmployeeRet.LastName.GetValue
                            End If


                            ' The address object itself can be absent, so it is checked before
                            ' each of its parts.
                            If Not EmployeeRet.EmployeeAddress Is Nothing Then
                                If Not EmployeeRet.EmployeeAddress.Addr1 Is Nothing Then
                                    EmployeeAddressAddr1 = EmployeeRet.EmployeeAddress.Addr1.GetValue
                                End If
                            End If


                            If Not EmployeeRet.EmployeeAddress Is Nothing Then
                                If Not EmployeeRet.EmployeeAddress.Addr2 Is Nothing Then
                                    EmployeeAddressAddr2 = EmployeeRet.EmployeeAddress.Addr2.GetValue
                                End If
                            End If


                            If Not EmployeeRet.EmployeeAddress Is Nothing Then
                                If Not EmployeeRet.EmployeeAddress.City Is Nothing Then
                                    EmployeeAddressCity = EmployeeRet.EmployeeAddress.City.GetValue
                                End If
                            End If


                            If Not EmployeeRet.EmployeeAddress Is Nothing Then
                                If Not EmployeeRet.EmployeeAddress.State Is Nothing Then
                                    EmployeeAddressState = EmployeeRet.EmployeeAddress.State.GetValue
                                End If
                            End If


                            If Not EmployeeRet.EmployeeAddress Is Nothing Then
                                If Not EmployeeRet.EmployeeAddress.PostalCode Is Nothing Then
                                    EmployeeAddressPostalCode = EmployeeRet.EmployeeAddress.PostalCode.GetValue
                                End If
                            End If


                            If Not EmployeeRet.PrintAs Is Nothing Then
                                PrintAs = EmployeeRet.PrintAs.GetValue
                            End If


                            If Not EmployeeRet.Phone Is Nothing Then
                                Phone = EmployeeRet.Phone.GetValue
                            End If


                            If Not EmployeeRet.Mobile Is Nothing Then
                                Mobile = EmployeeRet.Mobile.GetValue
                            End If


                            If Not EmployeeRet.Pager Is Nothing Then
                                Pager = EmployeeRet.Pager.GetValue
                            End If


                            If Not EmployeeRet.PagerPIN Is Nothing Then
                                PagerPin = EmployeeRet.PagerPIN.GetValue
                            End If


                            If Not EmployeeRet.AltPhone Is Nothing Then
                                AltPhone = EmployeeRet.AltPhone.GetValue
                            End If


                            If Not EmployeeRet.Fax Is Nothing Then
                                Fax = EmployeeRet.Fax.GetValue
                            End If


                            If Not EmployeeRet.Email Is Nothing Then
                                EMail = EmployeeRet.Email.GetValue
                            End If


                            ' These two are enumerations, so GetAsString yields their text form
                            ' rather than a number.
                            If Not EmployeeRet.EmployeeType Is Nothing Then
                                EmployeeType = EmployeeRet.EmployeeType.GetAsString
                            End If


                            If Not EmployeeRet.Gender Is Nothing Then
                                Gender = EmployeeRet.Gender.GetAsString
                            End If


                            ' The date is converted to text by VB's implicit conversion, which
                            ' follows the current culture's date format.
                            If Not EmployeeRet.HiredDate Is Nothing Then
                                HireDate = EmployeeRet.HiredDate.GetValue
                            End If


                            If Not EmployeeRet.ReleasedDate Is Nothing Then
                                ReleasedDate = EmployeeRet.ReleasedDate.GetValue
                            End If


                            If Not EmployeeRet.BirthDate Is Nothing Then
                                BirthDate = EmployeeRet.BirthDate.GetValue
                            End If


                            If Not EmployeeRet.AccountNumber Is Nothing Then
                                AccountNumber = EmployeeRet.AccountNumber.GetValue
                            End If


                            If Not EmployeeRet.Notes Is Nothing Then
                                Notes = EmployeeRet.Notes.GetValue
                            End If

                            ' Every column named below must exist among this type's Fields rows;
                            ' otherwise the DataRow indexer throws and the run ends through
                            ' e.Error.
                            dr = myDataSet.Tables("temp").NewRow
                            dr("QuickbooksID") = ListID
                            dr("IsActive") = IsActive
                            dr("DateCreated") = TimeCreated
                            dr("LastModified") = TimeModified
                            dr("Name") = Name
                            dr("Salutation") = Salutation
                            dr("FirstName") = FirstName
                            dr("MiddleInitial") = MiddleName
                            dr("LastName") = LastName
                            dr("EmpAddress_L1") = EmployeeAddressAddr1
                            dr("EmpAddress_L2") = EmployeeAddressAddr2
                            dr("EmpAddress_City") = EmployeeAddressCity
                            dr("EmpAddress_State") = EmployeeAddressState
                            dr("EmpAddress_Zip") = EmployeeAddressPostalCode
                            dr("PrintAs") = PrintAs
                            dr("Phone") = Phone
                            dr("Mobile") = Mobile
                            dr("Pager") = Pager
                            dr("PagerPIN") = PagerPin
                            dr("AltPhone") = AltPhone
                            dr("Fax") = Fax
                            dr("EmailAddress") = EMail
                            dr("EmployeeType") = EmployeeType
                            dr("Gender") = Gender
                            dr("HireDate") = HireDate
                            dr("ReleaseDate") = ReleasedDate
                            dr("BirthDate") = BirthDate
                            dr("AccountNumber") = AccountNumber
                            dr("Notes") = Notes

                            ' Custom fields become extra columns whose names come from QuickBooks
                            ' data rather than from the Fields table.
                            If IncludeCustomItems AndAlso Not EmployeeRet.DataExtRetList Is Nothing Then

                                Dim regex2 As Regex = New Regex("\W", RegexOptions.IgnoreCase)

                                For iDataExtLoop = 0 To EmployeeRet.DataExtRetList.Count - 1
                                    CustomName = ""
                                    CustomValue = ""
                                    Dim customData As QBFC10.IDataExtRet = EmployeeRet.DataExtRetList.GetAt(iDataExtLoop)
                                    If Not customData.DataExtName Is Nothing Then
                                        CustomName = customData.DataExtName.GetValue
                                        ' Each non-word character becomes an underscore and a
                                        ' prefix is added, so "Shirt Size" turns into
                                        ' "CSTM_Shirt_Size", a usable column name.
                                        CustomName = regex2.Replace(CustomName, "_")
                                        CustomName = "CSTM_" + CustomName
                                    End If

                                    If Not customData.DataExtValue Is Nothing Then
                                        ' An empty custom value is stored as "" rather than read,
                                        ' so the column still receives a value for this employee.
                                        If customData.DataExtValue.IsEmpty Then
                                            CustomValue = ""
                                        Else
                                            CustomValue = customData.DataExtValue.GetValue
                                        End If

                                    End If

                                    ' A custom field without a name is skipped entirely, since
                                    ' CustomName stays "".
                                    If Not CustomName Is Nothing Then
                                        If Not CustomName = "" Then
                                            ' The first employee with a given custom field creates
                                            ' its column in both ExportResults and the staging
                                            ' table. Later employees reuse it, and employees
                                            ' without that field keep DBNull there.
                                            If Not myDataSet.Tables("temp").Columns.Contains(CustomName) Then
                                                delCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " + CustomName + " nvarchar(250)"
                                                delCmd.ExecuteNonQuery()
                                                myDataSet.Tables("temp").Columns.Add(CustomName)
                                                dr(CustomName) = CustomValue
                                            Else
                                                dr(CustomName) = CustomValue
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' The row is added only after its custom columns exist, so every value
                            ' has a matching column.
                            myDataSet.Tables("temp").Rows.Add(dr)
                            ' When there is a single employee (loopCount 0), the per-record report
                            ' is skipped, and the division above would give no usable percentage
                            ' anyway.
                            If loopCount > 0 Then
                                worker.ReportProgress(StatBar, CurStat)
                            End If

                        Else
                            ' The loop is not exited, so the remaining indexes pass through here
                            ' without work.
                            IsSyncCancelled = True
                        End If

                    Next
                End If
            End If
        ElseIf Response.StatusSeverity = "Error" Then
            ' The thrown exception ends OnWork and reaches OnWorkComplete as e.Error.
            Throw New Exception(Response.StatusMessage)
        End If

        ' Cancellation skips the whole insert phase, so ExportResults stays empty after a
        ' cancelled run.
        If Not IsSyncCancelled Then

            worker.ReportProgress(100, "Status: Finalizing ...")
            EmployeeQuery = Nothing
            rsQBPSetResponse = Nothing
            ResponseList = Nothing
            Response = Nothing
            rstype = Nothing
            EmployeeRetList = Nothing
            EmployeeRet = Nothing

            ' colCount is the last column index, including any custom columns added during the
            ' loop.
            Dim colCount As Integer = myDataSet.Tables("temp").Columns.Count - 1
            Dim rowCount As Integer = myDataSet.Tables("temp").Rows.Count
            Dim colCountLI As Integer = myDataSet.Tables("tempLI").Columns.Count - 1
            Dim rowCountLI As Integer = myDataSet.Tables("tempLI").Rows.Count

            Dim regex As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            ' Every non-null value is normalised before insertion: control whitespace becomes ";",
            ' and commas, apostrophes and pipes are removed.
            For Each row As System.Data.DataRow In myDataSet.Tables("temp").Rows
                For i = 0 To colCount
                    If Not row(i) Is DBNull.Value Then
                        row(i) = regex.Replace(row(i), ";")
                        row(i) = Replace(row(i).ToString, ",", "")
                        ' Removing apostrophes keeps each value from ending the single-quoted
                        ' literal built for the INSERT below.
                        row(i) = Replace(row(i).ToString, "'", "")
                        row(i) = Replace(row(i).ToString, "|", "")
                    End If

                Next
            Next

            If IncludeLineItems Then
                For Each row As System.Data.DataRow In myDataSet.Tables("tempLI").Rows
                    For i = 0 To colCountLI
                        If Not row(i) Is DBNull.Value Then
                            row(i) = regex.Replace(row(i), ";")
                            row(i) = Replace(row(i).ToString, ",", "")
                            row(i) = Replace(row(i).ToString, "'", "")
                            row(i) = Replace(row(i).ToString, "|", "")
                        End If

                    Next
                Next
            End If

            ' One column list is built for the whole table: staging column names joined by commas,
            ' with the trailing comma trimmed.
            Dim FieldString As String = ""
            Dim sb As New Text.StringBuilder
            For Each column As System.Data.DataColumn In myDataSet.Tables("temp").Columns
                sb.Append(column.ColumnName.ToString + ",")
            Next
            FieldString = sb.ToString.TrimEnd(","c)
            Dim valueString As String = ""
            Dim sb2 As Text.StringBuilder
            ' One INSERT per staged row. Each value is quoted, and DBNull becomes '' through
            ' ToString.
            For Each row As System.Data.DataRow In myDataSet.Tables("temp").Rows
                valueString = ""
                sb2 = New Text.StringBuilder
                For Each column As System.Data.DataColumn In myDataSet.Tables("temp").Columns
                    sb2.Append("'" + row(column.ColumnName).ToString + "',")
                Next
                valueString = sb2.ToString.TrimEnd(","c)
                ' Column list and value list come from the same staging columns in the same order,
                ' so positions match.
                delCmd.CommandText = "INSERT INTO ExportResults (" + FieldString + ") VALUES (" + valueString + ")"
                delCmd.ExecuteNonQuery()
            Next
            ' Mirrors the ExportResults insert for staged line-item rows, when the user chose to
            ' include items.
            If IncludeLineItems Then


                Dim FieldStringLI As String = ""
                Dim sbLI As New Text.StringBuilder
                For Each column As System.Data.DataColumn In myDataSet.Tables("tempLI").Columns
                    sbLI.Append(column.ColumnName.ToString + ",")
                Next
                FieldStringLI = sbLI.ToString.TrimEnd(","c)
                Dim valueStringLI As String = ""
                Dim sb2LI As Text.StringBuilder
                For Each row As System.Data.DataRow In myDataSet.Tables("tempLI").Rows
                    valueStringLI = ""
                    sb2LI = New Text.StringBuilder
                    For Each column As System.Data.DataColumn In myDataSet.Tables("tempLI").Columns
                        sb2LI.Append("'" + row(column.ColumnName).ToString + "',")
                    Next
                    valueStringLI = sb2LI.ToString.TrimEnd(","c)
                    delCmd.CommandText = "INSERT INTO LineItemResults (" + FieldStringLI + ") VALUES (" + valueStringLI + ")"
                    delCmd.ExecuteNonQuery()
                Next
            End If
            ' Every field was fetched and stored; columns the user marked as not included are
            ' dropped only now, after the insert.
            delCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" + FieldType + "' AND IsIncluded = 'False'"
            rdr.Close()
            rdr = delCmd.ExecuteReader()
            While rdr.Read()
                If rdr(0) IsNot DBNull.Value Then

                    delCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " + rdr(0).ToString
                    delCmd.ExecuteNonQuery()
                End If
            End While


            ' Disconnecting happens later, in DisposeBW, which OnWorkComplete calls once this
            ' method returns.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' Shown in place of the finalizing steps when the loop saw a cancellation.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The command, reader and DataSet are released on both the completed and the cancelled
        ' path; the connection stays open for DisposeBW.
        delCmd.Dispose()
        rdr.Dispose()
        myDataSet.Tables.Clear()
        myDataSet.Dispose()

    End Sub

End Module
