Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports QBFC10 = Interop.QBFC10

''' <summary>
''' Pulls every "other name" record from Quickbooks into the ExportResults table of the local data
''' file. All state is module-level and shared, so only one export can run at a time. InitializeBW
''' resets that state at the start of each run.
''' </summary>
Module ModOtherNames

#Region "Variables specific to this record type"

    'these are used strictly for display purposes
    Private FieldType As String = "Other Names"
    ''' <summary>
    ''' Newline, carriage return, tab and vertical tab. Each one is replaced with ";" when rows are
    ''' cleaned before insertion.
    ''' </summary>
    Private rgxPattern As String = "[\n\r\t\v]"
    Dim worker As BackgroundWorker
    Dim isInitializing As Boolean = False
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Private msgSetRq As QBFC10.IMsgSetRequest = Nothing
    ''' <summary>
    ''' Created once and reused by every run. Each run opens its own connection and session, and
    ''' DisposeBW closes them.
    ''' </summary>
    Dim SessMgr As New QBFC10.QBSessionManager
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    Dim IsSyncCancelled As Boolean = False
    Dim conFailMsg As String = Nothing
    ''' <summary>
    ''' One connection shared by every run. InitializeBW opens it and DisposeBW closes it, so OnWork
    ''' assumes it is already open.
    ''' </summary>
    Private thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")
    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False
    Dim StartDate As Date = Nothing
    Dim EndDate As Date = Nothing


#End Region

#Region "Generic Internal BackgroundWorker Methods (Same Across All ModuleExport_xxxxx)"
    ''' <summary>
    ''' Must be called on the UI thread because it reads controls on Start. The worker starts only
    ''' if both the Quickbooks and the data file connections succeed. Otherwise
    ''' Start.ExportCancelled is called and no worker is created for this run.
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
        ' The options are read here, on the UI thread, because OnWork runs on the worker thread
        ' and only reads these fields.
        StartDate = Start.DTP_Start.Value
        EndDate = Start.DTP_End.Value
        If Start.RB_IncludeItems.Checked = True Then IncludeLineItems = True
        If Start.RB_IncludeCustom.Checked = True Then IncludeCustomItems = True
        ' Establish connection/session with Quickbooks
        ' =-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-
        Dim appName As String
        Dim qbImpleValue As Short
        Dim qbVersion As String = ""
        appName = My.Settings.QBAppName  'Grab the IxbeBex label that the user inputs into their 'QB to IxbeBex Login Setup' dialogue and use it as .ApplicationName
        qbVersion = (My.Settings.QBRelease)
        qbImpleValue = CShort(My.Settings.QBImplementation)
        ' Any failure in creating the request, opening the connection or beginning the session
        ' lands in the same Catch. That Catch records QBConOK = False in the saved settings.
        Try 'attempt to connect to Quickbooks
            ' Create the message set request object to hold our request
            msgSetRq = SessMgr.CreateMsgSetRequest(qbVersion, qbImpleValue, 0)
            ' Connect to QuickBooks and begin a session
            SessMgr.OpenConnection("", appName.ToString)
            SessMgr.BeginSession("", QBFC10.ENOpenMode.omDontCare)
        Catch excep As Exception 'Catch any and all exceptions and add them to the connection fail error string
            conFailMsg = excep.Message.ToString
            isQBConFailure = True
            My.Settings.QBConOK = False
            My.Settings.Save()
            ' The session may never have begun, so this cleanup can throw. It is swallowed so
            ' conFailMsg keeps the original connection error.
            Try
                SessMgr.EndSession()
            Catch ex As Exception
            End Try
            Try
                SessMgr.CloseConnection()
            Catch ex As Exception
            End Try
        End Try
        ' Connect to backend SQL data file
        ' =-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-=-
        If isQBConFailure = False Then
            Try 'attempt to connect to the backend data file
                thread_conn.Open()
            Catch exp As Exception 'Catch any and all exceptions and add them to the connection fail error string
                conFailMsg = exp.Message.ToString
                isSQLConFailure = True
                Try
                    SessMgr.EndSession()
                    SessMgr.CloseConnection()
                Catch ex As Exception
                End Try
            End Try
        End If
        'Initialize background worker
        If isQBConFailure = True Then 'if quickbooks connection failed
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbNewLine & vbNewLine & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If
        ' A new worker is created and wired on each run, so handlers are never attached twice to
        ' the same instance.
        If isQBConFailure = False And isSQLConFailure = False Then 'if everything is ok, begin initializing background worker/export
            worker = New BackgroundWorker
            ' Specify that progress changed events are to be raised.
            worker.WorkerReportsProgress = True
            'Support cancellation
            worker.WorkerSupportsCancellation = True
            ' Assign our event handlers
            AddHandler worker.DoWork, AddressOf OnWork
            AddHandler worker.ProgressChanged, AddressOf OnProgressChanged
            AddHandler worker.RunWorkerCompleted, AddressOf OnWorkComplete
            ' Cleared just before the start so that AbortBW can cancel from this point on.
            isInitializing = False
            ' Begin our task.
            worker.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Runs after the worker finishes. Every step shares one Try, so an exception in an earlier
    ''' step skips the later ones and is not reported. ClearRequests empties msgSetRq so the next
    ''' run appends only its own query.
    ''' </summary>
    Private Sub DisposeBW()
        Try
            'Disconnect from QB
            thread_conn.Close()
            worker.Dispose()
            msgSetRq.ClearRequests()
            SessMgr.EndSession()
            SessMgr.CloseConnection()
        Catch excep As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Ignored while connections are still being opened. Cancellation is cooperative: OnWork checks
    ''' CancellationPending once per record.
    ''' </summary>
    Public Sub AbortBW()
        If isInitializing = True Then Exit Sub
        worker.CancelAsync()
    End Sub
    ''' <summary>
    ''' On error, the message is shown and ExportCancelled is called.
    ''' In both paths the connections are released before Start is told anything.
    ''' </summary>
    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then 'if error
            DisposeBW()
            ' Handle an error.  
            MessageBox.Show(e.Error.Message.ToString)
            Start.ExportCancelled()
        Else 'if worker completed without error
            DisposeBW()
            If IsSyncCancelled = False Then
                Start.ExportComplete()
            End If
            If IsSyncCancelled = True Then
                Start.ExportCancelled()
            End If
        End If
    End Sub
    ''' <summary>
    ''' UserState must be a String because the handler delegate takes curStat As String. Every
    ''' ReportProgress call in OnWork passes one.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        'Assign progress bar value on the form's thread.
        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), New Object() {e.ProgressPercentage, e.UserState})
    End Sub
    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)
    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)
        ' The value must stay within the progress bar's range. OnWork only passes 0 to 100.
        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat
    End Sub

#End Region

#Region "Internal Methods With Variables Specific to this Record Type"
    ''' <summary>
    ''' Runs on the worker thread. The order is: rebuild the ExportResults schema from the Fields
    ''' table and empty it, query Quickbooks, collect the rows in a DataSet, clean the values,
    ''' insert them, and finally drop the columns marked as not included.
    ''' </summary>
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")
        'First we create the export table and field headers based on the table 'Fields'. To start we need to drop any existing table fields so that only the ones we want are populated in the table
        'Drop any fields from Export table 

        'drop export table fields
        Dim cmd_exptbl_fields_add As New SqlCeCommand
        cmd_exptbl_fields_add.Connection = thread_conn
        cmd_exptbl_fields_add.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim dr_exptbl_obj_fields_drop As SqlCeDataReader = cmd_exptbl_fields_add.ExecuteReader
        While dr_exptbl_obj_fields_drop.Read
            If dr_exptbl_obj_fields_drop(0) Is DBNull.Value = False Then
                ' RowID is the only column that survives between runs. Every other column is
                ' dropped here and re-added from Fields, so the schema always matches Fields for
                ' this record type.
                If dr_exptbl_obj_fields_drop(0).ToString = "RowID" Then GoTo skip_drop_no_error
                cmd_exptbl_fields_add.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr_exptbl_obj_fields_drop(0).ToString
                cmd_exptbl_fields_add.ExecuteNonQuery()
