' Backs a Windows Forms settings dialog that reads and writes the agent's connection and
' certificate settings under the "settings" registry subkey and restarts the jalvovel service.
' Each time the form becomes visible, the fields are filled from the registry. If "server" is "1"
' (local server mode), host, port, agent name and password are locked. The save handler then
' writes the values back and stops the service, waits for it to stop and starts it again. The two
' password boxes hold a placeholder string, so save writes a password only when the user has
' replaced it.
Imports elvono

Public Class AgentSetup
    ''' <summary>
    ''' Shared across instances and set once from the application base directory; it is joined
    ''' directly to "cert.pfx" below, relying on BaseDirectory ending with a path separator.
    ''' </summary>
    Public Shared app_path As String = AppDomain.CurrentDomain.BaseDirectory

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim pass, valid As Boolean
        valid = True
        ' ValidateChar checks the typed key against the named character profile and returns True
        ' when it is allowed; any other result rejects the key.
        pass = Char_Validation.ValidateChar(e.KeyChar, "English with Numbers", sender, e)
        If pass = valid Then
            Exit Sub
        Else
            Beep()
            ' Setting KeyChar to the null character stops the rejected key from reaching the text
            ' box.
            e.KeyChar = Chr(0)
        End If
    End Sub

    Private Sub save_settings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save_settings.Click
        Dim answer As Object = Nothing
        ' In local server mode only ignoressl and certpass are saved. Cancel writes nothing and
        ' leaves the form open, No saves without touching the service, and Yes saves then restarts
        ' it.
        If elvono.RegistryBits.Reg_ReadValue("settings", "server") = "1" Then
            answer = MsgBox("Changes won't apply untill you restart the jalvovel service." + vbNewLine + vbNewLine + "Would you like to do this now? Any active transfer to this server will restart.", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "Save Settings")
            If Not answer = MsgBoxResult.Cancel Then
                If ignoressl.Checked = True Then
                    elvono.RegistryBits.Reg_WriteValue("settings", "ignoressl", "1")
                Else
                    elvono.RegistryBits.Reg_WriteValue("settings", "ignoressl", "0")
                End If

                ' An unchanged placeholder means "keep the stored value", so nothing is written.
                ' Any other text, including an empty box, is encrypted and stored.
                If certPass.Text <> "ADUMMYPW" Then
                    elvono.RegistryBits.Reg_WriteValue("settings", "certpass", elvono.TrippleDes.EncryptTripleDES(certPass.Text, "TrippleDes.EncryptTripleDES$"))
                End If
                If answer = MsgBoxResult.Yes Then
                    Dim restart As Boolean = False
                    Dim GetServiceStatus As String = elvono.ycommon.GetServiceStatus("jalvovel")
                    If GetServiceStatus = "Running" Then
                        restart = True
                        elvono.ycommon.StopService("jalvovel")
                    End If
                    Dim i As Integer
                    ' Polls every 100 ms for at most 100 tries (about 10 seconds) until the
                    ' service reports Stopped. i starts at 0 by default, and the loop is skipped
                    ' when the service was not running.
                    While restart = True And Not GetServiceStatus = "Stopped" And Not i >= 100
                        System.Threading.Thread.Sleep(100)
                        GetServiceStatus = elvono.ycommon.GetServiceStatus("jalvovel")
                        i = i + 1
                    End While

                    ' Start is issued whether or not the wait loop saw Stopped and whether or not
                    ' the service was running before.
                    elvono.ycommon.StartService("jalvovel")
                End If
                Me.Close()
            End If
        Else
            'warning!
            answer = MsgBox("Are you sure, this will stop any active transfers?", vbYesNo + MsgBoxStyle.Question, "Save settings")
            ' Client mode: the service is stopped before any registry write, the new values are
            ' saved, and only then does the code wait for Stopped and start the service. Any
            ' answer but Yes saves nothing.
            If answer = MsgBoxResult.Yes Then
                Dim restart As Boolean = False
                Dim GetServiceStatus As String = elvono.ycommon.GetServiceStatus("jalvovel")
                If GetServiceStatus = "Running" Then
                    restart = True
                    elvono.ycommon.StopService("jalvovel")
                End If

                If port_textbox.Text = "443" Then
                    ' The default port is stored by removing the value, since the loader
                    ' substitutes 443 when serverport reads as "FALSE".
                    elvono.RegistryBits.Reg_DelValue("settings", "serverport")
                Else
                    elvono.RegistryBits.Reg_WriteValue("settings", "serverport", port_textbox.Text)
                End If

                elvono.RegistryBits.Reg_WriteValue("settings", "serveraddress", hostname_textbox.Text)
                elvono.RegistryBits.Reg_WriteValue("settings", "agentname", agentname_textbox.Text)
                If ignoressl.Checked = True Then
                    elvono.RegistryBits.Reg_WriteValue("settings", "ignoressl", "1")
                Else
                    elvono.RegistryBits.Reg_WriteValue("settings", "ignoressl", "0")
                End If

                If password_box.Text <> "ADUMMYPW" Then
                    Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                    ' ASCII encoding turns non-ASCII characters into '?', so such passwords hash
                    ' as if typed with question marks.
                    Dim byteSourceText() As Byte = System.Text.Encoding.ASCII.GetBytes(password_box.Text)
                    Dim byteHash() As Byte = md5.ComputeHash(byteSourceText)
                    ' The 16-byte MD5 digest becomes a 24-character Base64 string, and only this
                    ' hash is written to serverpass.
                    Dim Result As String = Convert.ToBase64String(byteHash)
                    elvono.RegistryBits.Reg_WriteValue("settings", "serverpass", Result)
                End If

                If certPass.Text <> "ADUMMYPW" Then
                    ' The key string must match the one passed to DecryptTripleDES when the form
                    ' loads, or stored certificate passwords can no longer be read.
                    elvono.RegistryBits.Reg_WriteValue("settings", "certpass", elvono.TrippleDes.EncryptTripleDES(certPass.Text, "TrippleDes.EncryptTripleDES$"))
                End If

                Dim i As Integer
                While restart = True And Not GetServiceStatus = "Stopped" And Not i >= 100
                    System.Threading.Thread.Sleep(100)
                    GetServiceStatus = elvono.ycommon.GetServiceStatus("jalvovel")
                    i = i + 1
                End While

                elvono.ycommon.StartService("jalvovel")

                Me.Close()
            End If
        End If
    End Sub

    Private Sub TextBox1_KeyPress_1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim pass, valid As Boolean
        valid = True
        pass = Char_Validation.ValidateChar(e.KeyChar, "English with Numbers for emails", sender, e)
        If pass = valid Then
            Exit Sub
        Else
            Beep()
            e.KeyChar = Chr(0)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub AgentSetup_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        'deal with autosetup
        If Me.Visible = True Then
            ' Runs on every show and hide but only does work when the form becomes visible. Server
            ' mode forces the host and agent name to localhost and disables those fields.
            If elvono.RegistryBits.Reg_ReadValue("settings", "server") = "1" Then
                hostname_textbox.Text = "localhost"
                hostname_textbox.Enabled = False
                'port

                Dim port As String = elvono.RegistryBits.Reg_ReadValue("settings", "port")
                ' The code treats "FALSE" as "no stored value". Server mode reads the "port"
                ' value, not the "serverport" value that client mode writes.
                If port = "FALSE" Then
                    port = "443"
                End If

                port_textbox.Text = port
                port_textbox.Enabled = False
                'agent name
                agentname_textbox.Text = "localhost"
                agentname_textbox.Enabled = False
                'password
                password_box.Enabled = False
                'ignore ssl
                If elvono.RegistryBits.Reg_CheckSubkey("settings") = True Then
                    Dim svalue As String = elvono.RegistryBits.Reg_ReadValue("settings", "ignoressl")
                    If svalue = "1" Then

                        ignoressl.Checked = True
                    Else
                        ignoressl.Checked = False
                    End If
                Else
                    ignoressl.Checked = False
                End If
            Else
                ' Client mode: stored values fill the fields, and a missing subkey falls back to
                ' an empty host and agent name, port 443 and an unchecked ignoressl.
                If elvono.RegistryBits.Reg_CheckSubkey("settings") = True Then
                    Dim serveraddress As String = elvono.RegistryBits.Reg_ReadValue("settings", "serveraddress")
                    If serveraddress = "FALSE" Then
                        serveraddress = ""
                    End If
                    hostname_textbox.Text = serveraddress

                    Dim serverport As String = elvono.RegistryBits.Reg_ReadValue("settings", "serverport")
                    If serverport = "FALSE" Then
                        serverport = "443"
                    End If
                    port_textbox.Text = serverport

                    Dim agentname As String = elvono.RegistryBits.Reg_ReadValue("settings", "agentname")
                    If agentname = "FALSE" Then
                        agentname = ""
                    End If
                    agentname_textbox.Text = agentname

                    Dim ignoresslValue As String = elvono.RegistryBits.Reg_ReadValue("settings", "ignoressl")

                    If ignoresslValue = "1" Then
                        ignoressl.Checked = True
                    Else
                        ignoressl.Checked = False
                    End If
                Else
                    hostname_textbox.Text = ""
                    port_textbox.Text = "443"
                    agentname_textbox.Text = ""
                    ignoressl.Checked = False
                End If
            End If


            ' Real passwords are never loaded back into the boxes. The placeholder lets save tell
            ' an untouched box from a new entry.
            password_box.Text = "ADUMMYPW"
            certPass.Text = "ADUMMYPW"

            Dim certpath As String = app_path + "cert.pfx"
            certLocation.Text = certpath
            Try
                Dim certpasso As String = elvono.RegistryBits.Reg_ReadValue("settings", "certpass")
                ' With no stored certificate password, a fixed default password is used to open
                ' the PFX.
                If certpasso = "FALSE" Then
                    certpasso = "Pa55word"
                Else 'Decrypt
                    Try
                        ' If decryption throws, the inner Catch keeps the stored string as it is
                        ' and passes it on as the password.
                        certpasso = elvono.TrippleDes.DecryptTripleDES(certpasso, "TrippleDes.EncryptTripleDES$")
                    Catch ex As Exception

                    End Try

                End If
                If IO.File.Exists(certpath) Then
                    ' Opening the PFX with a wrong password or a bad file throws. The outer Catch
                    ' then shows the exception message in place of the subject.
                    Dim certy As New System.Security.Cryptography.X509Certificates.X509Certificate2(certpath, certpasso)
                    certHeader.Text = certy.Subject
                Else
                    certHeader.Text = "No certificate found"
                End If
            Catch ex As Exception
                certHeader.Text = "Certificate error: " + ex.Message
                Exit Sub
            End Try
        End If
    End Sub


    Private Sub agentname_textbox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles agentname_textbox.KeyPress
        Dim pass, valid As Boolean
        valid = True
        ' The agent name box uses the same "English with Numbers" key filter, beeping and
        ' discarding any rejected character.
        pass = Char_Validation.ValidateChar(e.KeyChar, "English with Numbers", sender, e)
        If pass = valid Then
            Exit Sub
        Else
            Beep()
            e.KeyChar = Chr(0)
        End If
    End Sub

End Class
