Imports System.IO
Imports elvono.RegistryBits
Imports Xunit

''' <summary>
''' An agent-mode service as its users run it: yservice.exe under mono-service in its own folder,
''' with a registry of its own (another machine), logging into the test's server.
''' </summary>
<Collection("service")>
Public Class AgentModeTests
    ''' <summary>
    ''' Given by xUnit through the constructor; the test uses its Folder, Port, Send and WaitFor to
    ''' reach the server it runs.
    ''' </summary>
    Private ReadOnly host As ServiceFixture

    Public Sub New(ByVal host As ServiceFixture)
        Me.host = host
    End Sub

    ''' <summary>Writes a string value where Mono keeps the LocalMachine registry of another machine.</summary>
    Private Shared Sub SeedRegistry(ByVal registry As String, ByVal key As String, ByVal values As Dictionary(Of String, String))
        ' The key gets RootPath in front, is lowercased, and its backslashes become the platform
        ' separator. For key "settings", the values file lands in
        ' <registry>/LocalMachine/<RootPath lowercased>/settings/values.xml, and any earlier file
        ' there is overwritten.
        Dim folder As String = Path.Combine(registry, "LocalMachine", (RootPath & "\" & key).ToLower.Replace("\", Path.DirectorySeparatorChar))
        Directory.CreateDirectory(folder)
        Dim xml As New Xml.Linq.XElement("values")
        For Each pair In values
            ' Every entry is written with type "string", so numbers such as the port are stored as
            ' text.
            xml.Add(New Xml.Linq.XElement("value", New Xml.Linq.XAttribute("name", pair.Key), New Xml.Linq.XAttribute("type", "string"), pair.Value))
        Next
        xml.Save(Path.Combine(folder, "values.xml"))
    End Sub

    ''' <summary>Waits up to 30 seconds for the port to be open, or closed.</summary>
    Private Shared Function Listening(ByVal port As Integer, ByVal open As Boolean) As Boolean
        ' Sixty tries half a second apart make the 30 seconds. A completed connect answers "open"
        ' and a SocketException answers "closed"; any other outcome sleeps and tries again.
        For i As Integer = 1 To 60
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                If open Then Return True
            Catch ex As Net.Sockets.SocketException
                If Not open Then Return True
            End Try
            Threading.Thread.Sleep(500)
        Next
        Return False
    End Function

    <Fact>
    Public Sub AgentModeServiceLogsInAnswersDirAndBecomesAStore()
        ' A fresh folder for each run stands for the other machine and holds its binaries,
        ' registry and lock file.
        Dim machine As String = Path.Combine(Path.GetTempPath(), "jalvovel-agent-" & Guid.NewGuid.ToString("N"))
        Dim bin As String = Path.Combine(machine, "bin")
        Directory.CreateDirectory(bin)
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            ' Every .dll and .exe of the test output is copied, so the service runs from bin and
            ' writes its log.log there.
            If f.EndsWith(".dll") Or f.EndsWith(".exe") Then File.Copy(f, Path.Combine(bin, Path.GetFileName(f)))
        Next
        File.Copy(host.Folder & "cert.pfx", Path.Combine(bin, "cert.pfx"))
        Dim pass As String = Reg_ReadValue("settings", "serverpass")
        ' Both sides get the same pass value: the server's registry under agents\agent2 and the
        ' agent's seeded serverpass.
        Reg_WriteValue("agents\agent2\settings", "pass", pass)
        SeedRegistry(Path.Combine(machine, "registry"), "settings", New Dictionary(Of String, String) From {
            {"serveraddress", "127.0.0.1"}, {"serverport", host.Port.ToString}, {"agentname", "agent2"},
            {"serverpass", pass}, {"ignoressl", "1"}})
        ' -d sets the service's working folder and -l its lock file, whose text the Finally passes
        ' to kill.
        Dim info As New ProcessStartInfo("mono-service", "-d:" & bin & " -l:" & Path.Combine(machine, "lock") & " yservice.exe")
        info.WorkingDirectory = bin
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(machine, "registry")
        ' The service outlives this call; only the kill in Finally stops it.
        Process.Start(info).WaitForExit()
        Try
            Assert.NotNull(host.WaitFor(Function(m) m = "online|agent2|1|"))
            Dim log As String = Path.Combine(bin, "log.log")
            Assert.Contains("agent connection to 127.0.0.1:" & host.Port & " established", File.ReadAllText(log))

            Dim folder As String = Path.Combine(machine, "browse")
            Directory.CreateDirectory(Path.Combine(folder, "sub2"))
            File.WriteAllText(Path.Combine(folder, "b.log"), "b")
            ' "online" reaches the frontend just before the server starts reading the connection
            Dim listed As String = Nothing
            ' Up to 10 requests are sent, each waited on for 3 seconds, so a request the server
            ' misses is sent again.
            For attempt As Integer = 1 To 10
                host.Send("dir|agent2|" & folder & "||")
                listed = host.WaitFor(Function(m) m = "dir|b.log|.log|", 3)
                If listed IsNot Nothing Then Exit For
            Next
            Assert.NotNull(listed)
            Assert.NotNull(host.WaitFor(Function(m) m = "dir|sub2|folder|"))

            ' The store port is one above the server port. Flag 1 must open it within Listening's
            ' 30 seconds, and flag 0 must close it.
            Dim storeport As Integer = host.Port + 1
            host.Send("remote|agent2|1|" & storeport & "|")
            Assert.True(Listening(storeport, True))
            host.Send("remote|agent2|0|")
            Assert.True(Listening(storeport, False))
        Finally
            ' Runs even when an assertion fails, so a failing test still stops the daemon; the
            ' temporary folder is left in place.
            Process.Start("kill", File.ReadAllText(Path.Combine(machine, "lock")).Trim).WaitForExit()
        End Try
    End Sub
End Class
