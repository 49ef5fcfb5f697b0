' Edits one schedule kept in the registry under "schedules\<name>", whose "tasks", "times" and
' "days" subkeys hold their data only in value names. When the form is shown it clears the time
' and day checkboxes and ticks those stored for the schedule named in the form's Tag. Saving
' deletes the schedule's whole key and rebuilds it from the ticked boxes, keeping its task list.
' It then recalculates each task's next run through frontend and checks the schedule in
' task_settings.schedule_list.
Imports elvono

Public Class schedule_settings

	Private Sub save_Click(sender As Object, e As EventArgs) Handles save.Click
		If schedulename_box.Text = "" Or schedulename_box.Text = "new" Then
			MsgBox("Please choose a name for this schedule")
		Else
			Dim times, days As Boolean
			' oldname comes from the form's Name, not from the Tag shown in the name box, and
			' decides whether this save is a rename.
			Dim oldname As String = Me.Name
			Dim newname As String = schedulename_box.Text
			Dim tasks As New List(Of String)
			times = False
			days = False

			' A day and a time must be ticked; this is checked before the old schedule is touched.
			For i As Integer = 0 To 23
				If DirectCast(frontend.FindControl(Me, GetType(CheckBox), "time" + i.ToString), CheckBox).Checked Then times = True
			Next
			For i As Integer = 0 To 6
				If DirectCast(frontend.FindControl(Me, GetType(CheckBox), "day" + i.ToString), CheckBox).Checked Then days = True
			Next
			If times = False Or days = False Then
				MsgBox("Please select at least one day and one time fields")
				Exit Sub
			End If

			' On a rename the tasks are read from the old key before that whole key is deleted, so
			' they can be written again under the new name.
			If oldname <> newname And oldname <> "new" Then
				'deleta old schedule
				If RegistryBits.Reg_CheckSubkey("schedules\" + oldname + "\tasks") Then
					For Each task As String In RegistryBits.Reg_GetSubkey("schedules\" + oldname + "\tasks").GetValueNames
						tasks.Add(task)
					Next
				End If
				If RegistryBits.Reg_CheckSubkey("schedules\" + oldname) Then
					RegistryBits.Reg_DelSubkey("schedules\" + oldname)
				End If
				If task_settings.schedule_list.Items.Contains(oldname) Then
					task_settings.schedule_list.Items.Remove(oldname)
				End If
			Else
				'oldname = newname or "new"
				'load tasks
				If RegistryBits.Reg_CheckSubkey("schedules\" + newname + "\tasks") Then
					' Saving under the same name also deletes the key first, so boxes that were
					' unticked leave no stored time or day; the task names are kept in memory.
					For Each task As String In RegistryBits.Reg_GetSubkey("schedules\" + newname + "\tasks").GetValueNames
						tasks.Add(task)
					Next
				End If
				'del old settings
				If RegistryBits.Reg_CheckSubkey("schedules\" + newname) Then
					RegistryBits.Reg_DelSubkey("schedules\" + newname)
				End If
			End If

			'save tasks
			For Each task As String In tasks
				' Only the value name matters; each task is stored as "taskname::methodname" with
				' a placeholder value.
				RegistryBits.Reg_WriteValue("schedules\" + newname + "\tasks", task, "nothing")
			Next

			'save times
			Dim el As Control
			Dim iloop As Integer = 0
			' Walks time0, time1 and so on until FindControl returns Nothing, and stores each
			' ticked box's own name as the value name, which the load on show matches back to its
			' control.
			el = frontend.FindControl(Me, GetType(CheckBox), "time" + iloop.ToString)
			Do Until el Is Nothing
				If DirectCast(el, CheckBox).CheckState = CheckState.Checked Then
					RegistryBits.Reg_WriteValue("schedules\" + newname + "\times", el.Name, "nothing")
					times = True
				End If
				iloop += 1
				el = frontend.FindControl(Me, GetType(CheckBox), "time" + iloop.ToString)
			Loop
			'save days
			iloop = 0
			el = frontend.FindControl(Me, GetType(CheckBox), "day" + iloop.ToString)
			Do Until el Is Nothing
				If DirectCast(el, CheckBox).CheckState = CheckState.Checked Then
					RegistryBits.Reg_WriteValue("schedules\" + newname + "\days", el.Name, "nothing")
					days = True
				End If
				iloop += 1
				el = frontend.FindControl(Me, GetType(CheckBox), "day" + iloop.ToString)
			Loop

			'close if we're done
			If times = False Or days = False Then
				MsgBox("Please select at least one day and one time fields")
			Else
				'reload task runtimes
				For Each task As String In tasks
					' For example "backup::daily" gives CalculateNextRuntime("backup", "daily")
					' against the schedule just written.
					Dim l() As String = Split(task, "::") 'taskname/methodname
					frontend.CalculateNextRuntime(l(0), l(1))
				Next
				'add the schedule to the list (if not present) and select it
				If Not task_settings.schedule_list.Items.Contains(newname) Then
					task_settings.schedule_list.Items.Add(newname)
				End If
				' The index is looked up again because the name may just have been appended.
				task_settings.schedule_list.SetItemChecked(task_settings.schedule_list.Items.IndexOf(newname), True)
				'close
				Me.Close()
			End If
		End If
	End Sub

	Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles schedulename_box.KeyPress
		' A rejected key beeps and is replaced, so it never reaches the name box.
		If Char_Validation.ValidateChar(e.KeyChar, "English with Numbers", sender, e) = False Then
			Beep()
			e.KeyChar = ""
		End If
	End Sub

	Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
		Me.Close()
	End Sub

	Private Sub schedule_settings_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
		If Me.Visible = True Then
			'reset the checkboxes
			Dim i As Integer = 0
			Do
				Dim el As Control = frontend.FindControl(Me, GetType(CheckBox), "time" + i.ToString)
				If Not el Is Nothing Then
					DirectCast(el, CheckBox).Checked = False
				End If
				i += 1
			Loop Until i >= 24
			Dim j As Integer = 0
			Do
				Dim el As Control = frontend.FindControl(Me, GetType(CheckBox), "day" + j.ToString)
				If Not el Is Nothing Then
					DirectCast(el, CheckBox).Checked = False
				End If
				j += 1
			Loop Until j >= 7

			' The Tag carries the schedule name to open; "New Schedule" loads no stored state.
			schedulename_box.Text = Me.Tag

			'check those already in the schedule
			If Not Me.Tag = "New Schedule" Then
				Dim name As String = schedulename_box.Text
				Dim root As String = "schedules\" + name
				If RegistryBits.Reg_CheckSubkey(root) Then
					Dim overridetext As String = Nothing
					If RegistryBits.Reg_CheckSubkey(root + "\times") Then
						For Each Time As String In RegistryBits.Reg_GetSubkey(root + "\times").GetValueNames
							' Stored names such as "time5" are control names, so each finds its
							' box directly; names with no matching box are ignored.
							Dim objt As CheckBox = frontend.FindControl(Me, GetType(CheckBox), Time)
							If Not objt Is Nothing Then
								objt.Checked = True
							End If
						Next
					End If
					If RegistryBits.Reg_CheckSubkey(root + "\days") Then
						For Each day As String In RegistryBits.Reg_GetSubkey(root + "\days").GetValueNames
							Dim objd As CheckBox = frontend.FindControl(Me, GetType(CheckBox), day)
							If Not objd Is Nothing Then
								objd.Checked = True
							End If
						Next
					End If
				End If
			End If
		End If
	End Sub
End Class
