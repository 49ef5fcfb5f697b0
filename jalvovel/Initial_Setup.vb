' First-run installer that prepares either an agent or a server. Both paths register a Windows
' service through sc.exe, then launch jalvovel.exe. The server path also writes default schedule,
' filter and settings values and starts the service before launching the front end. CreateService
' closes this form at its end, but the calling method keeps running its later steps.
Imports elvono.RegistryBits
Imports elvono.ycommon

Public Class Initial_Setup

#Region "Variables"

	''' <summary>
	''' Joined directly with file names, so it is expected to end with a directory separator.
	''' </summary>
	Dim app_path As String = AppDomain.CurrentDomain.BaseDirectory

#End Region

#Region "Setup"

	Private Sub AgentSetup()
		Reg_CreateKey("settings")

		CreateService()

		StartFrontend()
	End Sub

	Private Sub ServerSetup()
		Reg_WriteValue("schedules\Default\days", "day1", "nothing")
		Reg_WriteValue("schedules\Default\days", "day2", "nothing")
		Reg_WriteValue("schedules\Default\days", "day3", "nothing")
		Reg_WriteValue("schedules\Default\days", "day4", "nothing")
		Reg_WriteValue("schedules\Default\days", "day5", "nothing")
		Reg_WriteValue("schedules\Default\times", "time2", "nothing")

		Reg_WriteValue("settings", "server", "1")

		Reg_WriteValue("filters\Default", "type", "0")
		Reg_WriteValue("filters\Default\patterns", "$RECYCLE.BIN", "nothing")
		Reg_WriteValue("filters\Default\patterns", "System Volume Information", "nothing")
		Reg_WriteValue("filters\Default\patterns", "hiberfil.sys", "nothing")
		Reg_WriteValue("filters\Default\patterns", "pagefile.sys", "nothing")

		CreateService()

		NetStartService()

		StartFrontend()
	End Sub

	Private Sub CreateService()
		Dim servicePs As Process
		' sc.exe needs the space after "start=" and "binPath="; the doubled quotes keep a path
		' with spaces intact.
		servicePs = GetSystemExe("sc.exe", True, False, False, False, "create Jalvovel start= auto binPath= """ & app_path & "yservice.exe""", False, False)
		servicePs.Start()
		servicePs.WaitForExit()

		Dim failurePs As Process
		' After a failure the service restarts after 60000 ms, i.e. 60 seconds.
		failurePs = GetSystemExe("sc.exe", True, False, False, False, "failure Jalvovel reset= 0 actions= restart/60000", False, False)
		failurePs.Start()
		failurePs.WaitForExit()

		Me.Close()
	End Sub

	Private Sub NetStartService()
		Dim servicePs As Process
		servicePs = GetSystemExe("net.exe", True, False, False, False, "start jalvovel", False, False)
		servicePs.Start()
		servicePs.WaitForExit()
	End Sub

	Private Sub StartFrontend()
		Dim proc As ProcessStartInfo = New ProcessStartInfo(app_path & "jalvovel.exe")
		proc.UseShellExecute = True
		Dim execute As Process
		execute = New Process
		execute.StartInfo = proc
		execute.Start()
	End Sub

#End Region

#Region "Events"

	Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
		Me.Close()
	End Sub

	Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
		' With neither option checked, clicking does nothing.
		If AgentRadio.Checked Then
			AgentSetup()
		ElseIf ServerRadio.Checked Then
			ServerSetup()
		End If
	End Sub

#End Region

End Class
