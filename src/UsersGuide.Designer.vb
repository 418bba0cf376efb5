<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UsersGuide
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UsersGuide))
        Me.LBL_CurPage = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.LNK_Exit = New System.Windows.Forms.LinkLabel
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.LNK_Previous = New System.Windows.Forms.LinkLabel
        Me.LNK_Next = New System.Windows.Forms.LinkLabel
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'LBL_CurPage
        '
        Me.LBL_CurPage.AutoSize = True
        Me.LBL_CurPage.Location = New System.Drawing.Point(168, 496)
        Me.LBL_CurPage.Name = "LBL_CurPage"
        Me.LBL_CurPage.Size = New System.Drawing.Size(39, 13)
        Me.LBL_CurPage.TabIndex = 5
        Me.LBL_CurPage.Text = "Label1"
        Me.LBL_CurPage.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PictureBox1.Location = New System.Drawing.Point(382, 19)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(370, 472)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.LNK_Exit)
        Me.GroupBox2.Controls.Add(Me.ListBox1)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 21)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(200, 244)
        Me.GroupBox2.TabIndex = 13
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select a Topic Below"
        '
        'LNK_Exit
        '
        Me.LNK_Exit.AutoSize = True
        Me.LNK_Exit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LNK_Exit.Location = New System.Drawing.Point(6, 222)
        Me.LNK_Exit.Name = "LNK_Exit"
        Me.LNK_Exit.Size = New System.Drawing.Size(101, 15)
        Me.LNK_Exit.TabIndex = 9
        Me.LNK_Exit.TabStop = True
        Me.LNK_Exit.Text = "Exit User's Guide"
        '
        'ListBox1
        '
        Me.ListBox1.BackColor = System.Drawing.Color.MintCream
        Me.ListBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 15
        Me.ListBox1.Items.AddRange(New Object() {"Introduction", "Supported QuickBooks Versions", "IxbeBex Controls Overview", "Export Processing", "Export Results", "Field Settings", "Troubleshooting", "Support & Feedback"})
        Me.ListBox1.Location = New System.Drawing.Point(6, 19)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(188, 199)
        Me.ListBox1.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Font = New System.Drawing.Font("Verdana", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(6, 19)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(370, 472)
        Me.TextBox1.TabIndex = 2
        '
        'LNK_Previous
        '
        Me.LNK_Previous.AutoSize = True
        Me.LNK_Previous.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LNK_Previous.Location = New System.Drawing.Point(6, 494)
        Me.LNK_Previous.Name = "LNK_Previous"
        Me.LNK_Previous.Size = New System.Drawing.Size(86, 15)
        Me.LNK_Previous.TabIndex = 4
        Me.LNK_Previous.TabStop = True
        Me.LNK_Previous.Text = "Previous Page"
        '
        'LNK_Next
        '
        Me.LNK_Next.AutoSize = True
        Me.LNK_Next.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LNK_Next.Location = New System.Drawing.Point(98, 494)
        Me.LNK_Next.Name = "LNK_Next"
        Me.LNK_Next.Size = New System.Drawing.Size(64, 15)
        Me.LNK_Next.TabIndex = 3
        Me.LNK_Next.TabStop = True
        Me.LNK_Next.Text = "Next Page"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LBL_CurPage)
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Controls.Add(Me.LNK_Previous)
        Me.GroupBox1.Controls.Add(Me.LNK_Next)
        Me.GroupBox1.Location = New System.Drawing.Point(242, 21)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(762, 522)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        '
        'UsersGuide
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(1016, 555)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1024, 589)
        Me.MinimumSize = New System.Drawing.Size(1024, 589)
        Me.Name = "UsersGuide"
        Me.Text = "IxbeBex - QuickBooks Desktop Edition"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LBL_CurPage As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents LNK_Exit As System.Windows.Forms.LinkLabel
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents LNK_Previous As System.Windows.Forms.LinkLabel
    Friend WithEvents LNK_Next As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class
