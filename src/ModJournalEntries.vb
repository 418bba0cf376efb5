Imports Interop.QBFC10
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Data.SqlServerCe
Imports System.ComponentModel


Module ModJournalEntries

#Region "Initialize Variables and Objects"

    Dim worker As BackgroundWorker

    Dim isInitializing As Boolean = False
    Dim isQBConFailure As Boolean = False
    Dim isSQLConFailure As Boolean = False
    Dim IsSyncFailure As Boolean = False
    Dim IsSyncSuccess As Boolean = False
    Dim IsSyncCancelled As Boolean = False

    Dim IncludeLineItems As Boolean = False
    Dim IncludeCustomItems As Boolean = False

    Dim conFailMsg As String = Nothing
    Dim StartDate As Date = Nothing
    Dim EndDate As Date = Nothing

    Dim FieldType As String = "Journal Entries"

    Dim rgxPattern As String = "[\n\r\t\v]"

    Dim msgSetRq As IMsgSetRequest = Nothing
    Dim SessMgr As QBSessionManager = New QBSessionManager

    Dim thread_conn As New SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = YOUR_DB_PASSWORD")

#End Region

#Region "Background Worker"

    Public Sub InitializeBW()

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

        '-------------- Start Quickbooks Connection --------------

        Dim strCompanyFilePath As String = ""
        Dim qbAppName As String
        Dim qbRelease As String
        Dim qbImplementation As Short

        qbAppName = My.Settings.QBAppName
        qbRelease = My.Settings.QBRelease
        qbImplementation = CShort(My.Settings.QBImplementation)

        Try

            msgSetRq = SessMgr.CreateMsgSetRequest(qbRelease, qbImplementation, 0)
            SessMgr.OpenConnection("", qbAppName.ToString())
            SessMgr.BeginSession("", ENOpenMode.omDontCare)

        Catch ex As Exception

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

        If isQBConFailure = False Then

            Try
                thread_conn.Open()
            Catch ex As Exception
                conFailMsg = ex.Message.ToString
                isSQLConFailure = True
            End Try
        End If

        If isQBConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with Quickbooks (details to follow). Please check your connection settings under the Utilities menu and try again. Should this problem persist, see the Troubleshooting section of the User's Guide for more information." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Start.ExportCancelled()
        End If

        If isSQLConFailure = True Then
            isInitializing = False
            MessageBox.Show("IxbeBex failed to establish a connection with its backend data file and is unable to proceed with your export. If this issue persists after restarting IxbeBex, please reinstall IxbeBex to restore its data file." & vbCrLf & vbCrLf & "Details: " & conFailMsg, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Try
                SessMgr.EndSession()
            Catch
            End Try
            Try
                SessMgr.CloseConnection()
            Catch
            End Try
            Start.ExportCancelled()
        End If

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

    Public Sub AbortBW()

        If isInitializing = True Then
            Exit Sub
        Else
            worker.CancelAsync()
        End If

    End Sub

    Private Sub OnWorkComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        If e.Error IsNot Nothing Then

            DisposeBW()
            MessageBox.Show(e.Error.Message.ToString())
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

        Start.Invoke(New ChangeProgressBarHandler(AddressOf ChangeProgressBar), e.ProgressPercentage, e.UserState)

    End Sub

    Private Sub ChangeProgressBar(ByVal percentage As Integer, ByVal curStat As String)

        Start.ProgressBar1.Value = percentage
        Start.LBL_Status.Text = curStat

    End Sub

    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        worker.ReportProgress(0, "Status: Awaiting response from Quickbooks ... ")

        Dim ResultsCmd As New SqlCeCommand
        ResultsCmd.Connection = thread_conn

#Region "Initialize Datatables for Export"

        '------------------------------------------------------------------------------
        ' First, check to see if there are any existing columns in the Expored Results
        ' Data Table. Delete all columns which are not the RowID column as well as any
        ' Columns which exist in the table but not in the column data
        '------------------------------------------------------------------------------

        ResultsCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'ExportResults'"
        Dim DropColumnReader As SqlCeDataReader = ResultsCmd.ExecuteReader()

        While DropColumnReader.Read()

            If DropColumnReader(0) IsNot DBNull.Value Then
                If DropColumnReader(0).ToString <> "RowID" Then
                    ResultsCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & DropColumnReader(0).ToString
                    ResultsCmd.ExecuteNonQuery()

                End If

            End If

        End While
        DropColumnReader.Close()

        ' Now, within the ExportResults table, add a column which corresponds to the field data
        ' which needs to be captured from Quickbooks

        ResultsCmd.CommandText = "SELECT FieldName, SQLType From Fields Where FieldType = '" & FieldType & "'"

        Dim fieldCollectionReader As SqlCeDataReader = ResultsCmd.ExecuteReader()

        While fieldCollectionReader.Read()

            If fieldCollectionReader(0) IsNot DBNull.Value Then
                '------------------------------------------------------------------------------
                ' Add a column which will contain the data to be extracted from Quickbooks
                '------------------------------------------------------------------------------

                ResultsCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & fieldCollectionReader(0).ToString & " " & fieldCollectionReader(1).ToString
                ResultsCmd.ExecuteNonQuery()
            End If

        End While
        fieldCollectionReader.Close()

        '------------------------------------------------------------------------------
        ' Delete all existing rows in both the ExportResults table in preparation for 
        ' the Quickbooks Export
        '------------------------------------------------------------------------------
        ResultsCmd.CommandText = "DELETE From ExportResults"
        ResultsCmd.ExecuteNonQuery()

        '------------------------------------------------------------------------------
        ' Check to see if the LineItems should also be included; if yes, then add 
        ' columns to the related data tables
        '------------------------------------------------------------------------------

        If IncludeLineItems = True Then
            '------------------------------------------------------------------------------
            ' First, check to see if there are any existing columns in the Expored Results
            ' Data Table. Delete all columns which are not the RowID column as well as any
            ' Columns which exist in the table but not in the column data
            '------------------------------------------------------------------------------

            ResultsCmd.CommandText = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.Columns where TABLE_NAME = 'LineItemResults'"
            DropColumnReader = ResultsCmd.ExecuteReader()

            While DropColumnReader.Read()

                If DropColumnReader(0) IsNot DBNull.Value Then
                    If DropColumnReader(0).ToString <> "RowID" Then
                        ResultsCmd.CommandText = "ALTER TABLE LineItemResults DROP COLUMN " & DropColumnReader(0).ToString
                        ResultsCmd.ExecuteNonQuery()

                    End If

                End If

            End While
            DropColumnReader.Close()

            ' Now, within the LineItemResults table, add a column which corresponds to the field data
            ' which needs to be captured from Quickbooks

            ResultsCmd.CommandText = "SELECT LineItemField, SQLType From LineItemFields Where RecordType = '" & FieldType & "'"

            fieldCollectionReader = ResultsCmd.ExecuteReader()

            While fieldCollectionReader.Read()

                If fieldCollectionReader(0) IsNot DBNull.Value Then
                    '------------------------------------------------------------------------------
                    ' Add a column which will contain the data to be extracted from Quickbooks
                    '------------------------------------------------------------------------------
                    ResultsCmd.CommandText = "ALTER TABLE LineItemResults ADD COLUMN " & fieldCollectionReader(0).ToString & " " & fieldCollectionReader(1).ToString
                    ResultsCmd.ExecuteNonQuery()

                End If

            End While
            fieldCollectionReader.Close()

            '------------------------------------------------------------------------------
            ' Delete all existing rows in both the LineItemResults table in preparation for 
            ' the Quickbooks Export
            '------------------------------------------------------------------------------
            ResultsCmd.CommandText = "DELETE From LineItemResults"
            ResultsCmd.ExecuteNonQuery()


        End If
#End Region

        '------------------------------------------------------------------------------
        ' First, build the Journal Entry Query Request Object
        '------------------------------------------------------------------------------
        Dim JEQueryRq As IJournalEntryQuery = Nothing
        '------------------------------------------------------------------------------
        ' Place the newly built Journal Entry Query Object within the Message Set Manager
        ' and send the request to Quickbooks to fulfill the Export Request
        '------------------------------------------------------------------------------
        Dim msgSetRs As IMsgSetResponse = Nothing
        Dim responseList As IResponseList = Nothing
        Dim response As IResponse = Nothing
        Dim responseType As IResponseType = Nothing
        Dim JEPullQuery As IJournalEntryRetList = Nothing
        Dim recordReturn As IJournalEntryRet = Nothing

        Dim x As Integer = 0
        Dim TotalRecords As Integer = 0

        '------------------------------------------------------------------------------
        ' Tell Quickbooks how to process the Export Request
        '------------------------------------------------------------------------------
        msgSetRq.Attributes.OnError = ENRqOnError.roeContinue

        JEQueryRq = msgSetRq.AppendJournalEntryQueryRq

        '------------------------------------------------------------------------------
        ' Check to see if, in addition to the standard Quickbooks Field Data, your
        ' Customizations had you added any Custom Fields? If yes, then ask Quickbooks
        ' to return the respective data by adding the OwnerID to the Query Request
        '------------------------------------------------------------------------------

        If IncludeCustomItems = True Then
            JEQueryRq.OwnerIDList.Add("0")
        End If

        If IncludeLineItems = True Then
            JEQueryRq.IncludeLineItems.SetValue(True)
        Else
            JEQueryRq.IncludeLineItems.SetValue(False)
        End If

        JEQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(Date.Parse(StartDate.ToShortDateString))
        JEQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(Date.Parse(EndDate.ToShortDateString))

        '------------------------------------------------------------------------------
        ' Prepare a new ADO Dataset and Tables to be used to receive the data from the
        ' Quickbooks response. The tables will then be used to populate the SQL CE
        ' Export Data Tables
        '------------------------------------------------------------------------------

        Dim temp As New DataSet
        temp.Tables.Add("temp")
        temp.Tables.Add("tempLI")

        Dim tempDataRow As DataRow = Nothing
        Dim tempDataRowLI As DataRow = Nothing
        '------------------------------------------------------------------------------
        ' Using a DataReader, extract the field names from the Fields table. This will
        ' will be used to populate the ADO temp Dataset Table and ultimately construct
        ' a Dataset with the same set of columns as the SQL CE Export Results table
        '------------------------------------------------------------------------------

        '------------------------------------------------------------------------------
        ' Repeat the above process with the LineItem fields (if the option was
        ' selected)
        '------------------------------------------------------------------------------

        ResultsCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "'"

        fieldCollectionReader = ResultsCmd.ExecuteReader()

        While fieldCollectionReader.Read()
            temp.Tables("temp").Columns.Add(fieldCollectionReader(0).ToString)
        End While
        fieldCollectionReader.Close()


        If IncludeLineItems = True Then
            ResultsCmd.CommandText = "SELECT LineItemField From LineItemFields Where RecordType = '" & FieldType & "'"

            fieldCollectionReader = ResultsCmd.ExecuteReader()

            While fieldCollectionReader.Read()
                temp.Tables("tempLI").Columns.Add(fieldCollectionReader(0).ToString)
            End While
            fieldCollectionReader.Close()

        End If

        '------------------------------------------------------------------------------
        ' Initialize independent variables so that they may be used in the Export
        '------------------------------------------------------------------------------
        Dim tempQBID As String = Nothing
        Dim tempTimeCreated As String = Nothing
        Dim tempTimeModified As String = Nothing
        Dim tempTxnNumber As String = Nothing
        Dim tempTxnDate As String = Nothing
        Dim tempReferenceNumber As String = Nothing
        Dim tempIsAdjustment As String = Nothing
        Dim tmpCustName As String = Nothing
        Dim tmpCustValue As String = Nothing
        Dim tempParentID As String = Nothing
        Dim tempLineItemID As String = Nothing
        Dim tempEntryType As String = Nothing
        Dim tempAccount As String = Nothing
        Dim tempAmount As String = Nothing
        Dim tempMemo As String = Nothing
        Dim tempEntity As String = Nothing
        Dim tempClass As String = Nothing
        Dim tempBillable As String = Nothing

        '------------------------------------------------------------------------------
        ' Send the query request to Quickbooks
        '------------------------------------------------------------------------------

        msgSetRs = SessMgr.DoRequests(msgSetRq)
        responseList = msgSetRs.ResponseList
        response = responseList.GetAt(0)

        '------------------------------------------------------------------------------
        ' If the query does not fail, then read each record from the query response and
        ' process it according to the fields selected for export
        '------------------------------------------------------------------------------
        If response.StatusCode = 0 Then
            responseType = response.Type
            '------------------------------------------------------------------------------
            ' If the response is blank or is not of the Journal Entry Response Type, then exit
            ' the export process
            '------------------------------------------------------------------------------

            If responseType.GetValue = ENResponseType.rtJournalEntryQueryRs Then ' Journal Entries Response Found
                JEPullQuery = response.Detail 'Place Item exports from QB into an array
                TotalRecords = JEPullQuery.Count - 1

                If TotalRecords + 1 > 0 Then

                    Dim i As Double = 0
                    Dim StatusText As String = ""

                    '------------------------------------------------------------------------------
                    ' Perform an export of each active record from Quickbooks
                    '------------------------------------------------------------------------------
                    For x = 0 To TotalRecords

                        If worker.CancellationPending = False Then

                            i = (x / TotalRecords) * 100.0
                            StatusText = "Status: Exporting record # " + (x + 1).ToString + " of " + (TotalRecords + 1).ToString

                            '------------------------------------------------------------------------------
                            ' Extract keys from search results so that they may be used to export
                            ' related data stored in collections (sub-data)
                            '------------------------------------------------------------------------------

                            tempQBID = ""
                            tempTimeCreated = ""
                            tempTimeModified = ""
                            tempTxnNumber = ""
                            tempTxnDate = ""
                            tempReferenceNumber = ""
                            tempIsAdjustment = ""

                            recordReturn = JEPullQuery.GetAt(x)

                            If recordReturn.TxnID IsNot Nothing Then
                                tempQBID = recordReturn.TxnID.GetValue
                            End If

                            If recordReturn.TimeCreated IsNot Nothing Then
                                tempTimeCreated = recordReturn.TimeCreated.GetValue
                            End If

                            If recordReturn.TimeModified IsNot Nothing Then
                                tempTimeModified = recordReturn.TimeModified.GetValue
                            End If

                            If recordReturn.TxnNumber IsNot Nothing Then
                                tempTxnNumber = recordReturn.TxnNumber.GetValue
                            End If

                            If recordReturn.TxnDate IsNot Nothing Then
                                tempTxnDate = recordReturn.TxnDate.GetValue
                            End If

                            If recordReturn.RefNumber IsNot Nothing Then
                                tempReferenceNumber = recordReturn.RefNumber.GetValue
                            End If

                            If recordReturn.IsAdjustment IsNot Nothing Then
                                tempIsAdjustment = recordReturn.IsAdjustment.GetValue
                            End If

                            '------------------------------------------------------------------------------
                            ' Construct a new ADO DataRow out of each record in the query which can then
                            ' be subsequently used to populate the SQL CE Export Results table
                            '------------------------------------------------------------------------------
                            tempDataRow = temp.Tables("temp").NewRow

                            tempDataRow("QuickbooksID") = tempQBID
                            tempDataRow("DateCreated") = tempTimeCreated
                            tempDataRow("LastModified") = tempTimeModified
                            tempDataRow("TxnNumber") = tempTxnNumber
                            tempDataRow("TxnDate") = tempTxnDate
                            tempDataRow("ReferenceNumber") = tempReferenceNumber
                            tempDataRow("IsAdjustment") = tempIsAdjustment

                            If IncludeCustomItems = True Then
                                If recordReturn.DataExtRetList IsNot Nothing Then

                                    Dim tempDataExtRet As IDataExtRet
                                    Dim rgx As New Regex("\W", RegexOptions.IgnoreCase)

                                    For r = 0 To recordReturn.DataExtRetList.Count - 1 'Search through each Custom Field
                                        tmpCustName = ""
                                        tmpCustValue = ""
                                        tempDataExtRet = recordReturn.DataExtRetList.GetAt(r)
                                        If tempDataExtRet.DataExtName IsNot Nothing Then

                                            tmpCustName = tempDataExtRet.DataExtName.GetValue
                                            tmpCustName = rgx.Replace(tmpCustName, "_")
                                            tmpCustName = "CSTM_" & tmpCustName ' Use the Prefix "CSTM" to avoid naming collisions

                                        End If
                                        If tempDataExtRet.DataExtValue IsNot Nothing Then
                                            If tempDataExtRet.DataExtValue.IsEmpty = True Then
                                                tmpCustValue = ""
                                            Else
                                                tmpCustValue = tempDataExtRet.DataExtValue.GetValue
                                            End If
                                        End If

                                        If tmpCustName IsNot Nothing Then
                                            If tmpCustName <> "" Then
                                                If temp.Tables("temp").Columns.Contains(tmpCustName) = False Then 'Check for names and add new column as needed
                                                    ResultsCmd.CommandText = "ALTER TABLE ExportResults ADD COLUMN " & tmpCustName & " nvarchar(250)"
                                                    ResultsCmd.ExecuteNonQuery()
                                                    temp.Tables("temp").Columns.Add(tmpCustName)
                                                    tempDataRow(tmpCustName) = tmpCustValue
                                                Else
                                                    tempDataRow(tmpCustName) = tmpCustValue
                                                End If


                                            End If
                                        End If
                                    Next
                                End If

                            End If

                            '------------------------------------------------------------------------------
                            ' Finally, add this new DataRow to the ADO temp DataTable
                            '------------------------------------------------------------------------------
                            temp.Tables("temp").Rows.Add(tempDataRow)

                            If IncludeLineItems = True Then
                                If recordReturn.ORJournalLineList IsNot Nothing Then
                                    Dim LineItem As IORJournalLine

                                    For ly As Integer = 0 To recordReturn.ORJournalLineList.Count - 1

                                        LineItem = recordReturn.ORJournalLineList.GetAt(ly)

                                        '------------------------------------------------------------------------------
                                        ' Extract keys from search results so that they may be used to export
                                        ' related data stored in collections (sub-data)
                                        '------------------------------------------------------------------------------

                                        tempParentID = ""
                                        tempLineItemID = ""
                                        tempEntryType = ""
                                        tempAccount = ""
                                        tempAmount = ""
                                        tempMemo = ""
                                        tempEntity = ""
                                        tempClass = ""
                                        tempBillable = ""

                                        If LineItem IsNot Nothing Then
                                            If LineItem.JournalDebitLine IsNot Nothing Then

                                                If recordReturn.TxnID IsNot Nothing Then
                                                    tempParentID = recordReturn.TxnID.GetValue
                                                End If

                                                If LineItem.JournalDebitLine.TxnLineID IsNot Nothing Then
                                                    tempLineItemID = LineItem.JournalDebitLine.TxnLineID.GetValue
                                                End If

                                                tempEntryType = "DebitLine"

                                                If LineItem.JournalDebitLine.AccountRef IsNot Nothing Then
                                                    If LineItem.JournalDebitLine.AccountRef.FullName IsNot Nothing Then
                                                        tempAccount = LineItem.JournalDebitLine.AccountRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalDebitLine.Amount IsNot Nothing Then
                                                    tempAmount = LineItem.JournalDebitLine.Amount.GetAsString
                                                End If

                                                If LineItem.JournalDebitLine.Memo IsNot Nothing Then
                                                    tempMemo = LineItem.JournalDebitLine.Memo.GetValue
                                                End If

                                                If LineItem.JournalDebitLine.EntityRef IsNot Nothing Then
                                                    If LineItem.JournalDebitLine.EntityRef.FullName IsNot Nothing Then
                                                        tempEntity = LineItem.JournalDebitLine.EntityRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalDebitLine.ClassRef IsNot Nothing Then
                                                    If LineItem.JournalDebitLine.ClassRef.FullName IsNot Nothing Then
                                                        tempClass = LineItem.JournalDebitLine.ClassRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalDebitLine.BillableStatus IsNot Nothing Then
                                                    tempBillable = LineItem.JournalDebitLine.BillableStatus.GetAsString
                                                End If

                                            ElseIf LineItem.JournalCreditLine IsNot Nothing Then

                                                If recordReturn.TxnID IsNot Nothing Then
                                                    tempParentID = recordReturn.TxnID.GetValue
                                                End If

                                                If LineItem.JournalCreditLine.TxnLineID IsNot Nothing Then
                                                    tempLineItemID = LineItem.JournalCreditLine.TxnLineID.GetValue
                                                End If

                                                tempEntryType = "CreditLine"

                                                If LineItem.JournalCreditLine.AccountRef IsNot Nothing Then
                                                    If LineItem.JournalCreditLine.AccountRef.FullName IsNot Nothing Then
                                                        tempAccount = LineItem.JournalCreditLine.AccountRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalCreditLine.Amount IsNot Nothing Then
                                                    tempAmount = LineItem.JournalCreditLine.Amount.GetAsString
                                                End If

                                                If LineItem.JournalCreditLine.Memo IsNot Nothing Then
                                                    tempMemo = LineItem.JournalCreditLine.Memo.GetValue
                                                End If

                                                If LineItem.JournalCreditLine.EntityRef IsNot Nothing Then
                                                    If LineItem.JournalCreditLine.EntityRef.FullName IsNot Nothing Then
                                                        tempEntity = LineItem.JournalCreditLine.EntityRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalCreditLine.ClassRef IsNot Nothing Then
                                                    If LineItem.JournalCreditLine.ClassRef.FullName IsNot Nothing Then
                                                        tempClass = LineItem.JournalCreditLine.ClassRef.FullName.GetValue
                                                    End If
                                                End If

                                                If LineItem.JournalCreditLine.BillableStatus IsNot Nothing Then
                                                    tempBillable = LineItem.JournalCreditLine.BillableStatus.GetAsString
                                                End If

                                            End If
                                        End If

                                        tempDataRowLI = temp.Tables("tempLI").NewRow

                                        tempDataRowLI("ParentQBID") = tempParentID
                                        tempDataRowLI("EntryQBID") = tempLineItemID
                                        tempDataRowLI("EntryType") = tempEntryType
                                        tempDataRowLI("Account") = tempAccount
                                        tempDataRowLI("Amount") = tempAmount
                                        tempDataRowLI("Memo") = tempMemo
                                        tempDataRowLI("Entity") = tempEntity
                                        tempDataRowLI("Class") = tempClass
                                        tempDataRowLI("BillableStatus") = tempBillable

                                        '------------------------------------------------------------------------------
                                        ' Finally, add this new DataRow to the ADO temp DataTable
                                        '------------------------------------------------------------------------------
                                        temp.Tables("tempLI").Rows.Add(tempDataRowLI)

                                    Next
                                End If
                            End If

                            If TotalRecords > 0 Then
                                worker.ReportProgress(CInt(i), StatusText)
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


        If IsSyncCancelled = False Then

            worker.ReportProgress(100, "Status: Finalizing ...")

            '------------------------------------------------------------------------------
            ' Destroy unnecessary Quickbooks Request / Response objects to conserve memory
            '------------------------------------------------------------------------------

            JEQueryRq = Nothing
            msgSetRs = Nothing
            responseList = Nothing
            response = Nothing
            responseType = Nothing
            JEPullQuery = Nothing
            recordReturn = Nothing

            Dim tempColCount As Integer = temp.Tables("temp").Columns.Count - 1
            Dim tempRowCount As Integer = temp.Tables("temp").Rows.Count
            Dim tempColCountLI As Integer = temp.Tables("tempLI").Columns.Count - 1
            Dim tempRowCountLI As Integer = temp.Tables("tempLI").Rows.Count

            '------------------------------------------------------------------------------
            ' Prepare a Regular Expression to be used to clean up the data so as it is
            ' suitable to be loaded into the SQL DB
            '------------------------------------------------------------------------------
            Dim regex As Regex = New Regex(rgxPattern, RegexOptions.IgnoreCase)

            '------------------------------------------------------------------------------
            ' Where necessary, clean up the data imported from Quickbooks so that it is of
            ' a standard format. This is done by appling Regular Expressions, Replacement
            ' Filters, and other simple formatting methods.
            '------------------------------------------------------------------------------

            For Each tree As DataRow In temp.Tables("temp").Rows
                For k = 0 To tempColCount
                    If tree(k) IsNot DBNull.Value Then
                        tree(k) = regex.Replace(CStr(tree(k)), ";")
                        tree(k) = Replace(tree(k).ToString, ",", "")
                        tree(k) = Replace(tree(k).ToString, "'", "")
                        tree(k) = Replace(tree(k).ToString, "|", "")
                    End If
                Next
            Next

            If IncludeLineItems = True Then

                For Each tree As DataRow In temp.Tables("tempLI").Rows
                    For k = 0 To tempColCountLI
                        If tree(k) IsNot DBNull.Value Then
                            tree(k) = regex.Replace(CStr(tree(k)), ";")
                            tree(k) = Replace(tree(k).ToString, ",", "")
                            tree(k) = Replace(tree(k).ToString, "'", "")
                            tree(k) = Replace(tree(k).ToString, "|", "")
                        End If
                    Next
                Next

            End If
            '------------------------------------------------------------------------------
            ' Next, prepare the SQL insert statements using the ADO temp table so that
            ' the data may be properly shifted from the ADO temporary table to the
            ' SQL CE Export table
            '------------------------------------------------------------------------------

            Dim strListOfFields As String = ""
            Dim slfBuilder As New StringBuilder

            For Each column As DataColumn In temp.Tables("temp").Columns
                slfBuilder.Append(column.ColumnName.ToString & ",")
            Next

            strListOfFields = slfBuilder.ToString().TrimEnd(","c)

            ' Cycle through each row contained within the ADO Temporary Table and insert
            ' the records into the correct columns on the SQL CE Table

            Dim strValueBlock As String
            For Each row As DataRow In temp.Tables("temp").Rows
                strValueBlock = ""
                Dim vbBuilder As New StringBuilder

                For Each column As DataColumn In temp.Tables("temp").Columns
                    vbBuilder.Append("'" & row(column.ColumnName).ToString & "',")
                Next

                strValueBlock = vbBuilder.ToString().TrimEnd(","c)

                'Insert Values string into MSSQL Statement

                ResultsCmd.CommandText = "INSERT INTO ExportResults (" & strListOfFields & ") VALUES (" & strValueBlock & ")"
                ResultsCmd.ExecuteNonQuery()

            Next

            If IncludeLineItems = True Then

                Dim strListOfFieldsLI As String = ""
                Dim slfBuilderLI As New StringBuilder

                For Each column As DataColumn In temp.Tables("tempLI").Columns
                    slfBuilderLI.Append(column.ColumnName.ToString & ",")
                Next

                strListOfFieldsLI = slfBuilderLI.ToString().TrimEnd(","c)

                ' Cycle through each row contained within the ADO Temporary Table and insert
                ' the records into the correct columns on the SQL CE Table

                Dim strValueBlockLI As String
                For Each row As DataRow In temp.Tables("tempLI").Rows
                    strValueBlockLI = ""
                    Dim vbBuilder As New StringBuilder

                    For Each column As DataColumn In temp.Tables("tempLI").Columns
                        vbBuilder.Append("'" & row(column.ColumnName).ToString & "',")
                    Next

                    strValueBlockLI = vbBuilder.ToString().TrimEnd(","c)

                    'Insert Values string into MSSQL Statement

                    ResultsCmd.CommandText = "INSERT INTO LineItemResults (" & strListOfFieldsLI & ") VALUES (" & strValueBlockLI & ")"
                    ResultsCmd.ExecuteNonQuery()

                Next
            End If

            '------------------------------------------------------------------------------
            ' Using a DataReader, extract the field names from the Fields table marked with
            ' a FALSE or value that do not exist in Quickbooks used to populate the Export
            ' Results table. The purpose of this step is to remove fields not desired by the
            ' User or unavailable within QB.
            '------------------------------------------------------------------------------

            ResultsCmd.CommandText = "SELECT FieldName From Fields Where FieldType = '" & FieldType & "' AND IsIncluded = 'False'"

            fieldCollectionReader = ResultsCmd.ExecuteReader()

            While fieldCollectionReader.Read()
                If fieldCollectionReader(0) IsNot DBNull.Value Then
                    '------------------------------------------------------------------------------
                    ' Delete the Field Data that needed within the ExportResults/LineItemResults tables
                    '------------------------------------------------------------------------------

                    ResultsCmd.CommandText = "ALTER TABLE ExportResults DROP COLUMN " & fieldCollectionReader(0).ToString
                    ResultsCmd.ExecuteNonQuery()
                End If
            End While

            '------------------------------------------------------------------------------
            ' The synchronization process completes; update the screen prompts
            '------------------------------------------------------------------------------
            worker.ReportProgress(100, "Status: Disconnecting from Quickbooks ...")

        Else

            worker.ReportProgress(0, "Status: Export Cancelled ...")

        End If

        ResultsCmd.Dispose()
        fieldCollectionReader.Dispose()

        temp.Tables.Clear()
        temp.Dispose()

    End Sub

    Private Delegate Sub ChangeProgressBarHandler(ByVal percentage As Integer, ByVal curStat As String)

#End Region

End Module
