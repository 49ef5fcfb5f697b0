Imports System.IO
Imports System.Security.AccessControl
Imports Alphaleonis.Win32.Vss
Imports System.Threading
Imports System.Timers

Public Class Agent
    Private debuglog As New DebugMessage
    Public Shared app_path As String = AppDomain.CurrentDomain.BaseDirectory
    Private serverport As String = 443
    Private serveraddress As String = Nothing
    Private MyName As String = Nothing
    Public computername As String = Environ("computername")
    Private TaskWorkers As New Dictionary(Of String, TaskWorker)
    Private upgrading As Boolean = False
    Private broadcast As TheCodeKing.Net.Messaging.IXDBroadcast = Nothing
    Private MyAgentSudo As SudoConnection
    Private MyNetwork As NetworkConnection
    Private MyServer As Server
    Friend WithEvents DrivesTimer As New System.Timers.Timer(60000)
    Friend WithEvents ConnectRetry As New System.Timers.Timer(15000)
    Private ConnectDone As New Threading.ManualResetEvent(False)
    Private version As String = My.Application.Info.Version.ToString

    Public Sub New(ByVal AgentSudoIn As SudoConnection)
        'Agent has two modes of operation

        If AgentSudoIn IsNot Nothing Then
            'agent mode with sudo connection to server which will be maintained regardless of uic/end state
            MyAgentSudo = AgentSudoIn
            MyName = "localhost"
            Dim existing As String = Reg_ReadValue("settings", "serverpass")
            If existing = "FALSE" Then
                Dim md5 As New Security.Cryptography.MD5CryptoServiceProvider
                Dim randomPw As String = RandomPassword.Generate(10)
                Dim originalBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(randomPw)
                Dim passwordhash As String = System.Convert.ToBase64String(md5.ComputeHash(originalBytes))
                Reg_WriteValue("settings", "serverpass", passwordhash)
                'and to localhost agent name
                Reg_WriteValue("agents\localhost\settings", "pass", passwordhash)
            End If
            'get agent name
            Dim existingagentname As String = Reg_ReadValue("settings", "agentname")
            If existingagentname = "FALSE" Then
                Reg_WriteValue("settings", "agentname", "localhost")
            End If
            'add event handlers for communication with local store
            AddHandler MyAgentSudo.DataRecievedA, AddressOf HandleServerToAgentMessage
            'start it up
            HandleServerOnline()
        Else
            'broadcast used to pass log entries to the frontend
            broadcast = TheCodeKing.Net.Messaging.XDBroadcast.CreateBroadcast(TheCodeKing.Net.Messaging.XDTransportMode.IOStream)

            If Reg_CheckSubkey("settings") Then
                'get server port from registry
                serverport = Reg_ReadValue("settings", "serverport")
                If serverport = "FALSE" Then
                    serverport = "443"
                End If
                'get server address from registry
                serveraddress = Reg_ReadValue("settings", "serveraddress")
                'get server name
                MyName = Reg_ReadValue("settings", "agentname")
                'setup network connection
                MyNetwork = New NetworkConnection(MyName, Nothing)
                'add event handler for data recieved from the server
                AddHandler MyNetwork.DataRecieved, AddressOf HandleServerToAgentMessage
                AddHandler MyNetwork.disconnected, AddressOf HandleServerOffline
                'establish connection with the server
                updatelog("Connecting to " & serveraddress & ":" & serverport)
                SpawnNewAgentCon(New AgentConnection(serveraddress, serverport, MyName, "", Nothing, Nothing, version))
            Else
                updatelog("Agent not fully configured, exiting")
            End If
        End If
    End Sub
    Public Sub updatelog(ByVal data As String, Optional ByVal LocalOnly As Boolean = False)
        Dim dataLCase = LCase(data)
        If Not LocalOnly Then
            'dont send to the server if LocalOnly = True
            SendMessage("log|" & dataLCase)
        End If
        debuglog.Send("main", dataLCase)
        If MyName <> "localhost" Then
            'log to a file
            Dim logentry As String = Now & " - " & dataLCase
            Dim logpath As String = app_path & "log.log"
            Dim logentryWritten As Boolean = False
            While logentryWritten = False
                Try
                    Dim logfile As New System.IO.StreamWriter(logpath, True)
                    logfile.WriteLine(logentry)
                    logfile.Close()
                    logentryWritten = True
                Catch ex As Exception
                    Threading.Thread.Sleep(100)
                End Try
            End While
            Try
                Dim logfileinfo As New FileInfo(app_path & "log.log")
                If logfileinfo.Length > 1048576 Then
                    If File.Exists(app_path & "log.old.log") = True Then
                        File.Delete(app_path & "log.old.log")
                    End If
                    File.Move(app_path & "log.log", app_path & "log.old.log")
                End If
            Catch ex As Exception
            End Try
            broadcast.SendToChannel("jalvovelfrontend", "log|" & dataLCase & "|")
        End If
    End Sub
    'get all drive infomation
    Private Sub DrivesTimer_Tick(sender As Object, e As EventArgs) Handles DrivesTimer.Elapsed
        ' send drive infomation to connected store
        Dim drives As String = Nothing
        For Each d As DriveInfo In DriveInfo.GetDrives()
            If LCase(d.DriveType.ToString) = "fixed" Then
                Dim driveFree = Format((d.TotalFreeSpace / d.TotalSize) * 100, "00")
                Dim bytesFree = SetBytes(d.TotalFreeSpace)
                drives = drives & "|" & d.RootDirectory.Name & "?" & bytesFree & "?" & driveFree & "?"
            End If
        Next
        SendMessage("drives" & drives & "|")
    End Sub
    'recconect time has elapsed
    Private Sub ConnectRetry_Tick(sender As Object, e As EventArgs) Handles ConnectRetry.Elapsed
        ConnectRetry.Stop()
        updatelog("Attempting to reconnect to: " & serveraddress & ":" & serverport)
        SpawnNewAgentCon(New AgentConnection(serveraddress, serverport, MyName, "", Nothing, Nothing, version))
    End Sub
    'spawn a new agentconnection to request a connection with the server
    Private Sub SpawnNewAgentCon(ByVal NewConnection As AgentConnection)
        ' launches a new thread to establish an agent to server connection
        Dim AgentConWorker As New System.ComponentModel.BackgroundWorker
        AgentConWorker.WorkerReportsProgress = True
        AddHandler AgentConWorker.DoWork, AddressOf AgentConWorker_DoWork
        AddHandler AgentConWorker.ProgressChanged, AddressOf AgentConWorker_ProgressChanged
        AddHandler AgentConWorker.RunWorkerCompleted, AddressOf AgentConWorker_RunWorkerCompleted
        AgentConWorker.RunWorkerAsync(NewConnection)
    End Sub
    'create a new agent network stream with server
    Private Sub AgentConWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim args As AgentConnection = e.Argument
        args.MyWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        AddHandler args.LogEntry, AddressOf HandleAgentConworkerLogEntry
        e.Result = args.StartAgent()
    End Sub
    'handle a logentry from an agent in to the agentconnection thread
    Private Sub HandleAgentConworkerLogEntry(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal [entry] As String)
        sender.ReportProgress(0, [entry])
    End Sub
    'add a new logentry to the agent logfiles
    Private Sub AgentConWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Dim msg As String = CType(e.UserState, String)
        updatelog(msg, True)
    End Sub
    'a worker thread establishing a connection with the server
    Private Sub AgentConWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim args As TCPEventArgs = CType(e.Result, TCPEventArgs)
        If Not args Is Nothing Then
            'Connected
            updatelog("Agent connection to " & serveraddress & ":" & serverport & " established")
            debuglog.Send("main", "server online raised")
            'setup network
            MyNetwork.start(args.getSocket, args.getStream)
            'enter work mode
            HandleServerOnline()
        Else
            'Connection failed
            updatelog("Agent connection to " & serveraddress & ":" & serverport & " failed")
            ConnectRetry.Start()
        End If
    End Sub
    'set agent to online
    Private Sub HandleServerOnline()
        'build a list of tasks currently running on agent
        Dim taskres As String = Nothing
        For Each key As String In TaskWorkers.Keys
            taskres = taskres & "?" & key
        Next
        If taskres IsNot Nothing Then
            taskres = taskres.Substring(1)
        End If
        'build response message
        Dim serverResponse As String = "ready|" & taskres & "|" & "" & "|" & version & "|"
        'send response
        SendMessage(serverResponse)

        DrivesTimer.Start()
    End Sub
    'handle a disconnection
    Private Sub HandleServerOffline(ByVal sender As NetworkConnection)
        updatelog("Attempting to reconnect to: " & serveraddress & ":" & serverport)
        SpawnNewAgentCon(New AgentConnection(serveraddress, serverport, MyName, "", Nothing, Nothing, version))
    End Sub

    'send a message to the agent to server network stream
    Private Sub SendMessage(ByVal [message] As String)
        'determine mode of operation
        Try
            If MyName = "localhost" Then
                'send internally
                MyAgentSudo.SendMessageA([message])
            Else
                'send through network stream
                If MyNetwork IsNot Nothing Then
                    MyNetwork.SendMessage([message])
                End If
            End If
        Catch ex As Exception
            debuglog.Send("main", "error sending message: " & [message])
        End Try
    End Sub
    'a message has arrived from the server
    Private Sub HandleServerToAgentMessage([message] As String, Optional ByVal agentname As String = Nothing, Optional ByVal sender As NetworkConnection = Nothing)
        'handle message from agent to server
        'break message down into parts
        If upgrading = True And message.StartsWith("upgrade|") = False Then
            debuglog.Send("main", "s>a: ignoring message due to upgrade: " & [message])
            Exit Sub
        End If
        debuglog.Send("main", "s>a: " & [message])
        Dim msgParts As Array = Split(message, "|")
        Select Case CStr(msgParts(0))
            Case "guid"
                'pass the guid on to the local store
                If MyServer IsNot Nothing Then
                    MyAgentSudo.SendMessageA(message)
                End If
            Case "task"
                'pass the task message on to the local store
                If MyServer IsNot Nothing Then
                    MyAgentSudo.SendMessageA(message)
                End If
            Case "status"
                'send store status messages
                If MyAgentSudo IsNot Nothing Then
                    MyAgentSudo.SendMessageA(message)
                End If
            Case "storeclose"
                SendMessage(message)
            Case "ips"
                'add entry to registry
                If Reg_CheckSubkey("ips") Then
                    Reg_DelSubkey("ips")
                End If
                Dim ipList As String = msgParts(1)
                If ipList.Length > 0 Then
                    Dim allIps() As String = Split(ipList, "?")
                    For Each ip As String In allIps
                        Reg_WriteValue("ips", ip, "nothing")
                    Next
                End If
            Case "dir"
                Dim path As String = msgParts(1)
                'see if the string begins with \\ and is therefore a UNC path
                If path.StartsWith("\\") Then
                    ' unc path
                    ' pull out user,pass and domain
                    Dim user As String = msgParts(2)
                    Dim pass As String = msgParts(3)
                    pass = TrippleDes.DecryptTripleDES(pass, "TRIPLEDES_KEY_PLACEHOLDER")
                    Dim domain As String = msgParts(4)
                    If path.EndsWith("\") Then
                        path = path.Remove(path.Length - 1)
                    End If
                    SendMessage("dir|sof:|")
                    debuglog.Send("main", "attempting to access " & path & " using " & user & " " & domain)
                    'mount unc Path
                    'connect to the unc path
                    Dim authErr As Integer = 0
                    Dim uncConnection As New UNCAuth(path, user, pass, domain, authErr)
                    If authErr = 0 Then
                        ' success!
                        Dim folders() As String = System.IO.Directory.GetDirectories(path)
                        For Each folder As String In folders
                            SendMessage("dir|" & folder.Substring(path.Length + 1) & "|folder|")
                        Next
                    Else
                        debuglog.Send("main", "error opening unc path " & path & " code: " & authErr)
                    End If

                    SendMessage("dir|eof:|")
                ElseIf path = "root" Then
                    SendMessage("dir|sof:|")
                    'get fixed drives
                    For Each d As DriveInfo In DriveInfo.GetDrives()
                        If LCase(d.DriveType.ToString) = "fixed" Then
                            SendMessage("dir|" & d.RootDirectory.Name.Remove(2) & "|drive|")
                        End If
                    Next
                    SendMessage("dir|eof:|")
                ElseIf Directory.Exists(path) Then
                    Try
                        Dim folderInfo = New DirectoryInfo(path)
                        SendMessage("dir|sof:|")
                        Dim directoriesal = folderInfo.GetDirectories()
                        If directoriesal.Length > 0 Then
                            For Each di As System.IO.DirectoryInfo In directoriesal
                                SendMessage("dir|" & di.Name & "|folder|")
                            Next
                        End If

                        Dim fileal = folderInfo.GetFiles()
                        If fileal.Length > 0 Then
                            For Each fi As System.IO.FileInfo In fileal
                                Dim ext = fi.Extension
                                If ext = "" Then
                                    ext = "blank"
                                End If
                                SendMessage("dir|" & fi.Name & "|" & ext & "|")
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                    SendMessage("dir|eof:|")
                End If
            Case "taskrunning"
                ' server enquiring as to whether the task worker is already present on the system
                Dim task As String = msgParts(1)
                Dim runtype As String = msgParts(2)
                'build a response message
                If TaskWorkers.ContainsKey(task) Then
                    'already running
                    updatelog(task & " on " & MyName & ": already running on this agent")
                    'reply to confirm that the server has started it (the server does not start on running taskworkers from sync rules instructed by the parent agent)
                    SendMessage("taskrunning|" & MyName & "|" & task & "|" & "TRUE|" & runtype & "|")
                Else
                    'not already running
                    SendMessage("taskrunning|" & MyName & "|" & task & "|" & "FALSE|" & runtype & "|")
                End If
            Case "command"
                ' new task!
                Dim tasknamePayload As String = msgParts(1)
                Dim commandSucceed As Boolean = False
                debuglog.Send("main", 1)
                If TaskWorkers.ContainsKey(tasknamePayload) Then
                    'already running)
                    updatelog(tasknamePayload & " on " & MyName & ": already running on this agent")
                    Exit Select
                Else
                    ' need to start a task
                    Dim remoteStore As Boolean = True
                    Dim scanWorker As New TaskWorker
                    scanWorker.agentname = MyName
                    scanWorker.taskname = tasknamePayload
                    scanWorker.localpath = msgParts(2)
                    If msgParts(3) = "1" Then
                        'already one instance within window
                        remoteStore = False
                    End If
                    scanWorker.serverpath = msgParts(6)
                    If msgParts(7) = 0 Then
                        scanWorker.skip = False
                    End If
                    If msgParts(8) = 0 Then
                        scanWorker.paths = False
                    End If
                    scanWorker.StartChunksize = Integer.Parse(msgParts(9))
                    scanWorker.SubChunkFactor = Integer.Parse(msgParts(10))
                    scanWorker.SubChunkLimit = Integer.Parse(msgParts(11))
                    If msgParts(12) = "1" Then
                        scanWorker.finalChunk = True
                    Else
                        scanWorker.finalChunk = False
                    End If
                    scanWorker.finalFactor = Integer.Parse(msgParts(13))
                    Try
                        scanWorker.myGuid = Guid.Parse(msgParts(14))
                    Catch ex As Exception
                        debuglog.Send("main", "server guid error")
                    End Try
                    If Not msgParts(15) = "" Then
                        If msgParts(15) = 0 Then
                            scanWorker.compression = False
                        End If
                    End If
                    scanWorker.Version = version
                    If Not msgParts(16) = "FALSE" Then
                        scanWorker.ExcludesString = msgParts(16)
                    End If
                    If msgParts(17) = 0 Then
                        scanWorker.createSub = False
                    End If
                    'add to taskworker dictionary
                    TaskWorkers.Add(tasknamePayload, scanWorker)
                    If remoteStore Then
                        'get source data
                        Dim serverArg As String = msgParts(4)
                        Dim portArg As String = msgParts(5)
                        If serverArg = "" Then
                            serverArg = serveraddress
                        End If
                        If portArg = "" Then
                            portArg = serverport
                        End If
                        scanWorker.ServerAddress = serverArg
                        scanWorker.serverPort = portArg
                    Else
                        'starting a service instance
                        Dim portArg As String = msgParts(5)
                        scanWorker.ServerAddress = "127.0.0.1"
                        scanWorker.serverPort = portArg
                    End If
                    'assign event handler for updates regarding task
                    AddHandler scanWorker.TaskUpdates, AddressOf HandleTaskUpdates
                    AddHandler scanWorker.TaskComplete, AddressOf HandleTaskComplete
                    AddHandler scanWorker.updatelog, Sub(entry As String) updatelog(entry)
                    'start task now
                    scanWorker.StartTask(False)
                    SendMessage("task|" & MyName & "|" & tasknamePayload & "|ok|")
                End If
            Case "stop"
                Dim taskname As String = msgParts(1)
                If TaskWorkers.ContainsKey(taskname) Then
                    TaskWorkers(taskname).StopTask("Forced")
                End If
            Case "close"
                Dim taskname As String = msgParts(1)
                Dim myGuidAsString As String = msgParts(2)
                If TaskWorkers.ContainsKey(taskname) Then
                    If TaskWorkers(taskname).myGuid.ToString = myGuidAsString Then
                        'sender guid matches
                        TaskWorkers(taskname).StopTask("Server")
                    Else
                        debuglog.Send("main", "close request guid missmatch for " & taskname & " " & myGuidAsString & "|" & TaskWorkers(taskname).myGuid.ToString)
                    End If
                End If
            Case "remote"
                ' enable or disable remote operation
                Try
                    If msgParts(1) = "1" Then
                        'dont do this if we are running in commandline mode
                        If MyServer Is Nothing And MyName <> "localhost" Then
                            If MyAgentSudo Is Nothing Then
                                'suspect no connection to originator
                                MyAgentSudo = New SudoConnection
                                AddHandler MyAgentSudo.DataRecievedA, AddressOf HandleServerToAgentMessage
                            End If
                            Reg_WriteValue("settings", "port", msgParts(2))
                            MyServer = New Server(MyAgentSudo, True)
                            MyServer.MyAgentName = MyName
                            AddHandler MyServer.LogEntry, Sub(entry As String) updatelog(entry)
                        ElseIf MyName <> "localhost" Then
                            'shutdown and restart servers listener
                            Dim remote_port As String = Reg_ReadValue("settings", "port")
                            If remote_port = "FALSE" Then
                                remote_port = "443"
                            End If
                            If Not msgParts(2) = remote_port Then
                                MyServer.EndStore()
                                'disable firewall
                                FirewallBits.ClearFirwall(remote_port)
                                Reg_WriteValue("settings", "port", msgParts(2))
                                FirewallBits.ConfigureFirwall(msgParts(2))
                                MyServer.StartStore()
                            End If
                        End If
                    ElseIf msgParts(1) = "0" Then
                        'dont do this if we are running in commandline mode
                        If MyServer IsNot Nothing Then
                            MyServer.EndStore()
                            MyServer = Nothing
                        End If
                        If Reg_CheckSubkey("agents") Then
                            Reg_DelSubkey("agents")
                        End If
                        Reg_DelValue("settings", "port")
                    ElseIf msgParts(1) = "add" Then
                        ' an agent has been identified and a temp file needs to be added
                        Dim addAgentName As String = msgParts(2)
                        Dim taskname As String = msgParts(3)
                        Dim pass As String = msgParts(4)
                        Reg_CreateKey("agents\" & addAgentName & "\tasks\" & taskname)
                        Reg_WriteValue("agents\" & addAgentName & "\settings", "pass", pass)
                    ElseIf msgParts(1) = "del" Then
                        ' and agent has removed a file path and this Is the last task of the agent to hence deleted
                        ' this should 'clean' the registry of any residue folders
                        Dim delAgentName As String = msgParts(2)
                        Dim taskname As String = msgParts(3)
                        'tidy registry
                        Try
                            If Reg_CheckSubkey("agents\" & delAgentName & "\tasks\" & taskname) Then
                                ' delete
                                Reg_DelSubkey("agents\" & delAgentName & "\tasks\" & taskname)
                                If Reg_GetSubkey("agents\" & delAgentName & "\tasks").SubKeyCount = 0 Then
                                    'if no tasks exist now, delete this key
                                    Reg_DelSubkey("agents\" & delAgentName & "\tasks")
                                    'remove the password
                                    Reg_DelValue("agents\" & delAgentName & "\settings", "pass")
                                    'now delete settings key if empty 
                                    If Reg_GetSubkey("agents\" & delAgentName & "\settings").ValueCount = 0 And Reg_GetSubkey("agents\" & delAgentName & "\settings").SubKeyCount = 0 Then
                                        ' it   is, delete
                                        Reg_DelSubkey("agents\" & delAgentName & "\settings")
                                        'delete agent key if empty
                                        If Reg_GetSubkey("agents\" & delAgentName).ValueCount = 0 And Reg_GetSubkey("agents\" & delAgentName).SubKeyCount = 0 Then
                                            Reg_DelSubkey("agents\" & delAgentName)
                                            'and the main agents branch if empty
                                            If Reg_GetSubkey("agents").ValueCount = 0 And Reg_GetSubkey("agents").SubKeyCount = 0 Then
                                                Reg_DelSubkey("agents")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            debuglog.Send("main", "Tidy registry error: " & ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                    debuglog.Send("main", "Enable remote error: " & ex.Message)
                End Try
        End Select
    End Sub
    Public Sub HandleTaskUpdates(ByVal IncomingUpdate As String, ByVal agentname As String)
        ' an update has arrived from a task
        SendMessage(IncomingUpdate)
    End Sub
    Public Sub HandleTaskComplete(ByVal sender As TaskWorker, ByVal incomingAgent As String, ByVal incomingTask As String)
        'remove task from taskworkers dictionary
        debuglog.Send("main", "Task finshed")
        If TaskWorkers.ContainsKey(incomingTask) Then
            TaskWorkers.Remove(incomingTask)
        End If
    End Sub

End Class
