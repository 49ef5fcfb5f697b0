' A dialog for editing a named exclude list of 'Like' patterns, with rules held in a list box.
' Each time the form is shown, it reloads the rules from the registry subkey
' "filters\<name>\patterns", where each rule is a value name. The add, edit and delete buttons
' change only the list box. OK checks the name and rules and rewrites the registry subkey. On a
' rename it also updates every task that refers to the list, and the Excludes checklist on
' task_settings.
Imports elvono

Public Class Lists


#Region "Exclude buttons"
    ''' <summary>
    ''' Does nothing when no rule is selected, so it needs no prompt.
    ''' </summary>
    Private Sub DeleteExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DelSubExclude.Click
        If Not Exclude_List_box.SelectedItem Is Nothing Then
            Exclude_List_box.Items.Remove(Exclude_List_box.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' InputBox returns "" on Cancel or on empty input, and both are ignored. Exact duplicates and
    ''' rules containing "+" or ":::" are refused with a message.
    ''' </summary>
    Private Sub ExcludeAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddSubExclude.Click
        Dim sNew As String
        sNew = InputBox("Filter files / directories" & vbCrLf & vbCrLf & "e.g" & vbCrLf & "*.mp3 filters all mp3" & vbCrLf & "*\<filename> filters all files with that name." & vbCrLf & vbCrLf & "Please consult MSDN for more uses of 'Like' matches", "Add filter rule")
        If sNew <> "" Then
            If Exclude_List_box.Items.Contains(sNew) Then
                MsgBox(sNew & " already present in exclude list")
            ElseIf (sNew.Contains("+") Or sNew.Contains(":::")) Then
                MsgBox(sNew & " contains illegal character(s). No '+' or ':::' is allowed.")
            Else
                Exclude_List_box.Items.Add(sNew)
            End If
        End If

    End Sub
    ''' <summary>
    ''' The duplicate check is skipped when the text is unchanged, so confirming the same rule is
    ''' not reported as a clash.
    ''' </summary>
    Private Sub ExcludeEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditSubExclude.Click
        If Not Exclude_List_box.SelectedItem Is Nothing Then
            Dim sContent As String = Exclude_List_box.SelectedItem
            Dim sNew As String
            sNew = InputBox("Filter files / directories" & vbCrLf & vbCrLf & "e.g" & vbCrLf & "*.mp3 filters all mp3" & vbCrLf & "*\<filename> filters all files with that name." & vbCrLf & vbCrLf & "Please consult MSDN for more uses of 'Like' matches", "Edit filter rule", sContent)
            If sNew <> "" Then
                If sNew <> sContent And Exclude_List_box.Items.Contains(sNew) Then
                    MsgBox(sNew & " already present in exclude list")
                ElseIf (sNew.Contains("+") Or sNew.Contains(":::")) Then
                    MsgBox(sNew & " contains illegal character(s). No '+' or ':::' is allowed.")
                Else
                    ' The old rule is removed and the new one appended, so an edited rule moves to
                    ' the end of the list.
                    If Exclude_List_box.Items.Contains(sContent) Then Exclude_List_box.Items.Remove(sContent)
                    Exclude_List_box.Items.Add(sNew)
                End If
            End If
        Else
            MsgBox("Please select item to edit")
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Closes without writing anything, so the registry and task_settings keep their previous
    ''' state.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' The checks run in order: the name must not be empty or "new", there must be at least one
    ''' rule, and the name must not already be in Excludes. A name that already exists passes only
    ''' if it equals Me.Tag.
    ''' </summary>
    Private Sub ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ok.Click
        If ExcludeName.Text = "" Or ExcludeName.Text = "new" Then
            MsgBox("Please choose a name for this list")
            Exit Sub
        ElseIf Exclude_List_box.Items.Count = 0 Then
            MsgBox("No rules in this list")
            Exit Sub
        ElseIf (task_settings.Excludes.Items.Contains(ExcludeName.Text) And Not Me.Tag = ExcludeName.Text) Then
            MsgBox("A list with this name already exisits, please chose another")
            Exit Sub
        End If

        ' Me.Name is taken as the list's current registry name, and "new" marks a list that has
        ' not been saved yet.
        Dim oldname As String = Me.Name
        Dim newname As String = ExcludeName.Text

        ' On a rename the old filters key is dropped and every task whose "¬"-separated "lists"
        ' value names the old list is rewritten to the new name; a new list ("new") or an
        ' unchanged name skips this.
        If Not (oldname = newname Or oldname = "new") Then
            If RegistryBits.Reg_CheckSubkey("filters\" & oldname) Then RegistryBits.Reg_DelSubkey("filters\" & oldname)
            If RegistryBits.Reg_CheckSubkey("agents") Then

                For Each agent As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames
                    If RegistryBits.Reg_CheckSubkey("agents\" & agent & "\tasks") Then
                        For Each task As String In RegistryBits.Reg_GetSubkey("agents\" & agent & "\tasks").GetSubKeyNames
                            Dim lists As String = RegistryBits.Reg_ReadValue("agents\" & agent & "\tasks\" & task, "lists")
                            ' A "lists" value of "FALSE" is treated as a task with no lists.
                            If Not lists = "FALSE" Then
                                Dim new_list As String = Nothing
                                Dim found_rec As Boolean = False
                                ' Every occurrence of the old name is replaced. If none is found,
                                ' the task's value is left untouched.
                                For Each l As String In Split(lists, "¬")
                                    If l = oldname Then
                                        ' Each entry is prefixed with "¬", so "a¬old¬b" renamed to
                                        ' "x" builds "¬a¬x¬b", trimmed to "a¬x¬b" below.
                                        new_list = new_list & "¬" & newname
                                        found_rec = True
                                    Else
                                        new_list = new_list & "¬" & l
                                    End If
                                Next
                                If found_rec Then
                                    new_list = new_list.Substring(1) 'get rid of the leading spurious ¬
                                    RegistryBits.Reg_WriteValue("agents\" & agent & "\tasks\" & task, "lists", new_list)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
            ' Only the old entry is dropped here; the new name is added and checked further down.
            jalvovel.task_settings.Excludes.Items.Remove(oldname)
        Else
            ' The existing subkey is deleted before the rules are rewritten, so rules removed in
            ' the dialog do not survive in the registry.
            If RegistryBits.Reg_CheckSubkey("filters\" & newname) Then RegistryBits.Reg_DelSubkey("filters\" & newname)
        End If

        ' Each rule becomes a value name whose data is the placeholder "nothing"; only the value
        ' names are read back when the form is shown.
        For Each rule In Exclude_List_box.Items
            RegistryBits.Reg_WriteValue("filters\" & newname & "\patterns", rule, "nothing")
        Next
        If Not jalvovel.task_settings.Excludes.Items.Contains(newname) Then
            jalvovel.task_settings.Excludes.Items.Add(newname)
        End If
        ' The saved list always ends up checked in the Excludes checklist, whether it was added or
        ' already there.
        jalvovel.task_settings.Excludes.SetItemChecked(jalvovel.task_settings.Excludes.Items.IndexOf(newname), True)

        Me.Close()
    End Sub

    ''' <summary>
    ''' This runs on every show and hide, but only a show reloads anything. Clearing the list box
    ''' first keeps rules from an earlier use of the form from carrying over.
    ''' </summary>
    Private Sub Lists_VisibleChanged(sender As System.Object, e As System.EventArgs) Handles Me.VisibleChanged

        If Me.Visible Then
            ExcludeName.Text = Me.Name
            Exclude_List_box.Items.Clear()

            If Not Me.Tag = "New List" Then 'don't try and populate a new list
                Dim listname As String = Me.Name
                ' Nothing is loaded when the list has no filters subkey, so the dialog opens with
                ' an empty rule list.
                If RegistryBits.Reg_CheckSubkey("filters\" & listname) Then
                    Dim pattern As String = Nothing
                    For Each rule In RegistryBits.Reg_GetSubkey("filters\" & listname & "\patterns").GetValueNames
                        Exclude_List_box.Items.Add(rule)
                    Next
                End If
            End If

        End If
    End Sub
End Class
