Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Every table of the target list exported from Start's Export button on the sample
''' company file, and the rules the exports rest on.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' For each table of the target list, the sample file's records its module reads (each name
    ''' ending in Ret) and, where it reads line items, the lists in a record that hold them.
    ''' </summary>
    Private Shared ReadOnly Kinds As New Dictionary(Of String, String) From {
        {"All Accounts", "AccountRet"},
        {"All Entities", "CustomerRet EmployeeRet OtherNameRet VendorRet"},
        {"All Items", "ItemDiscountRet ItemFixedAssetRet ItemGroupRet ItemInventoryAssemblyRet ItemInventoryRet ItemNonInventoryRet " &
                      "ItemOtherChargeRet ItemPaymentRet ItemSalesTaxGroupRet ItemSalesTaxRet ItemServiceRet ItemSubtotalRet"},
        {"All Transactions", "TransactionRet"},
        {"Bill Payments By Card", "BillPaymentCreditCardRet AppliedToTxnRetList"},
        {"Bill Payments By Check", "BillPaymentCheckRet AppliedToTxnRetList"},
        {"Bills", "BillRet ORItemLineRetList ExpenseLineRetList"},
        {"Credit Memos", "CreditMemoRet ORCreditMemoLineRetList"},
        {"Customer Payments", "ReceivePaymentRet AppliedToTxnRetList"},
        {"Deposits", "DepositRet DepositLineRetList"},
        {"Estimates", "EstimateRet OREstimateLineRetList"},
        {"Invoices", "InvoiceRet ORInvoiceLineRetList"},
        {"Item Receipts", "ItemReceiptRet ORItemLineRetList ExpenseLineRetList"},
        {"Journal Entries", "JournalEntryRet ORJournalLineList"},
        {"Other Checks", "CheckRet ORItemLineRetList ExpenseLineRetList"},
        {"Purchase Orders", "PurchaseOrderRet ORPurchaseOrderLineRetList"},
        {"Sales Orders", "SalesOrderRet ORSalesOrderLineRetList"},
        {"Sales Receipts", "SalesReceiptRet ORSalesReceiptLineRetList"},
        {"Time Tracking", "TimeTrackingRet"},
        {"Classes", "ClassRet"},
        {"Customer Messages", "CustomerMsgRet"},
        {"Customer Types", "CustomerTypeRet"},
        {"Customers", "CustomerRet"},
        {"Employees", "EmployeeRet"},
        {"Job Types", "JobTypeRet"},
        {"Other Names", "OtherNameRet"},
        {"Payment Methods", "PaymentMethodRet"},
        {"Payment Terms (Date-Driven)", "DateDrivenTermsRet"},
        {"Payment Terms (Standard)", "StandardTermsRet"},
        {"Sales Reps", "SalesRepRet"},
        {"Sales Tax Codes", "SalesTaxCodeRet"},
        {"Ship Methods", "ShipMethodRet"},
        {"To Do List", "ToDoRet"},
        {"Vendor Types", "VendorTypeRet"},
        {"Vendors", "VendorRet"},
        {"Discount Items", "ItemDiscountRet"},
        {"Fixed Assets", "ItemFixedAssetRet"},
        {"Inventory Assemblies", "ItemInventoryAssemblyRet ItemInventoryAssemblyLineList"},
        {"Inventory Parts", "ItemInventoryRet"},
        {"Item Groups", "ItemGroupRet ItemGroupLineList"},
        {"Non-Inventory Parts", "ItemNonInventoryRet"},
        {"Other Charges", "ItemOtherChargeRet"},
        {"Payment Items", "ItemPaymentRet"},
        {"Sales Tax Groups", "ItemSalesTaxGroupRet ItemSalesTaxRefList"},
        {"Sales Tax Items", "ItemSalesTaxRet"},
        {"Services", "ItemServiceRet"},
        {"Subtotals", "ItemSubtotalRet"}}

    ''' <summary>
    ''' The tables whose modules leave ActiveStatus unset, so only active records come back; the
    ''' other lists ask for all.
    ''' </summary>
    Private Shared ReadOnly ActiveOnly As String() = {"All Entities", "All Items"}

    Private Shared ReadOnly FromDate As Date = #1/1/2026#
    Private Shared ReadOnly ToDate As Date = #6/30/2026#

    ''' <summary>
    ''' The theory's data: the 47 tables of the target list.
    ''' </summary>
    Public Shared ReadOnly Property Tables As IEnumerable(Of Object())
        Get
            Return Kinds.Keys.Select(Function(k) New Object() {k})
        End Get
    End Property

    ''' <summary>
    ''' Chooses the table, sets the sample's date span and ticks line items and custom fields where
    ''' their boxes are enabled.
    ''' </summary>
    Private Sub Choose(start As TelvoTra.Start, table As String)
        start.DDL_Target.SelectedItem = table
        Assert.Equal(table, start.DDL_Target.SelectedItem)
        start.DTP_Start.Value = FromDate
        start.DTP_End.Value = ToDate
        If start.BOX_Items.Enabled Then start.RB_IncludeItems.Checked = True
        If start.BOX_Custom.Enabled Then start.RB_IncludeCustom.Checked = True
    End Sub

    ''' <summary>
    ''' Presses Export and waits until the export has ended with RecView1 open.
    ''' </summary>
    Private Sub Export(start As TelvoTra.Start)
        start.BTN_Export.PerformClick()
        Dim ended = WaitFor(Function() start.BTN_Export.Enabled AndAlso OpenForm("RecView1") IsNot Nothing, 30)
        Assert.True(ended, "The export did not end with RecView1 open; status: " & start.LBL_Status.Text)
    End Sub

    ''' <summary>
    ''' No export under way: Export and the tabs enabled, Cancel disabled, progress hidden.
    ''' </summary>
    Private Sub AssertIdle(start As TelvoTra.Start)
        Assert.True(start.BTN_Export.Enabled, "Export disabled")
        Assert.False(start.BTN_Cancel.Enabled, "Cancel enabled")
        Assert.False(start.ProgressBar1.Visible OrElse start.LBL_Status.Visible, "progress shown")
        Assert.True(start.TabControl1.Enabled, "tabs disabled")
        Assert.False(start.isSyncUnderway, "Start still counts an export as under way (isSyncUnderway), so it cannot be closed")
    End Sub

    ''' <summary>
    ''' A table of the program's data file, read through its own data access.
    ''' </summary>
    Private Function Read(sql As String) As DataTable
        Using conn = DataConnection()
            conn.Open()
            Dim data As New DataSet
            Dim adapter As New System.Data.SqlServerCe.SqlCeDataAdapter(sql, conn)
            adapter.Fill(data, "t")
            Return data.Tables("t")
        End Using
    End Function

    ''' <summary>
    ''' The included fields of a table (Fields), or its line-item fields (LineItemFields).
    ''' </summary>
    Private Function FieldNames(table As String, Optional lineItems As Boolean = False) As List(Of String)
        Dim data = Read(If(lineItems, "SELECT LineItemField, RecordType FROM LineItemFields", "SELECT FieldName, FieldType FROM Fields WHERE IsIncluded = 'True'"))
        Return data.Rows.Cast(Of DataRow).Where(Function(r) r(1).ToString() = table).Select(Function(r) r(0).ToString()).ToList()
    End Function

    Private Function Columns(table As DataTable) As List(Of String)
        Return table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).OrderBy(Function(c) c).ToList()
    End Function

    Private Function Values(table As DataTable, column As String) As List(Of String)
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r(column).ToString()).OrderBy(Function(v) v).ToList()
    End Function

    ''' <summary>
    ''' One export per table: ExportResults holds the sample's records of its kind, keyed by their
    ''' ListID or TxnID (so a transaction outside the date span is absent), with exactly the
    ''' included columns and the custom fields; LineItemResults holds each record's line items,
    ''' linked to it; RecView1 opens, and RecView2 with line items.
    ''' </summary>
    <Theory, MemberData(NameOf(Tables))>
    Public Sub EveryTableExportsItsRecords(table As String)
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, table)
                 Export(start)

                 Dim names = Kinds(table).Split(" "c)
                 Dim records = SampleRecords(start, table)
                 Dim key = Function(r As XElement) If(r.Element("ListID"), r.Element("TxnID")).Value

                 Dim results = Read("SELECT * FROM ExportResults")
                 Dim expected = FieldNames(table)
                 expected.Add("RowID")
                 If start.RB_IncludeCustom.Checked Then
                     expected.AddRange(records.Descendants("DataExtName").Select(Function(n) "CSTM_" & Regex.Replace(n.Value, "\W", "_")).Distinct())
                 End If
                 Assert.Equal(expected.OrderBy(Function(c) c), Columns(results))
                 Assert.Equal(records.Select(key).OrderBy(Function(k) k), Values(results, "QuickbooksID"))

                 Dim lines = Read("SELECT * FROM LineItemResults")
                 If start.RB_IncludeItems.Checked Then
                     Assert.Equal(FieldNames(table, True).Concat({"RowID"}).OrderBy(Function(c) c), Columns(lines))
                     ' The first column after RowID links each line to its record; the line's first
                     ' value (its TxnLineID, TxnID or item name) is in one of its columns.
                     Dim expectedLines = records.SelectMany(Function(r) r.Elements().Where(Function(e) names.Contains(e.Name.LocalName)).Elements().Select(Function(l) {key(r), l.Descendants().First(Function(d) Not d.HasElements).Value})).ToList()
                     Assert.NotEmpty(expectedLines)
                     Assert.Equal(expectedLines.Select(Function(l) l(0)).OrderBy(Function(k) k), Values(lines, lines.Columns(1).ColumnName))
                     Dim rows = lines.Rows.Cast(Of DataRow).Select(Function(row) row.ItemArray.Select(Function(v) v.ToString()).ToArray()).ToList()
                     For Each l In expectedLines
                         Assert.Contains(rows, Function(row) row(1) = l(0) AndAlso row.Contains(l(1)))
                     Next
                     Assert.NotNull(OpenForm("RecView2"))
                 Else
                     Assert.Equal(0, lines.Rows.Count)
                     Assert.Null(OpenForm("RecView2"))
                 End If
             End Sub)
    End Sub

    ''' <summary>
    ''' The sample file's records the table's export should give: transactions in the chosen date
    ''' span, lists by the ActiveStatus the module asks for.
    ''' </summary>
    Private Function SampleRecords(start As TelvoTra.Start, table As String) As List(Of XElement)
        Dim names = Kinds(table).Split(" "c)
        Dim kept = Function(record As XElement) As Boolean
                       If start.BOX_Dates.Enabled Then
                           Dim txnDate = Date.Parse(record.Element("TxnDate").Value, CultureInfo.InvariantCulture)
                           Return txnDate >= start.DTP_Start.Value.Date AndAlso txnDate <= start.DTP_End.Value.Date
                       End If
                       Return Not ActiveOnly.Contains(table) OrElse record.Element("IsActive").Value <> "false"
                   End Function
        Return XDocument.Load(Path.Combine(ProgramFolder, "Company.xml")).Root.Elements().Where(Function(r) names.Contains(r.Name.LocalName) AndAlso kept(r)).ToList()
    End Function

    ''' <summary>
    ''' What the theory does not show: an Other Check's payee address line 2
    ''' lands in PayeeAddress_L2, and an Item Receipts export with one receipt in the span completes.
    ''' </summary>
    <Fact>
    Public Sub PayeeAddressLine2IsKeptAndASingleItemReceiptExports()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "Other Checks")
                 Export(start)
                 Dim lines2 = SampleRecords(start, "Other Checks").Select(Function(r) r.Element("Address").Element("Addr2").Value).OrderBy(Function(v) v)
                 Assert.Equal(lines2, Values(Read("SELECT PayeeAddress_L2 FROM ExportResults"), "PayeeAddress_L2"))

                 Choose(start, "Item Receipts")
                 start.DTP_End.Value = #3/31/2026#
                 Assert.Equal(1, SampleRecords(start, "Item Receipts").Count)
                 Export(start)
                 Assert.Equal(1L, CLng(Scalar("SELECT Count(*) FROM ExportResults")))
             End Sub)
    End Sub

    ''' <summary>
    ''' A bill with item lines and expense lines gives a line row for each of them.
    ''' </summary>
    <Fact>
    Public Sub ABillKeepsBothItemAndExpenseLines()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "Bills")
                 Export(start)
                 Dim bill = SampleRecords(start, "Bills").First()
                 Dim lineIDs = {"ORItemLineRetList", "ExpenseLineRetList"}.SelectMany(Function(l) bill.Element(l).Elements().Select(Function(line) line.Element("TxnLineID").Value))
                 Assert.Equal(4, lineIDs.Count)
                 Dim rows = Read("SELECT * FROM LineItemResults").Select("ParentQBID = '" & bill.Element("TxnID").Value & "'")
                 Assert.Equal(lineIDs.OrderBy(Function(v) v), rows.Select(Function(r) r("QuickbooksID").ToString()).OrderBy(Function(v) v))
             End Sub)
    End Sub

    ''' <summary>
    ''' A date span without transactions is no error: QuickBooks answers that nothing matched, and
    ''' the export ends with an empty table.
    ''' </summary>
    <Fact>
    Public Sub ADateSpanWithoutTransactionsExportsNoRows()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "All Transactions")
                 start.DTP_Start.Value = #1/1/2020#
                 start.DTP_End.Value = #12/31/2020#
                 Assert.Empty(SampleRecords(start, "All Transactions"))
                 Export(start)
                 Assert.Equal(0L, CLng(Scalar("SELECT Count(*) FROM ExportResults")))
             End Sub)
    End Sub

    ''' <summary>
    ''' A field unticked on the Field Settings tab has no column in ExportResults.
    ''' </summary>
    <Fact>
    Public Sub AnExcludedFieldsColumnIsDropped()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "Classes")
                 start.TabControl1.SelectedIndex = 1
                 Dim row = start.GRD_Fields.Rows(2)
                 Dim field = CStr(row.Cells(1).Value)
                 row.Cells(0).Value = False
                 Export(start)
                 Dim exported = Columns(Read("SELECT * FROM ExportResults"))
                 Assert.DoesNotContain(field, exported)
                 Assert.Equal(FieldNames("Classes").Concat({"RowID"}).OrderBy(Function(c) c), exported)
             End Sub)
    End Sub

    ''' <summary>
    ''' Item Receipts, Sales Orders and Fixed Assets need edition index 1 or more, All Transactions 2
    ''' or more.
    ''' </summary>
    <Fact>
    Public Sub TheVersionLimitsShowTheirMessageAndLeaveTheWindowIdle()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Dim tries = {Tuple.Create("Item Receipts", 0, "Item Receipts table require QuickBooks 2004"),
                              Tuple.Create("Sales Orders", 0, "Sales Orders table require QuickBooks 2004"),
                              Tuple.Create("Fixed Assets", 0, "Fixed Assets table require QuickBooks 2004"),
                              Tuple.Create("All Transactions", 0, "All Transaction Summary query require QuickBooks 2005"),
                              Tuple.Create("All Transactions", 1, "All Transaction Summary query require QuickBooks 2005")}
                 ' Each message box is answered as it comes, so every press returns to an idle window.
                 Dim shown = Answering(Sub()
                                           For Each t In tries
                                               TelvoTra.My.MySettings.Default.QBVersionIndex = t.Item2
                                               Choose(start, t.Item1)
                                               start.BTN_Export.PerformClick()
                                               AssertIdle(start)
                                           Next
                                       End Sub)
                 Assert.Equal(tries.Length, shown.Count)
                 For i As Integer = 0 To tries.Length - 1
                     Assert.Contains(tries(i).Item3, shown(i))
                 Next
                 Assert.Null(OpenForm("RecView1"))
             End Sub)
    End Sub

    ''' <summary>
    ''' With no company file open QuickBooks cannot be reached.
    ''' </summary>
    <Fact>
    Public Sub AFailedConnectionShowsItsMessageAndLeavesTheWindowIdle()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Nothing)
                 Choose(start, "Classes")
                 Dim shown = Answering(Sub() start.BTN_Export.PerformClick())
                 Assert.Contains(shown, Function(m) m.Contains("failed to establish a connection with Q"))
                 AssertIdle(start)
                 Assert.False(TelvoTra.My.MySettings.Default.QBConOK)
                 Assert.Null(OpenForm("RecView1"))
             End Sub)
    End Sub

    ''' <summary>
    ''' A connection to the data file that takes a write lock the moment Export enables Cancel, so
    ''' the worker waits at its first change to ExportResults.
    ''' </summary>
    Private Function LockOnceUnderWay(start As TelvoTra.Start) As System.Data.SqlServerCe.SqlCeConnection
        Dim lock = DataConnection()
        Dim locked As Boolean = False
        AddHandler start.BTN_Cancel.EnabledChanged, Sub()
                                                        If locked OrElse Not start.BTN_Cancel.Enabled Then Exit Sub
                                                        locked = True
                                                        lock.Open()
                                                        Dim cmd As New System.Data.SqlServerCe.SqlCeCommand With {.Connection = lock, .CommandText = "BEGIN IMMEDIATE"}
                                                        cmd.ExecuteNonQuery()
                                                    End Sub
        Return lock
    End Function

    ''' <summary>
    ''' While an export runs, closing Start is refused and Cancel stops it. The lock keeps the worker
    ''' from finishing before Cancel is pressed.
    ''' </summary>
    <Fact>
    Public Sub AnExportUnderWayKeepsStartOpenAndCancelStopsIt()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "Classes")
                 Dim lock = LockOnceUnderWay(start)
                 Try
                     start.BTN_Export.PerformClick()
                     Assert.True(start.isSyncUnderway, "No export under way")
                     Dim shown = Answering(Sub() start.Close())
                     Assert.Contains(shown, Function(m) m.Contains("currently communicating with QuickBooks"))
                     Assert.True(start.Visible)
                     start.BTN_Cancel.PerformClick()
                 Finally
                     lock.Dispose()
                 End Try
                 Dim afterCancel = Answering(Sub() WaitFor(Function() start.LBL_Status.Text = "Status: Export Cancelled ..."))
                 Assert.Equal("Status: Export Cancelled ...", start.LBL_Status.Text)
                 Assert.Empty(afterCancel)
                 AssertIdle(start)
                 Assert.Null(OpenForm("RecView1"))
             End Sub)
    End Sub

    ''' <summary>
    ''' An error inside the worker is shown and leaves the window idle: the lock is held until the
    ''' worker's first change gives up waiting for it.
    ''' </summary>
    <Fact>
    Public Sub AnErrorDuringTheExportIsShownAndLeavesTheWindowIdle()
        OnUi(Sub()
                 Dim start = ConnectedStart()
                 Choose(start, "Classes")
                 Dim lock = LockOnceUnderWay(start)
                 Dim shown As List(Of String)
                 Try
                     shown = Answering(Sub()
                                           start.BTN_Export.PerformClick()
                                           WaitFor(Function() Not start.isSyncUnderway, 60)
                                       End Sub)
                 Finally
                     lock.Dispose()
                 End Try
                 Assert.Contains(shown, Function(m) m.Contains("locked"))
                 AssertIdle(start)
                 Assert.Null(OpenForm("RecView1"))
             End Sub)
    End Sub

End Class
