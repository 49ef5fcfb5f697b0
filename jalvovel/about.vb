Imports System.Security.Cryptography
''' <summary>
''' Lets the user enter license details and formats and checks the key, and keeps the registry
''' "settings" values and the on-screen edition labels in step. activate_button_Click checks the key
''' typed in against a hash of the company, email and license count through ValidateKey. If it
''' matches, it saves the four values and can restart the service. Each time the form becomes
''' visible, About_VisibleChanged reads those values back and checks them again with ValidateKey. If
''' the check fails, it clears them and the form falls back to the free-edition display.
''' </summary>
Public Class About


    Private Sub LinkLabel1_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("http://www.vendor.example")
    End Sub

    Private Sub close_button_Click(sender As System.Object, e As System.EventArgs) Handles close_button.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Changes the typed key into upper-case groups of five joined by dashes, keeping at most 20
    ''' key characters. For example, "abcdef" becomes "ABCDE-F". Setting key_box.Text here raises
    ''' this event again. The "done" Tag makes that nested call skip the reformatting and only reset
    ''' the Tag, so the handler does not call itself without end.
    ''' </summary>
    Private Sub TextBox7_TextChanged(sender As System.Object, e As System.EventArgs) Handles key_box.TextChanged
        If key_box.Text.Length > 0 Then
            Dim keystring As String
            keystring = key_box.Text.Replace("-", "")
            If keystring.Length > 20 Then
                keystring = keystring.Remove(20)
            End If
            If Not (key_box.Tag = "done") Then
                Dim key As String = ""
                Dim pos As Integer = 0
                For x = 0 To keystring.Length - 1
                    ' A dash goes in before the characters at positions 5, 10 and 15, because pos
                    ' reaches 5 after every fifth character.
                    If pos = 5 And x > 0 Then
                        key = key + "-" + keystring.Substring(x, 1)
                        pos = 0
                    Else
                        key = key + keystring.Substring(x, 1)
                    End If
                    pos = pos + 1
                Next
                key_box.Tag = "done"
                key_box.Text = UCase(key)
                ' Puts the caret at the end, since replacing Text would otherwise move it. UCase
                ' keeps the length, so key.Length still marks the end.
                key_box.Select(key.Length, 0)
                key_box.Tag = "notdone"
            Else
                key_box.Tag = "notdone"
            End If
        End If
    End Sub

    Private Sub activate_button_Click(sender As System.Object, e As System.EventArgs) Handles activate_button.Click
        If company_name.Text = "" Then
            MsgBox("Please enter your company name as it is on the license")
        ElseIf email_address.Text = "" Then
            MsgBox("Please enter your email address as it is on the license")
        ElseIf key_box.Text.Length < 23 Then
            MsgBox("Invalid key")
        Else
            If ValidateKey(company_name.Text + email_address.Text + license_count.Value.ToString, key_box.Text) Then
                elvono.RegistryBits.Reg_WriteValue("settings", "key", key_box.Text)
                elvono.RegistryBits.Reg_WriteValue("settings", "company", company_name.Text)
                elvono.RegistryBits.Reg_WriteValue("settings", "email", email_address.Text)
                elvono.RegistryBits.Reg_WriteValue("settings", "quantity", license_count.Value.ToString)
                edition.Text = "Licensed"
                frontend.Text = "Jalvovel.NET - Licensed to " + company_name.Text + " - " + email_address.Text
                resource_limit.Text = license_count.Value.ToString()
                If MsgBox("License validated, would you like to restart the service to apply the change?" + vbNewLine + "This will stop any transfers", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Apply changes?") = MsgBoxResult.Yes Then
                    Dim wasrunning As Boolean = False
                    Dim status = elvono.ycommon.GetServiceStatus("jalvovel")
                    If status = "Running" Then
                        wasrunning = True
                        elvono.ycommon.StopService("jalvovel")
                    End If

                    Dim retry As Integer = 0

                    ' Polls every 100 ms, at most 100 times, so it waits about 10 seconds for the
                    ' stop. The service is then started whether or not it reached "Stopped". If it
                    ' was not running, the loop is skipped.
                    While wasrunning And Not (status = "Stopped") And retry < 100

                        System.Threading.Thread.Sleep(100)
                        status = elvono.ycommon.GetServiceStatus("jalvovel")
                        retry += 1
                    End While

                    elvono.ycommon.StartService("jalvovel")
                End If
            Else
                MsgBox("Invalid key")
            End If
        End If
    End Sub

    Public Function ValidateKey(ByVal Instring As String, ByVal Inkey As String) As Boolean
        Dim MD5 As New MD5CryptoServiceProvider()
        ' The input is lowercased first, so the case of the company and email does not change the
        ' key.
        Dim TextToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(LCase(Instring) + "LICENSE_SEED_PLACEHOLDER")
        ' An MD5 hash is 16 bytes, which encode to 24 Base64 characters. The last two are "="
        ' padding.
        Dim HashValue = System.Convert.ToBase64String(MD5.ComputeHash(TextToHash))
        Dim NewString = HashValue
        Dim searchChar = "+"
        Dim searchInt = 20
        While True
            Dim pos = NewString.IndexOf(searchChar)
            If Not pos < 0 Then
                ' Replaces the "+" at pos with the character at index searchInt, keeping the
                ' length at 24. For example, "ab+c…" becomes "ab" + NewString(20) + "c…".
                ' searchInt moves 20, 21, 0, 1, and so on. All "+" are replaced first, then every
                ' "/".
                NewString = NewString.Remove(pos) + NewString.Substring(searchInt, 1) + NewString.Substring(pos + 1, NewString.Length - 1 - pos)
                searchInt = searchInt + 1
                If searchInt > 21 Then
                    searchInt = 0
                End If
            ElseIf searchChar = "+" Then
                searchChar = "/"
            Else
                Exit While
            End If
        End While

        ' Only the first 20 characters are used, grouped as 5-5-5-5 and uppercased. This matches
        ' the form the key box produces.
        Dim OutString = UCase(NewString.Remove(5) + "-" + NewString.Substring(5, 5) + "-" + NewString.Substring(10, 5) + "-" + NewString.Substring(15, 5))

        ' The comparison is case-sensitive. This works because the key box uppercases what is
        ' typed and OutString is uppercased.
        If Inkey = OutString Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub About_VisibleChanged(sender As System.Object, e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            Dim storedkey = elvono.RegistryBits.Reg_ReadValue("settings", "key")
            ' A stored key of "FALSE" is handled as no key saved, so the form shows the free
            ' edition with a resource limit of 2.
            If storedkey = "FALSE" Then
                company_name.Text = ""
                email_address.Text = ""
                license_count.Value = 1
                key_box.Text = ""
                edition.Text = "Free Edition - Non Commercial Use"
                resource_limit.Text = "2"
                frontend.Text = "Jalvovel.NET - Free Edition - Non Commercial Use"
            Else
                Dim storedcompany = elvono.RegistryBits.Reg_ReadValue("settings", "company")
                Dim storedemail = elvono.RegistryBits.Reg_ReadValue("settings", "email")
                Dim storedqty = elvono.RegistryBits.Reg_ReadValue("settings", "quantity")
                ' If any one of the other values reads "FALSE", the handler returns at once. The
                ' fields stay as they were and the agents count is not refreshed.
                If storedcompany = "FALSE" Or storedemail = "FALSE" Or storedqty = "FALSE" Then
                    Return
                End If
                If ValidateKey(storedcompany + storedemail + storedqty, storedkey) Then
                    company_name.Text = storedcompany
                    email_address.Text = storedemail
                    ' Integer.Parse comes after ValidateKey has accepted storedqty as part of the
                    ' hashed string.
                    license_count.Value = Integer.Parse(storedqty)
                    key_box.Text = storedkey
                    edition.Text = "Licensed"
                    resource_limit.Text = storedqty
                    frontend.Text = "Jalvovel.NET - Licensed to " + company_name.Text + " - " + email_address.Text
                Else
                    MsgBox("stored license invalid")
                    company_name.Text = ""
                    email_address.Text = ""
                    license_count.Value = 1
                    key_box.Text = ""
                    edition.Text = "Free Edition - Non Commercial Use"
                    resource_limit.Text = "2"
                    ' Deletes all four values, so the next time the form is shown the key reads as
                    ' "FALSE" and goes down the free-edition path.
                    elvono.RegistryBits.Reg_DelValue("settings", "key")
                    elvono.RegistryBits.Reg_DelValue("settings", "company")
                    elvono.RegistryBits.Reg_DelValue("settings", "email")
                    elvono.RegistryBits.Reg_DelValue("settings", "quantity")
                    frontend.Text = "Jalvovel.NET - Free Edition - Non Commercial Use"
                End If
            End If
            If elvono.RegistryBits.Reg_CheckSubkey("agents") Then
                ' Shows how many subkeys sit under "agents", when that key exists.
                current_count.Text = elvono.RegistryBits.Reg_GetSubkey("agents").SubKeyCount
            End If
        End If
    End Sub
End Class
