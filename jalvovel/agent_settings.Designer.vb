<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Agent_settings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Agent_settings))
        Me.agent_name = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.save = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.network_list = New System.Windows.Forms.ListBox()
        Me.rem_network = New System.Windows.Forms.Button()
        Me.add_network = New System.Windows.Forms.Button()
        Me.edit_network = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.password = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.port_box = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.agent_hostname = New System.Windows.Forms.TextBox()
        Me.allow_remote = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'agent_name
        '
        Me.agent_name.Location = New System.Drawing.Point(90, 35)
        Me.agent_name.Name = "agent_name"
        Me.agent_name.Size = New System.Drawing.Size(151, 20)
        Me.agent_name.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Agent Name:"
        '
        'save
        '
        Me.save.Location = New System.Drawing.Point(352, 344)
        Me.save.Name = "save"
        Me.save.Size = New System.Drawing.Size(75, 23)
        Me.save.TabIndex = 10
        Me.save.Text = "Save"
        Me.save.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(433, 344)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.network_list)
        Me.Panel1.Controls.Add(Me.rem_network)
        Me.Panel1.Controls.Add(Me.add_network)
        Me.Panel1.Controls.Add(Me.edit_network)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.password)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.port_box)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.agent_hostname)
        Me.Panel1.Controls.Add(Me.allow_remote)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.agent_name)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(511, 333)
        Me.Panel1.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(290, 147)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(174, 13)
        Me.Label8.TabIndex = 106
        Me.Label8.Text = "Must be accessible by other agents"
        '
        'network_list
        '
        Me.network_list.FormattingEnabled = True
        Me.network_list.Location = New System.Drawing.Point(15, 233)
        Me.network_list.Name = "network_list"
        Me.network_list.Size = New System.Drawing.Size(387, 82)
        Me.network_list.TabIndex = 6
        '
        'rem_network
        '
        Me.rem_network.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rem_network.BackColor = System.Drawing.SystemColors.Control
        Me.rem_network.Enabled = False
        Me.rem_network.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rem_network.Location = New System.Drawing.Point(408, 292)
        Me.rem_network.Name = "rem_network"
        Me.rem_network.Size = New System.Drawing.Size(75, 23)
        Me.rem_network.TabIndex = 9
        Me.rem_network.Text = "Remove"
        Me.rem_network.UseVisualStyleBackColor = False
        '
        'add_network
        '
        Me.add_network.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.add_network.BackColor = System.Drawing.SystemColors.Control
        Me.add_network.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.add_network.Location = New System.Drawing.Point(408, 233)
        Me.add_network.Name = "add_network"
        Me.add_network.Size = New System.Drawing.Size(75, 23)
        Me.add_network.TabIndex = 7
        Me.add_network.Text = "Add"
        Me.add_network.UseVisualStyleBackColor = False
        '
        'edit_network
        '
        Me.edit_network.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.edit_network.BackColor = System.Drawing.SystemColors.Control
        Me.edit_network.Enabled = False
        Me.edit_network.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.edit_network.Location = New System.Drawing.Point(408, 263)
        Me.edit_network.Name = "edit_network"
        Me.edit_network.Size = New System.Drawing.Size(75, 23)
        Me.edit_network.TabIndex = 8
        Me.edit_network.Text = "Edit"
        Me.edit_network.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(10, 203)
        Me.Label7.Margin = New System.Windows.Forms.Padding(10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(483, 17)
        Me.Label7.TabIndex = 100
        Me.Label7.Text = "Network Storage"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 94)
        Me.Label4.Margin = New System.Windows.Forms.Padding(10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(483, 17)
        Me.Label4.TabIndex = 99
        Me.Label4.Text = "Destination"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 10)
        Me.Label2.Margin = New System.Windows.Forms.Padding(10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(483, 17)
        Me.Label2.TabIndex = 98
        Me.Label2.Text = "General"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'password
        '
        Me.password.Location = New System.Drawing.Point(90, 61)
        Me.password.Name = "password"
        Me.password.Size = New System.Drawing.Size(151, 20)
        Me.password.TabIndex = 2
        Me.password.UseSystemPasswordChar = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(114, 173)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(26, 13)
        Me.Label5.TabIndex = 56
        Me.Label5.Text = "Port"
        '
        'port_box
        '
        Me.port_box.Enabled = False
        Me.port_box.Location = New System.Drawing.Point(146, 170)
        Me.port_box.Name = "port_box"
        Me.port_box.Size = New System.Drawing.Size(58, 20)
        Me.port_box.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(17, 147)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(123, 13)
        Me.Label6.TabIndex = 53
        Me.Label6.Text = "IP or hostname of agent:"
        '
        'agent_hostname
        '
        Me.agent_hostname.Location = New System.Drawing.Point(146, 144)
        Me.agent_hostname.Name = "agent_hostname"
        Me.agent_hostname.Size = New System.Drawing.Size(138, 20)
        Me.agent_hostname.TabIndex = 4
        '
        'allow_remote
        '
        Me.allow_remote.AutoSize = True
        Me.allow_remote.Location = New System.Drawing.Point(15, 121)
        Me.allow_remote.Name = "allow_remote"
        Me.allow_remote.Size = New System.Drawing.Size(166, 17)
        Me.allow_remote.TabIndex = 3
        Me.allow_remote.Text = "Enable as backup destination"
        Me.allow_remote.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 48
        Me.Label3.Text = "Password:"
        '
        'Agent_settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 377)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.save)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Agent_settings"
        Me.ShowInTaskbar = False
        Me.Text = "Agent"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents agent_name As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents save As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents agent_hostname As System.Windows.Forms.TextBox
    Friend WithEvents allow_remote As System.Windows.Forms.CheckBox
    Friend WithEvents port_box As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents password As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rem_network As System.Windows.Forms.Button
    Friend WithEvents add_network As System.Windows.Forms.Button
    Friend WithEvents edit_network As System.Windows.Forms.Button
    Friend WithEvents network_list As System.Windows.Forms.ListBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
End Class
