<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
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
        Me.Img_Logo = New System.Windows.Forms.PictureBox
        Me.LBL_Name = New System.Windows.Forms.Label
        Me.LBL_Version = New System.Windows.Forms.Label
        Me.BTN_OK = New System.Windows.Forms.Button
        CType(Me.Img_Logo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Img_Logo
        '
        Me.Img_Logo.BackgroundImage = Global.TelvoTra.My.Resources.Resources.ddLogo2_w2
        Me.Img_Logo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Img_Logo.Location = New System.Drawing.Point(12, 12)
        Me.Img_Logo.Name = "Img_Logo"
        Me.Img_Logo.Size = New System.Drawing.Size(96, 96)
        Me.Img_Logo.TabIndex = 0
        Me.Img_Logo.TabStop = False
        '
        'LBL_Name
        '
        Me.LBL_Name.AutoSize = True
        Me.LBL_Name.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Name.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Name.Location = New System.Drawing.Point(120, 24)
        Me.LBL_Name.Name = "LBL_Name"
        Me.LBL_Name.Size = New System.Drawing.Size(90, 26)
        Me.LBL_Name.TabIndex = 1
        '
        'LBL_Version
        '
        Me.LBL_Version.AutoSize = True
        Me.LBL_Version.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Version.Location = New System.Drawing.Point(122, 60)
        Me.LBL_Version.Name = "LBL_Version"
        Me.LBL_Version.Size = New System.Drawing.Size(90, 13)
        Me.LBL_Version.TabIndex = 2
        '
        'BTN_OK
        '
        Me.BTN_OK.Location = New System.Drawing.Point(237, 118)
        Me.BTN_OK.Name = "BTN_OK"
        Me.BTN_OK.Size = New System.Drawing.Size(75, 23)
        Me.BTN_OK.TabIndex = 3
        Me.BTN_OK.Text = "OK"
        Me.BTN_OK.UseVisualStyleBackColor = True
        '
        'About
        '
        Me.AcceptButton = Me.BTN_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(324, 153)
        Me.Controls.Add(Me.BTN_OK)
        Me.Controls.Add(Me.LBL_Version)
        Me.Controls.Add(Me.LBL_Name)
        Me.Controls.Add(Me.Img_Logo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About"
        CType(Me.Img_Logo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Img_Logo As System.Windows.Forms.PictureBox
    Friend WithEvents LBL_Name As System.Windows.Forms.Label
    Friend WithEvents LBL_Version As System.Windows.Forms.Label
    Friend WithEvents BTN_OK As System.Windows.Forms.Button
End Class
