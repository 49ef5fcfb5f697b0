<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AgentSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AgentSetup))
        Me.hostname_textbox = New System.Windows.Forms.MaskedTextBox()
        Me.agentname_textbox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.save_settings = New System.Windows.Forms.Button()
        Me.password_box = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.certLocation = New System.Windows.Forms.Label()
        Me.certHeader = New System.Windows.Forms.Label()
        Me.certPass = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.port_textbox = New System.Windows.Forms.TextBox()
        Me.ignoressl = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'hostname_textbox
        '
        Me.hostname_textbox.Location = New System.Drawing.Point(97, 34)
        Me.hostname_textbox.Name = "hostname_textbox"
        Me.hostname_textbox.Size = New System.Drawing.Size(131, 20)
        Me.hostname_textbox.TabIndex = 1
        '
        'agentname_textbox
        '
        Me.agentname_textbox.Location = New System.Drawing.Point(88, 131)
        Me.agentname_textbox.Name = "agentname_textbox"
        Me.agentname_textbox.Size = New System.Drawing.Size(140, 20)
        Me.agentname_textbox.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 37)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(81, 13)
        Me.Label3.TabIndex = 85
        Me.Label3.Text = "Server address:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 134)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(69, 13)
        Me.Label5.TabIndex = 86
        Me.Label5.Text = "Agent Name:"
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
        Me.Label6.Size = New System.Drawing.Size(608, 17)
        Me.Label6.TabIndex = 87
        Me.Label6.Text = "Connection"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'save_settings
        '
        Me.save_settings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.save_settings.BackColor = System.Drawing.SystemColors.Control
        Me.save_settings.Location = New System.Drawing.Point(481, 348)
        Me.save_settings.Name = "save_settings"
        Me.save_settings.Size = New System.Drawing.Size(75, 23)
        Me.save_settings.TabIndex = 7
        Me.save_settings.Text = "Save"
        Me.save_settings.UseVisualStyleBackColor = True
        '
        'password_box
        '
        Me.password_box.Location = New System.Drawing.Point(88, 160)
        Me.password_box.Name = "password_box"
        Me.password_box.Size = New System.Drawing.Size(140, 20)
        Me.password_box.TabIndex = 5
        Me.password_box.UseSystemPasswordChar = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(26, 163)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 91
        Me.Label2.Text = "Password:"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label13)
        Me.Panel1.Controls.Add(Me.certLocation)
        Me.Panel1.Controls.Add(Me.certHeader)
        Me.Panel1.Controls.Add(Me.certPass)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.port_textbox)
        Me.Panel1.Controls.Add(Me.ignoressl)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.password_box)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.agentname_textbox)
        Me.Panel1.Controls.Add(Me.hostname_textbox)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(632, 337)
        Me.Panel1.TabIndex = 77
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(26, 220)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(212, 13)
        Me.Label13.TabIndex = 106
        Me.Label13.Text = "Note: this is only used if this agent is a store"
        '
        'certLocation
        '
        Me.certLocation.AutoSize = True
        Me.certLocation.Location = New System.Drawing.Point(122, 271)
        Me.certLocation.Name = "certLocation"
        Me.certLocation.Size = New System.Drawing.Size(47, 13)
        Me.certLocation.TabIndex = 105
        Me.certLocation.Text = "Unkown"
        '
        'certHeader
        '
        Me.certHeader.AutoSize = True
        Me.certHeader.Location = New System.Drawing.Point(122, 245)
        Me.certHeader.Name = "certHeader"
        Me.certHeader.Size = New System.Drawing.Size(47, 13)
        Me.certHeader.TabIndex = 104
        Me.certHeader.Text = "Unkown"
        '
        'certPass
        '
        Me.certPass.Location = New System.Drawing.Point(122, 294)
        Me.certPass.Name = "certPass"
        Me.certPass.Size = New System.Drawing.Size(100, 20)
        Me.certPass.TabIndex = 6
        Me.certPass.UseSystemPasswordChar = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 297)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(106, 13)
        Me.Label10.TabIndex = 102
        Me.Label10.Text = "Certificate Password:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 271)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(101, 13)
        Me.Label9.TabIndex = 100
        Me.Label9.Text = "Certificate Location:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 245)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(95, 13)
        Me.Label8.TabIndex = 99
        Me.Label8.Text = "Certificate Header:"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(10, 193)
        Me.Label1.Margin = New System.Windows.Forms.Padding(10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(608, 17)
        Me.Label1.TabIndex = 98
        Me.Label1.Text = "Local Certificate"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'port_textbox
        '
        Me.port_textbox.Location = New System.Drawing.Point(269, 34)
        Me.port_textbox.MaxLength = 5
        Me.port_textbox.Name = "port_textbox"
        Me.port_textbox.Size = New System.Drawing.Size(63, 20)
        Me.port_textbox.TabIndex = 2
        Me.port_textbox.Text = "443"
        '
        'ignoressl
        '
        Me.ignoressl.AutoSize = True
        Me.ignoressl.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ignoressl.Location = New System.Drawing.Point(13, 68)
        Me.ignoressl.Name = "ignoressl"
        Me.ignoressl.Size = New System.Drawing.Size(162, 17)
        Me.ignoressl.TabIndex = 3
        Me.ignoressl.Text = "Ignore SSL Certificate Errors:"
        Me.ignoressl.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(234, 37)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(29, 13)
        Me.Label7.TabIndex = 95
        Me.Label7.Text = "Port:"
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(10, 101)
        Me.Label4.Margin = New System.Windows.Forms.Padding(10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(608, 17)
        Me.Label4.TabIndex = 94
        Me.Label4.Text = "Authentication"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(562, 348)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'AgentSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(641, 380)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.save_settings)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AgentSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Setup"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents hostname_textbox As System.Windows.Forms.MaskedTextBox
    Friend WithEvents agentname_textbox As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents save_settings As System.Windows.Forms.Button
    Friend WithEvents password_box As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents port_textbox As System.Windows.Forms.TextBox
    Friend WithEvents ignoressl As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents certLocation As System.Windows.Forms.Label
    Friend WithEvents certHeader As System.Windows.Forms.Label
    Friend WithEvents certPass As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
End Class
