' Exports QuickBooks vendors, active and inactive, into the ExportResults table of a local SQL
' Server Compact file, driven from the Start form. InitializeBW reads the form's options and opens
' a QuickBooks session through the shared SessMgr, then opens the shared thread_conn. Only when
' both succeed does it start a BackgroundWorker running OnWork. OnWork reshapes the result tables
' from the Fields and LineItemFields lists, sends one vendor query, stages each vendor in an
' in-memory DataTable, cleans the text and inserts it, reporting progress that OnProgressChanged
' hands to the form's thread. OnWorkComplete releases the session and connection through DisposeBW
' and tells the form the outcome, while AbortBW requests cancellation.
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Interop.QBFC10
Imports System.Text


Module ModVendors
    ''' <summary>
    ''' Created anew by each InitializeBW that connects successfully and disposed in DisposeBW; it
    ''' is Nothing until the first such run starts.
    ''' </summary>
    Private worker As BackgroundWorker
    ''' <summary>
    ''' True from the start of InitializeBW until a connection fails or just before the worker
    ''' starts, so AbortBW ignores cancel requests made before this run's worker exists.
    ''' </summary>
    Private isInitializing As Boolean = False
    Private isQBConFailure As Boolean = False
    Private isSQLConFailure As Boolean = False
    Private IsSyncFailure As Boolean = False
    Private IsSyncSuccess As Boolean = False
    ''' <summary>
    ''' Set by OnWork when it sees a pending cancellation; OnWork then skips finalizing and
    ''' OnWorkComplete reports the run as cancelled.
    ''' </summary>
    Private IsSyncCancelled As Boolean = False
    ''' <summary>
    ''' Message of the last connection exception, appended to InitializeBW's failure dialogs.
    ''' </summary>
    Private conFailMsg As String = Nothing

    ''' <summary>
    ''' Copied from the Start form at each InitializeBW; when set, OnWork also reshapes, clears and
    ''' fills LineItemResults.
    ''' </summary>
    Private IncludeLineItems As Boolean = False
    ''' <summary>
    ''' When set, OnWork asks QuickBooks for custom field data and adds a CSTM_ column for each
    ''' custom field name it meets.
    ''' </summary>
    Private IncludeCustomItems As Boolean = False
    Private StartDate As Date = Nothing
    Private EndDate As Date = Nothing
    ''' <summary>
    ''' Matched against Fields.FieldType and LineItemFields.RecordType, so only the vendor field
    ''' definitions shape the tables.
    ''' </summary>
    Private FieldType As String = "Vendors"
    ''' <summary>
    ''' Newline, carriage return, tab and vertical tab; during finalizing each is replaced by a
    ''' semicolon so a value stays on one line.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"


    ''' <summary>
    ''' Created in InitializeBW, given a single vendor query by OnWork, and cleared in DisposeBW.
    ''' </summary>
    Private msgSetRq As IMsgSetRequest = Nothing
    ''' <summary>
    ''' One session manager serves every run; InitializeBW opens it, and DisposeBW or a failure path
    ''' closes it.
    ''' </summary>
    Private SessMgr As QBSessionManager = New QBSessionManager
    ''' <summary>
    ''' Shared across threads: InitializeBW opens it, OnWork runs every command on it, and DisposeBW
    ''' closes it.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = DATABASE_PASSWORD_PLACEHOLDER")

    ''' <summary>
    ''' Runs on the form's thread. QuickBooks is tried first and the data file only if that worked,
    ''' so at most one failure dialog appears, and each failure ends in Start.ExportCancelled
    ''' instead of starting the worker.
    ''' </summary>
    Public Sub InitializeBW()
        isInitializing = True
        isQBConFailure = False
        isSQLConFailure = False
        IsSyncFailure = False
        IsSyncCancelled = False
        IsSyncSuccess = False


        ' Both options are cleared first and set only from checked radio buttons, so an option
        ' left from an earlier run never carries over.
        IncludeLineItems = False
        IncludeCustomItems = False

        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value

        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True
        Dim qbAppName As String
        Dim qbRelease As String
        Dim qbImplementation As Short
        Dim qbConnection As String = ""

        qbAppName = My.Settings.QBAppName
        qbRelease = My.Settings.QBRelease
        qbImplementation = My.Settings.QBImplementation

        Try
            ' The request set is built before the connection opens; an exception from any of these
            ' three calls counts as a QuickBooks connection failure.
            msgSetRq = SessMgr.CreateMsgSetRequest(qbRelease, qbImplementation, 0)
            SessMgr.OpenConnection("", qbAppName.ToString)
            SessMgr.BeginSession("", ENOpenMode.omDontCare)
        Catch ex As Exception
            conFailMsg = ex.Message.ToString
            isQBConFailure = True
            ' The failed state is saved to the settings, so it outlives this run.
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' EndSession and CloseConnection sit in separate Try blocks, so the close is still
            ' attempted when no session was begun and EndSession throws.
            Try
                SessMgr.EndSession()
            Catch ex2 As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex2 As Exception
            End Try

        End Try

        If isQBConFailure = False Then
            Try
                ' Opened on the form's thread and then used by the worker thread in OnWork; if
                ' opening fails, the QuickBooks session just begun is ended again so it is not
                ' left open.
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex2 As Exception
                End Try
            End Try
        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()


        End If
        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' Handlers are attached to a fresh worker each run, so each event reaches these methods
        ' once per run. isInitializing is cleared before RunWorkerAsync, so from here on AbortBW
        ' reaches worker.CancelAsync.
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
    ''' All steps share one Try, so the first step that throws skips the rest and the error is
    ''' swallowed; the data file is closed before the QuickBooks request set and session are
    ''' released.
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
    ''' Only requests cancellation; OnWork checks CancellationPending once per vendor, and the
    ''' outcome reaches the form through OnWorkComplete.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()

        End If
    End Sub
    ''' <summary>
    ''' Resources are released before the form is told the outcome. An error raised in OnWork shows
    ''' its message and ends in ExportCancelled. Otherwise IsSyncCancelled decides between
    ''' ExportComplete and ExportCancelled.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        If Not (e.Error Is Nothing) Then
            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else
            DisposeBW()
            If Not IsSyncCancelled Then
                Start.ExportComplete()
            End If

            If IsSyncCancelled Then
                Start.ExportCancelled()
            End If


        End If

    End Sub
    ''' <summary>
    ''' Forwards the percentage and status text to ChangeProgressBar through Start.Invoke, which
    ''' runs it on the thread that owns the form's controls.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)
    End Sub
    ''' <summary>
    ''' curStat receives UserState, which every ReportProgress call in OnWork sets to a status
    ''' string.
    ''' </summary>
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It reshapes the tables, queries QuickBooks and stages every
    ''' vendor in a DataSet before writing any of them, so a cancel or an error raised before
    ''' finalizing leaves ExportResults reshaped but empty.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim thread_SQLCMD As New SqlCeCommand
        thread_SQLCMD.Connection = thread_conn
        Dim thread_SQLDR As SqlCeDataReader

        ' Every column of ExportResults except RowID is dropped, then one column is added per
        ' Fields row for this FieldType with its SQLType, so the table's columns follow the
        ' current field list.
        thread_SQLCMD.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        thread_SQLDR = thread_SQLCMD.ExecuteReader
        Do While thread_SQLDR.Read
            If thread_SQLDR(0) IsNot DBNull.Value Then
                If thread_SQLDR(0).ToString <> "RowID" Then
                    thread_SQLCMD.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_SQLDR(0).ToString
                    thread_SQLCMD.ExecuteNonQuery()
                End If
            End If
        Loop
        thread_SQLDR.Close()
        thread_SQLCMD.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        thread_SQLDR = thread_SQLCMD.ExecuteReader
        Do While thread_SQLDR.Read
            If thread_SQLDR(0) IsNot DBNull.Value Then
                thread_SQLCMD.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & thread_SQLDR(0).ToString & " " & thread_SQLDR(1).ToString
                thread_SQLCMD.ExecuteNonQuery()
            End If
        Loop
        thread_SQLDR.Close()
        ' The rows are deleted after the reshape, so the table is empty before any vendor is
        ' inserted.
        thread_SQLCMD.CommandText = "DELETE From ExportResults"
        thread_SQLCMD.ExecuteNonQuery()

        ' The same drop, re-add and delete for LineItemResults happens only when line items are
        ' requested.
        If IncludeLineItems = True Then
            thread_SQLCMD.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            thread_SQLDR = thread_SQLCMD.ExecuteReader
            Do While thread_SQLDR.Read
                If thread_SQLDR(0) IsNot DBNull.Value Then
                    If thread_SQLDR(0).ToString <> "RowID" Then
                        thread_SQLCMD.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & thread_SQLDR(0).ToString
                        thread_SQLCMD.ExecuteNonQuery()
                    End If
                End If
            Loop
            thread_SQLDR.Close()
            thread_SQLCMD.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_SQLDR = thread_SQLCMD.ExecuteReader
            Do While thread_SQLDR.Read
                If thread_SQLDR(0) IsNot DBNull.Value Then
                    thread_SQLCMD.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & thread_SQLDR(0).ToString & " " & thread_SQLDR(1).ToString
                    thread_SQLCMD.ExecuteNonQuery()
                End If
            Loop
            thread_SQLDR.Close()
            thread_SQLCMD.CommandText = "DELETE From LineItemResults"
            thread_SQLCMD.ExecuteNonQuery()
        End If

        Dim VendorQuery As IVendorQuery = Nothing
        Dim VendorList As String = Nothing
        Dim TimeCreated As String = Nothing
        Dim TimeModified As String = Nothing
        Dim FirstName As String = Nothing
        Dim Salutation As String = Nothing
        Dim MiddleInitial As String = Nothing
        Dim LastName As String = Nothing
        Dim Address1 As String = Nothing
        Dim Address2 As String = Nothing
        Dim Address3 As String = Nothing
        Dim City As String = Nothing
        Dim State As String = Nothing
        Dim Postal As String = Nothing
        Dim Country As String = Nothing
        Dim AccountNum As String = Nothing
        Dim Phone As String = Nothing
        Dim Email As String = Nothing
        Dim CompanyName As String = Nothing
        Dim Fax As String = Nothing
        Dim Contact As String = Nothing
        Dim Name As String = Nothing
        Dim VendorTypeRef As String = Nothing
        Dim QBActive As String = Nothing
        Dim VendorTaxID As String = Nothing
        Dim TermsRef As String = Nothing
        Dim AltPhone As String = Nothing
        Dim AltContact As String = Nothing
        Dim NameOnCheck As String = Nothing
        Dim Notes As String = Nothing
        Dim CreditLimit As String = Nothing
        Dim BRateRef As String = Nothing
        Dim Is1099 As String = Nothing
        Dim OpenBalance As String = Nothing
        Dim VendorRetList As IVendorRetList
        Dim VendorRet As IVendorRet
        Dim Count As Integer = 0
        Dim response As IResponse

        ' With roeContinue, QuickBooks keeps processing after a failing request; only the one
        ' vendor query is appended, so its status is read from the first response below.
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue
        VendorQuery = msgSetRq.AppendVendorQueryRq
        ' asAll returns inactive vendors as well as active ones; each vendor's IsActive value is
        ' exported with it.
        VendorQuery.ORVendorListQuery.VendorListFilter.ActiveStatus.SetValue(ENActiveStatus.asAll)


        If IncludeCustomItems = True Then
            ' Owner ID "0" asks for custom field data with each vendor, which the DataExtRetList
            ' loop below reads.
            VendorQuery.OwnerIDList.Add("0")
        End If

        Dim dS As DataSet = New DataSet
        dS.Tables.Add("temp")
        dS.Tables.Add("tempLI")

        Dim tempRow As DataRow = Nothing
        Dim tempRowLI As DataRow = Nothing

        'BUILD DATASET COLUMNS
        thread_SQLCMD.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        ' The DataTable gets one text column per Fields row, in the order the SQL columns were
        ' added; every name assigned to tempRow below must be among them, or the DataRow indexer
        ' throws and the run ends with that error.
        thread_SQLDR = thread_SQLCMD.ExecuteReader
        Do While thread_SQLDR.Read()
            dS.Tables("temp").Columns.Add((thread_SQLDR(0).ToString))
        Loop
        thread_SQLDR.Close()
        If IncludeLineItems = True Then
            thread_SQLCMD.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            thread_SQLDR = thread_SQLCMD.ExecuteReader
            Do While thread_SQLDR.Read
                dS.Tables("tempLI").Columns.Add(thread_SQLDR(0).ToString)
            Loop
            thread_SQLDR.Close()
        End If

        'RESET AND EXECUTE QB REQUEST
        VendorList = Nothing
        QBActive = Nothing
        TimeCreated = Nothing
        TimeModified = Nothing
        Name = Nothing
        CompanyName = Nothing
        Salutation = Nothing
        FirstName = Nothing
        MiddleInitial = Nothing
        LastName = Nothing
        Address1 = Nothing
        Address2 = Nothing
        Address3 = Nothing
        City = Nothing
        State = Nothing
        Postal = Nothing
        Country = Nothing
        Phone = Nothing
        AltPhone = Nothing
        Fax = Nothing
        Email = Nothing
        Contact = Nothing
        AltContact = Nothing
        NameOnCheck = Nothing
        AccountNum = Nothing
        Notes = Nothing
        VendorTypeRef = Nothing
        TermsRef = Nothing
        CreditLimit = Nothing
        VendorTaxID = Nothing
        Is1099 = Nothing
        OpenBalance = Nothing
        BRateRef = Nothing
        Dim response2 As IMsgSetResponse = Nothing
        Dim responseList2 As IResponseList = Nothing
        response = Nothing
        Dim responsetype As IResponseType = Nothing
        VendorRetList = Nothing
        VendorRet = Nothing
        Dim responseCount2 As Integer = 0
        ' DoRequests sends the request set and blocks until QuickBooks answers; this is the wait
        ' announced by the first progress report.
        response2 = SessMgr.DoRequests(msgSetRq)
        responseList2 = response2.ResponseList
        response = responseList2.GetAt(0)
        ' An error status ends the run with its message. On any other status, or on another response
        ' type, no rows are gathered. Finalizing still runs, so ExportResults is left empty but
        ' reshaped, and the run ends as complete.
        If response.StatusCode = 0 Then
            responsetype = response.Type
            If responsetype.GetValue = ENResponseType.rtVendorQueryRs Then
                VendorRetList = response.Detail
                ' responseCount2 is the last index, not the count: 5 vendors give 4, and zero
                ' vendors give -1, which the next test skips.
                responseCount2 = VendorRetList.Count - 1
                If responseCount2 + 1 > 0 Then
                    Dim percentage As Double = 0
                    Dim msg As String = ""
                    For Count = 0 To responseCount2
                        ' Once cancellation is pending, the remaining indexes still loop but only
                        ' set IsSyncCancelled, so no further rows are built.
                        If worker.CancellationPending = False Then
                            ' Example: with 5 vendors responseCount2 is 4, so Count 2 gives 2 / 4
                            ' * 100 = 50 and the last vendor gives 100. With a single vendor this
                            ' divides 0 by 0 and gives NaN; the ReportProgress below is skipped
                            ' when responseCount2 is 0, so that value is never converted.
                            percentage = CType(Count / responseCount2, Double) * 100
                            msg = "Status: Exporting record # " & (Count + 1).ToString & " of " & (responseCount2 + 1).ToString

                            ' Every field is reset to an empty string per vendor, so a field
                            ' QuickBooks omits for this vendor is exported blank rather than
                            ' keeping the previous vendor's value.
                            VendorList = ""
                            QBActive = ""
                            TimeCreated = ""
                            TimeModified = ""
                            Name = ""
                            CompanyName = ""
                            Salutation = ""
                            FirstName = ""
                            MiddleInitial = ""
                            LastName = ""
                            Address1 = ""
                            Address2 = ""
                            Address3 = ""
                            City = ""
                            State = ""
                            Postal = ""
                            Country = ""
                            Phone = ""
                            AltPhone = ""
                            Fax = ""
                            Email = ""
                            Contact = ""
                            AltContact = ""
                            NameOnCheck = ""
                            AccountNum = ""
                            Notes = ""
                            VendorTypeRef = ""
                            TermsRef = ""
                            CreditLimit = ""
                            VendorTaxID = ""
                            Is1099 = ""
                            OpenBalance = ""
                            BRateRef = ""


                            VendorRet = VendorRetList.GetAt(Count)
                            ' Each optional element is read only when QuickBooks returned it;
                            ' absent ones stay empty.
                            If VendorRet.ListID Is Nothing = False Then VendorList = VendorRet.ListID.GetValue
                            If VendorRet.IsActive Is Nothing = False Then QBActive = VendorRet.IsActive.GetValue
                            If VendorRet.TimeCreated Is Nothing = False Then TimeCreated = VendorRet.TimeCreated.GetValue
                            If VendorRet.TimeModified Is Nothing = False Then TimeModified = VendorRet.TimeModified.GetValue
                            If VendorRet.Name Is Nothing = False Then Name = VendorRet.Name.GetValue
                            If VendorRet.CompanyName Is Nothing = False Then CompanyName = VendorRet.CompanyName.GetValue
                            If VendorRet.Salutation Is Nothing = False Then Salutation = VendorRet.Salutation.GetValue
                            If VendorRet.FirstName Is Nothing = False Then FirstName = VendorRet.FirstName.GetValue
                            ' The whole MiddleName value is stored; it is not shortened.
                            If VendorRet.MiddleName Is Nothing = False Then MiddleInitial = VendorRet.MiddleName.GetValue
                            If VendorRet.LastName Is Nothing = False Then LastName = VendorRet.LastName.GetValue
                            If VendorRet.VendorAddress Is Nothing = False Then
                                If VendorRet.VendorAddress.Addr1 Is Nothing = False Then Address1 = VendorRet.VendorAddress.Addr1.GetValue
                                If VendorRet.VendorAddress.Addr2 Is Nothing = False Then Address2 = VendorRet.VendorAddress.Addr2.GetValue
                                If VendorRet.VendorAddress.Addr3 Is Nothing = False Then Address3 = VendorRet.VendorAddress.Addr3.GetValue
                                If VendorRet.VendorAddress.City Is Nothing = False Then City = VendorRet.VendorAddress.City.GetValue
                                If VendorRet.VendorAddress.State Is Nothing = False Then State = VendorRet.VendorAddress.State.GetValue
                                If VendorRet.VendorAddress.PostalCode Is Nothing = False Then Postal = VendorRet.VendorAddress.PostalCode.GetValue
                                If VendorRet.VendorAddress.Country Is Nothing = False Then Country = VendorRet.VendorAddress.Country.GetValue
                            End If

                            If VendorRet.Phone Is Nothing = False Then Phone = VendorRet.Phone.GetValue
                            If VendorRet.AltPhone Is Nothing = False Then AltPhone = VendorRet.AltPhone.GetValue
                            If VendorRet.Fax Is Nothing = False Then Fax = VendorRet.Fax.GetValue
                            If VendorRet.Email Is Nothing = False Then Email = VendorRet.Email.GetValue
                            If VendorRet.Contact Is Nothing = False Then Contact = VendorRet.Contact.GetValue
                            If VendorRet.AltContact Is Nothing = False Then AltContact = VendorRet.AltContact.GetValue
                            If VendorRet.NameOnCheck Is Nothing = False Then NameOnCheck = VendorRet.NameOnCheck.GetValue
                            If VendorRet.AccountNumber Is Nothing = False Then AccountNum = VendorRet.AccountNumber.GetValue
                            If VendorRet.Notes Is Nothing = False Then Notes = VendorRet.Notes.GetValue
                            If VendorRet.VendorTypeRef Is Nothing = False Then
                                If VendorRet.VendorTypeRef.FullName Is Nothing = False Then VendorTypeRef = VendorRet.VendorTypeRef.FullName.GetValue
                            End If
                            If VendorRet.TermsRef Is Nothing = False Then
                                If VendorRet.TermsRef.FullName Is Nothing = False Then TermsRef = VendorRet.TermsRef.FullName.GetValue
                            End If
                            ' Amounts are read with GetAsString, so they are stored as text in the
                            ' form QuickBooks returns.
                            If VendorRet.CreditLimit Is Nothing = False Then CreditLimit = VendorRet.CreditLimit.GetAsString
                            If VendorRet.VendorTaxIdent Is Nothing = False Then VendorTaxID = VendorRet.VendorTaxIdent.GetValue
                            If VendorRet.IsVendorEligibleFor1099 Is Nothing = False Then Is1099 = VendorRet.IsVendorEligibleFor1099.GetValue
                            If VendorRet.Balance Is Nothing = False Then OpenBalance = VendorRet.Balance.GetAsString
                            If VendorRet.BillingRateRef Is Nothing = False Then
                                If VendorRet.BillingRateRef.FullName Is Nothing = False Then BRateRef = VendorRet.BillingRateRef.FullName.GetValue
                            End If

                            ' The new row takes its columns from the DataTable built from Fields
                            ' plus any custom columns added for earlier vendors.
                            tempRow = dS.Tables("temp").NewRow

                            tempRow("QuickbooksID") = VendorList
                            tempRow("IsActive") = QBActive
                            tempRow("DateCreated") = TimeCreated
                            tempRow("LastModified") = TimeModified
                            tempRow("Name") = Name
                            tempRow("CompanyName") = CompanyName
                            tempRow("Salutation") = Salutation
                            tempRow("FirstName") = FirstName
                            tempRow("MiddleInitial") = MiddleInitial
                            tempRow("LastName") = LastName
                            tempRow("VendorAddress_L1") = Address1
                            tempRow("VendorAddress_L2") = Address2
                            tempRow("VendorAddress_L3") = Address3
                            tempRow("VendorAddress_City") = City
                            tempRow("VendorAddress_State") = State
                            tempRow("VendorAddress_ZIP") = Postal
                            tempRow("VendorAddress_Country") = Country
                            tempRow("Phone") = Phone
                            tempRow("AltPhone") = AltPhone
                            tempRow("Fax") = Fax
                            tempRow("Email") = Email
                            tempRow("Contact") = Contact
                            tempRow("AltContact") = AltContact
                            tempRow("NameOnCheck") = NameOnCheck
                            tempRow("AccountNumber") = AccountNum
                            tempRow("Notes") = Notes
                            tempRow("VendorType") = VendorTypeRef
                            tempRow("PaymentTerms") = TermsRef
                            tempRow("CreditLimit") = CreditLimit
                            tempRow("VendorTaxID") = VendorTaxID
                            tempRow("Is_1099_Eligible") = Is1099
                            tempRow("Balance") = OpenBalance
                            tempRow("BillingRate") = BRateRef

                            ' Custom field names become column names: each non-word character
                            ' turns into an underscore and CSTM_ is prefixed, so "Tax Code #"
                            ' becomes CSTM_Tax_Code__.
                            If IncludeCustomItems = True AndAlso VendorRet.DataExtRetList Is Nothing = False Then
                                Dim rgx As Regex = New Regex("\W", RegexOptions.IgnoreCase)
                                Dim dataName As String = ""
                                Dim dataVal As String = ""
                                Dim dataExt As IDataExtRet
                                For dataIndex As Integer = 0 To VendorRet.DataExtRetList.Count - 1
                                    dataName = ""
                                    dataVal = ""
                                    dataExt = VendorRet.DataExtRetList.GetAt(dataIndex)
                                    If dataExt.DataExtName Is Nothing = False Then
                                        dataName = dataExt.DataExtName.GetValue()
                                        dataName = rgx.Replace(dataName, "_")
                                        dataName = "CSTM_" & dataName
                                    End If
                                    If dataExt.DataExtValue Is Nothing = False Then
                                        ' An empty value and a missing value both leave an empty
                                        ' string.
                                        If dataExt.DataExtValue.IsEmpty = True Then
                                            dataVal = ""
                                        Else
                                            dataVal = dataExt.DataExtValue.GetValue()
                                        End If
                                    End If
                                    ' A custom field without a name is skipped and its value
                                    ' dropped.
                                    If dataName IsNot Nothing Then
                                        If dataName <> "" Then
                                            ' The first vendor carrying a new custom field adds it
                                            ' both to ExportResults as nvarchar(250) and to the
                                            ' DataTable; rows added earlier hold DBNull there,
                                            ' which the insert writes as an empty string.
                                            If Not dS.Tables("temp").Columns.Contains(dataName) Then
                                                thread_SQLCMD.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dataName & " nvarchar(250)"
                                                thread_SQLCMD.ExecuteNonQuery()
                                                dS.Tables("temp").Columns.Add(dataName)
                                                tempRow(dataName) = dataVal
                                            Else
                                                tempRow(dataName) = dataVal
                                            End If
                                        End If
                                    End If

                                Next
                            End If

                            ' The row joins the DataTable only now, after any custom columns it
                            ' needs exist.
                            dS.Tables("temp").Rows.Add(tempRow)
                            If responseCount2 > 0 Then
                                worker.ReportProgress(CInt(percentage), msg)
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

        ' Finalizing runs whenever no cancellation was seen, including when the query returned no
        ' vendors or a non-error status.
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")

            VendorQuery = Nothing
            response2 = Nothing
            responseList2 = Nothing
            response = Nothing
            responsetype = Nothing
            VendorRetList = Nothing
            VendorRet = Nothing

            ' colCount is the last column index; it is taken after the vendor loop, so it covers
            ' custom columns added there.
            Dim colCount As Integer = dS.Tables("temp").Columns.Count - 1
            Dim rowCount As Integer = dS.Tables("temp").Rows.Count
            Dim colCountLI As Integer = dS.Tables("tempLI").Columns.Count - 1
            Dim rowCountLI As Integer = dS.Tables("tempLI").Rows.Count
            Dim rgx2 As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            For Each dRowT As DataRow In dS.Tables("temp").Rows
                For x As Integer = 0 To colCount
                    If dRowT(x) IsNot DBNull.Value Then
                        ' Example: the text "Suite 5," followed by a carriage return, a newline
                        ' and "O'Hare" becomes "Suite 5,;;O'Hare", then "Suite 5;;OHare" once
                        ' commas, apostrophes and pipes are removed; with apostrophes gone, no
                        ' value can end the quoted literal it is inserted into.
                        dRowT(x) = rgx2.Replace(dRowT(x), ";")

                        dRowT(x) = Replace(dRowT(x).ToString, ",", "")
                        dRowT(x) = Replace(dRowT(x).ToString, "'", "")
                        dRowT(x) = Replace(dRowT(x).ToString, "|", "")
                    End If
                Next
            Next
            ' Line item rows get the same cleaning when line items are requested.
            If IncludeLineItems = True Then
                For Each dRowLIT As DataRow In dS.Tables("tempLI").Rows
                    For y As Integer = 0 To colCountLI
                        If dRowLIT(y) IsNot DBNull.Value Then
                            dRowLIT(y) = rgx2.Replace(dRowLIT(y), ";")

                            dRowLIT(y) = Replace(dRowLIT(y).ToString, ",", "")
                            dRowLIT(y) = Replace(dRowLIT(y).ToString, "'", "")
                            dRowLIT(y) = Replace(dRowLIT(y).ToString, "|", "")
                        End If
                    Next
                Next
            End If

            'BUILD SQL STATEMENT
            Dim columns As String = ""
            ' The column list comes from the DataTable, so it names the Fields columns and any
            ' custom columns, in the order they were added.
            Dim paramList As New StringBuilder
            For Each column As DataColumn In dS.Tables("temp").Columns
                paramList.Append(column.ColumnName.ToString() + ",")
            Next
            columns = paramList.ToString().TrimEnd(",")

            'INSERT VALUES
            For Each Row As DataRow In dS.Tables("temp").Rows
                Dim values As String = ""
                Dim paramList2 As New StringBuilder
                For Each column As DataColumn In dS.Tables("temp").Columns
                    ' Each value is wrapped in single quotes whatever its SQL type, which relies
                    ' on the cleaning above having removed apostrophes; DBNull becomes an empty
                    ' string through ToString.
                    paramList2.Append("'" & Row(column.ColumnName).ToString() + "',")
                Next
                values = paramList2.ToString().TrimEnd(",")
                ' One INSERT per vendor, run on the worker's connection.
                thread_SQLCMD.CommandText = "INSERT INTO ExportResults (" & columns & ") VALUES (" & values & ")"
                thread_SQLCMD.ExecuteNonQuery()
            Next

            'LINEITEM DATA IF NEEDED
            If IncludeLineItems = True Then
                ' Line item rows are written to LineItemResults the same way, from tempLI's
                ' columns and rows.
                Dim columnsLI As String = ""
                Dim paramListLI As New StringBuilder
                For Each column As DataColumn In dS.Tables("tempLI").Columns
                    paramListLI.Append(column.ColumnName.ToString + ",")
                Next
                columnsLI = paramListLI.ToString().TrimEnd(",")
                For Each Row As DataRow In dS.Tables("tempLI").Rows
                    Dim valuesLI As String = ""
                    Dim paramListLI2 As New StringBuilder
                    For Each column As DataColumn In dS.Tables("tempLI").Columns
                        paramListLI2.Append("'" & Row(column.ColumnName).ToString() + "',")
                    Next
                    valuesLI = paramListLI2.ToString().TrimEnd(",")
                    thread_SQLCMD.CommandText = "INSERT INTO LineItemResults (" & columnsLI & ") VALUES (" & valuesLI & ")"
                    thread_SQLCMD.ExecuteNonQuery()
                Next
            End If

            'DELETE FIELD COLUMNS THAT USER DOES NOT NEED
            thread_SQLCMD.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            ' Columns the user excluded are dropped only after the inserts, because each INSERT
            ' names every Fields column; a CSTM_ column is dropped only if Fields lists it as
            ' excluded.
            thread_SQLDR = thread_SQLCMD.ExecuteReader
            Do While thread_SQLDR.Read
                If thread_SQLDR(0) IsNot DBNull.Value Then
                    thread_SQLCMD.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & thread_SQLDR(0).ToString
                    thread_SQLCMD.ExecuteNonQuery()
                End If
            Loop
            thread_SQLDR.Close()

            ' This is the last progress report of a completed run; DisposeBW, called from
            ' OnWorkComplete, then closes the session.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else
            ' On cancel, ExportResults keeps the reshaped, emptied state set up at the start of
            ' this method.
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If
        ' The reader disposed here is the last one opened. Earlier readers are closed after their
        ' loops.
        thread_SQLCMD.Dispose()
        thread_SQLDR.Dispose()
        dS.Tables.Clear()
        dS.Dispose()

    End Sub
    ''' <summary>
    ''' Invoke needs a delegate type; this one matches ChangeProgressBar's signature.
    ''' </summary>
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
End Module
