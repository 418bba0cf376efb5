<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisKits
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisKits))
        Me.LBL_Subheading = New System.Windows.Forms.Label
        Me.LBL_Heading = New System.Windows.Forms.Label
        Me.Img_Thumb = New System.Windows.Forms.PictureBox
        Me.LBL_Price1 = New System.Windows.Forms.Label
        Me.LBL_Price2 = New System.Windows.Forms.Label
        Me.LBL_PriceVal3 = New System.Windows.Forms.Label
        Me.LBL_Price3 = New System.Windows.Forms.Label
        Me.LBL_PriceVal2 = New System.Windows.Forms.Label
        Me.LBL_PriceVal1 = New System.Windows.Forms.Label
        Me.Img_Body = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        CType(Me.Img_Thumb, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Img_Body, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LBL_Subheading
        '
        Me.LBL_Subheading.AutoSize = True
        Me.LBL_Subheading.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Subheading.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Subheading.Location = New System.Drawing.Point(91, 41)
        Me.LBL_Subheading.Name = "LBL_Subheading"
        Me.LBL_Subheading.Size = New System.Drawing.Size(277, 20)
        Me.LBL_Subheading.TabIndex = 8
        Me.LBL_Subheading.Text = "Geographical Reports for QuickBooks"
        '
        'LBL_Heading
        '
        Me.LBL_Heading.AutoSize = True
        Me.LBL_Heading.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Heading.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Heading.Location = New System.Drawing.Point(90, 12)
        Me.LBL_Heading.Name = "LBL_Heading"
        Me.LBL_Heading.Size = New System.Drawing.Size(199, 26)
        Me.LBL_Heading.TabIndex = 7
        Me.LBL_Heading.Text = "Spatial Analysis Kit"
        '
        'Img_Thumb
        '
        Me.Img_Thumb.BackgroundImage = My.Resources.Resources.Thumb_MA
        Me.Img_Thumb.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Img_Thumb.Location = New System.Drawing.Point(12, 12)
        Me.Img_Thumb.Name = "Img_Thumb"
        Me.Img_Thumb.Size = New System.Drawing.Size(73, 49)
        Me.Img_Thumb.TabIndex = 6
        Me.Img_Thumb.TabStop = False
        '
        'LBL_Price1
        '
        Me.LBL_Price1.AutoSize = True
        Me.LBL_Price1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Price1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Price1.Location = New System.Drawing.Point(395, 12)
        Me.LBL_Price1.Name = "LBL_Price1"
        Me.LBL_Price1.Size = New System.Drawing.Size(85, 15)
        Me.LBL_Price1.TabIndex = 18
        Me.LBL_Price1.Text = "Regular Price:"
        '
        'LBL_Price2
        '
        Me.LBL_Price2.AutoSize = True
        Me.LBL_Price2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Price2.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Price2.Location = New System.Drawing.Point(414, 27)
        Me.LBL_Price2.Name = "LBL_Price2"
        Me.LBL_Price2.Size = New System.Drawing.Size(66, 15)
        Me.LBL_Price2.TabIndex = 17
        Me.LBL_Price2.Text = "Your Price:"
        '
        'LBL_PriceVal3
        '
        Me.LBL_PriceVal3.AutoSize = True
        Me.LBL_PriceVal3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_PriceVal3.ForeColor = System.Drawing.Color.Red
        Me.LBL_PriceVal3.Location = New System.Drawing.Point(480, 43)
        Me.LBL_PriceVal3.Name = "LBL_PriceVal3"
        Me.LBL_PriceVal3.Size = New System.Drawing.Size(54, 15)
        Me.LBL_PriceVal3.TabIndex = 16
        Me.LBL_PriceVal3.Text = "RGK107"
        '
        'LBL_Price3
        '
        Me.LBL_Price3.AutoSize = True
        Me.LBL_Price3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Price3.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_Price3.Location = New System.Drawing.Point(401, 43)
        Me.LBL_Price3.Name = "LBL_Price3"
        Me.LBL_Price3.Size = New System.Drawing.Size(79, 15)
        Me.LBL_Price3.TabIndex = 15
        Me.LBL_Price3.Text = "Promo Code:"
        '
        'LBL_PriceVal2
        '
        Me.LBL_PriceVal2.AutoSize = True
        Me.LBL_PriceVal2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_PriceVal2.ForeColor = System.Drawing.Color.Red
        Me.LBL_PriceVal2.Location = New System.Drawing.Point(480, 27)
        Me.LBL_PriceVal2.Name = "LBL_PriceVal2"
        Me.LBL_PriceVal2.Size = New System.Drawing.Size(28, 15)
        Me.LBL_PriceVal2.TabIndex = 14
        Me.LBL_PriceVal2.Text = "$75"
        '
        'LBL_PriceVal1
        '
        Me.LBL_PriceVal1.AutoSize = True
        Me.LBL_PriceVal1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Strikeout, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_PriceVal1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.LBL_PriceVal1.Location = New System.Drawing.Point(480, 12)
        Me.LBL_PriceVal1.Name = "LBL_PriceVal1"
        Me.LBL_PriceVal1.Size = New System.Drawing.Size(28, 15)
        Me.LBL_PriceVal1.TabIndex = 13
        Me.LBL_PriceVal1.Text = "$89"
        '
        'Img_Body
        '
        Me.Img_Body.BackgroundImage = My.Resources.Resources.Slide_MA_1
        Me.Img_Body.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Img_Body.Location = New System.Drawing.Point(12, 79)
        Me.Img_Body.Name = "Img_Body"
        Me.Img_Body.Size = New System.Drawing.Size(525, 175)
        Me.Img_Body.TabIndex = 19
        Me.Img_Body.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.Slide_TT_1
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox1.Location = New System.Drawing.Point(12, 346)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(525, 175)
        Me.PictureBox1.TabIndex = 29
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label1.Location = New System.Drawing.Point(395, 279)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 15)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "Regular Price:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label2.Location = New System.Drawing.Point(414, 294)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(66, 15)
        Me.Label2.TabIndex = 27
        Me.Label2.Text = "Your Price:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Red
        Me.Label3.Location = New System.Drawing.Point(480, 310)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(54, 15)
        Me.Label3.TabIndex = 26
        Me.Label3.Text = "RGK107"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label4.Location = New System.Drawing.Point(401, 310)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 15)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "Promo Code:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(480, 294)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(28, 15)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "$58"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Strikeout, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label6.Location = New System.Drawing.Point(480, 279)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(28, 15)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "$69"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label7.Location = New System.Drawing.Point(91, 308)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(271, 20)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "Comparative Reports for QuickBooks"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label8.Location = New System.Drawing.Point(90, 279)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(225, 26)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "Graphical Analysis Kit"
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImage = My.Resources.Resources.Thumb_TT
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.PictureBox2.Location = New System.Drawing.Point(12, 279)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(73, 49)
        Me.PictureBox2.TabIndex = 20
        Me.PictureBox2.TabStop = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(465, 540)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 30
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label9.Location = New System.Drawing.Point(92, 543)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(332, 17)
        Me.Label9.TabIndex = 31
        Me.Label9.Text = "For more info, visit us online at www.kitvendor.example."
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PictureBox3.Location = New System.Drawing.Point(0, 264)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(552, 5)
        Me.PictureBox3.TabIndex = 32
        Me.PictureBox3.TabStop = False
        '
        'AnalysisKits
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(552, 575)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.Img_Body)
        Me.Controls.Add(Me.LBL_Price1)
        Me.Controls.Add(Me.LBL_Price2)
        Me.Controls.Add(Me.LBL_PriceVal3)
        Me.Controls.Add(Me.LBL_Price3)
        Me.Controls.Add(Me.LBL_PriceVal2)
        Me.Controls.Add(Me.LBL_PriceVal1)
        Me.Controls.Add(Me.LBL_Subheading)
        Me.Controls.Add(Me.LBL_Heading)
        Me.Controls.Add(Me.Img_Thumb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(560, 609)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(560, 609)
        Me.Name = "AnalysisKits"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Analysis Kits for QuickBooks Users"
        CType(Me.Img_Thumb, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Img_Body, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LBL_Subheading As System.Windows.Forms.Label
    Friend WithEvents LBL_Heading As System.Windows.Forms.Label
    Friend WithEvents Img_Thumb As System.Windows.Forms.PictureBox
    Friend WithEvents LBL_Price1 As System.Windows.Forms.Label
    Friend WithEvents LBL_Price2 As System.Windows.Forms.Label
    Friend WithEvents LBL_PriceVal3 As System.Windows.Forms.Label
    Friend WithEvents LBL_Price3 As System.Windows.Forms.Label
    Friend WithEvents LBL_PriceVal2 As System.Windows.Forms.Label
    Friend WithEvents LBL_PriceVal1 As System.Windows.Forms.Label
    Friend WithEvents Img_Body As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
End Class
