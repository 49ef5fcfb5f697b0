' Shows the agent's log and the state of the jalvovel service, and opens AgentSetup when needed.
' Load fills the log list, restores the saved window state and opens setup if the server address
' or agent name read as "FALSE". The loading flag stays True until Shown, so SizeChanged saves the
' maximized state only after startup.
Imports elvono.RegistryBits
Imports elvono.ycommon

Public Class AgentStatus

#Region "Variables"

	Private loading As Boolean = True

#End Region


#Region "Form Events"

	Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
		AgentSetup.ShowDialog()
	End Sub

	Private Sub AgentStatus_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		For Each Line As String In ReadLog()
			If Line IsNot Nothing Then
				' Lines already in the list are skipped, so a repeated log line appears once.
				If Not loglist.Items.Contains(Line) Then loglist.Items.Add(Line)
			End If
		Next

		' Selects the newest entry; an empty log gives -1, which leaves nothing selected.
		loglist.SelectedIndex = loglist.Items.Count - 1

		Dim FormSize As String = Reg_ReadValue("settings", "size")
		If FormSize = "2" Then
			Me.WindowState = FormWindowState.Maximized
		Else
			Me.WindowState = FormWindowState.Normal
		End If

		If Reg_ReadValue("settings", "serveraddress") = "FALSE" Or Reg_ReadValue("settings", "agentname") = "FALSE" Then
			AgentSetup.ShowDialog()
		End If
	End Sub

	Private Sub AgentStatus_Shown(sender As Object, e As EventArgs) Handles Me.Shown
		loading = False
	End Sub

	''' <summary>
	''' Stores 2 for maximized and 1 otherwise, the values Load compares against.
	''' </summary>
	Private Sub AgentStatus_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
		If loading = False Then
			If Me.WindowState = FormWindowState.Maximized Then
				Reg_WriteValue("settings", "size", 2)
			Else
				Reg_WriteValue("settings", "size", 1)
			End If
		End If
	End Sub

	Private Sub Updater_Tick(sender As Object, e As EventArgs) Handles Updater.Tick
		serverstatus.Text = GetServiceStatus("jalvovel")
	End Sub

#End Region


End Class
