<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frontend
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frontend))
        Dim ViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Online", System.Windows.Forms.HorizontalAlignment.Left)
        Dim ViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Offline", System.Windows.Forms.HorizontalAlignment.Left)
        Me.StatusPage = New System.Windows.Forms.TabControl()
        Me.new_agents = New System.Windows.Forms.TabPage()
        Me.agent_strip = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.edit_agent_bar = New System.Windows.Forms.ToolStripButton()
        Me.Remove_agent = New System.Windows.Forms.ToolStripButton()
        Me.agent_listview = New System.Windows.Forms.ListView()
        Me.agentname_column = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.online_column = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.type_column = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.space = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.agent_right_click = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveClientToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.new_tasks = New System.Windows.Forms.TabPage()
        Me.Task_strip = New System.Windows.Forms.ToolStrip()
        Me.Add_Task_button = New System.Windows.Forms.ToolStripButton()
        Me.Edit_Task_Button = New System.Windows.Forms.ToolStripButton()
        Me.Remove_Task_Button = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.Run_Task_Button = New System.Windows.Forms.ToolStripButton()
        Me.Stop_Task_Button = New System.Windows.Forms.ToolStripButton()
        Me.Details = New System.Windows.Forms.ListView()
        Me.taskname = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.failcount = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.list_status = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.next_run = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.network = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.checked = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.total = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.elapsed_time_col = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.task_right_click = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.RunToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StopToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.logpage = New System.Windows.Forms.TabPage()
        Me.ToolStrip4 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.AgentSettings_Toolbar = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButton5 = New System.Windows.Forms.ToolStripButton()
        Me.loglist = New System.Windows.Forms.ListBox()
        Me.ServerPoll = New System.ComponentModel.BackgroundWorker()
        Me.monitor = New System.Windows.Forms.Timer(Me.components)
        Me.LastRunUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.IncomingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.StatusPage.SuspendLayout()
        Me.new_agents.SuspendLayout()
        Me.agent_strip.SuspendLayout()
        Me.agent_right_click.SuspendLayout()
        Me.new_tasks.SuspendLayout()
        Me.Task_strip.SuspendLayout()
        Me.task_right_click.SuspendLayout()
        Me.logpage.SuspendLayout()
        Me.ToolStrip4.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusPage
        '
        Me.StatusPage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusPage.Controls.Add(Me.new_agents)
        Me.StatusPage.Controls.Add(Me.new_tasks)
        Me.StatusPage.Controls.Add(Me.logpage)
        Me.StatusPage.ItemSize = New System.Drawing.Size(143, 18)
        Me.StatusPage.Location = New System.Drawing.Point(0, 0)
        Me.StatusPage.Name = "StatusPage"
        Me.StatusPage.SelectedIndex = 0
        Me.StatusPage.Size = New System.Drawing.Size(820, 573)
        Me.StatusPage.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.StatusPage.TabIndex = 9
        '
        'new_agents
        '
        Me.new_agents.BackColor = System.Drawing.SystemColors.Control
        Me.new_agents.Controls.Add(Me.agent_strip)
        Me.new_agents.Controls.Add(Me.agent_listview)
        Me.new_agents.Location = New System.Drawing.Point(4, 22)
        Me.new_agents.Name = "new_agents"
        Me.new_agents.Size = New System.Drawing.Size(812, 547)
        Me.new_agents.TabIndex = 6
        Me.new_agents.Text = "Agents"
        '
        'agent_strip
        '
        Me.agent_strip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1, Me.edit_agent_bar, Me.Remove_agent})
        Me.agent_strip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.agent_strip.Location = New System.Drawing.Point(0, 0)
        Me.agent_strip.Name = "agent_strip"
        Me.agent_strip.Size = New System.Drawing.Size(812, 25)
        Me.agent_strip.TabIndex = 1
        Me.agent_strip.Text = "ToolStrip1"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(33, 22)
        Me.ToolStripButton1.Text = "Add"
        '
        'edit_agent_bar
        '
        Me.edit_agent_bar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.edit_agent_bar.Enabled = False
        Me.edit_agent_bar.Image = CType(resources.GetObject("edit_agent_bar.Image"), System.Drawing.Image)
        Me.edit_agent_bar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.edit_agent_bar.Name = "edit_agent_bar"
        Me.edit_agent_bar.Size = New System.Drawing.Size(31, 22)
        Me.edit_agent_bar.Text = "Edit"
        '
        'Remove_agent
        '
        Me.Remove_agent.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Remove_agent.Enabled = False
        Me.Remove_agent.Image = CType(resources.GetObject("Remove_agent.Image"), System.Drawing.Image)
        Me.Remove_agent.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Remove_agent.Name = "Remove_agent"
        Me.Remove_agent.Size = New System.Drawing.Size(54, 22)
        Me.Remove_agent.Text = "Remove"
        '
        'agent_listview
        '
        Me.agent_listview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.agent_listview.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.agent_listview.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.agentname_column, Me.online_column, Me.type_column, Me.space})
        Me.agent_listview.ContextMenuStrip = Me.agent_right_click
        Me.agent_listview.FullRowSelect = True
        ViewGroup1.Header = "Online"
        ViewGroup1.Name = "online_group"
        ViewGroup2.Header = "Offline"
        ViewGroup2.Name = "offline_group"
        Me.agent_listview.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ViewGroup1, ViewGroup2})
        Me.agent_listview.Location = New System.Drawing.Point(0, 28)
        Me.agent_listview.MultiSelect = False
        Me.agent_listview.Name = "agent_listview"
        Me.agent_listview.ShowGroups = False
        Me.agent_listview.Size = New System.Drawing.Size(812, 519)
        Me.agent_listview.TabIndex = 0
        Me.agent_listview.UseCompatibleStateImageBehavior = False
        Me.agent_listview.View = System.Windows.Forms.View.Details
        '
        'agentname_column
        '
        Me.agentname_column.Text = "Name"
        Me.agentname_column.Width = 197
        '
        'online_column
        '
        Me.online_column.Text = "Status"
        Me.online_column.Width = 92
        '
        'type_column
        '
        Me.type_column.Text = "Type"
        Me.type_column.Width = 211
        '
        'space
        '
        Me.space.Text = "Free Space"
        Me.space.Width = 274
        '
        'agent_right_click
        '
        Me.agent_right_click.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditClientToolStripMenuItem, Me.RemoveClientToolStripMenuItem})
        Me.agent_right_click.Name = "agent_right_click"
        Me.agent_right_click.Size = New System.Drawing.Size(118, 48)
        '
        'EditClientToolStripMenuItem
        '
        Me.EditClientToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EditClientToolStripMenuItem.Name = "EditClientToolStripMenuItem"
        Me.EditClientToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.EditClientToolStripMenuItem.Text = "Edit"
        '
        'RemoveClientToolStripMenuItem
        '
        Me.RemoveClientToolStripMenuItem.Name = "RemoveClientToolStripMenuItem"
        Me.RemoveClientToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.RemoveClientToolStripMenuItem.Text = "Remove"
        '
        'new_tasks
        '
        Me.new_tasks.BackColor = System.Drawing.SystemColors.Control
        Me.new_tasks.Controls.Add(Me.Task_strip)
        Me.new_tasks.Controls.Add(Me.Details)
        Me.new_tasks.Location = New System.Drawing.Point(4, 22)
        Me.new_tasks.Name = "new_tasks"
        Me.new_tasks.Size = New System.Drawing.Size(812, 547)
        Me.new_tasks.TabIndex = 5
        Me.new_tasks.Text = "Tasks"
        '
        'Task_strip
        '
        Me.Task_strip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Add_Task_button, Me.Edit_Task_Button, Me.Remove_Task_Button, Me.ToolStripSeparator2, Me.Run_Task_Button, Me.Stop_Task_Button})
        Me.Task_strip.Location = New System.Drawing.Point(0, 0)
        Me.Task_strip.Name = "Task_strip"
        Me.Task_strip.Size = New System.Drawing.Size(812, 25)
        Me.Task_strip.TabIndex = 1
        Me.Task_strip.Text = "ToolStrip2"
        '
        'Add_Task_button
        '
        Me.Add_Task_button.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Add_Task_button.Image = CType(resources.GetObject("Add_Task_button.Image"), System.Drawing.Image)
        Me.Add_Task_button.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Add_Task_button.Name = "Add_Task_button"
        Me.Add_Task_button.Size = New System.Drawing.Size(33, 22)
        Me.Add_Task_button.Text = "Add"
        '
        'Edit_Task_Button
        '
        Me.Edit_Task_Button.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Edit_Task_Button.Enabled = False
        Me.Edit_Task_Button.Image = CType(resources.GetObject("Edit_Task_Button.Image"), System.Drawing.Image)
        Me.Edit_Task_Button.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Edit_Task_Button.Name = "Edit_Task_Button"
        Me.Edit_Task_Button.Size = New System.Drawing.Size(31, 22)
        Me.Edit_Task_Button.Text = "Edit"
        '
        'Remove_Task_Button
        '
        Me.Remove_Task_Button.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Remove_Task_Button.Enabled = False
        Me.Remove_Task_Button.Image = CType(resources.GetObject("Remove_Task_Button.Image"), System.Drawing.Image)
        Me.Remove_Task_Button.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Remove_Task_Button.Name = "Remove_Task_Button"
        Me.Remove_Task_Button.Size = New System.Drawing.Size(54, 22)
        Me.Remove_Task_Button.Text = "Remove"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'Run_Task_Button
        '
        Me.Run_Task_Button.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Run_Task_Button.Enabled = False
        Me.Run_Task_Button.Image = CType(resources.GetObject("Run_Task_Button.Image"), System.Drawing.Image)
        Me.Run_Task_Button.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Run_Task_Button.Name = "Run_Task_Button"
        Me.Run_Task_Button.Size = New System.Drawing.Size(35, 22)
        Me.Run_Task_Button.Text = "Start"
        '
        'Stop_Task_Button
        '
        Me.Stop_Task_Button.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Stop_Task_Button.Enabled = False
        Me.Stop_Task_Button.Image = CType(resources.GetObject("Stop_Task_Button.Image"), System.Drawing.Image)
        Me.Stop_Task_Button.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Stop_Task_Button.Name = "Stop_Task_Button"
        Me.Stop_Task_Button.Size = New System.Drawing.Size(35, 22)
        Me.Stop_Task_Button.Text = "Stop"
        '
        'Details
        '
        Me.Details.AllowColumnReorder = True
        Me.Details.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Details.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Details.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.taskname, Me.failcount, Me.list_status, Me.next_run, Me.network, Me.checked, Me.total, Me.elapsed_time_col})
        Me.Details.ContextMenuStrip = Me.task_right_click
        Me.Details.FullRowSelect = True
        Me.Details.Location = New System.Drawing.Point(0, 28)
        Me.Details.MultiSelect = False
        Me.Details.Name = "Details"
        Me.Details.ShowItemToolTips = True
        Me.Details.Size = New System.Drawing.Size(809, 523)
        Me.Details.TabIndex = 0
        Me.Details.UseCompatibleStateImageBehavior = False
        Me.Details.View = System.Windows.Forms.View.Details
        '
        'taskname
        '
        Me.taskname.Text = "Task"
        Me.taskname.Width = 183
        '
        'failcount
        '
        Me.failcount.Text = "Oldest Data"
        Me.failcount.Width = 120
        '
        'list_status
        '
        Me.list_status.Text = "Status"
        Me.list_status.Width = 95
        '
        'next_run
        '
        Me.next_run.Text = "Next Run"
        Me.next_run.Width = 91
        '
        'network
        '
        Me.network.Text = "Network"
        '
        'checked
        '
        Me.checked.Text = "Checked"
        Me.checked.Width = 67
        '
        'total
        '
        Me.total.Text = "Total"
        Me.total.Width = 65
        '
        'elapsed_time_col
        '
        Me.elapsed_time_col.Text = "Elapsed"
        Me.elapsed_time_col.Width = 75
        '
        'task_right_click
        '
        Me.task_right_click.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestToolStripMenuItem, Me.RemoveToolStripMenuItem, Me.ToolStripSeparator1, Me.RunToolStripMenuItem, Me.StopToolStripMenuItem})
        Me.task_right_click.Name = "task_right_click"
        Me.task_right_click.Size = New System.Drawing.Size(118, 98)
        Me.task_right_click.Text = "Hello"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.TestToolStripMenuItem.Text = "Edit"
        '
        'RemoveToolStripMenuItem
        '
        Me.RemoveToolStripMenuItem.Name = "RemoveToolStripMenuItem"
        Me.RemoveToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.RemoveToolStripMenuItem.Text = "Remove"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(114, 6)
        '
        'RunToolStripMenuItem
        '
        Me.RunToolStripMenuItem.Name = "RunToolStripMenuItem"
        Me.RunToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.RunToolStripMenuItem.Text = "Start"
        '
        'StopToolStripMenuItem
        '
        Me.StopToolStripMenuItem.Name = "StopToolStripMenuItem"
        Me.StopToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me.StopToolStripMenuItem.Text = "Stop"
        '
        'logpage
        '
        Me.logpage.BackColor = System.Drawing.SystemColors.Control
        Me.logpage.Controls.Add(Me.ToolStrip4)
        Me.logpage.Controls.Add(Me.loglist)
        Me.logpage.Location = New System.Drawing.Point(4, 22)
        Me.logpage.Name = "logpage"
        Me.logpage.Size = New System.Drawing.Size(812, 547)
        Me.logpage.TabIndex = 3
        Me.logpage.Text = "Configuration / Log"
        '
        'ToolStrip4
        '
        Me.ToolStrip4.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton3, Me.AgentSettings_Toolbar, Me.ToolStripButton5})
        Me.ToolStrip4.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip4.Name = "ToolStrip4"
        Me.ToolStrip4.Size = New System.Drawing.Size(812, 25)
        Me.ToolStrip4.TabIndex = 1
        Me.ToolStrip4.Text = "ToolStrip4"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton3.Image = CType(resources.GetObject("ToolStripButton3.Image"), System.Drawing.Image)
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(63, 22)
        Me.ToolStripButton3.Text = "Reporting"
        '
        'AgentSettings_Toolbar
        '
        Me.AgentSettings_Toolbar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.AgentSettings_Toolbar.Image = CType(resources.GetObject("AgentSettings_Toolbar.Image"), System.Drawing.Image)
        Me.AgentSettings_Toolbar.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AgentSettings_Toolbar.Name = "AgentSettings_Toolbar"
        Me.AgentSettings_Toolbar.Size = New System.Drawing.Size(53, 22)
        Me.AgentSettings_Toolbar.Text = "Settings"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButton5.Image = CType(resources.GetObject("ToolStripButton5.Image"), System.Drawing.Image)
        Me.ToolStripButton5.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton5.Name = "ToolStripButton5"
        Me.ToolStripButton5.Size = New System.Drawing.Size(44, 22)
        Me.ToolStripButton5.Text = "About"
        '
        'loglist
        '
        Me.loglist.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.loglist.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.loglist.FormattingEnabled = True
        Me.loglist.Location = New System.Drawing.Point(0, 26)
        Me.loglist.Name = "loglist"
        Me.loglist.Size = New System.Drawing.Size(812, 520)
        Me.loglist.TabIndex = 0
        '
        'ServerPoll
        '
        Me.ServerPoll.WorkerReportsProgress = True
        '
        'monitor
        '
        Me.monitor.Interval = 1000
        '
        'LastRunUpdate
        '
        Me.LastRunUpdate.Interval = 60000
        '
        'IncomingTimer
        '
        Me.IncomingTimer.Interval = 10
        '
        'frontend
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(820, 574)
        Me.Controls.Add(Me.StatusPage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frontend"
        Me.Text = "Jalvovel.NET - Free Edition"
        Me.StatusPage.ResumeLayout(False)
        Me.new_agents.ResumeLayout(False)
        Me.new_agents.PerformLayout()
        Me.agent_strip.ResumeLayout(False)
        Me.agent_strip.PerformLayout()
        Me.agent_right_click.ResumeLayout(False)
        Me.new_tasks.ResumeLayout(False)
        Me.new_tasks.PerformLayout()
        Me.Task_strip.ResumeLayout(False)
        Me.Task_strip.PerformLayout()
        Me.task_right_click.ResumeLayout(False)
        Me.logpage.ResumeLayout(False)
        Me.logpage.PerformLayout()
        Me.ToolStrip4.ResumeLayout(False)
        Me.ToolStrip4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents StatusPage As System.Windows.Forms.TabControl
    Friend WithEvents logpage As System.Windows.Forms.TabPage
    Friend WithEvents task_right_click As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RunToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StopToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ServerPoll As System.ComponentModel.BackgroundWorker
    Friend WithEvents monitor As System.Windows.Forms.Timer
    Friend WithEvents agent_right_click As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EditClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveClientToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents new_tasks As System.Windows.Forms.TabPage
    Friend WithEvents Details As System.Windows.Forms.ListView
    Friend WithEvents taskname As System.Windows.Forms.ColumnHeader
    Friend WithEvents list_status As System.Windows.Forms.ColumnHeader
    Friend WithEvents next_run As System.Windows.Forms.ColumnHeader
    Friend WithEvents failcount As System.Windows.Forms.ColumnHeader
    Friend WithEvents new_agents As System.Windows.Forms.TabPage
    Friend WithEvents agent_listview As System.Windows.Forms.ListView
    Friend WithEvents agentname_column As System.Windows.Forms.ColumnHeader
    Friend WithEvents online_column As System.Windows.Forms.ColumnHeader
    Friend WithEvents agent_strip As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents Task_strip As System.Windows.Forms.ToolStrip
    Friend WithEvents Add_Task_button As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip4 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton5 As System.Windows.Forms.ToolStripButton
    Friend WithEvents Remove_agent As System.Windows.Forms.ToolStripButton
    Friend WithEvents Remove_Task_Button As System.Windows.Forms.ToolStripButton
    Friend WithEvents Edit_Task_Button As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Run_Task_Button As System.Windows.Forms.ToolStripButton
    Friend WithEvents Stop_Task_Button As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents network As System.Windows.Forms.ColumnHeader
    Friend WithEvents total As System.Windows.Forms.ColumnHeader
    Friend WithEvents elapsed_time_col As System.Windows.Forms.ColumnHeader
    Friend WithEvents edit_agent_bar As System.Windows.Forms.ToolStripButton
    Friend WithEvents LastRunUpdate As System.Windows.Forms.Timer
    Friend WithEvents type_column As System.Windows.Forms.ColumnHeader
    Friend WithEvents space As System.Windows.Forms.ColumnHeader
    Friend WithEvents IncomingTimer As System.Windows.Forms.Timer
    Friend WithEvents loglist As System.Windows.Forms.ListBox
    Friend WithEvents AgentSettings_Toolbar As System.Windows.Forms.ToolStripButton
    Friend WithEvents checked As System.Windows.Forms.ColumnHeader

End Class
