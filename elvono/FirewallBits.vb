''' <summary>
''' The inbound Windows Firewall rule "Jalvovel" for the listening port, through netsh. Each
''' answers the line the server logs; a configured rule sets settings\firewall_ok to "1".
''' </summary>
Public Class FirewallBits
    Public Shared Function ClearFirwall(ByVal port As String) As String
        If Netsh("advfirewall firewall delete rule name=""Jalvovel"" protocol=TCP localport=" & port) = 0 Then
            Return "Firewall rule for port " & port & " removed"
        End If
        Return "No firewall rule removed for port " & port
    End Function

    Public Shared Function ConfigureFirwall(ByVal port As String) As String
        If Netsh("advfirewall firewall add rule name=""Jalvovel"" dir=in action=allow protocol=TCP localport=" & port) = 0 Then
            RegistryBits.Reg_WriteValue("settings", "firewall_ok", "1")
            Return "Firewall configured to allow port " & port
        End If
        Return "Unable to configure the firewall for port " & port
    End Function

    ''' <summary>netsh's exit code, or -1 when it could not be started.</summary>
    Private Shared Function Netsh(ByVal arguments As String) As Integer
        Dim netshPs As Process = ycommon.GetSystemExe("netsh.exe", True, False, False, False, arguments)
        If netshPs Is Nothing Then Return -1
        netshPs.WaitForExit()
        Return netshPs.ExitCode
    End Function
End Class
