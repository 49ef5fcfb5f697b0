Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports elvono
Imports elvono.RegistryBits
Imports TheCodeKing.Net.Messaging
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A server-mode service in this process, as JalvovelService.OnStart joins it: one SudoConnection
''' between a Server and the local agent "localhost", in a folder with its cert.pfx and update
''' folder. The test stands where the frontend stands: it sends on "jalvovelserver" and collects
''' what arrives on "jalvovelfrontend".
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per run ends with a separator, because paths below are built by plain
    ''' concatenation.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "jalvovel-test-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
    Public ReadOnly Port As Integer
    Public ReadOnly Server As Server
    Public ReadOnly LocalAgent As Agent
    ''' <summary>
    ''' Logins use the assembly's own version so they match the server; only the update test sends
    ''' another version.
    ''' </summary>
    Public ReadOnly Version As String = My.Application.Info.Version.ToString
    ''' <summary>
    ''' The listener callback adds messages on its own thread, so every read and write goes through
    ''' SyncLock. Messages are never removed, so later waits also see earlier ones.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    Private ReadOnly toServer As IXDBroadcast = XDBroadcast.CreateBroadcast(XDTransportMode.Compatibility)
    Private ReadOnly fromServer As IXDListener = XDListener.CreateListener(XDTransportMode.Compatibility)

    Public Sub New()
        ' The test that sends an agent of another version expects this file's text, "upgrade".
        Directory.CreateDirectory(Folder & "update")
        File.WriteAllText(Folder & "update" & Path.DirectorySeparatorChar & "notes.txt", "upgrade")
        ' The openssl commands run in Folder, so the key, the certificate and cert.pfx are written
        ' there; openssl must be on the PATH.
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=jalvovel -days 30 -keyout key.pem -out cert.pem")
        Run("openssl", "pkcs12 -export -inkey key.pem -in cert.pem -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:<default-cert-password> -out cert.pfx")
        ' Both paths are set before Server and Agent are constructed below.
        Server.app_path = Folder
        Agent.app_path = Folder
        ' Passing False means a missing tree raises no error, so every run starts from an empty
        ' registry root.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(RootPath, False)
        ' Binding port 0 lets the system pick a free port, which is read and released for the
        ' server to use.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Reg_WriteValue("settings", "server", "1")
        Reg_WriteValue("settings", "port", Port)
        Reg_WriteValue("settings", "ignoressl", "1")
        ' The channel and handler are registered before the Server exists, so messages sent while
        ' it starts are still collected.
        fromServer.RegisterChannel("jalvovelfrontend")
        AddHandler fromServer.MessageReceived, Sub(sender, e)
                                                   SyncLock messages
                                                       messages.Add(e.DataGram.Message)
                                                   End SyncLock
                                               End Sub
        ' One SudoConnection instance is handed to both the Server and the local Agent.
        Dim sudo As New SudoConnection
        Server = New Server(sudo, False)
        LocalAgent = New Agent(sudo)
    End Sub

    Private Sub Run(ByVal program As String, ByVal arguments As String)
        Dim info As New ProcessStartInfo(program, arguments)
        info.WorkingDirectory = Folder
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            ' Standard error is drained before WaitForExit, so a full pipe cannot block the child.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>Sends as the frontend does.</summary>
    Public Sub Send(ByVal message As String)
        toServer.SendToChannel("jalvovelserver", message)
    End Sub

    ''' <summary>The first message to the frontend that matches, waiting up to the time given.</summary>
    Public Function WaitFor(ByVal match As Func(Of String, Boolean), Optional ByVal seconds As Integer = 30) As String
        ' Each pass rescans the whole list every 100 ms and returns Nothing once the deadline
        ' passes.
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            SyncLock messages
                For Each m As String In messages
                    If match(m) Then Return m
                Next
            End SyncLock
            Threading.Thread.Sleep(100)
        Loop While Now < deadline
        Return Nothing
    End Function

    ''' <summary>
    ''' This returns a copy taken under the lock, so the caller may enumerate it while messages keep
    ''' arriving.
    ''' </summary>
    Public Function Received(ByVal match As Func(Of String, Boolean)) As List(Of String)
        SyncLock messages
            Return messages.FindAll(Function(m) match(m))
        End SyncLock
    End Function

    ''' <summary>True once log.log holds the text, waiting up to the time given.</summary>
    Public Function WaitForLog(ByVal text As String, Optional ByVal seconds As Integer = 30) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            ' The whole log is reread on each pass, and Contains is case-sensitive.
            If File.Exists(Folder & "log.log") AndAlso File.ReadAllText(Folder & "log.log").Contains(text) Then Return True
            Threading.Thread.Sleep(100)
        Loop While Now < deadline
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose ends the store.
        Server.EndStore()
    End Sub
End Class

''' <summary>
''' Each class tagged "service" shares one ServiceFixture, and tests run one at a time across the
''' assembly.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
