Imports elvono
Public Class NetworkSettings

    ''' <summary>
    ''' The four checks run in order; the first one that fails shows its message and returns before
    ''' anything is written to the registry.
    ''' </summary>
    Private Sub save_Click(sender As Object, e As EventArgs) Handles save.Click
        If shareaddress.Text = "" Or shareaddress.Text = "<address>" Then
            MsgBox("Please define the address")
            Return
        End If

        ' When an existing entry is edited, the box holds the "ADUMMYPW" placeholder, so this
        ' check passes without a password being typed again.
        If password_box.Text = "" Then
            MsgBox("Please choose a password")
            Return
        End If

        If ShareList.Items.Count = 0 Then
            MsgBox("Please define at least one share")
            Return
        End If

        If username_textbox.Text = "" Then
            MsgBox("Please define the SMB username")
            Return
        End If


        Dim paths As System.Collections.IEnumerator
        Dim keyname As String
        keyname = shareaddress.Text
        ' Entries are stored under agents\<agent name>\network\<address>, with the agent name
        ' taken from the Agent_settings form.
        Dim agentname = Agent_settings.agent_name.Text
        Dim obf As String = Nothing

        ' The key is deleted and rebuilt so that shares removed from the list do not remain; the
        ' stored encrypted password is read first so it can be written back if it was not changed,
        ' and stays Nothing when no key existed.
        If RegistryBits.Reg_CheckSubkey("agents\" + agentname + "\network\" + keyname) Then
            obf = RegistryBits.Reg_ReadValue("agents\" + agentname + "\network\" + keyname, "password")
            RegistryBits.Reg_DelSubkey("agents\" + agentname + "\network\" + keyname)
        End If
        paths = ShareList.Items.GetEnumerator
        Do While (paths.MoveNext())
            Dim pat As String
            pat = paths.Current
            ' Each share becomes a value named "path::" plus the share, with the data "nothing";
            ' only the name is read back on load.
            RegistryBits.Reg_WriteValue("agents\" + agentname + "\network\" + keyname, "path::" + pat, "nothing")
        Loop
        RegistryBits.Reg_WriteValue("agents\" + agentname + "\network\" + keyname, "username", username_textbox.Text)

        ' Only encrypt a newly entered password, otherwise keep the stored one
        If (password_box.Text <> "" And password_box.Text <> "ADUMMYPW") Then
            Dim obfuscated_password As String
            obfuscated_password = elvono.TrippleDes.EncryptTripleDES(password_box.Text, "TrippleDes.EncryptTripleDES$")
            RegistryBits.Reg_WriteValue("agents\" + agentname + "\network\" + keyname, "password", obfuscated_password)
        Else
            ' Writes back the encrypted value read before the delete, so an untouched password
            ' survives the rebuild.
            RegistryBits.Reg_WriteValue("agents\" + agentname + "\network\" + keyname, "password", obf)
        End If
        RegistryBits.Reg_WriteValue("agents\" + agentname + "\network\" + keyname, "domain", domain_textbox.Text)
        ' The address is added to the agent's network list only once, so saving an edit does not
        ' duplicate it.
        If Not Agent_settings.network_list.Items.Contains(keyname) Then
            Agent_settings.network_list.Items.Add(keyname)
        End If
        Me.Close()

    End Sub

    Private Sub NetworkSettings_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            Me.ShareList.Items.Clear()
            ' Tag is either "new" for a blank entry or the address that names the stored key.
            If Me.Tag = "new" Then
                shareaddress.Text = ""
                username_textbox.Text = ""
                password_box.Text = ""
                domain_textbox.Text = ""
            Else
                Dim keyname As String
                keyname = Me.Tag
                password_box.Text = "ADUMMYPW"
                ' The address is the key name, so it is locked while editing.
                shareaddress.Enabled = False
                Dim agentname = Agent_settings.agent_name.Text
                Dim key = RegistryBits.Reg_GetSubkey("agents\" + agentname + "\network\" + keyname)
                Dim sa As String
                Dim md As String()
                md = key.GetValueNames()
                For Each sa In md
                    If sa.StartsWith("path::") Then
                        ' Substring(6) drops the six-character "path::" prefix, so "path::docs"
                        ' lists as "docs".
                        ShareList.Items.Add(sa.Substring(6))
                    End If
                Next
                key.Close()
                username_textbox.Text = RegistryBits.Reg_ReadValue("agents\" + agentname + "\network\" + keyname, "username")
                domain_textbox.Text = RegistryBits.Reg_ReadValue("agents\" + agentname + "\network\" + keyname, "domain")

            End If
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub AddShare_Click(sender As Object, e As EventArgs) Handles AddShare.Click
        Dim sharen As String
        sharen = InputBox("Please give name of the network share", "Add SMB Share")
        ' An empty answer, as when the box is cancelled, adds nothing, and a share already listed
        ' is not added twice.
        If sharen <> "" Then
            If Not ShareList.Items.Contains(sharen) Then
                ShareList.Items.Add(sharen)
            End If
        End If
    End Sub

    Private Sub RemoveShare_Click(sender As Object, e As EventArgs) Handles RemoveShare.Click
        If Not ShareList.SelectedItem Is Nothing Then
            If ShareList.Items.Contains(ShareList.SelectedItem) Then
                ShareList.Items.Remove(ShareList.SelectedItem)
            End If
        End If

    End Sub

    Private Sub ShareList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ShareList.SelectedIndexChanged
        If Not ShareList.SelectedItem Is Nothing Then
            RemoveShare.Enabled = True
        Else
            RemoveShare.Enabled = False
        End If
    End Sub
End Class
