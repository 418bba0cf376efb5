<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Start
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Start))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FSM_File = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_GettingStarted = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_StartGuide = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_Exit = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_Utilities = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_ConSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_Help = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_HelpGuide = New System.Windows.Forms.ToolStripMenuItem()
        Me.FSM_About = New System.Windows.Forms.ToolStripMenuItem()
        Me.LBL_Status = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.DDL_Target = New System.Windows.Forms.ComboBox()
        Me.BTN_Export = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.BOX_Custom = New System.Windows.Forms.GroupBox()
        Me.RB_ExcludeCustom = New System.Windows.Forms.RadioButton()
        Me.RB_IncludeCustom = New System.Windows.Forms.RadioButton()
        Me.BOX_Items = New System.Windows.Forms.GroupBox()
        Me.RB_ExcludeItems = New System.Windows.Forms.RadioButton()
        Me.RB_IncludeItems = New System.Windows.Forms.RadioButton()
        Me.BOX_Dates = New System.Windows.Forms.GroupBox()
        Me.LBL_EndDate = New System.Windows.Forms.Label()
        Me.LBL_StartDate = New System.Windows.Forms.Label()
        Me.DTP_Start = New System.Windows.Forms.DateTimePicker()
        Me.DTP_End = New System.Windows.Forms.DateTimePicker()
        Me.BOX_Table = New System.Windows.Forms.GroupBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GRD_Fields = New System.Windows.Forms.DataGridView()
        Me.BTN_Cancel = New System.Windows.Forms.Button()
        Me.OtherToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.BOX_Custom.SuspendLayout()
        Me.BOX_Items.SuspendLayout()
        Me.BOX_Dates.SuspendLayout()
        Me.BOX_Table.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.GRD_Fields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.MenuStrip1.GripMargin = New System.Windows.Forms.Padding(5, 1, 1, 1)
        Me.MenuStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FSM_File, Me.FSM_Utilities, Me.FSM_Help})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(524, 24)
        Me.MenuStrip1.TabIndex = 55
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FSM_File
        '
        Me.FSM_File.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FSM_GettingStarted, Me.FSM_Exit})
        Me.FSM_File.Name = "FSM_File"
        Me.FSM_File.Size = New System.Drawing.Size(35, 20)
        Me.FSM_File.Text = "File"
        '
        'FSM_GettingStarted
        '
        Me.FSM_GettingStarted.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FSM_StartGuide})
        Me.FSM_GettingStarted.Name = "FSM_GettingStarted"
        Me.FSM_GettingStarted.Size = New System.Drawing.Size(159, 22)
        Me.FSM_GettingStarted.Text = "Getting Started"
        '
        'FSM_StartGuide
        '
        Me.FSM_StartGuide.Name = "FSM_StartGuide"
        Me.FSM_StartGuide.Size = New System.Drawing.Size(144, 22)
        Me.FSM_StartGuide.Text = "User's Guide"
        '
        'FSM_Exit
        '
        Me.FSM_Exit.Name = "FSM_Exit"
        Me.FSM_Exit.Size = New System.Drawing.Size(159, 22)
        Me.FSM_Exit.Text = "Exit IxbeBex"
        '
        'FSM_Utilities
        '
        Me.FSM_Utilities.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FSM_ConSettings})
        Me.FSM_Utilities.Name = "FSM_Utilities"
        Me.FSM_Utilities.Size = New System.Drawing.Size(53, 20)
        Me.FSM_Utilities.Text = "Utilities"
        '
        'FSM_ConSettings
        '
        Me.FSM_ConSettings.Name = "FSM_ConSettings"
        Me.FSM_ConSettings.Size = New System.Drawing.Size(181, 22)
        Me.FSM_ConSettings.Text = "Connection Settings"
        '
        'FSM_Help
        '
        Me.FSM_Help.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FSM_HelpGuide, Me.FSM_About, Me.OtherToolsToolStripMenuItem})
        Me.FSM_Help.Name = "FSM_Help"
        Me.FSM_Help.Size = New System.Drawing.Size(40, 20)
        Me.FSM_Help.Text = "Help"
        '
        'FSM_HelpGuide
        '
        Me.FSM_HelpGuide.Name = "FSM_HelpGuide"
        Me.FSM_HelpGuide.Size = New System.Drawing.Size(152, 22)
        Me.FSM_HelpGuide.Text = "User's Guide"
        '
        'FSM_About
        '
        Me.FSM_About.Name = "FSM_About"
        Me.FSM_About.Size = New System.Drawing.Size(152, 22)
        Me.FSM_About.Text = "About IxbeBex"
        '
        'LBL_Status
        '
        Me.LBL_Status.AutoSize = True
        Me.LBL_Status.Location = New System.Drawing.Point(5, 342)
        Me.LBL_Status.Name = "LBL_Status"
        Me.LBL_Status.Size = New System.Drawing.Size(37, 13)
        Me.LBL_Status.TabIndex = 2
        Me.LBL_Status.Text = "Status"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 358)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(250, 10)
        Me.ProgressBar1.TabIndex = 1
        '
        'DDL_Target
        '
        Me.DDL_Target.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DDL_Target.FormattingEnabled = True
        Me.DDL_Target.Items.AddRange(New Object() {"[Click To Select]", "----- Summary Tables -----", "All Accounts", "All Entities", "All Items", "All Transactions", "----- Transaction Tables -----", "Bill Payments By Card", "Bill Payments By Check", "Bills", "Credit Memos", "Customer Payments", "Deposits", "Estimates", "Invoices", "Item Receipts", "Journal Entries", "Other Checks", "Purchase Orders", "Sales Orders", "Sales Receipts", "Time Tracking", "----- List Tables -----", "Classes", "Customer Messages", "Customer Types", "Customers", "Employees", "Job Types", "Other Names", "Payment Methods", "Payment Terms (Date-Driven)", "Payment Terms (Standard)", "Sales Reps", "Sales Tax Codes", "Ship Methods", "To Do List", "Vendor Types", "Vendors", "----- Item Tables -----", "Discount Items", "Fixed Assets", "Inventory Assemblies", "Inventory Parts", "Item Groups", "Non-Inventory Parts", "Other Charges", "Payment Items", "Sales Tax Groups", "Sales Tax Items", "Services", "Subtotals"})
        Me.DDL_Target.Location = New System.Drawing.Point(10, 19)
        Me.DDL_Target.Name = "DDL_Target"
        Me.DDL_Target.Size = New System.Drawing.Size(212, 21)
        Me.DDL_Target.TabIndex = 2
        '
        'BTN_Export
        '
        Me.BTN_Export.Location = New System.Drawing.Point(430, 345)
        Me.BTN_Export.Name = "BTN_Export"
        Me.BTN_Export.Size = New System.Drawing.Size(78, 23)
        Me.BTN_Export.TabIndex = 124
        Me.BTN_Export.Text = "Export"
        Me.BTN_Export.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(8, 44)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Padding = New System.Drawing.Point(9, 3)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(500, 286)
        Me.TabControl1.TabIndex = 128
        '
        'TabPage1
        '
        Me.TabPage1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.TabPage1.Controls.Add(Me.BOX_Custom)
        Me.TabPage1.Controls.Add(Me.BOX_Items)
        Me.TabPage1.Controls.Add(Me.BOX_Dates)
        Me.TabPage1.Controls.Add(Me.BOX_Table)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(492, 260)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Export Settings"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'BOX_Custom
        '
        Me.BOX_Custom.BackColor = System.Drawing.Color.Transparent
        Me.BOX_Custom.Controls.Add(Me.RB_ExcludeCustom)
        Me.BOX_Custom.Controls.Add(Me.RB_IncludeCustom)
        Me.BOX_Custom.Location = New System.Drawing.Point(272, 178)
        Me.BOX_Custom.Name = "BOX_Custom"
        Me.BOX_Custom.Size = New System.Drawing.Size(204, 68)
        Me.BOX_Custom.TabIndex = 143
        Me.BOX_Custom.TabStop = False
        Me.BOX_Custom.Text = "User-Defined Fields"
        '
        'RB_ExcludeCustom
        '
        Me.RB_ExcludeCustom.AutoSize = True
        Me.RB_ExcludeCustom.Checked = True
        Me.RB_ExcludeCustom.Location = New System.Drawing.Point(25, 19)
        Me.RB_ExcludeCustom.Name = "RB_ExcludeCustom"
        Me.RB_ExcludeCustom.Size = New System.Drawing.Size(169, 17)
        Me.RB_ExcludeCustom.TabIndex = 142
        Me.RB_ExcludeCustom.TabStop = True
        Me.RB_ExcludeCustom.Text = "Exclude Custom Fields (Faster)"
        Me.RB_ExcludeCustom.UseVisualStyleBackColor = True
        '
        'RB_IncludeCustom
        '
        Me.RB_IncludeCustom.AutoSize = True
        Me.RB_IncludeCustom.Location = New System.Drawing.Point(25, 42)
        Me.RB_IncludeCustom.Name = "RB_IncludeCustom"
        Me.RB_IncludeCustom.Size = New System.Drawing.Size(169, 17)
        Me.RB_IncludeCustom.TabIndex = 141
        Me.RB_IncludeCustom.Text = "Include Custom Fields (Slower)"
        Me.RB_IncludeCustom.UseVisualStyleBackColor = True
        '
        'BOX_Items
        '
        Me.BOX_Items.BackColor = System.Drawing.Color.Transparent
        Me.BOX_Items.Controls.Add(Me.RB_ExcludeItems)
        Me.BOX_Items.Controls.Add(Me.RB_IncludeItems)
        Me.BOX_Items.Location = New System.Drawing.Point(272, 99)
        Me.BOX_Items.Name = "BOX_Items"
        Me.BOX_Items.Size = New System.Drawing.Size(204, 68)
        Me.BOX_Items.TabIndex = 128
        Me.BOX_Items.TabStop = False
        Me.BOX_Items.Text = "Line Items"
        '
        'RB_ExcludeItems
        '
        Me.RB_ExcludeItems.AutoSize = True
        Me.RB_ExcludeItems.Checked = True
        Me.RB_ExcludeItems.Location = New System.Drawing.Point(25, 19)
        Me.RB_ExcludeItems.Name = "RB_ExcludeItems"
        Me.RB_ExcludeItems.Size = New System.Drawing.Size(152, 17)
        Me.RB_ExcludeItems.TabIndex = 142
        Me.RB_ExcludeItems.TabStop = True
        Me.RB_ExcludeItems.Text = "Exclude Line Items (Faster)"
        Me.RB_ExcludeItems.UseVisualStyleBackColor = True
        '
        'RB_IncludeItems
        '
        Me.RB_IncludeItems.AutoSize = True
        Me.RB_IncludeItems.Location = New System.Drawing.Point(25, 42)
        Me.RB_IncludeItems.Name = "RB_IncludeItems"
        Me.RB_IncludeItems.Size = New System.Drawing.Size(152, 17)
        Me.RB_IncludeItems.TabIndex = 141
        Me.RB_IncludeItems.Text = "Include Line Items (Slower)"
        Me.RB_IncludeItems.UseVisualStyleBackColor = True
        '
        'BOX_Dates
        '
        Me.BOX_Dates.BackColor = System.Drawing.Color.Transparent
        Me.BOX_Dates.Controls.Add(Me.LBL_EndDate)
        Me.BOX_Dates.Controls.Add(Me.LBL_StartDate)
        Me.BOX_Dates.Controls.Add(Me.DTP_Start)
        Me.BOX_Dates.Controls.Add(Me.DTP_End)
        Me.BOX_Dates.Location = New System.Drawing.Point(272, 13)
        Me.BOX_Dates.Name = "BOX_Dates"
        Me.BOX_Dates.Size = New System.Drawing.Size(204, 75)
        Me.BOX_Dates.TabIndex = 127
        Me.BOX_Dates.TabStop = False
        Me.BOX_Dates.Text = "Date Range"
        '
        'LBL_EndDate
        '
        Me.LBL_EndDate.AutoSize = True
        Me.LBL_EndDate.Location = New System.Drawing.Point(9, 48)
        Me.LBL_EndDate.Name = "LBL_EndDate"
        Me.LBL_EndDate.Size = New System.Drawing.Size(52, 13)
        Me.LBL_EndDate.TabIndex = 151
        Me.LBL_EndDate.Text = "End Date"
        '
        'LBL_StartDate
        '
        Me.LBL_StartDate.AutoSize = True
        Me.LBL_StartDate.Location = New System.Drawing.Point(6, 22)
        Me.LBL_StartDate.Name = "LBL_StartDate"
        Me.LBL_StartDate.Size = New System.Drawing.Size(55, 13)
        Me.LBL_StartDate.TabIndex = 150
        Me.LBL_StartDate.Text = "Start Date"
        '
        'DTP_Start
        '
        Me.DTP_Start.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTP_Start.Location = New System.Drawing.Point(67, 18)
        Me.DTP_Start.Name = "DTP_Start"
        Me.DTP_Start.Size = New System.Drawing.Size(110, 20)
        Me.DTP_Start.TabIndex = 148
        '
        'DTP_End
        '
        Me.DTP_End.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTP_End.Location = New System.Drawing.Point(67, 44)
        Me.DTP_End.Name = "DTP_End"
        Me.DTP_End.Size = New System.Drawing.Size(110, 20)
        Me.DTP_End.TabIndex = 149
        '
        'BOX_Table
        '
        Me.BOX_Table.BackColor = System.Drawing.Color.Transparent
        Me.BOX_Table.Controls.Add(Me.DDL_Target)
        Me.BOX_Table.Location = New System.Drawing.Point(14, 13)
        Me.BOX_Table.Name = "BOX_Table"
        Me.BOX_Table.Size = New System.Drawing.Size(232, 55)
        Me.BOX_Table.TabIndex = 126
        Me.BOX_Table.TabStop = False
        Me.BOX_Table.Text = "Target Table"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GRD_Fields)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(492, 260)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Field Settings"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GRD_Fields
        '
        Me.GRD_Fields.AllowUserToAddRows = False
        Me.GRD_Fields.AllowUserToDeleteRows = False
        Me.GRD_Fields.AllowUserToResizeColumns = False
        Me.GRD_Fields.AllowUserToResizeRows = False
        DataGridViewCellStyle19.BackColor = System.Drawing.Color.LightCyan
        Me.GRD_Fields.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle19
        DataGridViewCellStyle20.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle20.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle20.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle20.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle20.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.GRD_Fields.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle20
        Me.GRD_Fields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GRD_Fields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GRD_Fields.Location = New System.Drawing.Point(3, 3)
        Me.GRD_Fields.Name = "GRD_Fields"
        Me.GRD_Fields.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.GRD_Fields.Size = New System.Drawing.Size(486, 254)
        Me.GRD_Fields.TabIndex = 138
        '
        'BTN_Cancel
        '
        Me.BTN_Cancel.Location = New System.Drawing.Point(346, 345)
        Me.BTN_Cancel.Name = "BTN_Cancel"
        Me.BTN_Cancel.Size = New System.Drawing.Size(78, 23)
        Me.BTN_Cancel.TabIndex = 139
        Me.BTN_Cancel.Text = "Cancel"
        Me.BTN_Cancel.UseVisualStyleBackColor = True
        '
        'OtherToolsToolStripMenuItem
        '
        Me.OtherToolsToolStripMenuItem.Name = "OtherToolsToolStripMenuItem"
        Me.OtherToolsToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.OtherToolsToolStripMenuItem.Text = "Analysis Kits"
        '
        'Start
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ClientSize = New System.Drawing.Size(524, 376)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.LBL_Status)
        Me.Controls.Add(Me.BTN_Cancel)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.BTN_Export)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(532, 410)
        Me.MinimumSize = New System.Drawing.Size(532, 410)
        Me.Name = "Start"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IxbeBex - QuickBooks Desktop Edition"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.BOX_Custom.ResumeLayout(False)
        Me.BOX_Custom.PerformLayout()
        Me.BOX_Items.ResumeLayout(False)
        Me.BOX_Items.PerformLayout()
        Me.BOX_Dates.ResumeLayout(False)
        Me.BOX_Dates.PerformLayout()
        Me.BOX_Table.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.GRD_Fields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LBL_Status As System.Windows.Forms.Label
    Friend WithEvents DDL_Target As System.Windows.Forms.ComboBox
    Friend WithEvents BTN_Export As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents BOX_Table As System.Windows.Forms.GroupBox
    Friend WithEvents DTP_Start As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_IncludeItems As System.Windows.Forms.RadioButton
    Friend WithEvents DTP_End As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_ExcludeItems As System.Windows.Forms.RadioButton
    Friend WithEvents GRD_Fields As System.Windows.Forms.DataGridView
    Friend WithEvents BTN_Cancel As System.Windows.Forms.Button
    Friend WithEvents BOX_Dates As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_StartDate As System.Windows.Forms.Label
    Friend WithEvents LBL_EndDate As System.Windows.Forms.Label
    Friend WithEvents BOX_Items As System.Windows.Forms.GroupBox
    Friend WithEvents BOX_Custom As System.Windows.Forms.GroupBox
    Friend WithEvents RB_ExcludeCustom As System.Windows.Forms.RadioButton
    Friend WithEvents RB_IncludeCustom As System.Windows.Forms.RadioButton
    Friend WithEvents FSM_File As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_GettingStarted As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_Exit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_Utilities As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_ConSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_Help As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_HelpGuide As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_About As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FSM_StartGuide As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OtherToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
