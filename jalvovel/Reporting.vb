''' <summary>
''' Edits the settings for a scheduled email report, keeps them in the registry under
''' reports\settings, and reloads them each time the form is shown. Saving checks five text fields
''' and requires at least one ticked time box and one ticked day box. It then deletes the whole
''' settings subkey and writes it again: each ticked box's name becomes a value name under times or
''' days, and each text field becomes a named value. Showing the form unticks every box, then ticks
''' each box whose name is stored, or fills in defaults when no settings exist. The test and clear
''' buttons write nothing to the registry themselves; they pass commands through frontend.send.
''' </summary>
Public Class Reporting
    ''' <summary>
    ''' Everything is checked before anything is written, so a refused save leaves the stored
    ''' settings as they were. The checks stop at the first empty field, so each click shows at most
    ''' one message.
    ''' </summary>
    Private Sub save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save.Click
        If emailaddress.Text = "" Then
            MsgBox("Please chose a destination email address")
            Exit Sub
        End If

        If smtp_server.Text = "" Then
            MsgBox("Please set the smtp server")
            Exit Sub
        End If

        If smtp_port.Text = "" Then
            MsgBox("Please set the smtp port")
            Exit Sub
        End If

        If subject.Text = "" Then
            MsgBox("Please set the email subject")
            Exit Sub
        End If

        If emailfrom.Text = "" Then
            MsgBox("Please chose a from email address")
            Exit Sub
        End If

        'check either day and time are checked
        Dim dayset As Boolean = False
        ' Both flags must end True for the save to go on. Each scan stops at the first ticked box,
        ' because one is enough.
        Dim timeset As Boolean = False
        Dim i As Integer = 0
        ' Boxes are found by name in order (time0, time1, …) until FindControl returns Nothing, so
        ' a gap ends the scan. With time0 to time2 present and time3 missing, time4 is never
        ' looked at. If time0 itself is missing, timeset stays False and the save is refused.
        Dim control As Control = frontend.FindControl(Me, GetType(CheckBox), "time" & Convert.ToString(i))
        Do Until control Is Nothing
            Dim check As CheckBox = CType(control, CheckBox)
            If check.CheckState = CheckState.Checked Then
                timeset = True
                Exit Do
            End If
            i = i + 1
            control = frontend.FindControl(Me, GetType(CheckBox), "time" & Convert.ToString(i))
        Loop
        i = 0
        control = frontend.FindControl(Me, GetType(CheckBox), "day" & Convert.ToString(i))
        Do Until control Is Nothing
            Dim check As CheckBox = CType(control, CheckBox)
            If check.CheckState = CheckState.Checked Then
                dayset = True
                Exit Do
            End If
            i = i + 1
            control = frontend.FindControl(Me, GetType(CheckBox), "day" & Convert.ToString(i))
        Loop
        ' The save is refused if either group has no ticked box. For example, two ticked times and
        ' no ticked days still show this message.
        If Not dayset Or Not timeset Then
            MsgBox("Please set a day and time to run the report")
            Exit Sub
        End If

        'clear exiting keys
        If elvono.RegistryBits.Reg_CheckSubkey("reports\settings") Then elvono.RegistryBits.Reg_DelSubkey("reports\settings")

        'loop through times
        i = 0
        ' The old subkey was just deleted, so times and days unticked since the last save are
        ' dropped and only boxes ticked now are written. Each ticked box's own name becomes the
        ' value name, and its data is a fixed placeholder that the load never reads.
        control = frontend.FindControl(Me, GetType(CheckBox), "time" & Convert.ToString(i))
        Do Until control Is Nothing
            Dim check As CheckBox = CType(control, CheckBox)
            If check.CheckState = CheckState.Checked Then
                elvono.RegistryBits.Reg_WriteValue("reports\settings\times", check.Name, "nothing")
            End If
            i = i + 1
            control = frontend.FindControl(Me, GetType(CheckBox), "time" & Convert.ToString(i))
        Loop

        'loop through days
        i = 0
        control = frontend.FindControl(Me, GetType(CheckBox), "day" & Convert.ToString(i))
        Do Until control Is Nothing
            Dim check As CheckBox = CType(control, CheckBox)
            If check.CheckState = CheckState.Checked Then
                elvono.RegistryBits.Reg_WriteValue("reports\settings\days", check.Name, "nothing")
            End If
            i = i + 1
            control = frontend.FindControl(Me, GetType(CheckBox), "day" & Convert.ToString(i))
        Loop

        'save values
        elvono.RegistryBits.Reg_WriteValue("reports\settings", "email_address", emailaddress.Text)
        ' These values sit beside the times and days subkeys. VisibleChanged reads them back by
        ' these same names.
        elvono.RegistryBits.Reg_WriteValue("reports\settings", "smtp_server", smtp_server.Text)
        elvono.RegistryBits.Reg_WriteValue("reports\settings", "email_from", emailfrom.Text)
        elvono.RegistryBits.Reg_WriteValue("reports\settings", "email_subject", subject.Text)
        elvono.RegistryBits.Reg_WriteValue("reports\settings", "smtp_port", smtp_port.Text)
        ' The form closes only after a full save; every earlier exit leaves it open so the user
        ' can correct the input.
        Me.Close()
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles emailaddress.KeyPress, emailfrom.KeyPress
        ' ValidateChar decides by the named rule set. A rejected key beeps and its character is
        ' overwritten before the box receives it. Both address boxes share this handler.
        Dim valid As Boolean = elvono.Char_Validation.ValidateChar(Convert.ToString(e.KeyChar), "English with Numbers for emails", sender, e)
        Select Case valid
            Case False
                Beep()
                e.KeyChar = CChar(vbNullString)
            Case True
                Exit Sub
        End Select
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles smtp_port.KeyPress
        ' Works the same way as the address handler, but with the "Numbers" rule set, so the port
        ' box takes only what that set allows.
        Dim valid As Boolean = elvono.Char_Validation.ValidateChar(Convert.ToString(e.KeyChar), "Numbers", sender, e)
        Select Case valid
            Case False
                Beep()
                e.KeyChar = CChar(vbNullString)
            Case True
                Exit Sub
        End Select
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the same five checks as saving, but needs no day or time and writes nothing to the
    ''' registry. It sends a request to report now: the command name followed by the five fields in
    ''' a fixed order, each ended by "|".
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        If emailaddress.Text = "" Then
            MsgBox("Please chose a destination email address")
            Exit Sub
        End If

        If smtp_server.Text = "" Then
            MsgBox("Please set the smtp server")
            Exit Sub
        End If

        If smtp_port.Text = "" Then
            MsgBox("Please set the smtp port")
            Exit Sub
        End If

        If subject.Text = "" Then
            MsgBox("Please set the email subject")
            Exit Sub
        End If

        If emailfrom.Text = "" Then
            MsgBox("Please chose a from email address")
            Exit Sub
        End If

        'send testing email
        frontend.send("SendReportNow|" & emailaddress.Text & "|" & smtp_server.Text & "|" & smtp_port.Text & "|" & subject.Text & "|" & emailfrom.Text & "|")
    End Sub

    Private Sub clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clear.Click
        ' The stored settings are cleared through frontend.send, not in the registry here, and the
        ' form closes only if the user answers Yes.
        If (MsgBox("Are you sure you want to clear the reportings settings", MsgBoxStyle.YesNo, "Confirm Removal") = MsgBoxResult.Yes) Then
            'if yes clear settings
            frontend.send("ClearReports|")
            Me.Close()
        End If
    End Sub

    Private Sub Reporting_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' The form is reused, so this runs every time it is shown. Boxes are unticked first so
        ' that ticks left from an earlier showing don't stay when the stored lists are shorter.
        If Me.Visible = True Then
            'clear
            For i As Integer = 0 To 23 Step 1
                ' Uses fixed ranges, 0 to 23 for times and 0 to 6 for days, unlike the open-ended
                ' scans in save. Names with no matching box are skipped.
                Dim control As Control = frontend.FindControl(Me, GetType(CheckBox), "time" & Convert.ToString(i))
                If control IsNot Nothing Then
                    Dim check As CheckBox = CType(control, CheckBox)
                    check.Checked = False
                End If
            Next
            For i As Integer = 0 To 6 Step 1
                Dim control As Control = frontend.FindControl(Me, GetType(CheckBox), "day" & Convert.ToString(i))
                If control IsNot Nothing Then
                    Dim check As CheckBox = CType(control, CheckBox)
                    check.Checked = False
                End If
            Next

            'load all values
            If elvono.RegistryBits.Reg_CheckSubkey("reports\settings") Then
                'load values
                Dim blah As String = Nothing
                Dim type As String = "reports\settings"
                emailaddress.Text = elvono.RegistryBits.Reg_ReadValue(type, "email_address")
                emailfrom.Text = elvono.RegistryBits.Reg_ReadValue(type, "email_from")
                subject.Text = elvono.RegistryBits.Reg_ReadValue(type, "email_subject")
                smtp_server.Text = elvono.RegistryBits.Reg_ReadValue(type, "smtp_server")
                smtp_port.Text = elvono.RegistryBits.Reg_ReadValue(type, "smtp_port")

                'load times
                If elvono.RegistryBits.Reg_CheckSubkey(type & "\times") Then
                    ' Each stored value name is used directly as a checkbox name. Names with no
                    ' matching box on the form are ignored, so stale entries do no harm.
                    For Each Value As String In elvono.RegistryBits.Reg_GetSubkey(type & "\times").GetValueNames
                        Dim control As CheckBox = CType(frontend.FindControl(Me, GetType(CheckBox), Value), CheckBox)
                        If control IsNot Nothing Then
                            control.Checked = True
                        End If
                    Next
                End If

                'load days
                If elvono.RegistryBits.Reg_CheckSubkey(type & "\days") Then
                    For Each Value As String In elvono.RegistryBits.Reg_GetSubkey(type & "\days").GetValueNames
                        Dim control As CheckBox = CType(frontend.FindControl(Me, GetType(CheckBox), Value), CheckBox)
                        If control IsNot Nothing Then
                            control.Checked = True
                        End If
                    Next
                End If
            Else
                'setup default values
                ' The form is reused, so boxes still hold what was there before a Clear.
                emailaddress.Text = "" : emailfrom.Text = "" : smtp_server.Text = ""
                ' These defaults apply only when no settings subkey exists: a fixed subject and
                ' port 25, with the other boxes emptied.
                subject.Text = "Jalvovel backup report"
                smtp_port.Text = "25"
            End If
        End If
    End Sub
End Class
