Imports System.IO
Imports elvono
Imports elvono.RegistryBits
Imports Xunit

<Collection("service")>
Public Class ServiceTests
    Private ReadOnly host As ServiceFixture

    ''' <summary>
    ''' xUnit injects the shared fixture.
    ''' </summary>
    Public Sub New(ByVal host As ServiceFixture)
        Me.host = host
    End Sub

    ''' <summary>
    ''' The task name is empty and the last two arguments before the version are Nothing. A refused
    ''' login comes back as Nothing.
    ''' </summary>
    Private Function Login(ByVal name As String) As TCPEventArgs
        Return New AgentConnection("127.0.0.1", host.Port, name, "", Nothing, Nothing, host.Version).StartAgent()
    End Function

    <Fact>
    Public Sub FrontendReadyShowsLocalhostOnline()
        ' The test waits until the server is listening before sending the frontend's "ready|".
        Assert.True(host.WaitForLog("accepting connections on " & host.Port))
        host.Send("ready|")
        Assert.NotNull(host.WaitFor(Function(m) m = "online|localhost|1|"))
    End Sub

    <Fact>
    Public Sub FrontendLogLineReachesTheLog()
        host.Send("log|Server|Successfully removed task gone1")
        ' The log is expected to hold the text beginning with a lower-case letter.
        Assert.True(host.WaitForLog("successfully removed task gone1"))
    End Sub

    <Fact>
    Public Sub LoginRefusesABadPasswordAndAnUnknownAgent()
        ' the first login comes before any agent is added, and the server goes on listening
        Reg_DelSubkey("agents")
        ' ghost has no registry key.
        Assert.Null(Login("ghost"))
        ' The agent passwords are copied from the server's own serverpass.
        Reg_WriteValue("agents\localhost\settings", "pass", Reg_ReadValue("settings", "serverpass"))
        Reg_WriteValue("agents\agent1\settings", "pass", "not the password")
        ' The refused login runs on a task with a 60-second wait, so a hang fails the test instead
        ' of blocking it.
        Dim refused As Threading.Tasks.Task(Of TCPEventArgs) = Threading.Tasks.Task.Run(Function() Login("agent1"))
        Assert.True(refused.Wait(60000))
        Assert.Null(refused.Result)
        Assert.True(host.WaitForLog("bad password for: agent1"))
        Assert.True(host.WaitForLog("unkown agent: ghost"))
        Reg_WriteValue("agents\agent1\settings", "pass", Reg_ReadValue("settings", "serverpass"))
        ' logins at the same moment are each answered
        Dim logins As Threading.Tasks.Task(Of TCPEventArgs)() = Enumerable.Range(1, 2).Select(Function(i) Threading.Tasks.Task.Run(Function() Login("agent1"))).ToArray
        For Each accepted In logins
            Assert.Equal(1, accepted.Result.getsize)
            accepted.Result.getStream.Close()
        Next
        Reg_DelSubkey("agents\agent1")
    End Sub

    <Fact>
    Public Sub FreeEditionRefusesAThirdAgent()
        Dim closed As Boolean = False
        ' The handler only records that CloseMe was raised.
        AddHandler host.Server.CloseMe, Sub() closed = True
        ' These two keys sit on top of localhost's key.
        Reg_CreateKey("agents\extra1")
        Reg_CreateKey("agents\extra2")
        Login("localhost")
        Assert.True(host.WaitForLog("agents exceeds license"))
        Assert.True(closed)
        Reg_DelSubkey("agents\extra1")
        Reg_DelSubkey("agents\extra2")
        ' Restarting the store leaves the server listening for later tests.
        host.Server.EndStore()
        host.Server.StartStore()
    End Sub

    <Fact>
    Public Sub AgentListsAFolderForBrowse()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        ' The request takes the form "dir|agent|path||". Each entry comes back as a name with its
        ' extension, and a subfolder comes back with "folder".
        host.Send("dir|localhost|" & folder & "||")
        Assert.NotNull(host.WaitFor(Function(m) m = "dir|a.txt|.txt|"))
        Assert.NotNull(host.WaitFor(Function(m) m = "dir|sub|folder|"))
    End Sub

    <Fact>
    Public Sub AgentOfAnotherVersionGetsTheUpdateFiles()
        Reg_WriteValue("agents\agent1\settings", "pass", Reg_ReadValue("settings", "serverpass"))
        ' The local agent runs in this process, so update files land under the test's base
        ' directory. A leftover copy is deleted so it cannot pass the test.
        Dim received As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update", "notes.txt")
        If File.Exists(received) Then File.Delete(received)
        Assert.Null(New AgentConnection("127.0.0.1", host.Port, "agent1", "", Nothing, Nothing, "0.0.0.1").StartAgent())
        Assert.Equal("upgrade", File.ReadAllText(received))
        Assert.True(host.WaitForLog("agent1 v0.0.0.1 upgrading to server v" & host.Version))
        Reg_DelSubkey("agents\agent1")
    End Sub

    <Fact>
    Public Sub TaskStreamWithAnOldGuidIsTurnedAway()
        Reg_WriteValue("agents\localhost\tasks\g1", "taskid", Guid.NewGuid.ToString)
        ' The connection sends a fresh Guid that differs from the stored taskid, and the answer
        ' has size 2.
        Dim answer As TCPEventArgs = New AgentConnection("127.0.0.1", host.Port, "localhost", "g1", "ydeltahash", Guid.NewGuid.ToString, host.Version).StartAgent()
        Assert.Equal(2, answer.getsize)
        Reg_DelSubkey("agents\localhost\tasks\g1")
    End Sub
End Class
