Module Mod1

    ''' <summary>
    ''' This sets the Start form's controls to their idle state before any table is picked.
    ''' </summary>
    Sub PrepStartLoad()
        '------- SETUP START TAB ---------- #
        Start.DDL_Target.SelectedIndex = 0
        ' The default range covers the last three months up to now, and both ends keep the current
        ' time of day.
        Start.DTP_Start.Value = System.DateTime.Now.AddMonths(-3)
        Start.DTP_End.Value = System.DateTime.Now
        Start.RB_IncludeItems.Checked = False
        Start.RB_ExcludeItems.Checked = True
        Start.RB_IncludeCustom.Checked = False
        Start.RB_ExcludeCustom.Checked = True
        ' No export is running at load, so Cancel, progress and status stay off until one starts.
        Start.BTN_Cancel.Enabled = False
        Start.ProgressBar1.Visible = False
        Start.LBL_Status.Visible = False
        ' The option boxes start disabled, and StartTargetChange enables the ones that fit the
        ' chosen table.
        Start.BOX_Dates.Enabled = False
        Start.BOX_Items.Enabled = False
        Start.BOX_Custom.Enabled = False

    End Sub

    ''' <summary>
    ''' This runs when the Start form's tab changes. It saves field choices when returning to
    ''' settings and rebuilds the field grid when opening the fields tab.
    ''' </summary>
    Public sub StartTabChange()
        ' PrepStartLoad selects index 0, so SelectedItem is already set when a tab change first
        ' fires.
        Dim curTable As String = Start.DDL_Target.SelectedItem.ToString

        ' Tab 0 holds the export settings, and leaving tab 1 for it saves the grid. Tab 1 rebuilds
        ' the grid from the Fields table.
        Select Case Start.TabControl1.SelectedIndex.ToString
            Case "0"
                ' Entries starting with "[" or "-" are not tables, so there are no field choices
                ' to save for them.
                If (curTable.Chars(0) = "[") Or (curTable.Chars(0) = "-") Then
                Else
                    Start.Cursor = Cursors.WaitCursor

                    ' The grid is hidden while its rows are written back, and Case "1" shows it
                    ' again after rebuilding it.
                    Start.GRD_Fields.Visible = False


                    Dim cmd_SaveFields As New SqlServerCe.SqlCeCommand
                    cmd_SaveFields.Connection = Start.ui_conn
                    For Each row As DataGridViewRow In Start.GRD_Fields.Rows
                        ' Cells(0) is the check column and Cells(1) the field name. These
                        ' positions rely on the column order built in Case "1", so the columns
                        ' must not be reordered.
                        Dim curFieldStatus As Boolean = CBool(row.Cells(0).Value.ToString)
                        Dim curField As String = row.Cells(1).Value.ToString

                        ' Rows with an empty field name are skipped, so they never update every
                        ' row of the table.
                        If curField = "" Then
                        Else
                            cmd_SaveFields.CommandText = "Update Fields Set IsIncluded = @IsIncluded Where FieldName = @FieldName AND FieldType = @FieldType"
                            ' AddWithValue appends to the collection, so the parameters are
                            ' cleared for each row while the same command object is reused.
                            cmd_SaveFields.Parameters.Clear()
                            ' IsIncluded is written as the text "True" or "False" produced by CStr
                            ' on a Boolean.
                            cmd_SaveFields.Parameters.AddWithValue("@IsIncluded", CStr(curFieldStatus))
                            cmd_SaveFields.Parameters.AddWithValue("@FieldName", curField)
                            ' FieldType is matched against the dropdown's display text, so the
                            ' Fields rows for a table are keyed by that exact text. Renaming a
                            ' dropdown entry leaves its saved field choices unreachable until the
                            ' Fields rows are renamed to match.
                            cmd_SaveFields.Parameters.AddWithValue("@FieldType", curTable)
                            cmd_SaveFields.ExecuteNonQuery()
                        End If
                    Next
                    ' Only the command is disposed, because ui_conn belongs to Start and stays
                    ' open for later queries.
                    cmd_SaveFields.Dispose()

                    Start.BOX_Custom.Visible = True
                    Start.BOX_Dates.Visible = True
                    Start.BOX_Items.Visible = True
                    Start.BOX_Table.Visible = True
                    Start.Cursor = Cursors.Default
                End If

            Case "1"
                ' No grid is built for a non-table entry, and the message asks the user to pick a
                ' real table instead.
                If (curTable.Chars(0) = "[") Or (curTable.Chars(0) = "-") Then

                    System.Windows.Forms.MessageBox.Show("Please select a table of interest under the Export Settings tab.")
                Else
                    Start.Cursor = Cursors.WaitCursor
                    Start.BOX_Custom.Visible = False
                    Start.BOX_Dates.Visible = False
                    Start.BOX_Items.Visible = False
                    Start.BOX_Table.Visible = False
                    ' The grid must be unbound before Rows.Clear, because clearing rows of a
                    ' data-bound DataGridView throws.
                    Start.GRD_Fields.DataSource = Nothing
                    Start.GRD_Fields.Rows.Clear()
                    Start.GRD_Fields.Columns.Clear()
                    ' The column order check, name, type is what Case "0" reads back by index when
                    ' it saves.
                    Dim colCheck As New DataGridViewCheckBoxColumn()
                    Dim colFName As New DataGridViewTextBoxColumn()
                    Dim colFDesc As New DataGridViewTextBoxColumn()
                    With colCheck
                        .ReadOnly = False
                        .Width = 55
                        .HeaderText = "Include?"
                    End With
                    With colFName
                        .ReadOnly = True
                        .Width = 150
                        .HeaderText = "Field Name"
                    End With
                    With colFDesc
                        .ReadOnly = True
                        .Width = 150
                        .HeaderText = "Field Type"
                    End With

                    Start.GRD_Fields.Columns.Add(colCheck)
                    Start.GRD_Fields.Columns.Add(colFName)
                    Start.GRD_Fields.Columns.Add(colFDesc)

                    Dim cmd_RefreshGrid As New SqlServerCe.SqlCeCommand
                    cmd_RefreshGrid.Connection = Start.ui_conn
                    ' The rows come back in the order the query returns them, since no ORDER BY is
                    ' given.
                    cmd_RefreshGrid.CommandText = ("SELECT IsIncluded, FieldName, FieldDesc From Fields Where FieldType = @FieldType")
                    cmd_RefreshGrid.Parameters.AddWithValue("@FieldType", curTable)

                    Dim RdrT As SqlServerCe.SqlCeDataReader = cmd_RefreshGrid.ExecuteReader()
                    Dim tmpInc As Boolean
                    Dim tmpName As String
                    Dim tmpDesc As String
                    While RdrT.Read()
                        ' GetSqlBoolean is converted implicitly, so a NULL IsIncluded in the
                        ' Fields table would throw here instead of reading as False.
                        tmpInc = RdrT.GetSqlBoolean(0)
                        tmpName = RdrT.Item(1).ToString
                        tmpDesc = RdrT.Item(2).ToString
                        Start.GRD_Fields.Rows.Add(tmpInc, tmpName, tmpDesc)
                    End While

                    ' The reader is closed before the command is disposed, so ui_conn is free for
                    ' the next command.
                    RdrT.Dispose()
                    cmd_RefreshGrid.Dispose()

                    ' Sorting is turned off after all columns exist, so the header clicks cannot
                    ' reorder the field list.
                    For Each col As DataGridViewColumn In Start.GRD_Fields.Columns
                        col.SortMode = DataGridViewColumnSortMode.NotSortable
                    Next

                    Start.GRD_Fields.Visible = True
                    Start.Cursor = Cursors.Default
                End If


        End Select

    End Sub

    ''' <summary>
    ''' This runs when the target table changes. It sets Export and the option boxes to what the
    ''' chosen table supports.
    ''' </summary>
    Public Sub StartTargetChange()

        ' Every table change resets line items and custom fields to Exclude. A previous table's
        ' choices never carry over to a table whose boxes are disabled.
        Start.RB_ExcludeCustom.Checked = True
        Start.RB_ExcludeItems.Checked = True
        Start.RB_IncludeCustom.Checked = False
        Start.RB_IncludeItems.Checked = False

        ' Only entries starting with "-" turn Export off here.
        If System.Linq.Enumerable.ElementAt(Start.DDL_Target.SelectedItem.ToString, 0) = "-" Then
            Start.BTN_Export.Enabled = False
        Else
            Start.BTN_Export.Enabled = True
        End If

        ' These case numbers are positions in DDL_Target, not ids. They must stay in step with the
        ' item order and with the same numbers in StartFireExport and StartAbortExport. Inserting
        ' or removing an item shifts every case after it. Unlisted positions such as 0, 1, 6, 22
        ' and 39 fall to Case Else.
        Select Case Start.DDL_Target.SelectedIndex.ToString

            Case "2"
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False

            Case "3" 'Select All Entities
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False

            Case "4" 'Select All Items
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            ' The all-transactions summary takes a date range but offers no line-item or
            ' custom-field options.
            Case "5" 'Select Transactions (All)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False


            Case "7" 'Select Transactions (Bill Payment - Creditcard)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "8" 'Select Transactions (Bill Payment - Check)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "9" 'Select Transactions (Bills)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "10" 'Select Transactions (Credit Memos)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "11" 'Select Transactions (Customer Payments)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "12" 'Select Transactions (Deposits)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "13" 'Select Transactions (Estimates)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "14" 'Select Transactions (Invoices)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "15" 'Select Transactions (Item Receipts)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True

            Case "16" 'Select Transactions (Journal Entries)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "17" 'Select Transactions (Other Checks)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "18" 'Select Transactions (Purchase Orders)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "19" 'Select Transactions (Sales Orders)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            Case "20" 'Select Transactions (Sales Receipts)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = True
                Start.BOX_Custom.Enabled = True
            ' Time Tracking takes a date range only.
            Case "21" 'Select Transactions (Time Tracking)
                Start.BOX_Dates.Enabled = True
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False

            Case "23" 'Select Other Names (Classes)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "24" 'Select Other Names (Customer Messages)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "25" 'Select Other Names (Customer Types)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            ' Among name lists, only Customers, Employees, Other Names and Vendors enable the
            ' custom-field box.
            Case "26" 'Select Other Names (Customers)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "27" 'Select Other Names (Employees)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True

            Case "28" 'Select Other Names (Job Types)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "29" 'Select Other Names (Other Names)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "30" 'Select Other Names (Payment Methods)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "31" 'Select Other Names (Pymt Terms-Date Due)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "32" 'Select Other Names (Pymt Terms-Std Terms)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "33" 'Select Other Names (Sales Reps)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "34" 'Select Other Names (Sales Tax Codes)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "35" 'Select Other Names (Ship Methods)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "36" 'Select Other Names (To-Do List)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False

            Case "37" 'Select Other Names (Vendor Types)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False
            Case "38" 'Select Other Names (Vendors)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "40" 'Select Items (Discount Items)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "41" 'Select Items (Fixed Assets)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "42" 'Select Items (Inventory Assemblies)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
                ' Inventory Assemblies force line items on while BOX_Items stays disabled, so the
                ' user cannot turn them off.
                Start.RB_IncludeItems.Checked = True
            Case "43" 'Select Items (Inventory Parts)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "44" 'Select Items (Item Groups)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
                ' Item Groups, like Assemblies and Sales Tax Groups, always export with their
                ' items included.
                Start.RB_IncludeItems.Checked = True
            Case "45" 'Select Items (Non-Inventory Parts)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "46" 'Select Items (Other Charges)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "47" 'Select Items (Payment Items)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "48" 'Select Items (Sales Tax Groups)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
                ' Sales Tax Groups force line items on while the Items box is disabled.
                Start.RB_IncludeItems.Checked = True
            Case "49" 'Select Items (Sales Tax Items)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "50" 'Select Items (Services)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True
            Case "51" 'Select Items (Subtotals)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = True


            ' Choosing a heading or an unlisted position shows this notice and disables all three
            ' option boxes.
            Case Else
                MessageBox.Show("Please check your target table selection and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Start.BOX_Dates.Enabled = False
                Start.BOX_Items.Enabled = False
                Start.BOX_Custom.Enabled = False

        End Select

    End Sub

    ''' <summary>
    ''' This sends the export to the module for the selected table, applies the version limits, and
    ''' counts exports for the slides.
    ''' </summary>
    Sub StartFireExport()
        Try


            Select Case Start.DDL_Target.SelectedIndex.ToString
                Case "2" 'Select All Accounts
                    Mod_AllAccounts.InitializeBW()
                Case "3" 'Select All Entities
                    Mod_AllEntities.InitializeBW()
                Case "4" 'Select All Items
                    Mod_AllItems.InitializeBW()
                Case "5" 'Select Transactions (All)
                    ' Version indexes 0 and 1 both lack the all-transaction summary query, while
                    ' the Item Receipts, Sales Orders and Fixed Assets checks below block only
                    ' index 0.
                    If My.Settings.QBVersionIndex = 0 Then
                        MessageBox.Show("The All Transaction Summary query require QuickBooks 2005 or later. Please select another table and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' The rejected path restores the idle layout itself: progress hidden,
                        ' Cancel off, Export and tabs back on. Exit Sub also skips the QBTick
                        ' count, so a blocked attempt is not counted as an export.
                        Start.ProgressBar1.Value = 0
                        Start.ProgressBar1.Visible = False
                        Start.LBL_Status.Visible = False
                        Start.BTN_Cancel.Enabled = False
                        Start.BTN_Export.Enabled = True
                        Start.TabControl1.Enabled = True
                        Start.isSyncUnderway = False
                        Exit Sub
                    ElseIf My.Settings.QBVersionIndex = 1 Then
                        MessageBox.Show("The All Transaction Summary query require QuickBooks 2005 or later. Please select another table and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Start.ProgressBar1.Value = 0
                        Start.ProgressBar1.Visible = False
                        Start.LBL_Status.Visible = False
                        Start.BTN_Cancel.Enabled = False
                        Start.BTN_Export.Enabled = True
                        Start.TabControl1.Enabled = True
                        Start.isSyncUnderway = False
                        Exit Sub
                    Else
                        Mod_AllTranx.InitializeBW()
                    End If

                Case "7" 'Select Transactions (Bill Payment - Creditcard)
                    ModBillPymtsCard.InitializeBW()
                Case "8" 'Select Transactions (Bill Payment - Check)
                    ModBillPymtsCheck.InitializeBW()

                Case "9" 'Select Transactions (Bills)
                    ModBills.InitializeBW()
                Case "10" 'Select Transactions (Credit Memos)
                    ModCreditMemos.InitializeBW()
                Case "11" 'Select Transactions (Customer Payments)
                    ModCustomerPayments.InitializeBW()
                Case "12" 'Select Transactions (Deposits)
                    ModDeposits.InitializeBW()
                Case "13" 'Select Transactions (Estimates)
                    ModEstimates.InitializeBW()
                Case "14" 'Select Transactions (Invoices)
                    ModInvoices.InitializeBW()
                Case "15" 'Select Transactions (Item Receipts)
                    If My.Settings.QBVersionIndex = 0 Then
                        MessageBox.Show("Queries involving the Item Receipts table require QuickBooks 2004 or later. Please select another table and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Start.ProgressBar1.Value = 0
                        Start.ProgressBar1.Visible = False
                        Start.LBL_Status.Visible = False
                        Start.BTN_Cancel.Enabled = False
                        Start.BTN_Export.Enabled = True
                        Start.TabControl1.Enabled = True
                        Start.isSyncUnderway = False
                        Exit Sub
                    Else
                        ModItemReceipts.InitializeBW()
                    End If


                Case "16" 'Select Transactions (Journal Entries)
                    ModJournalEntries.InitializeBW()
                Case "17" 'Select Transactions (Other Checks)
                    ModOtherChecks.InitializeBW()
                Case "18" 'Select Transactions (Purchase Orders)
                    ModPurchaseOrders.InitializeBW()
                Case "19" 'Select Transactions (Sales Orders)
                    If My.Settings.QBVersionIndex = 0 Then
                        MessageBox.Show("Queries involving the Sales Orders table require QuickBooks 2004 or later. Please select another table and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Start.ProgressBar1.Value = 0
                        Start.ProgressBar1.Visible = False
                        Start.LBL_Status.Visible = False
                        Start.BTN_Cancel.Enabled = False
                        Start.BTN_Export.Enabled = True
                        Start.TabControl1.Enabled = True
                        Start.isSyncUnderway = False
                        Exit Sub
                    Else
                        ModSalesOrders.InitializeBW()
                    End If
                Case "20" 'Select Transactions (Sales Receipts)
                    ModSalesReceipts.InitializeBW()
                Case "21" 'Select Transactions (Time Tracking)
                    ModTimeTracking.InitializeBW()

                Case "23" 'Select Other Names (Classes)
                    ModClasses.InitializeBW()
                Case "24" 'Select Other Names (Customer Messages)
                    ModCustomerMessages.InitializeBW()
                Case "25" 'Select Other Names (Customer Types)
                    ModCustomerTypes.InitializeBW()
                Case "26" 'Select Other Names (Customers)
                    ModCustomers.InitializeBW()
                Case "27" 'Select Other Names (Employees)
                    ModEmployees.InitializeBW()

                Case "28" 'Select Other Names (Job Types)
                    ModJobTypes.InitializeBW()

                Case "29" 'Select Other Names (Other Names)
                    ModOtherNames.InitializeBW()
                Case "30" 'Select Other Names (Payment Methods)
                    ModPaymentMethods.InitializeBW()
                Case "31" 'Select Other Names (Pymt Terms-Date Due)
                    ModPymtTermsDATE.InitializeBW()
                Case "32" 'Select Other Names (Pymt Terms-Std Terms)
                    ModPymtTermsSTD.InitializeBW()
                Case "33" 'Select Other Names (Sales Reps)
                    ModSalesReps.InitializeBW()
                Case "34" 'Select Other Names (Sales Tax Codes)
                    ModSalesTaxCodes.InitializeBW()
                Case "35" 'Select Other Names (Ship Methods)
                    ModShipMethods.InitializeBW()
                Case "36" 'Select Other Names (To-Do List)
                    ModToDoList.InitializeBW()

                Case "37" 'Select Other Names (Vendor Types)
                    ModVendorTypes.InitializeBW()
                Case "38" 'Select Other Names (Vendors)
                    ModVendors.InitializeBW()


                Case "40" 'Select Items (Discount Items)
                    ModDiscountItems.InitializeBW()
                Case "41" 'Select Items (Fixed Assets)
                    If My.Settings.QBVersionIndex = 0 Then
                        MessageBox.Show("Queries involving the Fixed Assets table require QuickBooks 2004 or later. Please select another table and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Start.ProgressBar1.Value = 0
                        Start.ProgressBar1.Visible = False
                        Start.LBL_Status.Visible = False
                        Start.BTN_Cancel.Enabled = False
                        Start.BTN_Export.Enabled = True
                        Start.TabControl1.Enabled = True
                        Start.isSyncUnderway = False
                        Exit Sub
                    Else
                        ModFixedAssets.InitializeBW()
                    End If
                Case "42" 'Select Items (Inventory Assemblies)
                    ModInventoryAssemblies.InitializeBW()
                Case "43" 'Select Items (Inventory Parts)
                    ModInventoryParts.InitializeBW()
                Case "44" 'Select Items (Item Groups)
                    ModItemGroups.InitializeBW()
                Case "45" 'Select Items (Non-Inventory Parts)
                    ModNonInventoryParts.InitializeBW()
                Case "46" 'Select Items (Other Charges)
                    ModOtherCharges.InitializeBW()
                Case "47" 'Select Items (Payment Items)
                    ModPaymentItems.InitializeBW()
                Case "48" 'Select Items (Sales Tax Groups)
                    ModSalesTaxGroups.InitializeBW()
                Case "49" 'Select Items (Sales Tax Items)
                    ModSalesTaxItems.InitializeBW()
                Case "50" 'Select Items (Services)
                    ModServices.InitializeBW()
                Case "51" 'Select Items (Subtotals)
                    ModSubtotals.InitializeBW()

                Case Else
                    MessageBox.Show("Please check your target table selection and try again.", "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' An unknown selection restores the same idle layout as the version checks and
                    ' leaves QBTick unchanged.
                    Start.ProgressBar1.Value = 0
                    Start.ProgressBar1.Visible = False
                    Start.LBL_Status.Visible = False
                    Start.BTN_Cancel.Enabled = False
                    Start.BTN_Export.Enabled = True
                    Start.TabControl1.Enabled = True
                    Exit Sub

            End Select

            ' QBTick counts exports across runs and is saved at once. Every third export shows the
            ' matching slide, for example NewCount 12 shows slide 4. The export after the ninth
            ' slide (NewCount 28) shows nothing and resets the count to 0, so the cycle repeats
            ' every 28 exports.
            Dim curCount As Integer = CInt(My.Settings.QBTick)
            Dim NewCount As Integer = (curCount + 1)

            My.Settings.QBTick = NewCount
            My.Settings.Save()

            ' Slides 1 to 9 map to counts 3, 6 and so on up to 27, so each slide equals NewCount
            ' divided by 3.
            If NewCount = 3 Then
                SyncSlide2.curSlide = 1
                SyncSlide2.Show()
            ElseIf NewCount = 6 Then
                SyncSlide2.curSlide = 2
                SyncSlide2.Show()
            ElseIf NewCount = 9 Then
                SyncSlide2.curSlide = 3
                SyncSlide2.Show()
            ElseIf NewCount = 12 Then
                SyncSlide2.curSlide = 4
                SyncSlide2.Show()
            ElseIf NewCount = 15 Then
                SyncSlide2.curSlide = 5
                SyncSlide2.Show()
            ElseIf NewCount = 18 Then
                SyncSlide2.curSlide = 6
                SyncSlide2.Show()
            ElseIf NewCount = 21 Then
                SyncSlide2.curSlide = 7
                SyncSlide2.Show()
            ElseIf NewCount = 24 Then
                SyncSlide2.curSlide = 8
                SyncSlide2.Show()
            ElseIf NewCount = 27 Then
                SyncSlide2.curSlide = 9
                SyncSlide2.Show()
            ElseIf NewCount > 27 Then

                My.Settings.QBTick = 0
                My.Settings.Save()
            End If

        Catch ex As Exception
            ' An exception from the dispatch or from saving settings skips the counter, clears
            ' isSyncUnderway, shows the error and restores the idle layout.
            Start.isSyncUnderway = False
            MessageBox.Show(ex.Message, "IxbeBex Info", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Start.ProgressBar1.Value = 0
            Start.ProgressBar1.Visible = False
            Start.LBL_Status.Visible = False
            Start.BTN_Cancel.Enabled = False
            Start.BTN_Export.Enabled = True
            Start.TabControl1.Enabled = True

        End Try
    End Sub

    ''' <summary>
    ''' This stops the running export by calling AbortBW on the module that matches the selected
    ''' table.
    ''' </summary>
    Sub StartAbortExport()
        ' The module to abort is chosen from the current selection, so it must still be the table
        ' the export was started with. If the selection has changed since, the wrong module's
        ' AbortBW is called.
        Select Case Start.DDL_Target.SelectedIndex.ToString
            Case "2" 'Select All Accounts
                Mod_AllAccounts.AbortBW()
            Case "3" 'Select All Entities
                Mod_AllEntities.AbortBW()
            Case "4" 'Select All Items
                Mod_AllItems.AbortBW()
            Case "5" 'Select Transactions (All)
                Mod_AllTranx.AbortBW()
            Case "7" 'Select Transactions (Bill Payment - Creditcard)
                ModBillPymtsCard.AbortBW()
            Case "8" 'Select Transactions (Bill Payment - Check)
                ModBillPymtsCheck.AbortBW()
            Case "9" 'Select Transactions (Bills)
                ModBills.AbortBW()
            Case "10" 'Select Transactions (Credit Memos)
                ModCreditMemos.AbortBW()
            Case "11" 'Select Transactions (Customer Payments)
                ModCustomerPayments.AbortBW()
            Case "12" 'Select Transactions (Deposits)
                ModDeposits.AbortBW()
            Case "13" 'Select Transactions (Estimates)
                ModEstimates.AbortBW()
            Case "14" 'Select Transactions (Invoices)
                ModInvoices.AbortBW()
            Case "15" 'Select Transactions (Item Receipts)
                ModItemReceipts.AbortBW()
            Case "16" 'Select Transactions (Journal Entries)
                ModJournalEntries.AbortBW()
            Case "17" 'Select Transactions (Other Checks)
                ModOtherChecks.AbortBW()
            Case "18" 'Select Transactions (Purchase Orders)
                ModPurchaseOrders.AbortBW()
            Case "19" 'Select Transactions (Sales Orders)
                ModSalesOrders.AbortBW()
            Case "20" 'Select Transactions (Sales Receipts)
                ModSalesReceipts.AbortBW()
            Case "21" 'Select Transactions (Time Tracking)
                ModTimeTracking.AbortBW()
            Case "23" 'Select Other Names (Classes)
                ModClasses.AbortBW()
            Case "24" 'Select Other Names (Customer Messages)
                ModCustomerMessages.AbortBW()
            Case "25" 'Select Other Names (Customer Types)
                ModCustomerTypes.AbortBW()
            Case "26" 'Select Other Names (Customers)
                ModCustomers.AbortBW()
            Case "27" 'Select Other Names (Employees)
                ModEmployees.AbortBW()
            Case "28" 'Select Other Names (Job Types)
                ModJobTypes.AbortBW()
            Case "29" 'Select Other Names (Other Names)
                ModOtherNames.AbortBW()
            Case "30" 'Select Other Names (Payment Methods)
                ModPaymentMethods.AbortBW()
            Case "31" 'Select Other Names (Pymt Terms-Date Due)
                ModPymtTermsDATE.AbortBW()
            Case "32" 'Select Other Names (Pymt Terms-Std Terms)
                ModPymtTermsSTD.AbortBW()
            Case "33" 'Select Other Names (Sales Reps)
                ModSalesReps.AbortBW()
            Case "34" 'Select Other Names (Sales Tax Codes)
                ModSalesTaxCodes.AbortBW()
            Case "35" 'Select Other Names (Ship Methods)
                ModShipMethods.AbortBW()
            Case "36" 'Select Other Names (To-Do List)
                ModToDoList.AbortBW()
            Case "37" 'Select Other Names (Vendor Types)
                ModVendorTypes.AbortBW()
            Case "38" 'Select Other Names (Vendors)
                ModVendors.AbortBW()
            Case "40" 'Select Items (Discount Items)
                ModDiscountItems.AbortBW()
            Case "41" 'Select Items (Fixed Assets)
                ModFixedAssets.AbortBW()
            Case "42" 'Select Items (Inventory Assemblies)
                ModInventoryAssemblies.AbortBW()
            Case "43" 'Select Items (Inventory Parts)
                ModInventoryParts.AbortBW()
            Case "44" 'Select Items (Item Groups)
                ModItemGroups.AbortBW()
            Case "45" 'Select Items (Non-Inventory Parts)
                ModNonInventoryParts.AbortBW()
            Case "46" 'Select Items (Other Charges)
                ModOtherCharges.AbortBW()
            Case "47" 'Select Items (Payment Items)
                ModPaymentItems.AbortBW()
            Case "48" 'Select Items (Sales Tax Groups)
                ModSalesTaxGroups.AbortBW()
            Case "49" 'Select Items (Sales Tax Items)
                ModSalesTaxItems.AbortBW()
            Case "50" 'Select Items (Services)
                ModServices.AbortBW()
            Case "51" 'Select Items (Subtotals)
                ModSubtotals.AbortBW()
            Case Else
                ' An unrecognised selection leaves isSyncUnderway untouched, because the flag is
                ' cleared only after a module's AbortBW has run.
                Exit Sub

        End Select
        ' The flag is cleared only after AbortBW has been called on the chosen module.
        Start.isSyncUnderway = False

    End Sub

End Module