skip_drop_no_error:
            End If
        End While
        'add export table fields
        dr_exptbl_obj_fields_drop.Close()
        cmd_exptbl_fields_add.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"
        dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
        While dr_exptbl_obj_fields_drop.Read
            If dr_exptbl_obj_fields_drop(0) Is DBNull.Value = False Then
                ' SQLType is appended as written. For example, the row (Name, nvarchar(100))
                ' produces "ALTER TABLE ExportResults ADD COLUMN Name nvarchar(100)".
                cmd_exptbl_fields_add.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & dr_exptbl_obj_fields_drop(0).ToString & " " & dr_exptbl_obj_fields_drop(1).ToString
                cmd_exptbl_fields_add.ExecuteNonQuery()
            End If
        End While
        dr_exptbl_obj_fields_drop.Close()
        'delete data that may have remained in export table from previous query
        cmd_exptbl_fields_add.CommandText = "DELETE From ExportResults"
        ' Runs after the schema rebuild so no rows from a previous export remain, even if this run
        ' ends up cancelled or returns nothing.
        cmd_exptbl_fields_add.ExecuteNonQuery()
        ' Create export table fields for LineItems table if user has indicated to include line items in export results
        ' ==========================================================================================================
        If IncludeLineItems = True Then
            'drop lineitems table fields
            cmd_exptbl_fields_add.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
            While dr_exptbl_obj_fields_drop.Read
                If dr_exptbl_obj_fields_drop(0) Is DBNull.Value = False Then
                    If dr_exptbl_obj_fields_drop(0).ToString = "RowID" Then GoTo skip_LI_drop_no_error
                    cmd_exptbl_fields_add.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & dr_exptbl_obj_fields_drop(0).ToString
                    cmd_exptbl_fields_add.ExecuteNonQuery()
