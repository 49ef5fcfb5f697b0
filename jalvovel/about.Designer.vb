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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(About))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.current_count = New System.Windows.Forms.Label()
        Me.license_count = New System.Windows.Forms.NumericUpDown()
        Me.email_address = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.activate_button = New System.Windows.Forms.Button()
        Me.key_box = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.company_name = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.resource_limit = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.edition = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.close_button = New System.Windows.Forms.Button()
        Me.about_close = New System.Windows.Forms.Button()
        Me.about_activate = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        CType(Me.license_count, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(106, 37)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Version 0.0.0 BETA"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(106, 59)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(103, 13)
        Me.LinkLabel1.TabIndex = 0
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "http://vendor.example"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label13)
        Me.Panel1.Controls.Add(Me.current_count)
        Me.Panel1.Controls.Add(Me.license_count)
        Me.Panel1.Controls.Add(Me.email_address)
        Me.Panel1.Controls.Add(Me.Label11)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.activate_button)
        Me.Panel1.Controls.Add(Me.key_box)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.company_name)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.resource_limit)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.edition)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.LinkLabel1)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(386, 274)
        Me.Panel1.TabIndex = 5
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(130, 107)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(12, 13)
        Me.Label13.TabIndex = 90
        Me.Label13.Text = "/"
        '
        'current_count
        '
        Me.current_count.AutoSize = True
        Me.current_count.Location = New System.Drawing.Point(106, 107)
        Me.current_count.Name = "current_count"
        Me.current_count.Size = New System.Drawing.Size(13, 13)
        Me.current_count.TabIndex = 89
        Me.current_count.Text = "0"
        Me.current_count.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'license_count
        '
        Me.license_count.Location = New System.Drawing.Point(109, 208)
        Me.license_count.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.license_count.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.license_count.Name = "license_count"
        Me.license_count.Size = New System.Drawing.Size(100, 20)
        Me.license_count.TabIndex = 88
        Me.license_count.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'email_address
        '
        Me.email_address.Location = New System.Drawing.Point(109, 181)
        Me.email_address.Name = "email_address"
        Me.email_address.Size = New System.Drawing.Size(262, 20)
        Me.email_address.TabIndex = 87
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(13, 184)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(35, 13)
        Me.Label11.TabIndex = 86
        Me.Label11.Text = "Email:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(13, 59)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(49, 13)
        Me.Label10.TabIndex = 85
        Me.Label10.Text = "Website:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(13, 37)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(45, 13)
        Me.Label9.TabIndex = 84
        Me.Label9.Text = "Version:"
        '
        'activate_button
        '
        Me.activate_button.BackColor = System.Drawing.SystemColors.Control
        Me.activate_button.Location = New System.Drawing.Point(296, 231)
        Me.activate_button.Name = "activate_button"
        Me.activate_button.Size = New System.Drawing.Size(75, 23)
        Me.activate_button.TabIndex = 8
        Me.activate_button.Text = "Activate"
        Me.activate_button.UseVisualStyleBackColor = False
        '
        'key_box
        '
        Me.key_box.Location = New System.Drawing.Point(109, 233)
        Me.key_box.MaxLength = 23
        Me.key_box.Name = "key_box"
        Me.key_box.Size = New System.Drawing.Size(181, 20)
        Me.key_box.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 236)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(28, 13)
        Me.Label7.TabIndex = 77
        Me.Label7.Text = "Key:"
        '
        'company_name
        '
        Me.company_name.Location = New System.Drawing.Point(109, 154)
        Me.company_name.Name = "company_name"
        Me.company_name.Size = New System.Drawing.Size(262, 20)
        Me.company_name.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 210)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 13)
        Me.Label4.TabIndex = 74
        Me.Label4.Text = "Quantity:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 157)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(54, 13)
        Me.Label8.TabIndex = 73
        Me.Label8.Text = "Company:"
        '
        'resource_limit
        '
        Me.resource_limit.AutoSize = True
        Me.resource_limit.Location = New System.Drawing.Point(154, 107)
        Me.resource_limit.Name = "resource_limit"
        Me.resource_limit.Size = New System.Drawing.Size(13, 13)
        Me.resource_limit.TabIndex = 71
        Me.resource_limit.Text = "5"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 107)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 13)
        Me.Label5.TabIndex = 70
        Me.Label5.Text = "Agent count:"
        '
        'edition
        '
        Me.edition.AutoSize = True
        Me.edition.Location = New System.Drawing.Point(106, 83)
        Me.edition.Name = "edition"
        Me.edition.Size = New System.Drawing.Size(63, 13)
        Me.edition.TabIndex = 69
        Me.edition.Text = "Free Edition"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 68
        Me.Label3.Text = "License:"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 130)
        Me.Label2.Margin = New System.Windows.Forms.Padding(10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(361, 17)
        Me.Label2.TabIndex = 67
        Me.Label2.Text = "License"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(10, 10)
        Me.Label6.Margin = New System.Windows.Forms.Padding(10)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(361, 17)
        Me.Label6.TabIndex = 66
        Me.Label6.Text = "Details"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'close_button
        '
        Me.close_button.Location = New System.Drawing.Point(316, 285)
        Me.close_button.Name = "close_button"
        Me.close_button.Size = New System.Drawing.Size(75, 23)
        Me.close_button.TabIndex = 9
        Me.close_button.Text = "Close"
        Me.close_button.UseVisualStyleBackColor = True
        '
        'about_close
        '
        Me.about_close.Location = New System.Drawing.Point(316, 279)
        Me.about_close.Name = "about_close"
        Me.about_close.Size = New System.Drawing.Size(75, 23)
        Me.about_close.TabIndex = 6
        Me.about_close.Text = "Close"
        Me.about_close.UseVisualStyleBackColor = True
        '
        'about_activate
        '
        Me.about_activate.BackColor = System.Drawing.SystemColors.Control
        Me.about_activate.Location = New System.Drawing.Point(109, 232)
        Me.about_activate.Name = "about_activate"
        Me.about_activate.Size = New System.Drawing.Size(75, 23)
        Me.about_activate.TabIndex = 83
        Me.about_activate.Text = "Activate"
        Me.about_activate.UseVisualStyleBackColor = False
        '
        'About
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(395, 316)
        Me.Controls.Add(Me.close_button)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.license_count, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents resource_limit As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents edition As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents close_button As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents activate_button As System.Windows.Forms.Button
    Friend WithEvents key_box As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents company_name As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents quantity_box As System.Windows.Forms.TextBox
    Friend WithEvents about_close As System.Windows.Forms.Button
    Friend WithEvents about_activate As System.Windows.Forms.Button
    Friend WithEvents license_count As System.Windows.Forms.NumericUpDown
    Friend WithEvents email_address As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents current_count As System.Windows.Forms.Label
End Class
