' Runs the server-side main window. On load it checks first-run setup and a per-user
' single-instance lock, applies the stored licence, and fills an agent list and a task list from
' the registry. It then reacts to "|"-separated text messages from the service. Commands leave
' through send on "jalvovelserver", and replies arrive on "jalvovelfrontend", where HandleResponse
' posts them to the UI thread for ParseServerResponse to dispatch. Task rows are keyed by a Tag of
' "agent|task" and agent rows by agent name, and FindListView, UpdateListView and UpdateLastRun
' all depend on those keys. A timer refreshes the last-run and drive columns, and the loading flag
' stops layout changes from being saved until the form is shown.
Imports System.Threading
Imports TheCodeKing.Net.Messaging
Imports elvono

Public Class frontend
    ''' <summary>
    ''' Named semaphore kept for the life of the form. Only its existence matters: it is created
    ''' with a count of 0 and never waited on, so a later launch only needs to find it by name.
    ''' </summary>
    Dim SingleInstanceSemaphore As Semaphore = Nothing
    Const MAX_SESSION_INSTANCES As Integer = 1
    ''' <summary>
    ''' Name fragment that main_Load puts after the Global scope prefix and before the user name.
    ''' This allows one instance per user across all sessions on the machine.
    ''' </summary>
    Const SEMAPHORE_NAME As String = "{fd3aff15-f51c-4409-b769-0f5977b2c691}"

    Dim debuglog As New DebugMessage
    Public computername As String
    Public serveraddress As String
    Public password As String = "password"

    Public IncomingQueue As New Queue(Of String)
    Public ActiveQueue As Boolean = False


    Public exiting As Boolean = False
    Public app_path As String = AppDomain.CurrentDomain.BaseDirectory


    ''' <summary>
    ''' Header that currently shows a "&gt; " or "&lt; " sort marker. Both list views share this one
    ''' field, so a click in either list removes the marker from whichever column held it before.
    ''' </summary>
    Dim m_SortingColumn As ColumnHeader
    Dim exit_to_other As Boolean = False


    Friend agentcount As Integer = 5

    ''' <summary>
    ''' Stays True until frontend_Shown. While it is True, the size and column-width handlers skip
    ''' writing to the registry, so the layout that main_Load restores is not saved straight back.
    ''' </summary>
    Dim loading As Boolean = True


    ''' <summary>
    ''' Sending side of the message bus, created when the form is built. Only send uses it.
    ''' </summary>
    Private broadcast As IXDBroadcast = XDBroadcast.CreateBroadcast(XDTransportMode.Compatibility)

    ''' <summary>
    ''' Set in main_Load when settings\server is "1". updatelog uses it to choose between this
    ''' form's log list and the AgentStatus log list.
    ''' </summary>
    Private IamServer As Boolean = False


    ''' <summary>
    ''' Captured during form construction. HandleResponse posts incoming messages through it so that
    ''' ParseServerResponse touches controls on the thread that owns this form.
    ''' </summary>
    Public mySync As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

    ''' <summary>
    ''' The first branch handles a machine with no settings subkey, which is a first run. The second
    ''' handles normal starts. Both can close the form before it is ever shown.
    ''' </summary>
    Private Sub main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'verify previous installation
        If RegistryBits.Reg_CheckSubkey("settings") = False Then
            ' Without settings, the code looks for the runtime redistributable's "Installed"
            ' registry value. On a 64-bit OS the value is read under the Wow6432Node view. A value
            ' above zero counts as installed.
            Dim is64Bit As Boolean = Environment.Is64BitOperatingSystem
            Dim runcheck As Boolean = False
            If is64Bit Then
                If RegistryBits.Reg_ReadValueUniversal("SOFTWARE\Wow6432Node\Microsoft\VisualStudio\10.0\VC\VCRedist\x64", "Installed") > 0 Then runcheck = True
            Else
                If RegistryBits.Reg_ReadValueUniversal("SOFTWARE\Microsoft\VisualStudio\10.0\VC\VCRedist\x86", "Installed") > 0 Then runcheck = True
            End If
            ' Both branches end by showing the Initial_Setup dialog and then closing this form, so
            ' a first run never reaches the main window.
            If runcheck = True Then
                Initial_Setup.ShowDialog()
                Me.Close()
            Else
                Dim vcredist As String = "vcredist_x86.exe"
                If is64Bit = True Then vcredist = "vcredist_x64.exe"
                ' The redistributable installer is expected in the application folder. "/passive"
                ' runs it with progress but no prompts, and WaitForExit blocks the UI thread until
                ' it finishes, so setup only starts once the install is done.
                Dim startInfo As New ProcessStartInfo(app_path & vcredist)
                startInfo.Arguments = "/passive"
                Dim p As New Process
                p.StartInfo = startInfo
                p.Start()
                p.WaitForExit()
                Initial_Setup.ShowDialog()
                Me.Close()
            End If

        Else
            'single instance
            Dim SCOPE As String = "Global"
            ' Example: for user name U the full name is "Global\" followed by SEMAPHORE_NAME and
            ' then U. This ties the lock to the user, while the Global prefix makes it visible to
            ' every session.
            Dim SEMAPHORE_NAME_COMPLETE As String = String.Format("{0}\{1}{2}", SCOPE, SEMAPHORE_NAME, Environment.UserName)
            Dim rv As Boolean = True
            Dim rs As DialogResult = DialogResult.No
            ' OpenExisting throws when no semaphore of that name exists. So rv = False means this
            ' process is the first instance, and rv = True means another process already created
            ' the semaphore.
            Try
                ' Attempt to open the named semaphore.
                SingleInstanceSemaphore = Semaphore.OpenExisting(SEMAPHORE_NAME_COMPLETE)

            Catch ex As Exception
                rv = False
            End Try
            If rv = False Then
                ' Created with initial count 0 and maximum MAX_SESSION_INSTANCES. Later launches
                ' only need to open it, and it remains until this process releases it by exiting.
                SingleInstanceSemaphore = New Semaphore(0, MAX_SESSION_INSTANCES, SEMAPHORE_NAME_COMPLETE)
            End If

            ' A second launch shows a message and closes without registering a listener or reading
            ' any settings.
            If rv = True Then
                MsgBox("Another instance of the Jalvovel Frontend is already running")
                Me.Close()
            Else
                ' end single instance
                Dim broadcastlistener As IXDListener = XDListener.CreateListener(XDTransportMode.Compatibility)
                ' Replies arrive on "jalvovelfrontend". send writes to "jalvovelserver".
                broadcastlistener.RegisterChannel("jalvovelfrontend")
                ' Messages are handled only once this handler is attached. DrawAll sends "ready|"
                ' later in the load, after the listener exists.
                AddHandler broadcastlistener.MessageReceived, AddressOf Me.HandleResponse


                ' Only a machine configured as server continues into this window. Any other
                ' machine is sent to AgentStatus in the Else branch.
                If RegistryBits.Reg_ReadValue("settings", "server") = "1" Then
                    IamServer = True

                    Dim github_key As String = RegistryBits.Reg_ReadValue("settings", "key")
                    ' The string "FALSE" is what the registry reads produce for a missing value
                    ' throughout this form. No stored key means the free edition: blank licence
                    ' fields, a resource limit of 2 and a title that says so.
                    If github_key = "FALSE" Then
                        About.company_name.Text = ""
                        About.email_address.Text = ""
                        About.license_count.Value = 2
                        About.key_box.Text = ""
                        About.edition.Text = "Free Edition"
                        About.resource_limit.Text = "2"
                        Text = "Jalvovel.NET - Free Edition"
                    Else
                        Dim github_company As String = RegistryBits.Reg_ReadValue("settings", "company")
                        Dim github_email As String = RegistryBits.Reg_ReadValue("settings", "email")
                        Dim github_agents As String = RegistryBits.Reg_ReadValue("settings", "quantity")
                        ' If any of the three licence values is missing, the method returns here.
                        ' That happens before DrawAll, before the timer starts and before window
                        ' layout is restored.
                        If github_company = "FALSE" Or github_email = "FALSE" Or github_agents = "FALSE" Then Exit Sub

                        ' The key is checked against company, email and quantity joined with no
                        ' separator. For example, company "C", email "e" and quantity "5" are
                        ' validated as the single string "Ce5".
                        If About.ValidateKey(github_company & github_email & github_agents, github_key) Then
                            About.company_name.Text = github_company
                            About.email_address.Text = github_email
                            ' The quantity is stored as text. Integer.Parse throws here if it is
                            ' not a whole number.
                            About.license_count.Value = Integer.Parse(github_agents)
                            About.key_box.Text = github_key
                            About.edition.Text = "Licensed"
                            About.resource_limit.Text = github_agents
                            Text = "Jalvovel.NET - Licensed to " & github_company & " - " & github_email
                        Else
                            ' A failed check resets everything to the free edition and deletes all
                            ' four licence values. The next start therefore takes the "FALSE" key
                            ' branch without showing this message again.
                            MsgBox("stored license invalid, clearing")
                            About.company_name.Text = ""
                            About.email_address.Text = ""
                            About.license_count.Value = 2
                            About.key_box.Text = ""
                            About.edition.Text = "Free Edition"
                            About.resource_limit.Text = "2"
                            Text = "Jalvovel.NET - Free Edition"
                            RegistryBits.Reg_DelValue("settings", "key")
                            RegistryBits.Reg_DelValue("settings", "company")
                            RegistryBits.Reg_DelValue("settings", "email")
                            RegistryBits.Reg_DelValue("settings", "quantity")
                        End If
                    End If
                Else
                    ' Non-server machines open the AgentStatus window instead. Exit Sub skips all
                    ' list loading below.
                    AgentStatus.Show()
                    Me.Close()
                    Exit Sub
                End If

                ' tag is Nothing, so the label reads "Version " plus the four-part assembly
                ' version, followed by one trailing space.
                Dim tag As String = Nothing
                Dim versionstring As String
                versionstring = My.Application.Info.Version.ToString()
                About.Label1.Text = "Version " & versionstring & " " & tag


                ' DrawAll fills both lists and finishes by sending "ready|". Status messages that
                ' arrive afterwards therefore find rows to update.
                DrawAll()

                ' Started only after DrawAll, because every tick splits the Tag of each task row.
                LastRunUpdate.Start()

                Dim window_size As String = RegistryBits.Reg_ReadValue("settings", "size")
                debuglog.Send("frontend", "stored size = " & window_size)
                ' A stored "2" means maximised, which Main_SizeChanged writes. Any other value,
                ' including a missing "FALSE", gives a normal window.
                If window_size = "2" Then
                    WindowState = FormWindowState.Maximized
                Else
                    WindowState = FormWindowState.Normal
                End If

                Dim tab As String = RegistryBits.Reg_ReadValue("settings", "tab")
                ' Only tab indexes 1 and 2 are restored. A stored "0" or a missing value leaves
                ' the tab selected in the designer.
                If tab = "1" Then
                    StatusPage.SelectedIndex = 1
                ElseIf tab = "2" Then
                    StatusPage.SelectedIndex = 2
                End If


                ' Widths are stored as "?"-separated integers in column order; for example
                ' "120?80?200" sets columns 0, 1 and 2. A non-numeric entry, or more entries than
                ' columns, throws. The catch logs it and stops, keeping the widths already
                ' applied.
                Dim columns As String = RegistryBits.Reg_ReadValue("settings", "columns1")
                If columns <> "FALSE" Then
                    Dim cindex As Integer = 0
                    For Each column As String In Split(columns, "?")
                        Try
                            agent_listview.Columns(cindex).Width = Integer.Parse(column)
                            cindex += 1
                        Catch ex As Exception
                            debuglog.Send("frontend", "column1 assignment error: " & ex.Message)
                            Exit For
                        End Try

                    Next
                End If

                ' Same format and failure handling for the task list, stored under columns2.
                columns = RegistryBits.Reg_ReadValue("settings", "columns2")
                If columns <> "FALSE" Then
                    Dim cindex As Integer = 0
                    For Each column As String In Split(columns, "?")
                        Try
                            Details.Columns(cindex).Width = Integer.Parse(column)
                            cindex += 1
                        Catch ex As Exception
                            debuglog.Send("frontend", "column2 assignment error: " & ex.Message)
                            Exit For
                        End Try

                    Next
                End If

                loading = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds every registry-backed list from empty: agent and task rows, the agent and store
    ''' selectors, the schedule, filter and network lists on the settings dialogs, and the log. The
    ''' agents and the tasks of each agent are read in registry subkey order, and each task row is
    ''' filled through CalculateNextRuntime as soon as it is added.
    ''' </summary>
    Private Sub DrawAll()

        Details.Items.Clear()
        agent_listview.Items.Clear()
        task_settings.ComboBox1.Items.Clear()
        task_settings.store_list.Items.Clear()

        ' Polls once a second, for at most ten seconds, waiting for the agents subkey to appear.
        ' The UI thread is blocked while it waits.
        Dim timeout As Integer = 0
        While timeout < 10 And RegistryBits.Reg_CheckSubkey("agents") = False
            Thread.Sleep(1000)
            timeout += 1
        End While
        If RegistryBits.Reg_CheckSubkey("agents") Then
            ' Each agent row starts grey and "Offline", and an "online" message turns it black
            ' later. Subitems are added in a fixed order (status, role, drives), because
            ' LastRunUpdate_Tick writes the drives text at SubItems(3).
            For Each agent In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames()
                task_settings.ComboBox1.Items.Add(agent)

                Dim i As New ListViewItem
                i.Text = agent
                i.Tag = agent
                i.SubItems.Add("Offline")
                i.ForeColor = Color.Gray

                Dim remote As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\settings", "remote")
                ' Agents marked remote, and localhost always, can act as destinations. Only these
                ' go into store_list and get the "Source & Destination" role.
                If remote = "1" Or agent = "localhost" Then
                    i.SubItems.Add("Source & Destination")
                    task_settings.store_list.Items.Add(agent)
                Else
                    i.SubItems.Add("Source")
                End If
                If RegistryBits.Reg_CheckSubkey("agents\" & agent & "\drives") Then
                    Dim drivestrings As String = Nothing
                    For Each drive As String In RegistryBits.Reg_GetSubkey("agents\" & agent & "\drives").GetValueNames()
                        Dim driveinfo As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\drives", drive)
                        ' Drive values have the form "freespace|freepercent". For example,
                        ' "1.50GB|42" gives free space "1.50GB" and 42 percent free. A value without
                        ' "|", or a non-integer percentage, throws out of DrawAll.
                        Dim freespace As String = driveinfo.Remove(driveinfo.IndexOf("|"))
                        Dim freepercent As String = driveinfo.Substring(driveinfo.IndexOf("|") + 1)
                        ' A missing threshold defaults to 10 percent. Any drive below it turns the
                        ' whole agent row pink.
                        Dim limit As String = RegistryBits.Reg_ReadValue("settings", "space_threshold")
                        If limit = "FALSE" Then limit = "10"
                        If Integer.Parse(freepercent) < Integer.Parse(limit) Then i.BackColor = Color.LightPink

                        ' drivestrings starts as Nothing, and concatenating onto Nothing gives
                        ' just the appended text, so the first drive needs no special case.
                        drivestrings &= " - " & drive & " " & freespace & " (" & freepercent & "%)"
                    Next
                    ' Each drive adds " - name freespace (n%)". Substring(3) drops the leading
                    ' separator, giving for example "C:\ 1.50GB (42%) - D:\ 20.00GB (80%)". At least
                    ' one drive value must exist under the subkey.
                    i.SubItems.Add(drivestrings.Substring(3))
                Else
                    i.SubItems.Add("")
                End If
                agent_listview.Items.Add(i)
                If RegistryBits.Reg_CheckSubkey("agents\" & agent & "\tasks") Then
                    For Each task In RegistryBits.Reg_GetSubkey("agents\" & agent & "\tasks").GetSubKeyNames()
                        ' Any of these task values may be "FALSE". Columns whose value is missing
                        ' are left blank instead of being passed to SetBytes.
                        Dim store As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "store")
                        Dim total As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "totalbytes")
                        Dim networkused As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "networkused")
                        Dim networkSaved As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "networkSaved")
                        Dim byteschecked As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "byteschecked")
                        Dim lasttransferstart As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "transferstart")
                        Dim lasttransferend As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "transferend")
                        Dim totaltime As Long = 0
                        ' Duration is shown only when the total and both timestamps exist and the
                        ' end is after the start. For example, a start at 10:00:00 and an end at
                        ' 10:02:30 give 150 seconds for FormatSeconds. Otherwise totaltime stays 0
                        ' and "00:00:00" is shown.
                        If total <> "FALSE" And lasttransferstart <> "FALSE" And lasttransferend <> "FALSE" Then
                            Dim startdate As Date = ycommon.String2Date(lasttransferstart)
                            Dim enddate As Date = ycommon.String2Date(lasttransferend)
                            Dim diff As TimeSpan = enddate - startdate
                            If diff.TotalSeconds > 0 Then totaltime = CLng(diff.TotalSeconds)
                        End If

                        Dim iv As New System.Windows.Forms.ListViewItem
                        ' The text is for display only. The Tag "agent|task" is the key every
                        ' lookup uses, and handlers split it at the first "|" to get both names
                        ' back.
                        iv.Text = task & " on " & agent & " to " & store
                        iv.Tag = agent & "|" & task
                        ' The order of subitems defines the indexes that UpdateListView and
                        ' UpdateLastRun write to: 1 last run, 2 status, 3 next run, 4 sent, 5
                        ' checked, 6 total, 7 elapsed.
                        iv.SubItems.Add("")
                        iv.SubItems.Add("Idle")
                        iv.ForeColor = Color.Gray

                        iv.SubItems.Add("")

                        If networkused = "FALSE" Then
                            iv.SubItems.Add("")
                        Else
                            iv.SubItems.Add(ycommon.SetBytes(networkused))
                        End If

                        If byteschecked = "FALSE" Then
                            iv.SubItems.Add("")
                        Else
                            iv.SubItems.Add(ycommon.SetBytes(byteschecked))
                        End If
                        If total = "FALSE" Then
                            iv.SubItems.Add("")
                        Else
                            iv.SubItems.Add(ycommon.SetBytes(total))
                        End If
                        If totaltime = 0 Then
                            iv.SubItems.Add("00:00:00")
                        Else
                            iv.SubItems.Add(ycommon.FormatSeconds(totaltime))
                        End If
                        iv.ToolTipText = "Idle"

                        Details.Items.Add(iv)

                        ' Must follow Details.Items.Add, because CalculateNextRuntime finds the
                        ' row by its Tag to fill the last-run and next-run columns.
                        CalculateNextRuntime(agent, task)
                    Next
                End If
            Next
        Else
            ' Shown only if the agents subkey is still missing after the ten-second wait. In that
            ' case both lists stay empty.
            MsgBox("No localhost agent detected. Try restarting the service then the frontend")

        End If

        ' These selector lists are sorted alphabetically after filling. The agent and task list
        ' views are not sorted at this point.
        task_settings.store_list.Sorted = True

        task_settings.schedule_list.Items.Clear()
        If RegistryBits.Reg_CheckSubkey("schedules") Then
            For Each schedule In RegistryBits.Reg_GetSubkey("schedules").GetSubKeyNames()
                task_settings.schedule_list.Items.Add(schedule)
            Next
        End If
        task_settings.schedule_list.Sorted = True

        task_settings.Excludes.Items.Clear()
        If RegistryBits.Reg_CheckSubkey("filters") Then
            For Each filter As String In RegistryBits.Reg_GetSubkey("filters").GetSubKeyNames()
                task_settings.Excludes.Items.Add(filter)
            Next
        End If
        task_settings.Excludes.Sorted = True

        Agent_settings.network_list.Items.Clear()
        If RegistryBits.Reg_CheckSubkey("network") Then
            For Each network As String In RegistryBits.Reg_GetSubkey("network").GetSubKeyNames()
                Agent_settings.network_list.Items.Add(network)
            Next
        End If
        Agent_settings.network_list.Sorted = True

        ' Lines already in the log list are not added again. Setting SelectedIndex to the last
        ' item scrolls the list to the bottom; with no items it is -1, which clears the selection.
        Dim loglines As List(Of String) = ycommon.ReadLog()
        For Each logline As String In loglines
            If logline IsNot Nothing Then
                If loglist.Items.Contains(logline) = False Then loglist.Items.Add(logline)
            End If
        Next
        loglist.SelectedIndex = loglist.Items.Count - 1

        ' Tells the service the lists are built. Replies such as "online" and "cnr" are only
        ' useful once the rows exist.
        send("ready|")
    End Sub

    ''' <summary>
    ''' Refreshes the last-run text first, then the next-run column. When the source agent is
    ''' offline and the task has scheduled = "1", the column shows "Next Connect" and the row is
    ''' drawn grey. Otherwise it shows the text from ycommon.WhenIsNextSchedule, with the row colour
    ''' following the agent's online state.
    ''' </summary>
    Public Sub CalculateNextRuntime(ByVal agentname As String, ByVal taskname As String)

        UpdateLastRun(agentname, taskname)

        Dim active As Boolean = task_settings.AmIOnline(agentname)

        If active = False Then
            If RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "scheduled") = "1" Then
                UpdateListView(agentname, taskname, Nothing, Nothing, Nothing, "Next Connect", Nothing, Nothing, Nothing, Nothing, False)
                Exit Sub
            End If
        End If

        Dim validstring As String = ycommon.WhenIsNextSchedule(agentname, taskname)

        UpdateListView(agentname, taskname, Nothing, Nothing, Nothing, validstring, Nothing, Nothing, Nothing, Nothing, active)
    End Sub
    ''' <summary>
    ''' Rounds total hours to a whole number; for example, 26.4 hours gives "26 hours". The singular
    ''' form is chosen only when the total is exactly 1.0 hours.
    ''' </summary>
    Private Function FormatTimespan(ByVal data As TimeSpan) As String
        If data.TotalHours = 1 Then
            Return Format(data.TotalHours, "0") & " hour"
        Else
            Return Format(data.TotalHours, "0") & " hours"
        End If
    End Function
    ''' <summary>
    ''' Linear scan that returns the first item whose Tag equals text, or Nothing when there is
    ''' none. Task rows carry "agent|task" and agent rows carry the agent name, so the same function
    ''' serves both lists.
    ''' </summary>
    Function FindListView(ByVal flistview As ListView, ByVal text As String) As ListViewItem
        For Each item As System.Windows.Forms.ListViewItem In flistview.Items
            If item.Tag = text Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks back hour by hour from the hour after now, looking for a stored "timeN" value, then
    ''' walks back through "dayN" values, and subtracts the counted days and hours from Now. For
    ''' example, at 14:20 with only time13 set, hours 15 and 14 are passed, hourcount is 2 and the
    ''' result is 12:20 on the day found.
    ''' </summary>
    Private Function ScheduleNextRun(ByVal schedule As String) As Date
        Dim thishour As Integer = Now.Hour + 1
        Dim starthour As Integer = thishour
        Dim hourcount As Integer = 0
        Dim dayofmonth As Integer = Now.Day
        Do Until RegistryBits.Reg_ReadValue("schedules\" & schedule & "\times", "time" & thishour) <> "FALSE"
            thishour -= 1
            hourcount += 1
            If thishour < 0 Then
                thishour = 23
                dayofmonth -= 1
            End If
            ' Coming back to the starting hour means no hour is set. Returning Nothing from a Date
            ' function gives the default Date value.
            If thishour = starthour Then Return Nothing
        Loop

        Dim startdayofmonth As Integer = dayofmonth
        Dim daycount As Integer = 0

        Do Until RegistryBits.Reg_ReadValue("schedules\" & schedule & "\days", "day" & dayofmonth) <> "FALSE"
            dayofmonth -= 1
            daycount += 1
            ' Day names wrap from below 0 to 6, so this loop expects day values numbered 0 to 6.
            If dayofmonth < 0 Then dayofmonth = 6
            If dayofmonth = startdayofmonth Then Return Nothing
        Loop
        Dim elapsed As System.TimeSpan = TimeSpan.FromDays(daycount)
        elapsed += TimeSpan.FromHours(hourcount)
        Dim lastreptime As Date = Now - elapsed
        debuglog.Send("frontend", "Schedule " & schedule & " should have last run on " & lastreptime.ToString & " " & daycount & ":" & hourcount)
        Return lastreptime

    End Function

    ''' <summary>
    ''' Depth-first search through child controls. A control of exactly the given type is returned
    ''' only if its name also matches, and its own children are not searched. Controls of any other
    ''' type are searched recursively. Returns Nothing when nothing matches.
    ''' </summary>
    Function FindControl(ByVal start As Control, ByVal type As Type, ByVal text As String) As Control
        For Each ctrl As Control In start.Controls
            If ctrl.GetType Is type Then
                If ctrl.Name = text Then
                    Return ctrl
                End If
            Else
                If ctrl.HasChildren Then
                    Dim result As Control = FindControl(ctrl, type, text)
                    If Not result Is Nothing Then
                        Return result
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The empty loop leaves item set to the last selected row, or Nothing when no row is selected,
    ''' in which case the menu is cancelled. Each menu item except ClientToolStripMenuItem gets its
    ''' Name overwritten with "agent::task".
    ''' </summary>
    Private Sub task_right_click_Opening(ByVal sender As System.Object, ByVal d As System.ComponentModel.CancelEventArgs) Handles task_right_click.Opening

        Dim item As ListViewItem = Nothing
        For Each item In Details.SelectedItems
            ' Nothing else to do
        Next

        If item IsNot Nothing Then
            Dim agentname As String = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            Dim taskname As String = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)

            Dim taskactive As Boolean = True
            ' Status text is the only running-state signal. Anything other than "Idle" or
            ' "Inconsistent", such as "Stop Pending", counts as active, which disables Start and
            ' enables Stop.
            If item.SubItems(2).Text = "Idle" Or item.SubItems(2).Text = "Inconsistent" Then taskactive = False

            For Each mnu1 In task_right_click.Items
                If TypeOf mnu1 Is ToolStripMenuItem Then
                    If CType(mnu1, ToolStripMenuItem).Text = "Start" Then
                        If taskactive = True Then
                            mnu1.Enabled = False
                        Else
                            mnu1.Enabled = True
                            mnu1.Name = agentname & "::" & taskname
                        End If
                    ElseIf CType(mnu1, ToolStripMenuItem).Text = "Stop" Then
                        If taskactive = False Then
                            mnu1.Enabled = False
                        Else
                            mnu1.Enabled = True
                            mnu1.Name = agentname & "::" & taskname
                        End If
                    ElseIf CType(mnu1, ToolStripMenuItem).Name = "ClientToolStripMenuItem" Then
                        ' Nothing to do
                    Else

                        mnu1.Enabled = True
                        mnu1.Name = agentname & "::" & taskname
                    End If
                End If
            Next
        Else
            d.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Every item in the agent menu is disabled for localhost and enabled for any other agent. Each
    ''' item's Name is set to the agent name. With no selection the menu is cancelled.
    ''' </summary>
    Private Sub agent_right_click_Opening(ByVal sender As System.Object, ByVal d As System.ComponentModel.CancelEventArgs) Handles agent_right_click.Opening
        Dim item As ListViewItem = Nothing
        For Each item In agent_listview.SelectedItems
            ' Nothing else to do
        Next

        If item IsNot Nothing Then
            Dim agentname As String = item.Text
            For Each mnu2 In agent_right_click.Items
                If agentname = "localhost" Then
                    mnu2.enabled = False
                Else
                    mnu2.enabled = True
                End If

                mnu2.name = agentname
            Next
        Else
            d.Cancel = True
        End If
    End Sub


    Private Sub AddAgent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton1.Click
        ' The service allows as many agents as the licence, localhost included, so adding is
        ' refused once the count reaches it (free edition: 2). The limit is resource_limit,
        ' because About resets license_count to 1 for the free edition when it is shown.
        If RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length >= Integer.Parse(About.resource_limit.Text) Then
            MsgBox("Agent count exceeds license, please remove agents or change license")
            Exit Sub
        End If
        ' Name and Tag set to "new" mark the dialog as creating an agent. The edit paths set both
        ' to the existing agent's name instead.
        Agent_settings.Name = "new"
        Agent_settings.Tag = "new"
        Agent_settings.Text = "Add Agent"
        Agent_settings.agent_name.Text = ""
        task_settings.ComboBox1.SelectedItem = ""
        task_settings.ComboBox1.Enabled = True
        Agent_settings.ShowDialog()
    End Sub

    Private Sub ConfigureReportingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton3.Click
        Reporting.ShowDialog()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton5.Click
        About.ShowDialog()
    End Sub
    ''' <summary>
    ''' Fire-and-forget broadcast with no reply tracking. Any answer comes back separately through
    ''' HandleResponse. Callers build "|"-separated messages, most ending with a trailing "|".
    ''' </summary>
    Sub send(ByVal msg As String)

        Me.broadcast.SendToChannel("jalvovelserver", msg)

    End Sub

    ' Handles incoming data-grams
    Private Sub HandleResponse(ByVal sender As Object, ByVal e As XDMessageEventArgs)
        ' Cast the data gram message to the type expected. 
        Dim incommingtext As String = e.DataGram.Message

        ' Post queues the parse on the UI context and returns at once. The listener callback never
        ' touches controls itself.
        mySync.Post(AddressOf ParseServerResponse, incommingtext)
    End Sub


    ''' <summary>
    ''' Dispatches on the first "|" field. Messages without "|" are ignored, and any exception, such
    ''' as a missing field or a bad number, is logged and dropped without telling the user. In stats
    ''' and progress messages the task comes before the agent; in cnr, status and task messages the
    ''' agent comes first.
    ''' </summary>
    Private Sub ParseServerResponse(ByVal agentmessage As String)
        Try
            If agentmessage.Contains("|") Then
                debuglog.Send("frontend", "S>F: " & agentmessage)
                ' Split keeps empty fields, so a trailing "|" gives an empty last element. Fields
                ' are read purely by position.
                Dim stringparts As Array = Split(agentmessage, "|")
                Select Case stringparts(0)

                    Case Is = "cnr"
                        CalculateNextRuntime(stringparts(1), stringparts(2))

                    Case "log"
                        updatelog(stringparts(1))
                    ' Directory listing for the browse dialog, sent as "sof:", then one
                    ' dir|text|iconkey message per entry, then "eof:". The target node is looked
                    ' for through browse.FindNode on each root node. Entries go under that node,
                    ' or at the root when no node matches.
                    Case "dir"
                        Dim existingnode As TreeNode = Nothing
                        If browse.browse_tree.Nodes.Count > 0 Then
                            For Each old_node As TreeNode In browse.browse_tree.Nodes
                                existingnode = browse.FindNode(old_node)
                                If existingnode IsNot Nothing Then Exit For
                            Next
                        End If
                        Dim node_found As Boolean = False
                        Dim node_populated As Boolean = False
                        If existingnode IsNot Nothing Then
                            node_found = True
                            If existingnode.Nodes.Count > 0 Then
                                node_populated = True
                            End If
                        End If

                        ' The end marker re-enables the tree and the OK button, and removes the
                        ' fetching placeholder from the parent node's text.
                        If stringparts(1) = "eof:" Then
                            browse.browse_tree.Enabled = True
                            browse.ok.Enabled = True
                            browse.browse_tree.Select()

                            If node_found Then
                                ' Remove placeholder first
                                existingnode.Text = existingnode.Text.Replace("...Fetching Directories...", "")
                                existingnode.Expand()
                            End If

                            ' Agent whose network shares may be listed: the task's agent, held in
                            ' task_settings.Name, when browsing for an agent; otherwise the store
                            ' selected in store_list.
                            Dim storeagent As String = Nothing
                            If browse.Tag = "agent" Then
                                storeagent = task_settings.Name
                            Else
                                storeagent = task_settings.store_list.SelectedItem
                            End If
                            If Not node_found Then
                                ' Network shares are only added for a root-level store listing.
                                ' Each value named "path::share" under network\host becomes a
                                ' node; for example, host "nas1" with value "path::backup" gives
                                ' "\\nas1\backup".
                                If browse.Tag = "store" Then
                                    'check if there are network drives to add
                                    If RegistryBits.Reg_CheckSubkey("agents\" & storeagent & "\network") Then
                                        For Each hostname As String In RegistryBits.Reg_GetSubkey("agents\" & storeagent & "\network").GetSubKeyNames
                                            For Each Share As String In RegistryBits.Reg_GetSubkey("agents\" & storeagent & "\network\" & hostname).GetValueNames
                                                If Share.StartsWith("path::") Then
                                                    Dim node As New TreeNode
                                                    node.Name = "drive"
                                                    ' Substring(6) drops the six-character "path::"
                                                    ' prefix.
                                                    node.Text = "\\" & hostname & "\" & Share.Substring(6)
                                                    node.Tag = hostname
                                                    ' CacheShellIcon returns its argument, so the key
                                                    ' "drive" is used for both the normal and the
                                                    ' selected image.
                                                    node.ImageKey = CacheShellIcon("drive")
                                                    node.SelectedImageKey = node.ImageKey
                                                    'make the check status the same as the parent node
                                                    If node_found Then
                                                        existingnode.Nodes.Add(node)
                                                        If existingnode.Checked Then node.Checked = True
                                                    Else

                                                        'no match so add to root node
                                                        debuglog.Send("frontend", "y " & node.Text)

                                                        Try
                                                            browse.browse_tree.Nodes.Add(node)
                                                        Catch ex As Exception
                                                            MsgBox("add node error: " & ex.Message)
                                                        End Try

                                                    End If

                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            End If
                        ElseIf stringparts(1) = "sof:" Then
                            ' Clear node if exists
                            If node_found Then
                                ' The start marker clears children only from a node that already
                                ' has some, so a folder expanded again is refilled instead of
                                ' getting duplicate entries.
                                If node_populated Then
                                    existingnode.Nodes.Clear()
                                End If
                            End If
                        Else
                            Dim placeholder As String = Nothing
                            If node_found Then
                                placeholder = existingnode.Text.Replace("...Fetching Directories...", "\")
                            End If

                            Dim filenode As New TreeNode()
                            filenode.Name = stringparts(2)
                            filenode.Text = stringparts(1)
                            filenode.ImageKey = CacheShellIcon(stringparts(2))
                            filenode.SelectedImageKey = filenode.ImageKey

                            'make the check status the same as the parent node
                            If node_found Then
                                existingnode.Nodes.Add(filenode)
                                ' New children copy the parent's check mark, so a checked folder
                                ' stays checked throughout as it is expanded.
                                If existingnode.Checked Then filenode.Checked = True
                            Else

                                'no match so add to root node
                                debuglog.Send("frontend", "y " & filenode.Text)

                                Try
                                    browse.browse_tree.Nodes.Add(filenode)
                                Catch ex As Exception
                                    MsgBox("add node error: " & ex.Message)
                                End Try


                                ' A root-level entry means drives or storage are arriving, so the
                                ' fetching suffix is removed from the dialog title. Which suffix
                                ' is removed depends on whether the title starts with "Agent".
                                If browse.Text.StartsWith("Agent") Then
                                    browse.Text = browse.Text.Replace("... Fetching Drives", "")
                                Else
                                    browse.Text = browse.Text.Replace("... Fetching Storage", "")
                                End If
                            End If


                        End If
                    ' Updates the agent row's status text and colour. If this agent is selected in
                    ' task_settings, it also enables or disables the matching browse button there.
                    ' The list is then re-sorted and every task of the agent refreshed. Values
                    ' other than "1" and "0" change no agent text but still refresh the tasks.
                    Case Is = "online"
                        Dim agentname As String = stringparts(1)
                        Dim item As ListViewItem = FindListView(agent_listview, agentname)
                        If item IsNot Nothing Then

                            If stringparts(2) = "1" Then
                                item.SubItems(1).Text = "Online"
                                item.ForeColor = Color.Black
                                If task_settings.ComboBox1.SelectedItem = agentname Then task_settings.agent_browse.Enabled = True
                                If task_settings.store_list.SelectedItem = agentname Then task_settings.ClientBrowse_dest.Enabled = True
                            ElseIf stringparts(2) = "0" Then
                                item.SubItems(1).Text = "Offline"
                                item.ForeColor = Color.Gray
                                If task_settings.ComboBox1.SelectedItem = agentname Then task_settings.agent_browse.Enabled = False
                                If task_settings.store_list.SelectedItem = agentname Then task_settings.ClientBrowse_dest.Enabled = False
                            End If
                            ' Sort uses whichever ListViewItemSorter the last column click
                            ' installed on this list.
                            agent_listview.Sort()

                            'check for inconsistent tasks and whether agent is online then calculate next connect
                            If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\tasks") Then
                                For Each task In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\tasks").GetSubKeyNames()
                                    Dim active As Boolean = True
                                    If stringparts(2) = "0" Then active = False

                                    ' A missing "inconsistent" value means Idle. Any stored value,
                                    ' whatever it is, marks the task Inconsistent.
                                    If RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & task, "inconsistent") = "FALSE" Then
                                        UpdateListView(agentname, task, Nothing, Nothing, "Idle", Nothing, Nothing, Nothing, Nothing, Nothing, active)
                                    Else
                                        UpdateListView(agentname, task, Nothing, Nothing, "Inconsistent", Nothing, Nothing, Nothing, Nothing, Nothing, active)
                                    End If

                                    CalculateNextRuntime(agentname, task)
                                Next
                            End If
                        End If
                    ' Fields, in order: task, agent, total, uploaded, skipped, expected, elapsed.
                    ' Uploaded goes to the sent column, expected to checked and total to total.
                    ' Every numeric field is parsed, so one malformed number abandons the whole
                    ' update through the outer Catch.
                    Case Is = "stats"
                        Dim agentstring As String = stringparts(2)
                        Dim taskstring As String = stringparts(1)
                        Dim total As Long = Long.Parse(stringparts(3))
                        Dim uploadtotal As Long = Long.Parse(stringparts(4))
                        Dim skipped As Long = Long.Parse(stringparts(5))
                        Dim expected As Long = Long.Parse(stringparts(6))
                        Dim elapsedtime As Integer = Integer.Parse(stringparts(7))

                        UpdateListView(agentstring, taskstring, Nothing, Nothing, Nothing, Nothing, ycommon.SetBytes(uploadtotal), ycommon.SetBytes(expected), ycommon.SetBytes(total), Nothing, True)
                    ' Here field 3 goes to the sent column and field 5 to checked. Field 8 becomes
                    ' the status text and field 7 the elapsed text, so a progress message needs at
                    ' least nine fields.
                    Case Is = "progress"
                        Dim agentstring As String = stringparts(2)
                        Dim taskstring As String = stringparts(1)
                        Dim total As Long = Long.Parse(stringparts(3))
                        Dim uploadtotal As Long = Long.Parse(stringparts(4))
                        Dim expected As Long = Long.Parse(stringparts(5))
                        Dim elapsedtime As Integer = Integer.Parse(stringparts(6))

                        Dim progressvalue As String = Nothing
                        If uploadtotal > 0 Then
                            progressvalue = ((uploadtotal / total) * 100)
                        Else
                            progressvalue = "0%"
                        End If

                        UpdateListView(agentstring, taskstring, Nothing, Nothing, stringparts(8), Nothing, ycommon.SetBytes(total), ycommon.SetBytes(expected), Nothing, stringparts(7), True)

                    Case Is = "status"
                        Dim agentstring As String = stringparts(1)
                        Dim taskstring As String = stringparts(2)
                        Dim status As String = stringparts(3)
                        UpdateListView(agentstring, taskstring, Nothing, Nothing, status, Nothing, Nothing, Nothing, Nothing, Nothing, True)

                    ' "complete" returns the row to Idle, while "forced" or "fail" marks it
                    ' Inconsistent. Both re-enable Run and disable Stop when that task is
                    ' selected, and both refresh the last-run text. Any other result is only
                    ' logged.
                    Case Is = "task"
                        Dim agentstring As String = stringparts(1)
                        Dim taskstring As String = stringparts(2)
                        Dim result As String = stringparts(3)

                        If result = "complete" Then
                            UpdateListView(agentstring, taskstring, Nothing, Nothing, "Idle", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                            Try
                                debuglog.Send("frontend", "Looking for highlighted listview " & "!" & agentstring & "|" & taskstring & "!")

                                For Each item As ListViewItem In Details.SelectedItems
                                    debuglog.Send("frontend", item.Tag & "!" & agentstring & "|" & taskstring)
                                    ' Tag is an Object, so this comparison and the logging above
                                    ' treat it as the "agent|task" string it was set to.
                                    If item.Tag = agentstring & "|" & taskstring Then
                                        debuglog.Send("frontend", "Found task item is selected, changing buttons")
                                        Run_Task_Button.Enabled = True
                                        Stop_Task_Button.Enabled = False
                                    End If
                                Next
                            Catch ex As Exception
                                debuglog.Send("frontend", "reset button error: " & ex.Message)
                            End Try
                            UpdateLastRun(agentstring, taskstring)
                        ElseIf result = "forced" Or result = "fail" Then

                            UpdateListView(agentstring, taskstring, Nothing, Nothing, "Inconsistent", Nothing, Nothing, Nothing, Nothing, Nothing, True)
                            Try
                                debuglog.Send("frontend", "Looking for highlighted listview " & "!" & agentstring & "|" & taskstring & "!")

                                For Each item As ListViewItem In Details.SelectedItems
                                    debuglog.Send("frontend", item.Tag & "!" & agentstring & "|" & taskstring)
                                    If item.Tag = agentstring & "|" & taskstring Then
                                        debuglog.Send("frontend", "Found task item is selected, changing buttons")
                                        Run_Task_Button.Enabled = True
                                        Stop_Task_Button.Enabled = False
                                    End If
                                Next
                            Catch ex As Exception
                                debuglog.Send("frontend", "reset button error: " & ex.Message)
                            End Try
                            UpdateLastRun(agentstring, taskstring)
                        ElseIf result = "ok" Then
                            ' it's a forced start so update the button status
                            For Each item As ListViewItem In Details.SelectedItems
                                If item.Tag = agentstring & "|" & taskstring Then
                                    Run_Task_Button.Enabled = False
                                    Stop_Task_Button.Enabled = True
                                End If
                            Next

                        Else
                            debuglog.Send("frontend", "Unknown task status: " & result)
                        End If

                End Select
            End If

        Catch ex As Exception
            debuglog.Send("frontend", "parse server error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an icon for the key only the first time it is seen, then reuses it. The key itself is
    ''' returned for use as the node's ImageKey.
    ''' </summary>
    Function CacheShellIcon(ByVal extension As String) As String
        ' If not in cache, create it
        If Not browse.ImageList1.Images.ContainsKey(extension) Then
            Dim icograb As New getIconFrmReg
            browse.ImageList1.Images.Add(extension, icograb.getIcon(extension))
        End If
        Return extension
    End Function

    ''' <summary>
    ''' Partial update of one task row. Each Nothing argument leaves its column unchanged, but
    ''' online always sets the colour to black or grey. An unknown "agent|task" is only logged, and
    ''' a subitem index that does not exist is caught and logged.
    ''' </summary>
    Sub UpdateListView(ByVal agentname As String, ByVal taskname As String, ByVal names As String, ByVal result As String, ByVal status As String, ByVal nextruntime As String, ByVal sentBytes As String, ByVal checkedBytes As String, ByVal total As String, ByVal elapsed As String, ByVal online As Boolean)
        Dim item As ListViewItem = FindListView(Details, agentname & "|" & taskname)

        If item IsNot Nothing Then
            Try
                If names IsNot Nothing Then item.Text = names
                If result IsNot Nothing Then item.SubItems(1).Text = result
                If status IsNot Nothing Then item.SubItems(2).Text = status
                If online = True Then
                    item.ForeColor = Color.Black
                Else
                    item.ForeColor = Color.Gray
                End If
                ' Next run time
                If nextruntime IsNot Nothing Then item.SubItems(3).Text = nextruntime
                If sentBytes IsNot Nothing Then item.SubItems(4).Text = sentBytes
                If checkedBytes IsNot Nothing Then item.SubItems(5).Text = checkedBytes
                If total IsNot Nothing Then item.SubItems(6).Text = total
                If elapsed IsNot Nothing Then item.SubItems(7).Text = elapsed

            Catch ex As Exception
                debuglog.Send("frontend", "update list error: " & ex.Message)
            End Try
        Else
            debuglog.Send("frontend", "no listitem found for " & agentname & " " & taskname)
        End If
    End Sub

    ''' <summary>
    ''' Prefixes the current time, lowercases the whole line and appends it to this form's log on
    ''' the server, or to AgentStatus's log otherwise. Old lines are trimmed while the list holds
    ''' more than 1000, before the new one is added, so it keeps at most 1001. The new line is
    ''' selected so it stays in view.
    ''' </summary>
    Sub updatelog(ByVal data As String)

        Dim logline As String = LCase(Now & " - " & data)

        If IamServer Then
            While loglist.Items.Count > 1000
                loglist.Items.RemoveAt(0)
            End While
            loglist.Items.Add(logline)
            loglist.SelectedIndex = loglist.Items.Count - 1
        Else
            While AgentStatus.loglist.Items.Count > 1000
                AgentStatus.loglist.Items.RemoveAt(0)
            End While
            AgentStatus.loglist.Items.Add(logline)
            AgentStatus.loglist.SelectedIndex = AgentStatus.loglist.Items.Count - 1
        End If


    End Sub

    ''' <summary>
    ''' Log entries are sent to the service as log|computer|entry. Nothing is written to the list
    ''' directly here.
    ''' </summary>
    Sub ServerLog(ByVal computername As String, ByVal entry As String)
        send("log|" & computername & "|" & entry)

    End Sub

    ''' <summary>
    ''' Clicking the marked column again flips the order: a "&gt; " prefix means the list was
    ''' ascending, so it becomes descending with "&lt; ", and the other way round. The marker lives
    ''' in the header text, and Substring(2) removes exactly the two marker characters.
    ''' </summary>
    Private Sub lists_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs
                                 ) Handles Details.ColumnClick, agent_listview.ColumnClick
        ' Get the new sorting column.
        Dim column_listView As ListView = CType(sender, ListView)
        Dim new_sorting_column As ColumnHeader = column_listView.Columns(e.Column)
        ' Figure out the new sorting order.
        Dim sort_order As System.Windows.Forms.SortOrder
        If m_SortingColumn Is Nothing Then
            ' New column. Sort ascending.
            sort_order = System.Windows.Forms.SortOrder.Ascending
        Else
            ' See if this is the same column.
            If new_sorting_column.Equals(m_SortingColumn) Then
                ' Same column. Switch the sort order.
                If m_SortingColumn.Text.StartsWith("> ") Then
                    sort_order = System.Windows.Forms.SortOrder.Descending
                Else
                    sort_order = System.Windows.Forms.SortOrder.Ascending
                End If


            Else
                ' New column. Sort ascending.
                sort_order = System.Windows.Forms.SortOrder.Ascending
            End If

            ' Remove the old sort indicator.
            m_SortingColumn.Text = _
                m_SortingColumn.Text.Substring(2)
        End If

        ' Display the new sort order.
        m_SortingColumn = new_sorting_column
        If sort_order = System.Windows.Forms.SortOrder.Ascending Then
            m_SortingColumn.Text = "> " & m_SortingColumn.Text
        Else
            m_SortingColumn.Text = "< " & m_SortingColumn.Text
        End If

        ' Create a comparer.
        column_listView.ListViewItemSorter = New ListViewComaparer(e.Column, sort_order)

        ' Sort.
        column_listView.Sort()
    End Sub

    ''' <summary>
    ''' Opens task settings to create a task, with localhost preselected and the agent box enabled.
    ''' Tag "new" separates this from editing, where Tag holds the task name.
    ''' </summary>
    Private Sub Add_Task_button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_Task_button.Click
        task_settings.Name = "localhost"
        task_settings.Tag = "new"
        task_settings.ComboBox1.SelectedItem = "localhost"
        task_settings.ComboBox1.Enabled = True
        task_settings.ShowDialog()
    End Sub

    ''' <summary>
    ''' The last selected agent is removed in this order. For each of its tasks: tell a remote store
    ''' to delete its copy, remove schedule entries that start with "agent::", and drop the task
    ''' row. Then delete the agent's key, and the agents key if it is now empty. Finally delete
    ''' every other agent's task that used this agent as its store.
    ''' </summary>
    Private Sub Remove_agent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveClientToolStripMenuItem.Click, Remove_agent.Click
        Dim todelete As String = Nothing
        For Each item As ListViewItem In agent_listview.SelectedItems
            todelete = item.Text
        Next
        If todelete Is Nothing Then
            MsgBox("No agent selected for removal")
            Exit Sub
        End If
        ' This guard compares the text "server". Localhost is protected separately, by the Remove
        ' button and menu items that are disabled for it.
        If todelete = "server" Then
            MsgBox("You can't remove the server agent")
            Exit Sub
        End If

        If MsgBox("Are you sure you want to remove " & todelete, MsgBoxStyle.YesNo, "Confirm Removal") = MsgBoxResult.Yes Then

            ' Stop all task for that agent
            If RegistryBits.Reg_CheckSubkey("agents\" & todelete & "\tasks") Then
                For Each task As String In RegistryBits.Reg_GetSubkey("agents\" & todelete & "\tasks").GetSubKeyNames
                    ' Retrieve the store to purge the task at store
                    Dim store As String = RegistryBits.Reg_ReadValue("agents\" & todelete & "\tasks\" & task, "store")

                    If store <> "localhost" Then
                        send("remote|" & store & "|del|" & todelete & "|" & task & "|")
                    End If
                    ' Scan and purge the schedules referencing the task
                    If RegistryBits.Reg_CheckSubkey("schedules") Then
                        For Each schedule As String In RegistryBits.Reg_GetSubkey("schedules").GetSubKeyNames()
                            If RegistryBits.Reg_CheckSubkey("schedules\" & schedule & "\tasks") Then
                                For Each schedule_task As String In RegistryBits.Reg_GetSubkey("schedules\" & schedule & "\tasks").GetValueNames
                                    ' Schedule task values are named "agent::task", so this prefix
                                    ' match removes every task of the agent from each schedule.
                                    If schedule_task.StartsWith(todelete & "::") Then
                                        RegistryBits.Reg_DelValue("schedules\" & schedule & "\tasks", schedule_task)
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' Remove the listview item
                    Dim item As ListViewItem = FindListView(Details, todelete & "|" & task)
                    If item IsNot Nothing Then
                        Details.Items.Remove(item)
                    End If
                Next
            End If
            RegistryBits.Reg_DelSubkey("agents\" & todelete)
            If RegistryBits.Reg_GetSubkey("agents").SubKeyCount = 0 Then RegistryBits.Reg_DelSubkey("agents")

            ' Update form selectors
            If task_settings.store_list.Items.Contains(todelete) Then
                task_settings.store_list.Items.Remove(todelete)
            End If
            task_settings.ComboBox1.Items.Remove(todelete)

            ' Spin through agents to remove tasks referencing deleted one
            For Each agent As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames()
                If RegistryBits.Reg_CheckSubkey("agents\" & agent & "\tasks\") Then
                    For Each task As String In RegistryBits.Reg_GetSubkey("agents\" & agent & "\tasks\").GetSubKeyNames()
                        Dim tstore As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "store")
                        ' Tasks on other agents that stored to the removed agent are deleted from
                        ' the registry and the list. No remote del is sent for them.
                        If tstore = todelete Then
                            RegistryBits.Reg_DelSubkey("agents\" & agent & "\tasks\" & task)
                            Dim tasked As ListViewItem = FindListView(Details, agent & "|" & task)
                            If tasked IsNot Nothing Then Details.Items.Remove(tasked)
                        End If
                    Next
                    If RegistryBits.Reg_GetSubkey("agents\" & agent & "\tasks").SubKeyCount = 0 Then
                        RegistryBits.Reg_DelSubkey("agents\" & agent & "\tasks")
                    End If
                End If
            Next

            ' Remove listview entry
            Dim item2 As ListViewItem = FindListView(agent_listview, todelete)
            If item2 IsNot Nothing Then
                agent_listview.Items.Remove(item2)
            End If
            ServerLog("Server", "Successfully removed agent " & todelete)
        End If
    End Sub

    ''' <summary>
    ''' Same cleanup as agent removal, for the last selected task only. A remote del goes out unless
    ''' the store is localhost, schedule entries must match "agent::task" exactly, then the registry
    ''' key and the row are removed, and an empty tasks key is deleted too.
    ''' </summary>
    Private Sub Remove_Task_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Remove_Task_Button.Click, RemoveToolStripMenuItem.Click
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
        Next
        If agentname Is Nothing Then
            MsgBox("Please select a task to delete")
            Exit Sub
        End If

        If MsgBox("Are you sure you want to remove '" & taskname & "' From " & agentname, MsgBoxStyle.YesNo, "Confirm Removal") = MsgBoxResult.Yes Then
            Dim store As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "store")

            If store <> "localhost" Then
                send("remote|" & store & "|del|" & agentname & "|" & taskname & "|")
            End If

            ' Scan and purge the schedules referencing the task
            If RegistryBits.Reg_CheckSubkey("schedules") Then
                For Each schedule As String In RegistryBits.Reg_GetSubkey("schedules").GetSubKeyNames()
                    If RegistryBits.Reg_CheckSubkey("schedules\" & schedule & "\tasks") Then
                        For Each schedule_task As String In RegistryBits.Reg_GetSubkey("schedules\" & schedule & "\tasks").GetValueNames
                            If schedule_task = agentname & "::" & taskname Then
                                RegistryBits.Reg_DelValue("schedules\" & schedule & "\tasks", schedule_task)
                            End If
                        Next
                    End If
                Next
            End If

            RegistryBits.Reg_DelSubkey("agents\" & agentname & "\tasks\" & taskname)
            If RegistryBits.Reg_GetSubkey("agents\" & agentname & "\tasks").SubKeyCount = 0 Then
                RegistryBits.Reg_DelSubkey("agents\" & agentname & "\tasks")
            End If
            Dim item As ListViewItem = FindListView(Details, agentname & "|" & taskname)
            If item IsNot Nothing Then
                Details.Items.Remove(item)
            End If
            ServerLog("Server", "Successfully removed task " & taskname)
        End If

    End Sub

    ''' <summary>
    ''' Opens task settings to edit. Name is the agent, Tag is the task name, and the agent box is
    ''' locked so the task cannot move to another agent.
    ''' </summary>
    Private Sub Edit_Task_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Edit_Task_Button.Click, TestToolStripMenuItem.Click
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
        Next
        If agentname Is Nothing Then
            MsgBox("Please select a task to edit")
            Exit Sub
        End If
        task_settings.Name = agentname
        task_settings.Tag = taskname
        task_settings.ComboBox1.SelectedItem = agentname
        task_settings.ComboBox1.Enabled = False
        task_settings.ShowDialog()
    End Sub
    ''' <summary>
    ''' Both the source agent and the task's store must be online, according to
    ''' task_settings.AmIOnline, before RunAgentTask is sent. The buttons switch as soon as the
    ''' message is sent; a later "task" reply resets them.
    ''' </summary>
    Private Sub Run_Task_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Run_Task_Button.Click, RunToolStripMenuItem.Click
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
        Next
        If agentname Is Nothing Then
            MsgBox("Please select a task to copy")
            Exit Sub
        End If

        Dim devicename As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "store")
        If task_settings.AmIOnline(agentname) = False Then
            MsgBox("Unable to start '" & taskname & "' as the source agent is offline")
        ElseIf task_settings.AmIOnline(devicename) = False Then
            MsgBox("Unable to start '" & taskname & "' as the destination agent is offline")
        Else
            send("RunAgentTask|" & agentname & "|" & taskname & "|")
            Run_Task_Button.Enabled = False
            Stop_Task_Button.Enabled = True
        End If

    End Sub


    ''' <summary>
    ''' After confirmation the row shows "Stop Pending". That status counts as active in the button
    ''' logic until a "task" result arrives.
    ''' </summary>
    Private Sub Stop_Task_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Stop_Task_Button.Click, StopToolStripMenuItem.Click
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
        Next
        If agentname Is Nothing Then
            MsgBox("Please select a task to stop")
            Exit Sub
        End If

        If MsgBox("Are you sure you want to stop " & taskname & " on " & agentname, MsgBoxStyle.YesNo, "Confirm Stop") = MsgBoxResult.Yes Then
            send("StopAgentTask|" & agentname & "|" & taskname & "|")
            UpdateListView(agentname, taskname, Nothing, Nothing, "Stop Pending", Nothing, Nothing, Nothing, Nothing, Nothing, True)
        End If
    End Sub


    Private Sub edit_agent_bar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles edit_agent_bar.Click, EditClientToolStripMenuItem.Click
        Dim agentname As String = Nothing
        For Each item As ListViewItem In agent_listview.SelectedItems
            agentname = item.Text
        Next
        If agentname Is Nothing Then
            MsgBox("Nothing selected for editing")
            Exit Sub
        End If
        ' Guarded by the text "server", the same as removal.
        If agentname = "server" Then
            MsgBox("You can't edit the server agent")
            Exit Sub
        End If

        If RegistryBits.Reg_CheckSubkey("agents\" & agentname) Then
            Agent_settings.Name = agentname
            Agent_settings.Tag = agentname
            Agent_settings.Text = "Agent Settings " & agentname
            Agent_settings.agent_name.Text = agentname
            Agent_settings.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Localhost can be edited but not removed. With no selection both buttons are disabled.
    ''' </summary>
    Private Sub agent_listview_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles agent_listview.SelectedIndexChanged
        Dim agentname As String = Nothing
        For Each item As ListViewItem In agent_listview.SelectedItems
            agentname = item.Text
        Next
        If agentname IsNot Nothing Then
            If agentname = "localhost" Then
                edit_agent_bar.Enabled = True
                Remove_agent.Enabled = False
            Else
                edit_agent_bar.Enabled = True
                Remove_agent.Enabled = True
            End If
        Else
            edit_agent_bar.Enabled = False
            Remove_agent.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' With several rows selected, the last one supplies the names. Any Idle or Inconsistent row
    ''' among them makes taskactive False and enables Run.
    ''' </summary>
    Private Sub Details_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Details.SelectedIndexChanged
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        Dim taskactive As Boolean = True
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
            If item.SubItems(2).Text = "Idle" Or item.SubItems(2).Text = "Inconsistent" Then taskactive = False
        Next
        If agentname IsNot Nothing Then
            Edit_Task_Button.Enabled = True
            Remove_Task_Button.Enabled = True
            If taskactive = True Then
                'change play / pause button
                Run_Task_Button.Enabled = False
                Stop_Task_Button.Enabled = True
            Else
                Run_Task_Button.Enabled = True
                Stop_Task_Button.Enabled = False
            End If
        Else
            Edit_Task_Button.Enabled = False
            Remove_Task_Button.Enabled = False
            Run_Task_Button.Enabled = False
            Stop_Task_Button.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Changing tabs drops every selection and disables all action buttons, so no button can act on
    ''' a row from the hidden tab. It then saves the tab index that main_Load restores.
    ''' </summary>
    Private Sub StatusPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StatusPage.SelectedIndexChanged
        Details.SelectedItems.Clear()
        agent_listview.SelectedItems.Clear()

        edit_agent_bar.Enabled = False
        Remove_agent.Enabled = False

        Edit_Task_Button.Enabled = False
        Remove_Task_Button.Enabled = False
        Run_Task_Button.Enabled = False
        Stop_Task_Button.Enabled = False

        RegistryBits.Reg_WriteValue("settings", "tab", StatusPage.SelectedIndex)
    End Sub


    ''' <summary>
    ''' Saves 2 for maximised and 1 otherwise. Skipped while loading, so the state main_Load
    ''' restores is not saved straight back.
    ''' </summary>
    Private Sub Main_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If loading = False Then
            If WindowState = FormWindowState.Maximized Then
                RegistryBits.Reg_WriteValue("settings", "size", 2)
            Else
                RegistryBits.Reg_WriteValue("settings", "size", 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' In minute 0 of each hour every task row gets a full next-run recalculation; at other times
    ''' only the last-run text is refreshed. If the timer ticks more than once a minute, the full
    ''' recalculation runs on each of those ticks.
    ''' </summary>
    Private Sub LastRunUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastRunUpdate.Tick
        For Each item As ListViewItem In Details.Items
            Dim tag As String = item.Tag
            Dim agentname As String = tag.Remove(tag.IndexOf("|"))
            Dim taskname As String = tag.Substring(tag.IndexOf("|") + 1)
            If Now.Minute = 0 Then
                CalculateNextRuntime(agentname, taskname)
            Else
                UpdateLastRun(agentname, taskname)
            End If
        Next

        Dim threshold As String = RegistryBits.Reg_ReadValue("settings", "space_threshold")
        ' A missing threshold defaults to 5 percent. A stored "0" turns the pink highlight off,
        ' and a row that is not low goes back to the window colour.
        If threshold = "FALSE" Then threshold = "5"

        For Each agent As ListViewItem In agent_listview.Items
            Dim agentname As String = agent.Text
            If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\drives") Then
                Dim drivestrings As String = Nothing
                Dim drivelow As Boolean = False
                For Each drive As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\drives").GetValueNames()
                    Dim driveinfo As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\drives", drive)
                    Dim freespace As String = driveinfo.Remove(driveinfo.IndexOf("|"))
                    Dim freepercent As String = driveinfo.Substring(driveinfo.IndexOf("|") + 1)

                    drivestrings &= " - " & drive & " " & freespace & " (" & freepercent & "%)"
                    ' Drive values must be "free|percent", as in DrawAll. A malformed value throws
                    ' out of the tick handler and leaves the remaining agents unchanged for that
                    ' tick.
                    If Integer.Parse(freepercent) < Integer.Parse(threshold) Then drivelow = True
                Next
                If drivelow = True And threshold <> "0" Then
                    agent.BackColor = Color.LightPink
                Else
                    agent.BackColor = SystemColors.Window
                End If

                ' Substring(3) removes the leading " - " separator, so the drives key must hold at
                ' least one value when it exists.
                agent.SubItems(3).Text = drivestrings.Substring(3)
            Else
                agent.SubItems(3).Text = ""
            End If
        Next

    End Sub

    Private Sub Details_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Details.DoubleClick
        Dim agentname As String = Nothing
        Dim taskname As String = Nothing
        For Each item As ListViewItem In Details.SelectedItems
            agentname = item.Tag.ToString.Remove(item.Tag.ToString.IndexOf("|"))
            taskname = item.Tag.ToString.Substring(item.Tag.ToString.IndexOf("|") + 1)
        Next
        If agentname Is Nothing Then
            Exit Sub
        End If
        task_settings.Name = agentname
        task_settings.Tag = taskname
        task_settings.ComboBox1.SelectedItem = agentname
        task_settings.ShowDialog()
    End Sub

    Private Sub agent_listview_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles agent_listview.DoubleClick
        Dim agentname As String = Nothing
        For Each item As ListViewItem In agent_listview.SelectedItems
            agentname = item.Text
        Next
        If agentname Is Nothing Then
            Exit Sub
        End If

        If RegistryBits.Reg_CheckSubkey("agents\" & agentname) Then
            Agent_settings.Name = agentname
            Agent_settings.Tag = agentname
            Agent_settings.Text = "Agent Settings " & agentname
            Agent_settings.agent_name.Text = agentname
            Agent_settings.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Shows the whole hours since lastsuccessstart in column 1, or "New Task" when that value is
    ''' missing. For example, a last success 30.6 hours ago shows "31 hours". The parsed time is
    ''' kept in the subitem's Tag only when it exists.
    ''' </summary>
    Public Sub UpdateLastRun(ByVal agentname As String, ByVal taskname As String)
        Dim item As ListViewItem = FindListView(Details, agentname & "|" & taskname)
        If item IsNot Nothing Then
            Dim laststring As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "lastsuccessstart")
            Dim diff As String = "New Task"
            Dim last As DateTime = Nothing
            If laststring <> "FALSE" Then
                last = ycommon.String2Date(laststring)
                Dim diffspan As System.TimeSpan = Now - last
                diff = FormatTimespan(diffspan)
                item.SubItems(1).Tag = last
            Else
                ' no tag as there hasn't been a successful run
            End If

            item.SubItems(1).Text = diff
        End If

    End Sub

    Private Sub ToolStripButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AgentSetup.ShowDialog()
    End Sub
    ''' <summary>
    ''' Layout events fire during load. loading is cleared only once the form is shown, so changes
    ''' made after that are saved.
    ''' </summary>
    Private Sub frontend_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        loading = False
    End Sub

    Private Sub AgentSettings_Toolbar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AgentSettings_Toolbar.Click
        AgentSetup.ShowDialog()
    End Sub

    ''' <summary>
    ''' Saves all task-list widths as text joined by "?", with the leading "?" removed. For example,
    ''' widths 120, 80 and 200 give "120?80?200", the format main_Load reads back.
    ''' </summary>
    Private Sub Details_ColumnWidthChanged(ByVal sender As Object, ByVal e As ColumnWidthChangedEventArgs) Handles Details.ColumnWidthChanged
        If loading = True Then Exit Sub
        Dim result As String = Nothing
        For i As Integer = 0 To Details.Columns.Count - 1
            result &= "?" & Details.Columns(i).Width
        Next
        RegistryBits.Reg_WriteValue("settings", "columns2", result.Substring(1))
    End Sub

    ''' <summary>
    ''' Same format for the agent list, stored under columns1.
    ''' </summary>
    Private Sub agent_listview_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs) Handles agent_listview.ColumnWidthChanged
        If loading = True Then Exit Sub
        Dim result As String = Nothing
        For i As Integer = 0 To agent_listview.Columns.Count - 1
            result &= "?" & agent_listview.Columns(i).Width
        Next
        RegistryBits.Reg_WriteValue("settings", "columns1", result.Substring(1))
    End Sub

End Class
