Imports elvono
Public Class Agent_settings
    ''' <summary>
    ''' Runs each time the form becomes visible and rebuilds every field from scratch, so a window
    ''' reused for another agent never shows stale values. The form's caption picks the mode: "Add
    ''' Agent" gives empty fields, and any other caption loads the agent named in agent_name from
    ''' the registry.
    ''' </summary>
    Private Sub task_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        If Me.Visible Then

            ' The network list is filled again below, so it is emptied first to stop entries from
            ' one showing piling up on the next.
            network_list.Items.Clear()
            If Me.Text = "Add Agent" Then
                agent_name.Text = ""
                agent_hostname.Text = ""
                password.Text = ""
                port_box.Text = "443"
                ' In add mode the hostname, port and network controls stay disabled until
                ' allow_remote is checked, and its handler enables them.
                agent_hostname.Enabled = False
                allow_remote.Checked = False
                agent_name.Enabled = True
                allow_remote.Enabled = True
                port_box.Enabled = False
                password.Enabled = True
                network_list.Enabled = False
                add_network.Enabled = False

            Else
                ' In edit mode the password box shows this placeholder rather than the stored
                ' value; save_Click only hashes and writes a password when the text differs from
                ' it.
                password.Text = "ADUMMYPW"
                agent_name.Enabled = False
                ' The localhost agent is always remote-capable, so its checkbox is forced on and
                ' locked, and its port comes from the global "settings" key rather than the
                ' agent's own key.
                If agent_name.Text = "localhost" Then

                    ' Setting Checked can fire allow_remote_CheckedChanged, which resets the port
                    ' to 443; the stored port is written after this line, so it overwrites that
                    ' default.
                    allow_remote.Checked = True
                    allow_remote.Enabled = False
                    agent_hostname.Enabled = False
                    password.Enabled = False
                    port_box.Enabled = True
                    agent_hostname.Text = ""
                    Dim port As String = RegistryBits.Reg_ReadValue("settings", "port")
                    ' When the read returns "FALSE", the default port 443 is shown instead.
                    If port = "FALSE" Then port = "443"
                    port_box.Text = port
                    network_list.Enabled = True
                    add_network.Enabled = True
                Else
                    agent_hostname.Enabled = True
                    allow_remote.Enabled = True
                    password.Enabled = True
                    port_box.Enabled = True
                    ' Only a stored value of exactly "1" counts as remote; anything else,
                    ' including no value, takes the non-remote branch.
                    Dim remote As String = RegistryBits.Reg_ReadValue("agents\" & agent_name.Text & "\settings", "remote")
                    If remote = "1" Then
                        allow_remote.Checked = True
                        agent_hostname.Enabled = True
                        port_box.Enabled = True
                        agent_hostname.Text = RegistryBits.Reg_ReadValue("agents\" & agent_name.Text & "\settings", "address")
                        ' Runs after Checked was set on the line above, so the stored port
                        ' replaces the 443 that the checkbox handler may have put in the box.
                        port_box.Text = RegistryBits.Reg_ReadValue("agents\" & agent_name.Text & "\settings", "port")
                        network_list.Enabled = True
                        add_network.Enabled = True
                    Else
                        agent_hostname.Text = ""
                        port_box.Text = ""
                        agent_hostname.Enabled = False
                        port_box.Enabled = False
                        allow_remote.Checked = False
                        network_list.Enabled = False
                        add_network.Enabled = False
                    End If
                End If

                ' Each subkey under the agent's network key is one network share, and its subkey
                ' name is the text shown in the list.
                If RegistryBits.Reg_CheckSubkey("agents\" & agent_name.Text & "\network") Then


                    Dim filearray As String() = RegistryBits.Reg_GetSubkey("agents\" & agent_name.Text & "\network").GetSubKeyNames()

                    For Each filename In filearray


                        network_list.Items.Add(filename)

                    Next


                End If

            End If


        End If
    End Sub

    Private Sub save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save.Click
        ' And binds tighter than Or, so "new", "jalvovel" and "agent" are always refused, while
        ' "localhost" is refused only when the caption is "Add Agent".
        If agent_name.Text = "new" Or Me.Text = "Add Agent" And agent_name.Text = "localhost" Or agent_name.Text = "jalvovel" Or agent_name.Text = "agent" Then
            MsgBox("Please choose a different name")
            Exit Sub
        End If
        If password.Text = "" Then
            MsgBox("Please enter a password.")
            Exit Sub
        End If
        ' A hostname is required only for remote non-localhost agents; localhost never uses the
        ' hostname field.
        If allow_remote.Checked And agent_hostname.Text = "" And agent_name.Text <> "localhost" Then
            MsgBox("Please enter the agent hostname.")
            Exit Sub
        End If

        Dim newagent As Boolean = False
        Dim jobname As String = agent_name.Text
        Dim type As String = Me.Tag
        ' The form's Tag marks a new agent, and a new agent may not reuse the name of an existing
        ' registry key.
        If type = "new" Then
            If RegistryBits.Reg_CheckSubkey("agents\" & agent_name.Text) Then
                MsgBox("A agent already exists with that name, please choose a different name")
                Exit Sub
            End If
            newagent = True
        End If
        ' The password is stored as the Base64 text of an MD5 hash over its ASCII bytes. Every
        ' distinct non-localhost store destination used by this agent's tasks then gets one
        ' "remote|dest|add|agent|task|" message. remlist removes duplicates, so only the first
        ' task found per destination is sent. Example: tasks A and B both stored on srv1, and C on
        ' localhost, send one message, for srv1 with task A.
        If password.Text <> "ADUMMYPW" Then

            Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim pass_string As String = password.Text


            Dim ByteSourceText() As Byte = System.Text.Encoding.ASCII.GetBytes(pass_string)
            Dim ByteHash() As Byte
            Dim ByteHash_string As String
            ByteHash = MD5.ComputeHash(ByteSourceText)
            ByteHash_string = Convert.ToBase64String(ByteHash)
            RegistryBits.Reg_WriteValue("agents\" & jobname & "\settings", "pass", ByteHash_string)
            If RegistryBits.Reg_CheckSubkey("agents\" & jobname & "\tasks\") Then
                Dim remlist As New List(Of String)
                For Each taskname As String In RegistryBits.Reg_GetSubkey("agents\" & jobname & "\tasks\").GetSubKeyNames()

                    Dim destname As String = RegistryBits.Reg_ReadValue("agents\" & jobname & "\tasks\" & taskname, "store")
                    If destname <> "localhost" And Not remlist.Contains(destname) Then
                        frontend.send("remote|" & destname & "|add|" & jobname & "|" & taskname & "|")
                        remlist.Add(destname)
                    End If
                Next
            End If
        End If
        ' Turning remote off sends the "0" message, clears the address and port values, and drops
        ' the agent from the task form's store list. Any task on any agent whose store is this
        ' agent is then deleted, along with its Details row, which is keyed "agent|task".
        If allow_remote.Checked = False And agent_name.Text <> "localhost" Then
            frontend.send("remote|" & jobname & "|0|")
            RegistryBits.Reg_WriteValue("agents\" & jobname & "\settings", "remote", "0")
            task_settings.store_list.Items.Remove(jobname)
            RegistryBits.Reg_DelValue("agents\" & jobname & "\settings", "address")
            RegistryBits.Reg_DelValue("agents\" & jobname & "\settings", "port")

            If RegistryBits.Reg_CheckSubkey("agents") Then
                Dim filearray As String() = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames()
                For Each agent_dir_name As String In filearray
                    If RegistryBits.Reg_CheckSubkey("agents\" & agent_dir_name & "\tasks\") Then
                        For Each task_name As String In RegistryBits.Reg_GetSubkey("agents\" & agent_dir_name & "\tasks\").GetSubKeyNames()
                            Dim remote_store As String = RegistryBits.Reg_ReadValue("agents\" & agent_dir_name & "\tasks\" & task_name, "store")
                            If remote_store = jobname Then
                                RegistryBits.Reg_DelSubkey("agents\" & agent_dir_name & "\tasks\" & task_name)
                                Dim reslt As ListViewItem = frontend.FindListView(frontend.Details, agent_dir_name & "|" & task_name)
                                If Not reslt Is Nothing Then
                                    frontend.Details.Items.Remove(reslt)

                                End If
                            End If

                        Next
                    End If

                Next
            End If
            ' Column 2 of the agent list holds the role text that matches the remote setting.
            Dim result As ListViewItem = frontend.FindListView(frontend.agent_listview, jobname)
            If Not result Is Nothing Then
                result.SubItems(2).Text = "Source"
            End If


        ElseIf allow_remote.Checked = True And agent_name.Text <> "localhost" Then
            ' Turning remote on sends the port along with the "1" message. The address and port
            ' are saved, and the agent becomes a store choice only if it is not listed already.
            frontend.send("remote|" & jobname & "|1|" & port_box.Text & "|")
            RegistryBits.Reg_WriteValue("agents\" & jobname & "\settings", "remote", "1")
            RegistryBits.Reg_WriteValue("agents\" & jobname & "\settings", "address", agent_hostname.Text)
            RegistryBits.Reg_WriteValue("agents\" & jobname & "\settings", "port", port_box.Text)
            If Not task_settings.store_list.Items.Contains(jobname) Then
                task_settings.store_list.Items.Add(jobname)
            End If
            Dim result As ListViewItem = frontend.FindListView(frontend.agent_listview, jobname)
            If Not result Is Nothing Then
                result.SubItems(2).Text = "Source & Destination"
            End If

        ElseIf agent_name.Text = "localhost" Then
            ' Localhost changes only the global port, and "newport" is sent only when the value
            ' really changed, so saving an unchanged port sends nothing.
            Dim old_port As String = RegistryBits.Reg_ReadValue("settings", "port")
            If old_port <> port_box.Text Then
                RegistryBits.Reg_WriteValue("settings", "port", port_box.Text)
                frontend.send("newport|" & port_box.Text & "|")
            End If
        End If


        ' A new agent gets a row with columns name, "Offline", role and drive summary, and is
        ' added as a choice in the task form's ComboBox1.
        If newagent Then
            Dim newitem As New ListViewItem
            newitem.Text = jobname
            newitem.Tag = jobname
            newitem.SubItems.Add("Offline")
            If allow_remote.Checked Then
                newitem.SubItems.Add("Source & Destination")
            Else
                newitem.SubItems.Add("Source")

            End If
            If RegistryBits.Reg_CheckSubkey("agents\" & jobname & "\drives") Then

                ' Each value under the agent's drives key is named after a drive and holds
                ' "free|percent". Example: C with "20GB|40" adds " - C 20GB (40%)". Substring(3)
                ' then strips the leading " - " from the joined text.
                Dim drive_list As String() = RegistryBits.Reg_GetSubkey("agents\" & jobname & "\drives").GetValueNames()
                Dim used_string As String = Nothing
                For Each drive As String In drive_list
                    Dim drivestring As String = RegistryBits.Reg_ReadValue("agents\" & jobname & "\drives", drive)
                    Dim freespace As String = drivestring.Remove(drivestring.IndexOf("|"))
                    Dim percent_free As String = drivestring.Substring(drivestring.IndexOf("|") + 1)
                    used_string = used_string & " - " & drive & " " & freespace & " (" & percent_free & "%)"
                Next
                newitem.SubItems.Add(used_string.Substring(3))
            Else
                newitem.SubItems.Add("")
            End If

            frontend.agent_listview.Items.Add(newitem)
            task_settings.ComboBox1.Items.Add(jobname)


        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks each key typed into the agent name against the "English with Numbers" rule. A refused
    ''' key beeps and has its character replaced, and a valid key passes through unchanged.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles agent_name.KeyPress
        Dim intFlag As Boolean = True
        Dim result As Boolean
        result = Char_Validation.ValidateChar(e.KeyChar, "English with Numbers", sender, e)
        Select Case result
            ' intFlag is always True, so the second case matches every accepted key.
            Case False : Beep() : e.KeyChar = ""
            Case intFlag : Exit Sub
        End Select

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checking the box always resets the port to 443. This handler also fires while VisibleChanged
    ''' sets Checked, which is why that code writes the stored port afterwards.
    ''' </summary>
    Private Sub allow_remote_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles allow_remote.CheckedChanged
        If allow_remote.Checked Then
            agent_hostname.Enabled = True
            port_box.Enabled = True
            port_box.Text = "443"
            network_list.Enabled = True
            add_network.Enabled = True
        Else
            agent_hostname.Enabled = False
            port_box.Enabled = False
            network_list.Enabled = False
            add_network.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Prepares the shared NetworkSettings form for a new share by setting its Name and Tag to
    ''' "new" and clearing its fields. The password box gets the same placeholder the agent form
    ''' uses, then the form opens modally.
    ''' </summary>
    Private Sub add_network_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles add_network.Click
        NetworkSettings.Name = "new"
        NetworkSettings.Tag = "new"
        NetworkSettings.Text = "Add Network Resource"
        NetworkSettings.shareaddress.Text = ""
        NetworkSettings.shareaddress.Enabled = True
        NetworkSettings.ShareList.Items.Clear()
        NetworkSettings.username_textbox.Text = ""
        NetworkSettings.password_box.Text = "ADUMMYPW"
        NetworkSettings.ShowDialog()

    End Sub

    ''' <summary>
    ''' Opens the NetworkSettings form for the selected share, passing the share name as its Name,
    ''' Tag and address; the double-click handler below does the same.
    ''' </summary>
    Private Sub edit_network_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles edit_network.Click
        If network_list.SelectedItem Is Nothing Then Exit Sub
        Dim selected As String = network_list.SelectedItem
        NetworkSettings.Name = selected
        NetworkSettings.Tag = selected
        NetworkSettings.shareaddress.Text = selected
        NetworkSettings.ShowDialog()
    End Sub

    Private Sub rem_network_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rem_network.Click
        If network_list.SelectedItem Is Nothing Then Exit Sub
        Dim selected As String = network_list.SelectedItem
        If MsgBox("Are you sure you want to remove " & selected, MsgBoxStyle.YesNo, "Confirm Removal") = MsgBoxResult.Yes Then

            ' Deletes the share's subkey, and also the parent network key once it has no subkeys
            ' left, so VisibleChanged's Reg_CheckSubkey test sees no network key when no shares
            ' remain.
            If RegistryBits.Reg_CheckSubkey("agents\" & agent_name.Text & "\network\" & selected) Then

                RegistryBits.Reg_DelSubkey("agents\" & agent_name.Text & "\network\" & selected)
                If RegistryBits.Reg_GetSubkey("agents\" & agent_name.Text & "\network").SubKeyCount = 0 Then RegistryBits.Reg_DelSubkey("agents\" & agent_name.Text & "\network")

            End If

            ' Tasks record their share in "uncname", and each task on this agent that uses the
            ' removed share is deleted with its Details row.
            If RegistryBits.Reg_CheckSubkey("agents\" & agent_name.Text & "\tasks") Then
                Dim folders As String() = RegistryBits.Reg_GetSubkey("agents\" & agent_name.Text & "\tasks").GetSubKeyNames()
                For Each taskfolder As String In folders
                    Dim uncname As String = RegistryBits.Reg_ReadValue("agents\" & agent_name.Text & "\tasks\" & taskfolder, "uncname")

                    If uncname = selected Then
                        RegistryBits.Reg_DelSubkey("agents\" & agent_name.Text & "\tasks\" & taskfolder)
                        Dim reslt As ListViewItem = frontend.FindListView(frontend.Details, agent_name.Text & "|" & taskfolder)
                        If Not reslt Is Nothing Then
                            frontend.Details.Items.Remove(reslt)
                        End If

                    End If
                Next
            End If

            network_list.Items.Remove(selected)
            frontend.ServerLog("Server", "Successfully removed network " & selected)
        End If
    End Sub

    ''' <summary>
    ''' Enables edit and remove only while an item is selected. The loop keeps the last selected
    ''' item, and on an empty selection SelectedItem stays Nothing.
    ''' </summary>
    Private Sub network_list_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles network_list.SelectedIndexChanged
        Dim SelectedItem As String = Nothing

        For Each Item In network_list.SelectedItems
            SelectedItem = Item
        Next

        If Not SelectedItem Is Nothing Then

            edit_network.Enabled = True
            rem_network.Enabled = True

        Else
            edit_network.Enabled = False
            rem_network.Enabled = False


        End If
    End Sub

    Private Sub network_list_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles network_list.DoubleClick
        If network_list.SelectedItem Is Nothing Then Exit Sub
        Dim selected As String = network_list.SelectedItem
        NetworkSettings.Name = selected
        NetworkSettings.Tag = selected
        NetworkSettings.shareaddress.Text = selected
        NetworkSettings.ShowDialog()
    End Sub
End Class
