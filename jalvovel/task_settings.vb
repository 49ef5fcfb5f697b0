' Provides the form for creating and editing a backup task that belongs to one agent, storing
' every setting as values under the registry key agents\<agent>\tasks\<task>. When the form is
' shown, its Name holds the agent and its Tag holds the task name, or "new"; VisibleChanged resets
' the controls and then reloads any saved values. save_Click checks the input, renames or creates
' the task key, and writes sources, destination, store, flags, exclude lists and schedule
' membership. It then tells the old and new store servers through frontend.send and refreshes the
' matching row in frontend.Details. The browse and schedule buttons open the shared browse,
' schedule_settings and Lists dialogs, after setting those forms' Name and Tag.
Imports elvono.RegistryBits
Imports elvono.Char_Validation

Public Class task_settings

    Private Sub save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save.Click

        ' Each check below exits before anything is written, so a rejected save leaves the
        ' registry and the main list untouched.
        If source_list.Items.Count = 0 Then
            MsgBox("No sources defined")
            Exit Sub
        End If

        ' "Empty" is the placeholder that VisibleChanged and store_list_SelectedIndexChanged put
        ' in the box, so it means no destination has been picked.
        If destination_box.Text = "Empty" Then
            MsgBox("No destination selected")
            Exit Sub
        End If

        ' "new" is the Tag given to a form opened for a new task, and VisibleChanged copies it
        ' into the name box, so an untouched name is rejected here.
        If task_name.Text = "new" Then
            MsgBox("Please name you new task")
            Exit Sub
        End If

        If task_name.Text.Length < 2 Then
            MsgBox("Task names cannot be less than 2 characters")
            Exit Sub
        End If

        If preservePaths.Checked = False Then
            If source_list.Items.Count > 1 Then
                MsgBox("Multiple sources are not alowed without enabling preserve path")
                Exit Sub
            End If
        End If

        Dim agentname As String = Me.Name
        ' Tag still holds the name the task had when the form opened, or "new"; comparing it with
        ' the typed name is how a rename is detected.
        Dim oldtaskname As String = Me.Tag
        Dim newtaskname As String = task_name.Text
        Dim taskisNew As Boolean = False
        Dim taskisRenamed As Boolean = False

        ' A task counts as new only if neither the typed name nor the opening name has a key yet,
        ' which decides later whether a fresh row is added to frontend.Details.
        If Not Reg_CheckSubkey("agents\" & agentname & "\tasks\" & newtaskname) And Not Reg_CheckSubkey("agents\" & agentname & "\tasks\" & oldtaskname) Then
            taskisNew = True
        End If

        If newtaskname <> oldtaskname Then
            ' A rename onto another existing task of the same agent is refused, so one task's key
            ' never overwrites another's.
            If Reg_CheckSubkey("agents\" & agentname & "\tasks\" & newtaskname) Then
                MsgBox("A task with that name already exists on this agent, please chose another")
                Exit Sub
            End If

            If Reg_CheckSubkey("agents\" & agentname & "\tasks\" & oldtaskname) Then
                'If task is actually running  stop the save
                If Reg_ReadValue("agents\" & agentname & "\tasks\" & oldtaskname, "active") = "1" Then
                    MsgBox("Task '" & oldtaskname & "' is already running and can't be renamed")
                    Exit Sub
                Else
                    ' The key is renamed before any value is written, so every later write to the
                    ' new name lands on the existing task's values. The opening name can be "new"
                    ' with no key, in which case nothing is moved but the task is still flagged as
                    ' renamed.
                    Reg_RenameSubKey("agents\" & agentname & "\tasks\", oldtaskname, newtaskname)
                End If
            End If

            taskisRenamed = True

        End If

        'Convert listview sources into delimeted string

        Dim combinedsources As String = Nothing

        ' The sources are joined with a leading "?" on each entry. For C:\a and D:\b this gives
        ' "?C:\a?D:\b", and Substring(1) trims it to "C:\a?D:\b". VisibleChanged splits the string
        ' on the same character. The empty-list check above guarantees the string is not Nothing
        ' here.
        For Each source In source_list.Items
            combinedsources += "?" & (source)
        Next

        combinedsources = combinedsources.Substring(1)

        Dim agentsources As String = combinedsources
        Dim serversources As String = destination_box.Text
        Dim storeclient As String = store_list.Text

        'Before we overwrite the store, remove this task from the old remote store server, unless it was local
        Dim oldstore As String = Reg_ReadValue("agents\" & agentname & "\tasks\" & newtaskname, "store")

        ' Only a remote store needs a delete message, and it is sent when the store changes or the
        ' task was renamed. The message carries the opening name, which is the name that store
        ' knows the task by.
        If oldstore <> "FALSE" And oldstore <> "localhost" Then
            If storeclient <> oldstore Or taskisRenamed Then
                'Message the old store to delete the task, under the name it was stored with
                frontend.send("remote|" & oldstore & "|del|" & agentname & "|" & oldtaskname & "|")
            End If
        End If

        'Write all agent values (regardless if they have changed or not
        Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "agentpath", agentsources)
        ' A destination starting with "\\" is a network path, and its UNC name from the box's Tag
        ' is kept alongside. For any other path a stale uncname value is removed.
        Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "serverpath", serversources)
        If serversources.StartsWith("\\") Then
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "uncname", destination_box.Tag)
        Else
            Reg_DelValue("agents\" & agentname & "\tasks\" & newtaskname, "uncname")
        End If

        Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "store", storeclient)

        'We need to add it to the new store 
        If Reg_CheckSubkey("agents\" & storeclient) Then
            ' The add message is sent only when the chosen store has its own key under agents. It
            ' uses the new name, so a renamed task is re-registered after the delete above.
            frontend.send("remote|" & storeclient & "|add|" & agentname & "|" & newtaskname & "|")
        End If

        ' Flags are stored as 1 or 0. VisibleChanged treats any value other than "0" as checked
        ' for paths and createsub, but only "1" as checked for skip.
        If Skip.Checked Then
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "skip", 1)
        Else
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "skip", 0)
        End If

        If preservePaths.Checked Then
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "paths", 1)
        Else
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "paths", 0)
        End If

        If createSub.Checked Then
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "createsub", 1)
        Else
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "createsub", 0)
        End If

        ' Compression is inverted: enabled means the value is deleted, and disabled writes 0. On
        ' load, a missing value is therefore read as enabled.
        If Compression.Checked Then
            Reg_DelValue("agents\" & agentname & "\tasks\" & newtaskname, "compression")
        Else
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "compression", 0)
        End If

        Dim excludelist As String = Nothing

        ' Checked exclude list names are joined with "¬", using the same leading-separator trim as
        ' the sources. When no list is checked, excludelist stays Nothing and the value is
        ' deleted.
        For i As Integer = 1 To Excludes.Items.Count
            If Excludes.GetItemChecked(i - 1) = True Then
                excludelist += "¬" & Excludes.Items.Item(i - 1)
            End If
        Next

        If excludelist IsNot Nothing Then
            excludelist = excludelist.Substring(1)
            Reg_WriteValue("agents\" & agentname & "\tasks\" & newtaskname, "lists", excludelist)
        Else
            Reg_DelValue("agents\" & agentname & "\tasks\" & newtaskname, "lists")
        End If

        'Remove all the previous schedules for this task before saving new ones
        If Reg_CheckSubkey("schedules") Then
            ' Every schedule loses its entries for both the new and the opening name. A renamed
            ' task leaves no stale agent::task entry behind, and only the schedules re-checked
            ' below list it again.
            For Each sched In Reg_GetSubkey("schedules").GetSubKeyNames
                If Reg_CheckSubkey("schedules\" & sched & "\tasks") Then
                    If (Reg_ReadValue("schedules\" & sched & "\tasks", agentname & "::" & newtaskname)) <> "FALSE" Then
                        Reg_DelValue("schedules\" & sched & "\tasks", agentname & "::" & newtaskname)
                    End If
                    If (Reg_ReadValue("schedules\" & sched & "\tasks", agentname & "::" & oldtaskname)) <> "FALSE" Then
                        Reg_DelValue("schedules\" & sched & "\tasks", agentname & "::" & oldtaskname)
                    End If
                End If
            Next
        End If

        'list new schedules
        For i As Integer = 1 To schedule_list.Items.Count
            ' Each checked schedule gets a value named agent::task. Only the value name carries
            ' meaning: rem_sched_Click reads back the names, never the data. Schedules with no key
            ' under schedules are skipped.
            If schedule_list.GetItemChecked(i - 1) = True Then
                Dim schedtag As String = schedule_list.Items.Item(i - 1)
                'Add the tasks to the list of scheduled taskd
                If Reg_CheckSubkey("schedules\" & schedtag) Then
                    If Not Reg_CheckSubkey("schedules\" & schedtag & "\tasks") Then
                        Reg_CreateKey("schedules\" & schedtag & "\tasks")
                    End If
                    Reg_WriteValue("schedules\" & schedtag & "\tasks", agentname & "::" & newtaskname, "nothing")
                End If

            End If
        Next

        Dim Find As ListViewItem

        ' Rows in frontend.Details are keyed by a Tag of the form agent|task, which is what
        ' FindListView searches. A new row gets seven empty sub-items, with the second set to
        ' "Idle".
        If taskisNew = True Then
            'task was a new task
            Find = New ListViewItem()
            Find.Text = newtaskname & " on " & agentname & " to " & storeclient
            Find.Tag = agentname & "|" & newtaskname
            Find.SubItems.Add("")
            Find.SubItems.Add("Idle")
            Find.SubItems.Add("")
            Find.SubItems.Add("")
            Find.SubItems.Add("")
            Find.SubItems.Add("")
            Find.SubItems.Add("")

            frontend.Details.Items.Add(Find)
        Else
            If taskisRenamed = True Then
                ' A renamed task's row is still tagged with the opening name, so it is looked up
                ' by that name and then retagged with the new one.
                Find = frontend.FindListView(frontend.Details, agentname & "|" & oldtaskname)
                If Find IsNot Nothing Then
                    Find.Text = newtaskname & " on " & agentname & " to " & storeclient
                    Find.Tag = agentname & "|" & newtaskname
                End If
            Else
                Find = frontend.FindListView(frontend.Details, agentname & "|" & newtaskname)
                If Find IsNot Nothing Then
                    Find.Text = newtaskname & " on " & agentname & " to " & storeclient
                    Find.Tag = agentname & "|" & newtaskname
                End If
            End If

        End If

        Dim schedule_names As String = Nothing

        For i As Integer = 1 To schedule_list.Items.Count
            If schedule_list.GetItemChecked(i - 1) = True Then
                schedule_names += "?" & (schedule_list.Items.Item(i - 1))
            End If
        Next

        If schedule_names IsNot Nothing Then
            schedule_names = schedule_names.Substring(1)
        End If

        'recacluate futuretimes
        frontend.CalculateNextRuntime(agentname, newtaskname)

        ' The next run time is recalculated only after the task key and all schedule entries have
        ' been written.
        Close()

    End Sub

    ''' <summary>
    ''' An agent counts as online only if it has a row in frontend.agent_listview whose second
    ''' column reads exactly "Online". A missing row counts as offline.
    ''' </summary>
    Function AmIOnline(ByVal agentname As String) As Boolean

        Dim FindLista As ListViewItem = frontend.FindListView(frontend.agent_listview, agentname)

        If FindLista IsNot Nothing Then
            If FindLista.SubItems(1).Text = "Online" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The request is a pipe-delimited message, with a Nothing network concatenating as an empty
    ''' field. For example, getfiletree("PC1", "root", Nothing) sends "dir|PC1|root||".
    ''' </summary>
    Sub getfiletree(ByVal computername As String, ByVal path As String, ByVal network As String)
        frontend.send("dir|" & computername & "|" & path & "|" & network & "|")
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles task_name.KeyPress

        ' A rejected character is replaced with ChrW(0) so it is not typed into the task name, and
        ' the beep tells the user why.
        If ValidateChar(e.KeyChar, "English with Numbers", sender, e) = False Then
            Beep()
            e.KeyChar = ChrW(0)
        End If

    End Sub

    Private Sub Clientpath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles agent_browse.Click

        ' This repeats the single-source rule from save_Click, so no further sources can be picked
        ' while paths are not preserved and more than one source is already listed.
        If preservePaths.Checked = False Then
            If source_list.Items.Count > 1 Then
                MsgBox("Multiple sources unavilable without enabling preserve path")
                Exit Sub
            End If
        End If

        ' The tree is cleared and disabled before the dialog opens, so nothing from an earlier
        ' listing shows while the agent's reply to the "root" request is pending.
        browse.browse_tree.Nodes.Clear()
        browse.browse_tree.Enabled = False
        browse.Text = "Agent directory listing... Fetching Drives"
        browse.browse_tree.CheckBoxes = True
        ' Agent listings allow several ticked folders. The destination listing
        ' turns checkboxes off and uses the "store" tag.
        browse.Tag = "agent"
        getfiletree(Me.Name, "root", Nothing)
        browse.ShowDialog()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Close()
    End Sub

    Private Sub destination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClientBrowse_dest.Click

        ' The destination tree has no checkboxes, because only one storage folder is chosen.
        browse.browse_tree.Nodes.Clear()
        browse.browse_tree.Enabled = False
        browse.Text = "Storage listing... Fetching Storage"
        browse.browse_tree.CheckBoxes = False

        Dim storeclient As String = store_list.SelectedItem

        ' A listing is requested only when the selected store has its own agent key. Otherwise the
        ' dialog still opens, with the tree cleared and disabled.
        If Reg_CheckSubkey("agents\" & storeclient) Then
            browse.Tag = "store"
            getfiletree(storeclient, "root", Nothing)
        End If

        browse.ShowDialog()

    End Sub

    Private Sub DeleteClientList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteClientList.Click

        If source_list.SelectedItem IsNot Nothing Then
            source_list.Items.Remove(source_list.SelectedItem)
        End If

    End Sub

    Private Sub add_sched_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles add_sched.Click

        ' "new" in both Name and Tag tells schedule_settings that it is creating a schedule rather
        ' than editing one.
        schedule_settings.Name = "new"
        schedule_settings.Tag = "new"
        schedule_settings.ShowDialog()

    End Sub

    Private Sub edit_sched_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles edit_sched.Click

        If schedule_list.SelectedItem IsNot Nothing Then
            Dim schedulename As String = schedule_list.SelectedItem
            schedule_settings.Name = schedulename
            schedule_settings.Tag = schedulename
            schedule_settings.ShowDialog()
        End If

    End Sub

    Private Sub rem_sched_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rem_sched.Click

        If schedule_list.SelectedItem IsNot Nothing Then
            Dim schedulename As String = schedule_list.SelectedItem

            ' The schedule's task names are copied out before its key is deleted, because they are
            ' needed afterwards to recalculate those tasks' run times.
            If MsgBox("Are you sure you want to remove " & schedulename & "", vbYesNo, "Confirm Removal") = vbYes Then

                'Make a list to hold all the task names
                Dim taskslist As New List(Of String)

                'Fill them from the schedule
                If Reg_CheckSubkey("schedules\" + schedulename + "\tasks") Then
                    For Each Var In Reg_GetSubkey("schedules\" + schedulename + "\tasks").GetValueNames
                        taskslist.Add(Var)
                    Next
                End If

                'Delete the key and any empty paretnts
                Reg_DelSubkey("schedules\" + schedulename)
                schedule_list.Items.Remove(schedulename)

                ' The parent schedules key is removed once its last schedule is gone.
                If Reg_GetSubkey("schedules").SubKeyCount = 0 Then Reg_DelSubkey("schedules")

                'Now for each task, we need to calculate the next run time
                For Each task In taskslist

                    ' Entry names have the form agent::task, as written by save_Click. For
                    ' example, "PC1::Backup" splits into agent PC1 and task Backup.
                    Dim fulltask() As String = Split(task, "::")
                    Dim agentname As String = fulltask(0)
                    Dim taskname As String = fulltask(1)
                    frontend.CalculateNextRuntime(agentname, taskname)
                Next

                frontend.ServerLog("Server", "Successfully removed schedule " & schedulename)
            End If

        End If

    End Sub

    Private Sub Excludes_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Excludes.DoubleClick

        If Excludes.SelectedItem IsNot Nothing Then
            Dim schedulename As String = Excludes.SelectedItem
            ' The Lists editor receives the list name as its Name and Tag and in its name box,
            ' with the title showing which list is being edited.
            Lists.Name = schedulename
            Lists.Tag = schedulename
            Lists.ExcludeName.Text = schedulename
            Lists.Text = "Edit List '" & schedulename & "'"
            Lists.ShowDialog()
        End If

    End Sub

    Private Sub schedule_list_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles schedule_list.DoubleClick
        If schedule_list.SelectedItem IsNot Nothing Then
            Dim schedulename As String = schedule_list.SelectedItem
            schedule_settings.Name = schedulename
            schedule_settings.Tag = schedulename
            schedule_settings.ShowDialog()
        End If

    End Sub

    Private Sub Excludes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Excludes.SelectedIndexChanged

        Dim ItemName As String = Nothing

        ' The loop keeps only the last selected item. All that matters is whether any item is
        ' selected, which enables or disables the edit and delete buttons.
        For Each Item In Excludes.SelectedItems
            ItemName = Item
        Next

        If ItemName IsNot Nothing Then
            EditExclude.Enabled = True
            DelExclude.Enabled = True
        Else
            EditExclude.Enabled = False
            DelExclude.Enabled = False
        End If

    End Sub

    Private Sub schedule_list_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles schedule_list.SelectedIndexChanged

        Dim ItemName As String = Nothing

        For Each Item In schedule_list.SelectedItems
            ItemName = Item
        Next

        If ItemName IsNot Nothing Then
            rem_sched.Enabled = True
            edit_sched.Enabled = True
        Else
            rem_sched.Enabled = False
            edit_sched.Enabled = False
        End If

    End Sub

    Private Sub source_list_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles source_list.SelectedIndexChanged

        Dim ItemName As String = Nothing

        For Each Item In source_list.SelectedItems
            ItemName = Item
        Next

        If ItemName IsNot Nothing Then
            DeleteClientList.Enabled = True
        Else
            DeleteClientList.Enabled = False
        End If

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

        ' The form's Name is the agent that save_Click writes under. Sources are paths on the
        ' previously chosen agent, so they are cleared when the agent changes.
        Me.Name = ComboBox1.SelectedItem
        source_list.Items.Clear()

    End Sub

    Private Sub task_settings_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        'Scoll to top
        If Me.Visible Then


            ' Every control is reset each time the form becomes visible, because the same form
            ' instance is reused for different tasks. Saved values are then loaded over these
            ' defaults.
            Panel1.VerticalScroll.Value = 0

            '1 reset all controls
            For i As Integer = 1 To schedule_list.Items.Count
                schedule_list.SetItemChecked(i - 1, False)
            Next

            schedule_list.Tag = ""

            For i As Integer = 1 To Excludes.Items.Count
                Excludes.SetItemChecked(i - 1, False)
            Next

            task_name.Text = Me.Tag
            source_list.Items.Clear()
            destination_box.Text = "Empty"
            ' Selecting localhost also fires store_list_SelectedIndexChanged, which sets the
            ' destination back to "Empty".
            store_list.SelectedItem = "localhost"
            Skip.Checked = False
            hash_but.Checked = True
            Compression.Checked = True
            preservePaths.Checked = True
            createSub.Checked = True

            Dim computername As String = Me.Name
            Dim taskname As String = Me.Tag

            If computername IsNot Nothing Then
                If AmIOnline(computername) Then agent_browse.Enabled = True Else agent_browse.Enabled = False
            Else
                agent_browse.Enabled = False
            End If

            Dim taskpath As String = "agents\" & computername & "\tasks\" & taskname

            ' Saved values are loaded only when the task key exists and the form was not opened as
            ' "new". The agent combo is locked, since the key path depends on the agent.
            If Reg_CheckSubkey(taskpath) And Not Me.Tag = "new" Then

                'Set the storemachine as the task value
                Dim storemachine As String = Reg_ReadValue(taskpath, "store")
                Dim agentsource As String = Reg_ReadValue(taskpath, "agentpath")
                Dim targetdirectory As String = Reg_ReadValue(taskpath, "serverpath")

                'Open for editing, unstroe the client
                ComboBox1.SelectedItem = computername
                ComboBox1.Enabled = False

                task_name.Text = taskname

                source_list.Items.Clear()

                ' This splits on "?", the same character save_Click joins the sources with.
                Dim sources() As String = Split(agentsource, "?")
                For Each paths As String In sources
                    source_list.Items.Add(paths)
                Next

                ' Selecting the store fires store_list_SelectedIndexChanged, which resets
                ' destination_box to "Empty". That is why the saved path is set only afterwards.
                store_list.SelectedItem = storemachine

                ' The destination browse button is enabled only while the saved store is online,
                ' because browsing needs a live listing from that machine.
                If AmIOnline(storemachine) Then ClientBrowse_dest.Enabled = True Else ClientBrowse_dest.Enabled = False

                Dim skipvariable As String = Reg_ReadValue(taskpath, "skip")

                If skipvariable = "1" Then
                    Skip.Checked = True
                Else
                    Skip.Checked = False
                End If

                Dim compressionvar As String = Reg_ReadValue(taskpath, "compression")

                If compressionvar = "0" Then
                    Compression.Checked = False
                Else
                    Compression.Checked = True
                End If

                Dim pathsvariable As String = Reg_ReadValue(taskpath, "paths")

                If pathsvariable = "0" Then
                    preservePaths.Checked = False
                Else
                    preservePaths.Checked = True
                End If

                Dim createsubvariable As String = Reg_ReadValue(taskpath, "createsub")

                If createsubvariable = "0" Then
                    createSub.Checked = False
                Else
                    createSub.Checked = True
                End If

                destination_box.Text = targetdirectory

                Dim uncname As String = Reg_ReadValue(taskpath, "uncname")

                ' "FALSE" is the read result the code treats as no stored value, so the Tag is set
                ' only when a UNC name was saved.
                If uncname <> "FALSE" Then
                    destination_box.Tag = uncname
                End If

                If AmIOnline(computername) Then agent_browse.Enabled = True Else agent_browse.Enabled = False


                'Open for editing, add schedules that involve this task
                If Reg_CheckSubkey("schedules") Then
                    For Each Var In Reg_GetSubkey("schedules").GetSubKeyNames
                        If Reg_CheckSubkey("schedules\" & Var & "\tasks\") Then
                            ' A schedule is checked here when its tasks key holds a value named
                            ' agent::task for this task.
                            If Reg_ReadValue("schedules\" & Var & "\tasks\", computername & "::" & taskname) <> "FALSE" Then
                                schedule_list.SetItemChecked(schedule_list.Items.IndexOf(Var), True)
                            End If
                        End If
                    Next
                End If

                Dim connectedlists As String = Reg_ReadValue(taskpath, "lists")

                ' Exclude names are split on "¬". Names that no longer appear in Excludes get
                ' index -1 and are skipped.
                If connectedlists <> "" And connectedlists <> "FALSE" Then
                    Dim exclude() As String = Split(Reg_ReadValue(taskpath, "lists"), "¬")
                    For Each paths As String In exclude
                        Dim listindex As Integer = Excludes.Items.IndexOf(paths)
                        If listindex >= 0 Then
                            Excludes.SetItemChecked(listindex, True)
                        End If
                    Next
                End If

            Else
                'Open for new, add default schedule
                Try
                    ' When no schedule is named Default, IndexOf returns -1 and SetItemChecked
                    ' throws. The exception is swallowed so the form still opens with no schedule
                    ' checked.
                    schedule_list.SetItemChecked(schedule_list.Items.IndexOf("Default"), True)
                Catch ex As Exception

                End Try

            End If

        End If

    End Sub

    Private Sub store_list_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles store_list.SelectedIndexChanged
        ' A destination path belongs to one store, so changing the store clears it, and save_Click
        ' then refuses to save until a new one is picked.
        destination_box.Text = "Empty"
    End Sub

    Private Sub paths_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles preservePaths.CheckedChanged

        ' Unchecking is undone when more than one source exists. Setting Checked back to True
        ' raises this event again, but that pass finds the box checked and does nothing.
        If preservePaths.Checked = False Then
            If source_list.Items.Count > 1 Then
                MsgBox("Multiple sources are not alowed without enabling preserve path")
                preservePaths.Checked = True
            End If
        End If

    End Sub

    Private Sub AddExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddExclude.Click

        ' "new" in Name and Tag tells the Lists editor to create a list, and "New List" is the
        ' default name offered.
        Lists.Name = "new"
        Lists.Tag = "new"
        Lists.ExcludeName.Text = "New List"
        Lists.ShowDialog()

    End Sub

    Private Sub EditExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditExclude.Click

        If Excludes.SelectedItem IsNot Nothing Then
            Dim schedulename As String = Excludes.SelectedItem
            Lists.Name = schedulename
            Lists.Tag = schedulename
            Lists.ExcludeName.Text = schedulename
            Lists.ShowDialog()
        End If

    End Sub

    Private Sub DelExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DelExclude.Click

        If Excludes.SelectedItem IsNot Nothing Then
            Dim schedulename As String = Excludes.SelectedItem

            If MsgBox("Are you sure you want to remove " & schedulename & "", vbYesNo, "Confirm Removal") = vbYes Then
                'Delete the key and any empty paretnts
                Reg_DelSubkey("filters\" + schedulename)
                If Reg_GetSubkey("filters").SubKeyCount = 0 Then Reg_DelSubkey("filters")
                Excludes.Items.Remove(schedulename)
                frontend.ServerLog("Server", "Successfully removed schedule " & schedulename)
            End If


        End If

    End Sub

End Class
