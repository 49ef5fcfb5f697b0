<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class task_settings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(task_settings))
        Me.DeleteClientList = New System.Windows.Forms.Button()
        Me.source_list = New System.Windows.Forms.ListBox()
        Me.agent_browse = New System.Windows.Forms.Button()
        Me.schedule_list = New System.Windows.Forms.CheckedListBox()
        Me.task_name = New System.Windows.Forms.TextBox()
        Me.save = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ClientBrowse_dest = New System.Windows.Forms.Button()
        Me.destination_box = New System.Windows.Forms.Label()
        Me.rem_sched = New System.Windows.Forms.Button()
        Me.edit_sched = New System.Windows.Forms.Button()
        Me.add_sched = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.preservePaths = New System.Windows.Forms.CheckBox()
        Me.createSub = New System.Windows.Forms.CheckBox()
        Me.DelExclude = New System.Windows.Forms.Button()
        Me.EditExclude = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.AddExclude = New System.Windows.Forms.Button()
        Me.Excludes = New System.Windows.Forms.CheckedListBox()
        Me.Compression = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Skip = New System.Windows.Forms.RadioButton()
        Me.hash_but = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.store_list = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'DeleteClientList
        '
        Me.DeleteClientList.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeleteClientList.BackColor = System.Drawing.SystemColors.Control
        Me.DeleteClientList.Enabled = False
        Me.DeleteClientList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DeleteClientList.Location = New System.Drawing.Point(458, 124)
        Me.DeleteClientList.Name = "DeleteClientList"
        Me.DeleteClientList.Size = New System.Drawing.Size(75, 23)
        Me.DeleteClientList.TabIndex = 5
        Me.DeleteClientList.Text = "Remove"
        Me.DeleteClientList.UseVisualStyleBackColor = False
        '
        'source_list
        '
        Me.source_list.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.source_list.FormattingEnabled = True
        Me.source_list.Location = New System.Drawing.Point(22, 95)
        Me.source_list.Name = "source_list"
        Me.source_list.Size = New System.Drawing.Size(431, 69)
        Me.source_list.Sorted = True
        Me.source_list.TabIndex = 3
        '
        'agent_browse
        '
        Me.agent_browse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.agent_browse.BackColor = System.Drawing.SystemColors.Control
        Me.agent_browse.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.agent_browse.Location = New System.Drawing.Point(458, 95)
        Me.agent_browse.Name = "agent_browse"
        Me.agent_browse.Size = New System.Drawing.Size(75, 23)
        Me.agent_browse.TabIndex = 4
        Me.agent_browse.Text = "Add"
        Me.agent_browse.UseVisualStyleBackColor = False
        '
        'schedule_list
        '
        Me.schedule_list.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.schedule_list.CheckOnClick = True
        Me.schedule_list.FormattingEnabled = True
        Me.schedule_list.Location = New System.Drawing.Point(22, 326)
        Me.schedule_list.Name = "schedule_list"
        Me.schedule_list.Size = New System.Drawing.Size(431, 79)
        Me.schedule_list.Sorted = True
        Me.schedule_list.TabIndex = 33
        '
        'task_name
        '
        Me.task_name.Location = New System.Drawing.Point(21, 38)
        Me.task_name.Name = "task_name"
        Me.task_name.Size = New System.Drawing.Size(117, 20)
        Me.task_name.TabIndex = 1
        Me.task_name.Text = "new"
        '
        'save
        '
        Me.save.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.save.Location = New System.Drawing.Point(399, 567)
        Me.save.Name = "save"
        Me.save.Size = New System.Drawing.Size(75, 23)
        Me.save.TabIndex = 41
        Me.save.Text = "Save"
        Me.save.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(480, 567)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 42
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ClientBrowse_dest
        '
        Me.ClientBrowse_dest.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClientBrowse_dest.BackColor = System.Drawing.SystemColors.Control
        Me.ClientBrowse_dest.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ClientBrowse_dest.Location = New System.Drawing.Point(459, 226)
        Me.ClientBrowse_dest.Name = "ClientBrowse_dest"
        Me.ClientBrowse_dest.Size = New System.Drawing.Size(75, 23)
        Me.ClientBrowse_dest.TabIndex = 8
        Me.ClientBrowse_dest.Text = "Browse"
        Me.ClientBrowse_dest.UseVisualStyleBackColor = False
        '
        'destination_box
        '
        Me.destination_box.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.destination_box.BackColor = System.Drawing.SystemColors.Window
        Me.destination_box.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.destination_box.Location = New System.Drawing.Point(219, 226)
        Me.destination_box.Name = "destination_box"
        Me.destination_box.Size = New System.Drawing.Size(237, 18)
        Me.destination_box.TabIndex = 7
        Me.destination_box.Tag = ""
        Me.destination_box.Text = "Empty"
        '
        'rem_sched
        '
        Me.rem_sched.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rem_sched.BackColor = System.Drawing.SystemColors.Control
        Me.rem_sched.Enabled = False
        Me.rem_sched.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rem_sched.Location = New System.Drawing.Point(459, 383)
        Me.rem_sched.Name = "rem_sched"
        Me.rem_sched.Size = New System.Drawing.Size(75, 23)
        Me.rem_sched.TabIndex = 36
        Me.rem_sched.Text = "Remove"
        Me.rem_sched.UseVisualStyleBackColor = False
        '
        'edit_sched
        '
        Me.edit_sched.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.edit_sched.BackColor = System.Drawing.SystemColors.Control
        Me.edit_sched.Enabled = False
        Me.edit_sched.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.edit_sched.Location = New System.Drawing.Point(459, 355)
        Me.edit_sched.Name = "edit_sched"
        Me.edit_sched.Size = New System.Drawing.Size(75, 23)
        Me.edit_sched.TabIndex = 35
        Me.edit_sched.Text = "Edit"
        Me.edit_sched.UseVisualStyleBackColor = False
        '
        'add_sched
        '
        Me.add_sched.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.add_sched.BackColor = System.Drawing.SystemColors.Control
        Me.add_sched.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.add_sched.Location = New System.Drawing.Point(459, 326)
        Me.add_sched.Name = "add_sched"
        Me.add_sched.Size = New System.Drawing.Size(75, 23)
        Me.add_sched.TabIndex = 34
        Me.add_sched.Text = "Add"
        Me.add_sched.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(139, 41)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(22, 13)
        Me.Label5.TabIndex = 45
        Me.Label5.Text = "on:"
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(160, 37)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(134, 21)
        Me.ComboBox1.Sorted = True
        Me.ComboBox1.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.AutoScroll = True
        Me.Panel1.AutoScrollMargin = New System.Drawing.Size(0, 20)
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.preservePaths)
        Me.Panel1.Controls.Add(Me.createSub)
        Me.Panel1.Controls.Add(Me.DelExclude)
        Me.Panel1.Controls.Add(Me.EditExclude)
        Me.Panel1.Controls.Add(Me.Label10)
        Me.Panel1.Controls.Add(Me.AddExclude)
        Me.Panel1.Controls.Add(Me.Excludes)
        Me.Panel1.Controls.Add(Me.Compression)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.rem_sched)
        Me.Panel1.Controls.Add(Me.add_sched)
        Me.Panel1.Controls.Add(Me.edit_sched)
        Me.Panel1.Controls.Add(Me.schedule_list)
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.store_list)
        Me.Panel1.Controls.Add(Me.ClientBrowse_dest)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.destination_box)
        Me.Panel1.Controls.Add(Me.DeleteClientList)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.agent_browse)
        Me.Panel1.Controls.Add(Me.source_list)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.task_name)
        Me.Panel1.Controls.Add(Me.ComboBox1)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(550, 553)
        Me.Panel1.TabIndex = 1
        '
        'preservePaths
        '
        Me.preservePaths.AutoSize = True
        Me.preservePaths.Location = New System.Drawing.Point(22, 274)
        Me.preservePaths.Name = "preservePaths"
        Me.preservePaths.Size = New System.Drawing.Size(309, 17)
        Me.preservePaths.TabIndex = 88
        Me.preservePaths.Text = "Preserve source path structure (e.g \c\users\jo\documents)"
        Me.preservePaths.UseVisualStyleBackColor = True
        '
        'createSub
        '
        Me.createSub.AutoSize = True
        Me.createSub.Location = New System.Drawing.Point(22, 251)
        Me.createSub.Name = "createSub"
        Me.createSub.Size = New System.Drawing.Size(362, 17)
        Me.createSub.TabIndex = 87
        Me.createSub.Text = "Auto create sub-folder based on agent and task name (e.g \agent task)"
        Me.createSub.UseVisualStyleBackColor = True
        '
        'DelExclude
        '
        Me.DelExclude.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DelExclude.BackColor = System.Drawing.SystemColors.Control
        Me.DelExclude.Enabled = False
        Me.DelExclude.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DelExclude.Location = New System.Drawing.Point(457, 505)
        Me.DelExclude.Name = "DelExclude"
        Me.DelExclude.Size = New System.Drawing.Size(75, 23)
        Me.DelExclude.TabIndex = 85
        Me.DelExclude.Text = "Remove"
        Me.DelExclude.UseVisualStyleBackColor = False
        '
        'EditExclude
        '
        Me.EditExclude.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EditExclude.BackColor = System.Drawing.SystemColors.Control
        Me.EditExclude.Enabled = False
        Me.EditExclude.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EditExclude.Location = New System.Drawing.Point(457, 477)
        Me.EditExclude.Name = "EditExclude"
        Me.EditExclude.Size = New System.Drawing.Size(75, 23)
        Me.EditExclude.TabIndex = 84
        Me.EditExclude.Text = "Edit"
        Me.EditExclude.UseVisualStyleBackColor = False
        '
        'Label10
        '
        Me.Label10.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(17, 422)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(522, 17)
        Me.Label10.TabIndex = 86
        Me.Label10.Text = "Filter Files"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AddExclude
        '
        Me.AddExclude.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddExclude.BackColor = System.Drawing.SystemColors.Control
        Me.AddExclude.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AddExclude.Location = New System.Drawing.Point(457, 449)
        Me.AddExclude.Name = "AddExclude"
        Me.AddExclude.Size = New System.Drawing.Size(75, 23)
        Me.AddExclude.TabIndex = 83
        Me.AddExclude.Text = "Add"
        Me.AddExclude.UseVisualStyleBackColor = False
        '
        'Excludes
        '
        Me.Excludes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Excludes.CheckOnClick = True
        Me.Excludes.FormattingEnabled = True
        Me.Excludes.Location = New System.Drawing.Point(20, 449)
        Me.Excludes.Name = "Excludes"
        Me.Excludes.Size = New System.Drawing.Size(431, 79)
        Me.Excludes.Sorted = True
        Me.Excludes.TabIndex = 82
        '
        'Compression
        '
        Me.Compression.AutoSize = True
        Me.Compression.Checked = True
        Me.Compression.CheckState = System.Windows.Forms.CheckState.Checked
        Me.Compression.Location = New System.Drawing.Point(286, 175)
        Me.Compression.Name = "Compression"
        Me.Compression.Size = New System.Drawing.Size(137, 17)
        Me.Compression.TabIndex = 69
        Me.Compression.Text = "Compress network data"
        Me.Compression.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Skip)
        Me.Panel2.Controls.Add(Me.hash_but)
        Me.Panel2.Location = New System.Drawing.Point(14, 170)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(266, 26)
        Me.Panel2.TabIndex = 68
        '
        'Skip
        '
        Me.Skip.AutoSize = True
        Me.Skip.Location = New System.Drawing.Point(98, 3)
        Me.Skip.Name = "Skip"
        Me.Skip.Size = New System.Drawing.Size(164, 17)
        Me.Skip.TabIndex = 1
        Me.Skip.TabStop = True
        Me.Skip.Text = "Skip files with matching dates"
        Me.Skip.UseVisualStyleBackColor = True
        '
        'hash_but
        '
        Me.hash_but.AutoSize = True
        Me.hash_but.Location = New System.Drawing.Point(8, 3)
        Me.hash_but.Name = "hash_but"
        Me.hash_but.Size = New System.Drawing.Size(84, 17)
        Me.hash_but.TabIndex = 0
        Me.hash_but.TabStop = True
        Me.hash_but.Text = "Hash all files"
        Me.hash_but.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(18, 300)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 0, 3, 5)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(522, 17)
        Me.Label2.TabIndex = 65
        Me.Label2.Text = "Schedule"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(181, 227)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(32, 13)
        Me.Label9.TabIndex = 56
        Me.Label9.Text = "Path:"
        '
        'store_list
        '
        Me.store_list.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.store_list.FormattingEnabled = True
        Me.store_list.Location = New System.Drawing.Point(22, 224)
        Me.store_list.Name = "store_list"
        Me.store_list.Size = New System.Drawing.Size(156, 21)
        Me.store_list.Sorted = True
        Me.store_list.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(18, 200)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(522, 17)
        Me.Label7.TabIndex = 53
        Me.Label7.Text = "Destination"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(17, 70)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(522, 17)
        Me.Label6.TabIndex = 52
        Me.Label6.Text = "Sources"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(522, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Details"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'task_settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(561, 603)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.save)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "task_settings"
        Me.ShowInTaskbar = False
        Me.Text = "Task"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents save As System.Windows.Forms.Button
    Friend WithEvents task_name As System.Windows.Forms.TextBox
    Friend WithEvents schedule_list As System.Windows.Forms.CheckedListBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents agent_browse As System.Windows.Forms.Button
    Friend WithEvents DeleteClientList As System.Windows.Forms.Button
    Friend WithEvents source_list As System.Windows.Forms.ListBox
    Friend WithEvents ClientBrowse_dest As System.Windows.Forms.Button
    Friend WithEvents destination_box As System.Windows.Forms.Label
    Friend WithEvents edit_sched As System.Windows.Forms.Button
    Friend WithEvents add_sched As System.Windows.Forms.Button
    Friend WithEvents rem_sched As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents store_list As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Skip As System.Windows.Forms.RadioButton
    Friend WithEvents hash_but As System.Windows.Forms.RadioButton
    Friend WithEvents Compression As System.Windows.Forms.CheckBox
    Friend WithEvents DelExclude As System.Windows.Forms.Button
    Friend WithEvents EditExclude As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents AddExclude As System.Windows.Forms.Button
    Friend WithEvents Excludes As System.Windows.Forms.CheckedListBox
    Friend WithEvents preservePaths As System.Windows.Forms.CheckBox
    Friend WithEvents createSub As System.Windows.Forms.CheckBox
End Class