skip_LI_drop_no_error:
                End If
            End While
            dr_exptbl_obj_fields_drop.Close()
            ' add line item results table fields
            cmd_exptbl_fields_add.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"
            dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
            While dr_exptbl_obj_fields_drop.Read
                If dr_exptbl_obj_fields_drop(0) Is DBNull.Value = False Then
                    cmd_exptbl_fields_add.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & dr_exptbl_obj_fields_drop(0).ToString & " " & dr_exptbl_obj_fields_drop(1).ToString
                    cmd_exptbl_fields_add.ExecuteNonQuery()
                End If
            End While
            dr_exptbl_obj_fields_drop.Close()
            'delete data that may have remained in line item results table from previous query
            cmd_exptbl_fields_add.CommandText = "DELETE From LineItemResults"
            cmd_exptbl_fields_add.ExecuteNonQuery()
        End If
        'grab the record data
        Dim cur_OtherNameQueryRq As QBFC10.IOtherNameQuery = Nothing
        '========================================================================
        Dim cur_OtherNameQueryRs As QBFC10.IMsgSetResponse = Nothing
        Dim cur_OtherNamesQueryRsList As QBFC10.IResponseList = Nothing
        Dim cur_OtherNamesQueryRs As QBFC10.IResponse = Nothing
        Dim cur_OtherNameType As QBFC10.IResponseType = Nothing
        Dim cur_OtherNameRetList As QBFC10.IOtherNameRetList = Nothing
        Dim cur_OtherNameRet As QBFC10.IOtherNameRet = Nothing
        Dim RecordCounter As Integer = 0
        Dim RecordCount As Integer = 0
        ' Requests pile up in the shared msgSetRq. Because DisposeBW clears it after each run,
        ' this query is the only one in the set, which GetAt(0) below relies on.
        msgSetRq.Attributes.OnError = QBFC10.ENRqOnError.roeContinue 'set session error handling to continue after encountering an error
        cur_OtherNameQueryRq = msgSetRq.AppendOtherNameQueryRq
        ' asAll includes inactive names as well as active ones.
        cur_OtherNameQueryRq.ORListQuery.ListFilter.ActiveStatus.SetValue(QBFC10.ENActiveStatus.asAll)
        ' Requesting an owner ID is what makes DataExtRetList appear on each returned record.
        ' Without it the custom-field loop below has nothing to read.
        If IncludeCustomItems = True Then cur_OtherNameQueryRq.OwnerIDList.Add("0")
        'Add columns and tables to a DataSet object that will be used to fill the export_results table in the database
        '=========================================================================================================
        Dim ds As New DataSet
        ' The columns of "temp" come from Fields.FieldName. Every name assigned at 358-382 must
        ' exist there, or the assignment throws and the run ends through the error path in
        ' OnWorkComplete.
        ds.Tables.Add("temp")
        ds.Tables.Add("tempLI")
        Dim datarow As DataRow = Nothing
        Dim datarowLI As DataRow = Nothing
        cmd_exptbl_fields_add.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"
        dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
        'populate 'temp' table columns of ds using the 'FieldName' column of the Fields table
        While dr_exptbl_obj_fields_drop.Read
            ds.Tables("temp").Columns.Add(dr_exptbl_obj_fields_drop(0).ToString)
        End While
        dr_exptbl_obj_fields_drop.Close()
        If IncludeLineItems = True Then
            cmd_exptbl_fields_add.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"
            dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
            While dr_exptbl_obj_fields_drop.Read
                ds.Tables("tempLI").Columns.Add(dr_exptbl_obj_fields_drop(0).ToString)
            End While
            dr_exptbl_obj_fields_drop.Close()
        End If
        '=========================================================================================================
        'declare the necessary field variables for the desired record type
        Dim ovQuickbooksID As String = Nothing
        Dim ovIsActive As String = Nothing
        Dim ovDateCreated As String = Nothing
        Dim ovLastModified As String = Nothing
        Dim ovName As String = Nothing
        Dim ovCompanyName As String = Nothing
        Dim ovSalutation As String = Nothing
        Dim ovFirstName As String = Nothing
        Dim ovMiddleInitial As String = Nothing
        Dim ovLastName As String = Nothing
        Dim ovAddress_L1 As String = Nothing
        Dim ovAddress_L2 As String = Nothing
        Dim ovAddress_L3 As String = Nothing
        Dim ovAddress_City As String = Nothing
        Dim ovAddress_State As String = Nothing
        Dim ovAddress_ZIP As String = Nothing
        Dim ovAddress_Country As String = Nothing
        Dim ovPhone As String = Nothing
        Dim ovAltPhone As String = Nothing
        Dim ovFax As String = Nothing
        Dim ovEmail As String = Nothing
        Dim ovContact As String = Nothing
        Dim ovAltContact As String = Nothing
        Dim ovAcctNum As String = Nothing
        Dim ovNotes As String = Nothing
        Dim ovCSTM_Name As String = Nothing
        Dim ovCSTM_Val As String = Nothing

        '================================================================================================
        cur_OtherNameQueryRs = SessMgr.DoRequests(msgSetRq) 'submit request and store response
        cur_OtherNamesQueryRsList = cur_OtherNameQueryRs.ResponseList 'extract response list. Only one response should be in this list.
        cur_OtherNamesQueryRs = cur_OtherNamesQueryRsList.GetAt(0) 'we grab that one response and place it into var
        ' An error status ends the run with its message. Any other non-zero status or an unexpected
        ' response type skips straight to finalizing with zero rows. ExportResults is left empty but
        ' still trimmed to its included columns.
        If cur_OtherNamesQueryRs.StatusCode = 0 Then 'if query was successful
            cur_OtherNameType = cur_OtherNamesQueryRs.Type
            ' Only a response of this type is read as an IOtherNameRetList.
            If cur_OtherNameType.GetValue = CType(1010, QBFC10.ENResponseType) Then 'if response is the correct type
                cur_OtherNameRetList = cur_OtherNamesQueryRs.Detail
                ' Holds the last index, not the count. For 5 records RecordCount is 4 and the loop
                ' runs 0 to 4.
                RecordCount = cur_OtherNameRetList.Count - 1 'count number of records returned by query
                If (RecordCount + 1) > 0 Then
                    Dim percentage As Double = 0 ' convert record count into double
                    Dim msg As String = "" 'define the worker msg var (what will be displayed on the progress modal form
                    For RecordCounter = 0 To RecordCount
                        ' Once cancellation is pending, the remaining iterations only set the
                        ' flag. Rows already collected are never written because the insert block
                        ' is skipped.
                        If worker.CancellationPending = False Then
                            ' With 5 records, index 2 gives 2 / 4 * 100 = 50 and the last index
                            ' gives 100. With a single record this is 0 / 0, which is NaN in a
                            ' Double. That is why progress is not reported at 426 when RecordCount
                            ' is 0.
                            percentage = (RecordCounter / RecordCount) * 100
                            msg = "Status: Exporting record # " & (RecordCounter + 1).ToString & " of " & (RecordCount + 1).ToString
                            'reset Field Variables
                            '=====================================================================================================
                            ovQuickbooksID = ""
                            ovIsActive = ""
                            ovDateCreated = ""
                            ovLastModified = ""
                            ovName = ""
                            ovCompanyName = ""
                            ovSalutation = ""
                            ovFirstName = ""
                            ovMiddleInitial = ""
                            ovLastName = ""
                            ovAddress_L1 = ""
                            ovAddress_L2 = ""
                            ovAddress_L3 = ""
                            ovAddress_City = ""
                            ovAddress_State = ""
                            ovAddress_ZIP = ""
                            ovAddress_Country = ""
                            ovPhone = ""
                            ovAltPhone = ""
                            ovFax = ""
                            ovEmail = ""
                            ovContact = ""
                            ovAltContact = ""
                            ovAcctNum = ""
                            ovNotes = ""
                            '=====================================================================================================
                            cur_OtherNameRet = cur_OtherNameRetList.GetAt(RecordCounter)
                            '===================================
                            ' assign the values to variables
                            '===================================
                            ' for all array values we need to ignore first if they are empty or if first then set their array count equal to zero
                            ' =================================================================================================================== 

                            If cur_OtherNameRet.ListID Is Nothing = False Then ovQuickbooksID = cur_OtherNameRet.ListID.GetValue
                            If cur_OtherNameRet.IsActive Is Nothing = False Then ovIsActive = cur_OtherNameRet.IsActive.GetValue
                            ' Assigned to a String, so the date-time is converted to text using
                            ' the current culture's format.
                            If cur_OtherNameRet.TimeCreated Is Nothing = False Then ovDateCreated = cur_OtherNameRet.TimeCreated.GetValue
                            If cur_OtherNameRet.TimeModified Is Nothing = False Then ovLastModified = cur_OtherNameRet.TimeModified.GetValue
                            If cur_OtherNameRet.Name Is Nothing = False Then ovName = cur_OtherNameRet.Name.GetValue
                            If cur_OtherNameRet.CompanyName Is Nothing = False Then ovCompanyName = cur_OtherNameRet.CompanyName.GetValue
                            If cur_OtherNameRet.Salutation Is Nothing = False Then ovSalutation = cur_OtherNameRet.Salutation.GetValue
                            If cur_OtherNameRet.FirstName Is Nothing = False Then ovFirstName = cur_OtherNameRet.FirstName.GetValue
                            If cur_OtherNameRet.MiddleName Is Nothing = False Then ovMiddleInitial = cur_OtherNameRet.MiddleName.GetValue
                            If cur_OtherNameRet.LastName Is Nothing = False Then ovLastName = cur_OtherNameRet.LastName.GetValue
                            If cur_OtherNameRet.OtherNameAddress Is Nothing = False Then 'address
                                If cur_OtherNameRet.OtherNameAddress.Addr1 Is Nothing = False Then ovAddress_L1 = cur_OtherNameRet.OtherNameAddress.Addr1.GetValue
                                If cur_OtherNameRet.OtherNameAddress.Addr2 Is Nothing = False Then ovAddress_L2 = cur_OtherNameRet.OtherNameAddress.Addr2.GetValue
                                If cur_OtherNameRet.OtherNameAddress.Addr3 Is Nothing = False Then ovAddress_L3 = cur_OtherNameRet.OtherNameAddress.Addr3.GetValue
                                If cur_OtherNameRet.OtherNameAddress.City Is Nothing = False Then ovAddress_City = cur_OtherNameRet.OtherNameAddress.City.GetValue
                                If cur_OtherNameRet.OtherNameAddress.State Is Nothing = False Then ovAddress_State = cur_OtherNameRet.OtherNameAddress.State.GetValue
                                If cur_OtherNameRet.OtherNameAddress.PostalCode Is Nothing = False Then ovAddress_ZIP = cur_OtherNameRet.OtherNameAddress.PostalCode.GetValue
                                If cur_OtherNameRet.OtherNameAddress.Country Is Nothing = False Then ovAddress_Country = cur_OtherNameRet.OtherNameAddress.Country.GetValue
                            End If
                            If cur_OtherNameRet.Phone Is Nothing = False Then ovPhone = cur_OtherNameRet.Phone.GetValue
                            If cur_OtherNameRet.AltPhone Is Nothing = False Then ovAltPhone = cur_OtherNameRet.AltPhone.GetValue
                            If cur_OtherNameRet.Fax Is Nothing = False Then ovFax = cur_OtherNameRet.Fax.GetValue
                            If cur_OtherNameRet.Email Is Nothing = False Then ovEmail = cur_OtherNameRet.Email.GetValue
                            If cur_OtherNameRet.Contact Is Nothing = False Then ovContact = cur_OtherNameRet.Contact.GetValue
                            If cur_OtherNameRet.AltContact Is Nothing = False Then ovAltContact = cur_OtherNameRet.AltContact.GetValue
                            If cur_OtherNameRet.AccountNumber Is Nothing = False Then ovAcctNum = cur_OtherNameRet.AccountNumber.GetValue
                            If cur_OtherNameRet.Notes Is Nothing = False Then ovNotes = cur_OtherNameRet.Notes.GetValue
                            '================================================================================================
                            ' Write to temp datatable DS
                            datarow = ds.Tables("temp").NewRow
                            datarow("QuickbooksID") = ovQuickbooksID
                            datarow("IsActive") = ovIsActive
                            datarow("DateCreated") = ovDateCreated
                            datarow("LastModified") = ovLastModified
                            datarow("Name") = ovName
                            datarow("CompanyName") = ovCompanyName
                            datarow("Salutation") = ovSalutation
                            datarow("FirstName") = ovFirstName
                            datarow("MiddleInitial") = ovMiddleInitial
                            datarow("LastName") = ovLastName
                            datarow("Address_L1") = ovAddress_L1
                            datarow("Address_L2") = ovAddress_L2
                            datarow("Address_L3") = ovAddress_L3
                            datarow("Address_City") = ovAddress_City
                            datarow("Address_State") = ovAddress_State
                            datarow("Address_ZIP") = ovAddress_ZIP
                            datarow("Address_Country") = ovAddress_Country
                            datarow("Phone") = ovPhone
                            datarow("AltPhone") = ovAltPhone
                            datarow("Fax") = ovFax
                            datarow("Email") = ovEmail
                            datarow("Contact") = ovContact
                            datarow("AltContact") = ovAltContact
                            datarow("AccountNumber") = ovAcctNum
                            datarow("Notes") = ovNotes
                            ' Cstm Fields
                            If IncludeCustomItems = True Then
                                If cur_OtherNameRet.DataExtRetList Is Nothing = False Then
                                    ' Any non-word character becomes "_". For example, "Due Date
                                    ' (est)" becomes "Due_Date__est_" and then
                                    ' "CSTM_Due_Date__est_". This keeps the name usable unquoted
                                    ' in ALTER TABLE and INSERT.
                                    Dim RgxObj_Name As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("\W", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                                    For cstmFieldCounter As Integer = 0 To cur_OtherNameRet.DataExtRetList.Count - 1
                                        ' Both values are reset for each entry, so an entry
                                        ' without a name leaves ovCSTM_Name empty and is skipped.
                                        ovCSTM_Name = ""
                                        ovCSTM_Val = ""
                                        Dim curDataExt As QBFC10.IDataExtRet = cur_OtherNameRet.DataExtRetList.GetAt(cstmFieldCounter)
                                        If curDataExt.DataExtName IsNot Nothing Then
                                            ' grab the custom field name
                                            ovCSTM_Name = curDataExt.DataExtName.GetValue
                                            ovCSTM_Name = RgxObj_Name.Replace(ovCSTM_Name, "_") 'replace non-word characters with underscores
                                            ovCSTM_Name = "CSTM_" & ovCSTM_Name 'add prefix 'CSTM' to any custom field name
                                        End If
                                        If curDataExt.DataExtValue IsNot Nothing Then
                                            'grab the custom field value as a string
                                            If curDataExt.DataExtValue.IsEmpty = True Then
                                                ovCSTM_Val = "" ' if value is empty set it to an empty string
                                            Else
                                                ovCSTM_Val = curDataExt.DataExtValue.GetValue
                                            End If
                                        End If
                                        ' Add custom field value if the custom field name is not empty
                                        If ovCSTM_Name IsNot Nothing Then
                                            If ovCSTM_Name <> "" Then
                                                ' Check if there is already a user field column with this name in table.
                                                If ds.Tables("temp").Columns.Contains(ovCSTM_Name) = False Then
                                                    ' Create field in SQL database table
                                                    cmd_exptbl_fields_add.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & ovCSTM_Name & " nvarchar(250)"
                                                    cmd_exptbl_fields_add.ExecuteNonQuery()
                                                    ' Add column to ds table (required in order to populate ds table for the sql table population)
                                                    ds.Tables("temp").Columns.Add(ovCSTM_Name)
                                                    ' Add value to ds datarow
                                                    datarow(ovCSTM_Name) = ovCSTM_Val
                                                Else ' custom field already exists in the database table and the ds temp table
                                                    datarow(ovCSTM_Name) = ovCSTM_Val
                                                End If
                                            End If
                                        End If
                                    Next cstmFieldCounter
                                End If
                            End If
                            ds.Tables("temp").Rows.Add(datarow)
                            ' One progress update per record. The percentage never exceeds 100.
                            If RecordCount > 0 Then worker.ReportProgress(CInt(percentage), msg)
                        Else
                            IsSyncCancelled = True 'set this to true to prevent sql-db population from firing
                        End If
                    Next RecordCounter
                End If
            End If
        ElseIf cur_OtherNamesQueryRs.StatusSeverity = "Error" Then
            Throw New Exception(cur_OtherNamesQueryRs.StatusMessage)
        End If
        '========================================================================================
        ' Once the records are converted to dataset tables ds.Tables("temp") & ds.Tables("tempLI"),
        ' we need to add them to the db using a 'command' sqlcecommand object
        '========================================================================================
        'For each row in each DataTable object, remove characters that can break the export:
        If IsSyncCancelled = False Then
            worker.ReportProgress(100, "Status: Finalizing ...")
            ' dispose query
            cur_OtherNameQueryRq = Nothing
            '========================================================================
            cur_OtherNameQueryRs = Nothing
            cur_OtherNamesQueryRsList = Nothing
            cur_OtherNamesQueryRs = Nothing
            cur_OtherNameType = Nothing
            cur_OtherNameRetList = Nothing
            cur_OtherNameRet = Nothing
            ' Holds the last column index, including any custom columns added during the loop.
            Dim cols_count As Integer = ds.Tables("temp").Columns.Count - 1
            Dim rows_count As Integer = ds.Tables("temp").Rows.Count
            Dim colsLI_count As Integer = ds.Tables("tempLI").Columns.Count - 1
            Dim rowsLI_count As Integer = ds.Tables("tempLI").Rows.Count
            Dim RgxObj As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(rgxPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each dr As DataRow In ds.Tables("temp").Rows
                For col_num As Integer = 0 To cols_count
                    If dr(col_num) Is DBNull.Value = False Then
                        ' remove newline characters (these can mess up an excel import)
                        dr(col_num) = RgxObj.Replace(dr(col_num), ";") ' replace newline with semi-colon
                        dr(col_num) = Replace(dr(col_num).ToString, ",", "")
                        dr(col_num) = Replace(dr(col_num).ToString, "'", "")
                        dr(col_num) = Replace(dr(col_num).ToString, "|", "")
                    End If
                Next
            Next
            If IncludeLineItems = True Then ' if we are including Line Items export then clean the line item values as well, otherwise ignore them as they will never be used in the export

                For Each dr As DataRow In ds.Tables("tempLI").Rows
                    For col_num As Integer = 0 To colsLI_count
                        If dr(col_num) Is DBNull.Value = False Then
                            ' remove newline characters (these can mess up an excel import)
                            dr(col_num) = RgxObj.Replace(dr(col_num), ";") ' replace newline with semi-colon
                            dr(col_num) = Replace(dr(col_num).ToString, ",", "")
                            dr(col_num) = Replace(dr(col_num).ToString, "'", "")
                            dr(col_num) = Replace(dr(col_num).ToString, "|", "")
                        End If
                    Next
                Next
            End If
            '===================================================================================
            ' Define our columns string and variables for use in many of the sql commands to follow
            '===================================================================================
            Dim colString As String = ""
            Dim colStringBuilder As New Text.StringBuilder
            Dim rowvalString As String = ""
            Dim rowvalStringBuilder As New Text.StringBuilder
            ' Column names are joined unquoted, in the DataTable's column order. The parameter
            ' list built below follows the same order.
            For Each dc As DataColumn In ds.Tables("temp").Columns
                colStringBuilder.Append(dc.ColumnName.ToString & ",")
            Next
            colString = colStringBuilder.ToString.TrimEnd(","c)
            For Each drow As DataRow In ds.Tables("temp").Rows
                rowvalString = ""
                rowvalStringBuilder = New Text.StringBuilder
                ' The command is reused for every row, so the previous row's parameters must be
                ' cleared. With three columns the statement reads "(QuickbooksID,IsActive,Name)
                ' VALUES (@p0,@p1,@p2)".
                cmd_exptbl_fields_add.Parameters.Clear()
                Dim paramIndex As Integer = 0
                For Each _col As DataColumn In ds.Tables("temp").Columns
                    rowvalStringBuilder.Append("@p" & paramIndex.ToString & ",")
                    cmd_exptbl_fields_add.Parameters.AddWithValue("@p" & paramIndex.ToString, drow(_col.ColumnName).ToString)
                    paramIndex += 1
                Next
                rowvalString = rowvalStringBuilder.ToString.TrimEnd(","c)
                ' Populate the db table using command obj and ds table
                cmd_exptbl_fields_add.CommandText = "INSERT INTO ExportResults" & " (" & colString & ")" & " VALUES (" & rowvalString & ")"
                cmd_exptbl_fields_add.ExecuteNonQuery()
            Next
            ' Cleared so the SELECT below runs without leftover parameters.
            cmd_exptbl_fields_add.Parameters.Clear()
            ' Add Line Items sql table bulk entries
            If IncludeLineItems = True Then
                ' Define our LINE ITEM columns string and variables for use in many of the sql commands to follow
                '===================================================================================
                Dim colstringLI As String = ""
                Dim colStringBuilderLI As New Text.StringBuilder
                Dim rowvalStringLI As String = ""
                Dim rowvalStringBuilderLI As New Text.StringBuilder
                For Each dc As DataColumn In ds.Tables("tempLI").Columns
                    colStringBuilderLI.Append(dc.ColumnName.ToString & ",")
                Next
                colstringLI = colStringBuilderLI.ToString.TrimEnd(","c)
                For Each drow As DataRow In ds.Tables("tempLI").Rows
                    rowvalStringLI = ""
                    rowvalStringBuilderLI = New Text.StringBuilder
                    cmd_exptbl_fields_add.Parameters.Clear()
                    Dim paramIndexLI As Integer = 0
                    For Each _col As DataColumn In ds.Tables("tempLI").Columns
                        rowvalStringBuilderLI.Append("@p" & paramIndexLI.ToString & ",")
                        cmd_exptbl_fields_add.Parameters.AddWithValue("@p" & paramIndexLI.ToString, drow(_col.ColumnName).ToString)
                        paramIndexLI += 1
                    Next
                    rowvalStringLI = rowvalStringBuilderLI.ToString.TrimEnd(","c)
                    ' Populate the db table using command obj and ds table
                    cmd_exptbl_fields_add.CommandText = "INSERT INTO LineItemResults" & " (" & colstringLI & ")" & " VALUES (" & rowvalStringLI & ")"
                    cmd_exptbl_fields_add.ExecuteNonQuery()
                Next
                cmd_exptbl_fields_add.Parameters.Clear()
            End If
            ' Remove database fields that are marked as Not Included ('IsIncluded = False')
            cmd_exptbl_fields_add.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"
            dr_exptbl_obj_fields_drop = cmd_exptbl_fields_add.ExecuteReader
            While dr_exptbl_obj_fields_drop.Read
                If dr_exptbl_obj_fields_drop(0) Is DBNull.Value = False Then
                    cmd_exptbl_fields_add.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & dr_exptbl_obj_fields_drop(0).ToString
                    cmd_exptbl_fields_add.ExecuteNonQuery()
                End If
            End While
            ' The actual disconnect happens in DisposeBW, called from OnWorkComplete after this
            ' method returns.
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")
        Else
            worker.ReportProgress(0, "Status: Export Cancelled ...")
        End If

        ' The reader disposed here is the last one opened. Earlier readers were closed before
        ' being replaced.
        cmd_exptbl_fields_add.Dispose()
        dr_exptbl_obj_fields_drop.Dispose()
        ds.Tables.Clear()
        ds.Dispose()
    End Sub
#End Region

End Module
