Imports System.IO.Compression
Imports Alphaleonis.Win32
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.ComponentModel

''' <summary>
''' TaskWorker runs one replication task. It shadow-copies the source volumes, lists the local files
''' and reconciles them against the file list the server streams back, then moves changed data over
''' three connections. The list connection carries file records, cache boundaries and whole missing
''' files. The hash connection exchanges MD5 hashes per chunk so that only differing ranges are
''' queued, and the send connection carries those ranges. Control passes StartTask, CreateVSS,
''' HandleSnapshotDone, InitialiseLocalList and ConnectLister_tick; timers and BackgroundWorker
''' completions then chain each stage until ThreadChecker ends the task.
''' </summary>
Public Class TaskWorker
    Private app_path As String = System.AppDomain.CurrentDomain.BaseDirectory
    Private debuglog As New DebugMessage
    Public Version As String
    ''' <summary>
    ''' Sent as text in every connection handshake and at the end of each progress string; a
    ''' handshake reply of size 2 stops the task as a Guid mismatch.
    ''' </summary>
    Public myGuid As Guid = Nothing

    Public agentname As String = Nothing
    Public taskname As String = Nothing
    Public ServerAddress As String = Nothing
    Public serverPort As String = Nothing
    ''' <summary>
    ''' When True, a server entry whose date equals the local file's date is counted as checked and
    ''' gets no record; when False every existing file is queued for hashing.
    ''' </summary>
    Public skip As Boolean = True
    ''' <summary>
    ''' Enables gzip in SendCompressed; even when True, a chunk whose compressed form is larger than
    ''' the raw data goes raw.
    ''' </summary>
    Public compression As Boolean = True
    ''' <summary>
    ''' When True, LocalList and RemoteList hold full snapshot paths and server names start with a
    ''' drive letter. When False they hold names relative to the source folder, and every server
    ''' name is resolved against missingPath.
    ''' </summary>
    Public paths As Boolean = True
    ''' <summary>
    ''' When True, a folder "&lt;agentname&gt; &lt;taskname&gt;\" is added after serverpath in the
    ''' list parameters and in every missing-file target path.
    ''' </summary>
    Public createSub As Boolean = True
    ''' <summary>
    ''' One or more sources separated by "?". An entry ending in "\" is a folder and any other entry
    ''' is a single file; the first character of each entry is taken as its drive letter.
    ''' </summary>
    Public localpath As String = Nothing
    ''' <summary>
    ''' Rules separated by ":::". InitialiseLocalList turns rules that start with a task drive
    ''' letter and colon into path prefixes, and all other rules into Like patterns.
    ''' </summary>
    Public ExcludesString As String = ""
    ''' <summary>
    ''' Number of sub-chunks a mismatched chunk is split into; it is also written with every hash
    ''' request on the hash stream.
    ''' </summary>
    Public SubChunkFactor As Integer = 0
    ''' <summary>
    ''' Size of each FileCache buffer and the limit above which a file is streamed as a cache of its
    ''' own; it is also sent to the server in the list parameters.
    ''' </summary>
    Public StartChunksize As Integer = 0
    ''' <summary>
    ''' Passed with the other chunk settings to ycommon, both for MinimumChunkSize and for each
    ''' cache's main chunk size and depth.
    ''' </summary>
    Public SubChunkLimit As Integer = 0
    ''' <summary>
    ''' When True, a chunk at the deepest level is not sent whole: the server returns finer hashes
    ''' and only the differing pieces are queued (CompareSubHashesV1). Both this flag and
    ''' finalFactor are sent in the list parameters.
    ''' </summary>
    Public finalChunk As Boolean = True
    Public finalFactor As Integer = 0
    ''' <summary>
    ''' Derived in StartTask. A mismatched chunk is sent whole instead of split whenever one
    ''' sub-chunk would fall below this size.
    ''' </summary>
    Private MinimumChunkSize As Integer = 0
    Public TaskStart As Date = Nothing

    Public Event TaskUpdates(ByVal UpdateString As String, ByVal agentname As String)
    Public Event TaskComplete(ByVal sender As TaskWorker, ByVal incomingAgent As String, ByVal incomingTask As String)
    Public Event updatelog(ByVal entry As String)

    ''' <summary>
    ''' Reported in each progress string. CreateVSS sets it to "Creating Shadow Set", and it becomes
    ''' "Replicating" once listing and the list connection have started.
    ''' </summary>
    Public Status As String = "Idle"
    ''' <summary>
    ''' Set only by StopTask, and only once. Worker loops, retry timers and progress handlers poll
    ''' it to wind down, and EndTask uses it to tell a completed run from a stopped one.
    ''' </summary>
    Dim stopPending As Boolean = False
    ''' <summary>
    ''' Maps each source drive letter, compared without case, to itself at first. HandleSnapshotDone
    ''' replaces each value with the shadow device path, so later path building swaps the letter and
    ''' colon for that path.
    ''' </summary>
    Public devices As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' Sources still to be listed. The head is the source being scanned, and it is dequeued only
    ''' when its listing completes.
    ''' </summary>
    Public sourceslocal As New Queue(Of String)
    ''' <summary>
    ''' Server target folder. For a UNC target, StartTask splits the credentials off so that only
    ''' the path stays here.
    ''' </summary>
    Public serverpath As String = Nothing
    Private serverpath_pass As String = Nothing
    Private serverpath_user As String = Nothing
    Private serverpath_domain As String = Nothing
    Private serverpath_UNC As Boolean = False
    ''' <summary>
    ''' Fires every second from StartTask until StopTask or EndTask stops it, and each tick raises
    ''' the progress string.
    ''' </summary>
    Private WithEvents ReportProgress As New Timers.Timer(1000)
    Private transferstart As Date = Now
    Private chunkstats As New Dictionary(Of Integer, Long)
    ''' <summary>
    ''' SendCompressed writes data to the network in pieces of at most this many bytes.
    ''' </summary>
    Private NetworkBufferSize As Integer = 8192

    ''' <summary>
    ''' Sets up the task and starts the shadow copy. retry=True reuses the snapshot device paths
    ''' kept in devices from an earlier run of this instance. Otherwise VSS is initialised, leftover
    ''' shadows of this task are removed and a new set is made. The method returns before any file
    ''' is listed; the snapshot callback continues the work.
    ''' </summary>
    Public Sub StartTask(retry As Boolean)
        ycommon.UpdateEventLog("Task " & taskname & " on " & agentname & " started", 10)
        transferstart = Now
        ReportProgress.Start()

        ' This must be set before any hashing, because HashMemory and HashFileV1 compare sub-chunk
        ' sizes against it.
        MinimumChunkSize = ycommon.MinimumChunkSizeCalc(StartChunksize, SubChunkLimit, SubChunkFactor)

        debuglog.Send("main", "1")

        ' Each stage's worker hands results out through ProgressChanged and chains the next step
        ' in RunWorkerCompleted; cancellation support lets StopTask call CancelAsync on them.
        RemoteListWorker.WorkerSupportsCancellation = True
        RemoteListWorker.WorkerReportsProgress = True
        AddHandler RemoteListWorker.DoWork, AddressOf RemoteListWorker_DoWork
        AddHandler RemoteListWorker.ProgressChanged, AddressOf RemoteListWorker_Progress
        AddHandler RemoteListWorker.RunWorkerCompleted, AddressOf RemoteListWorker_RunWorkerCompleted

        HashWorker.WorkerSupportsCancellation = True
        HashWorker.WorkerReportsProgress = True
        AddHandler HashWorker.DoWork, AddressOf hashWorker_DoWork
        AddHandler HashWorker.ProgressChanged, AddressOf hashWorker_Progress
        AddHandler HashWorker.RunWorkerCompleted, AddressOf HashWorker_RunWorkerCompleted

        SendWorker.WorkerSupportsCancellation = True
        SendWorker.WorkerReportsProgress = True
        AddHandler SendWorker.DoWork, AddressOf sendWorker_DoWork
        AddHandler SendWorker.RunWorkerCompleted, AddressOf sendWorker_RunWorkerCompleted

        EndListWorker.WorkerSupportsCancellation = True
        EndListWorker.WorkerReportsProgress = True
        AddHandler EndListWorker.DoWork, AddressOf EndListWorker_DoWork
        AddHandler EndListWorker.ProgressChanged, AddressOf EndListWorker_Progress
        AddHandler EndListWorker.RunWorkerCompleted, AddressOf EndListWorker_RunWorkerCompleted

        debuglog.Send("main", "2")

        If retry = False Then
            ' InitialiseVSS calls StopTask on failure, so stopPending is checked before
            ' TidyShadows uses oVSS.
            InitialiseVSS()
            If stopPending Then Exit Sub
            ' Removes any snapshot set an earlier run recorded in the registry for this task
            ' before a new set is made.
            TidyShadows()
        End If

        debuglog.Send("main", "3")

        ' A UNC target carries credentials as "path:user:encrypted password:domain". For example,
        ' "\\host\share\:u:e:d" leaves serverpath "\\host\share\", user "u" and domain "d", and
        ' the password is decrypted from the third field. GetRemoteList_tick rebuilds the same
        ' colon form for the server.
        If serverpath.StartsWith("\\") Then
            serverpath_UNC = True
            Dim s As Array = Split(serverpath, ":")
            serverpath_user = s(1)
            serverpath_pass = TrippleDes.DecryptTripleDES(s(2), "TRIPLE_DES_KEY_PLACEHOLDER")
            serverpath_domain = s(3)
            serverpath = s(0)
        End If

        ' The queue is rebuilt on every call, so a retry lists every source again.
        sourceslocal = New Queue(Of String)
        For Each sources In Split(localpath, "?")
            sourceslocal.Enqueue(sources)

            ' Existence is tested through the "\\?\" prefix, which lets Windows accept paths
            ' longer than the usual limit. The first missing source stops the task before any
            ' snapshot is made.
            If sources.EndsWith("\") = True Then
                debuglog.Send("main", "checking directory exists: " & sources)
                Try
                    If Not Filesystem.Directory.Exists("\\?\" & sources) Then
                        debuglog.Send("main", "file missing: " & sources)
                        StopTask("Missing file: " & sources)
                        Exit Sub
                    End If
                Catch ex As Exception
                    debuglog.Send("main", "checking directory exists error: " & sources & "|" & ex.Message)
                    StopTask("Missing directory: " & sources)
                    Exit Sub
                End Try
            Else
                debuglog.Send("main", "checking file exists: " & sources)
                Try
                    If Not Filesystem.File.Exists("\\?\" & sources) Then
                        debuglog.Send("main", "file missing: " & sources)
                        StopTask("Missing file: " & sources)
                        Exit Sub
                    End If
                Catch ex As Exception
                    debuglog.Send("main", "checking file exists error: " & sources & "|" & ex.Message)
                    StopTask("Missing directory: " & sources)
                    Exit Sub
                End Try
            End If
            ' The first character is the drive letter, e.g. "C" from "C:\data\". Several sources
            ' on one drive add a single devices entry, and an entry kept from an earlier run keeps
            ' its stored device path.
            Dim driveletter = sources.Remove(1)
            If (devices.ContainsKey(driveletter) = False) Then
                devices.Add(driveletter, driveletter)
            End If
        Next

        ' HashFileV1 reads each main chunk of a big file into this one array, so it is sized to
        ' StartChunksize.
        ReDim BigChunkBufferA(StartChunksize - 1)

        'set up the memory management
        Buffers = New BufferManager(StartChunksize, FileCacheLimit)
        ' Buffers supplies FileCache buffers of StartChunksize bytes. MemoryManager supplies
        ' TransferSet buffers, which are 1048576 bytes larger because each range written to a set
        ' carries a 12-byte offset and length header in front of its data. FileCacheLimit is
        ' passed to both pools.
        MemoryManager = New BufferManager(StartChunksize + 1048576, FileCacheLimit)

        ' CheckSnapshotset tests the device paths kept in devices and recreates the snapshot when
        ' one is gone.
        If retry = True Then
            CheckSnapshotset()
        Else
            CreateVSS()
        End If
    End Sub

    ''' <summary>
    ''' The fields are, in order: taskname, agentname, networkUsed, networkSaved, bytesChecked,
    ''' filesDone, elapsed time since transferstart, Status and myGuid, each followed by "|".
    ''' Exceptions are only logged, so a bad tick leaves the timer running.
    ''' </summary>
    Private Sub reportProgress_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ReportProgress.Elapsed
        Try
            RaiseEvent TaskUpdates("progress|" & taskname & "|" & agentname & "|" & networkUsed & "|" & networkSaved & "|" & bytesChecked & "|" & filesDone & "|" & ycommon.FormatSeconds((Now - transferstart).TotalSeconds) & "|" & Status & "|" & myGuid.ToString & "|", agentname)
        Catch ex As Exception
            debuglog.Send("main", "progress error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first call acts, guarded by stopPending. It asks each worker to cancel, stops every
    ''' timer so no stage restarts, and closes the three network streams so that blocked reads and
    ''' writes return. It then calls EndTask with the same reason. The empty Try blocks let it go on
    ''' when a worker or stream has not been created yet.
    ''' </summary>
    Public Sub StopTask(ByVal reason As String)
        debuglog.Send("main", "stop task called: " & reason)

        If (Not stopPending) Then
            stopPending = True

            Try
                LocalListWorker.CancelAsync()
            Catch ex As Exception

            End Try

            Try
                RemoteListWorker.CancelAsync()
            Catch ex As Exception

            End Try

            Try
                EndListWorker.CancelAsync()
            Catch ex As Exception

            End Try

            Try
                SendWorker.CancelAsync()
            Catch ex As Exception

            End Try

            ReportProgress.Stop()
            ThreadChecker.Stop()

            SendQueueCheck.Stop()
            FilecacheQueueCheck.Stop()

            ConnectHasher.Stop()
            ConnectSender.Stop()
            ConnectLister.Stop()

            Try
                MyListStream.Close()
            Catch ex As Exception

            End Try

            Try
                MyHashStream.Close()
            Catch ex As Exception

            End Try

            Try
                MySendStream.Close()
            Catch ex As Exception

            End Try

            EndTask(reason)
        End If
    End Sub

    ''' <summary>
    ''' Stops the timers, removes the shadows and clears the buffer pools, then reports the outcome.
    ''' "complete" is sent when stopPending is False, which happens only when ThreadChecker calls
    ''' this method. "forced" is sent when the reason is exactly "Forced", and "fail" with the
    ''' reason otherwise. TaskComplete is raised in every branch.
    ''' </summary>
    Private Sub EndTask(ByVal reason As String)
        debuglog.Send("main", "end task called " & reason)

        Try
            CreateVSSRetry.Stop()
        Catch
            debuglog.Send("main", "no CreateVSSRetry to stop")
        End Try

        Try
            ReportProgress.Stop()
        Catch
            debuglog.Send("main", "no reportprogress to stop")
        End Try

        Try
            ThreadChecker.Stop()
        Catch
            debuglog.Send("main", "no threadchecker to stop")
        End Try

        ' Snapshot sets are removed before the buffer pools are cleared and before listeners hear
        ' of the end.
        TidyShadows()

        Try
            TidyBuffers()
        Catch ex As Exception
            debuglog.Send("main", "tidy buffers error " & ex.Message)
        End Try

        If stopPending = False Then
            RaiseEvent TaskUpdates("task|" & agentname & "|" & taskname & "|" & "complete" & "||", agentname)
            RaiseEvent TaskComplete(Me, agentname, taskname)
        Else
            If reason = "Forced" Then
                RaiseEvent TaskUpdates("task|" & agentname & "|" & taskname & "|" & "forced" & "||", agentname)
                RaiseEvent TaskComplete(Me, agentname, taskname)
            Else
                RaiseEvent TaskUpdates("task|" & agentname & "|" & taskname & "|" & "fail|" & reason & "|", agentname)
                RaiseEvent TaskComplete(Me, agentname, taskname)
            End If
        End If

        ycommon.UpdateEventLog("Task " & taskname & " on " & agentname & " stopped: " & reason, 11)
    End Sub

    ''' <summary>
    ''' Sends datalength bytes of chunk, starting at offset, behind a 4-byte header: either -1
    ''' followed by the raw bytes, or the compressed size followed by the gzip bytes. A -1 header
    ''' carries no length, so the receiver must already know datalength from what came before.
    ''' Nothing is written if the task is stopping, the worker is cancelling or the stream is dead
    ''' at entry; otherwise the loop body runs once, because both branches exit.
    ''' </summary>
    Private Sub SendCompressed(ByVal chunk() As Byte, ByVal offset As Integer, ByVal datalength As Integer, ByVal MyStream As NetworkWrapper, ByVal debugPrefix As String, ByVal sender As ComponentModel.BackgroundWorker)
        Dim tidyCompressedRetry As Integer = 0
        Dim msgsize As Integer = -1

        Dim CompressedStream As New IO.MemoryStream
        If compression = True Then
            ' leaveOpen is True, so disposing the GZipStream flushes its last block while
            ' CompressedStream stays open to be read below.
            Dim gzip As New GZipStream(CompressedStream, CompressionMode.Compress, True)
            gzip.Write(chunk, offset, datalength)
            gzip.Dispose()
            ' Without compression msgsize stays -1, and the raw branch is then chosen by the
            ' compression test.
            msgsize = CompressedStream.Length
        End If

        While stopPending = False And sender.CancellationPending = False And MyStream.dead = False
            Dim sendsize As Integer = NetworkBufferSize

            ' Raw is chosen when compression is off or when gzip grew the data, e.g. 100 bytes
            ' compressing to 120. Writes go out 8192 bytes at a time with a shorter last piece, so
            ' 20000 bytes go as 8192, 8192 and 3616.
            If msgsize > datalength Or compression = False Then
                MyStream.Write(BitConverter.GetBytes(-1), 0, 4)
                If datalength < NetworkBufferSize Then sendsize = datalength

                Dim position As Long = 0
                While position < datalength And stopPending = False
                    MyStream.Write(chunk, position + offset, sendsize)

                    position += sendsize
                    If (datalength - position) < NetworkBufferSize Then sendsize = datalength - position
                End While

                networkUsed += datalength
                debuglog.Send(debugPrefix, "Done sending")
                Exit While
            Else
                ' Compressed path: 50000 bytes compressed to 9000 send header 9000, then pieces of
                ' 8192 and 808 read from the rewound memory stream. networkSaved grows by 41000
                ' and networkUsed by 9000. Errors here are raised to updatelog and not rethrown.
                debuglog.Send(debugPrefix, "Compressed orginal chunk of " & datalength & " to " & msgsize)
                MyStream.Write(BitConverter.GetBytes(msgsize), 0, 4)
                CompressedStream.Seek(0, IO.SeekOrigin.Begin)
                Try
                    Dim CompressedBuffer(NetworkBufferSize - 1) As Byte
                    If msgsize < NetworkBufferSize Then sendsize = msgsize

                    Dim position As Long = 0
                    While position < msgsize And stopPending = False
                        CompressedStream.Read(CompressedBuffer, 0, sendsize)
                        MyStream.Write(CompressedBuffer, 0, sendsize)

                        position += sendsize
                        If (msgsize - position) < NetworkBufferSize Then sendsize = msgsize - position
                    End While

                    networkSaved += datalength - msgsize
                    networkUsed += msgsize
                    debuglog.Send(debugPrefix, "Done sending")
                Catch ex As Exception
                    RaiseEvent updatelog(taskname & "on " & agentname & ": compressed transfer error: " & ex.Message)
                End Try
                Exit While
            End If
        End While

        Try
            CompressedStream.Dispose()
        Catch ex As Exception
            tidyCompressedRetry += 1
            debuglog.Send(debugPrefix, "Compression tidy error (" & tidyCompressedRetry & "): " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Started in InitialiseLocalList. The three flags MissingFilesDone, hasherDone and senderDone
    ''' are set by the missing-file, hash and send stages, and all must be True for the task to
    ''' complete. LocalListDone is read by FindMissingFileCheck_tick instead.
    ''' </summary>
    Private WithEvents ThreadChecker As New Timers.Timer(1000)
    Private LocalListDone As Boolean = False
    Private MissingFilesDone As Boolean = False
    Private hasherDone As Boolean = False
    Private senderDone As Boolean = False

    ''' <summary>
    ''' The timer is stopped on entry and restarted only while work remains and no stop is pending,
    ''' so ticks never overlap and a stopped task ends the polling.
    ''' </summary>
    Private Sub ThreadChecker_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ThreadChecker.Elapsed
        ThreadChecker.Stop()
        If MissingFilesDone = True And hasherDone = True And senderDone = True Then
            debuglog.Send("threadcheck", "Threadchecker complete")
            RaiseEvent TaskUpdates("stats|" & taskname & "|" & agentname & "|" & bytesChecked & "|" & networkUsed & "|" & networkSaved & "|" & bytesChecked & "|" & filesDone & "|" & ycommon.FormatSeconds((Now - transferstart).TotalSeconds) & "|", agentname)
            debuglog.Send("threadcheck", "1")
            EndTask("Complete")
            debuglog.Send("threadcheck", "2")
        ElseIf stopPending = False Then
            ' Each stream shows as "nothing" until its connection exists, and as its dead flag
            ' after that.
            Dim hashstreamdead As String = "nothing"
            If MyHashStream IsNot Nothing Then hashstreamdead = MyHashStream.dead.ToString

            Dim liststreamdead As String = "nothing"
            If MyListStream IsNot Nothing Then liststreamdead = MyListStream.dead.ToString

            Dim sendstreamdead As String = "nothing"
            If MySendStream IsNot Nothing Then sendstreamdead = MySendStream.dead.ToString

            debuglog.Send("threadcheck", "Threadchecker tick missingDone-" & MissingFilesDone & "|hashdone-" & hasherDone & "|hashstream-" & hashstreamdead & "|liststream-" & liststreamdead & "|senderdone-" & senderDone & "|sendstream-" & sendstreamdead & "|")
            ThreadChecker.Start()
        End If
    End Sub

    ''' <summary>
    ''' Both pools are cleared; the working-set figures are only logged.
    ''' </summary>
    Private Sub TidyBuffers()
        Dim p As Process = Process.GetCurrentProcess
        Buffers.Clear()
        debuglog.Send("main", "Memory useage after buffer cleanup1: " & p.WorkingSet64)
        MemoryManager.Clear()
        debuglog.Send("main", "Memory useage after buffer cleanup2: " & p.WorkingSet64)
    End Sub

    ''' <summary>
    ''' Scans one source per run; LocalListWorker_RunWorkerCompleted restarts it with the next
    ''' queued source.
    ''' </summary>
    Private LocalListWorker As New BackgroundWorker()
    Private PathExcludes As New List(Of String)
    Private PatternExcludes As New List(Of String)
    Private PathIncludes As New List(Of String)
    Private PatternIncludes As New List(Of String)
    ''' <summary>
    ''' LocalList holds local names not yet seen in the server's list, and RemoteList holds server
    ''' names not yet seen locally. Each side removes a match from the other's list, so whatever
    ''' stays in LocalList after both listings is a file the server lacks.
    ''' </summary>
    Dim LocalList As New SafeDictionary
    ''' <summary>
    ''' Starts signalled. The scanner resets it after each wait, and the progress handler sets it
    ''' once the name is recorded, so only one filename is in flight at a time.
    ''' </summary>
    Dim listpause As New System.Threading.ManualResetEvent(True)

    ''' <summary>
    ''' Runs after the snapshot exists, so devices already maps letters to shadow device paths. A
    ''' rule like "C:\temp\" for a task drive becomes the device path plus "\temp\" in lower case
    ''' and excludes by prefix. Any other rule, e.g. "*.tmp", becomes a lower-case Like pattern.
    ''' </summary>
    Private Sub InitialiseLocalList()
        If ExcludesString <> "" Then
            For Each StringLine In Split(ExcludesString, ":::")
                If Mid(StringLine, 2, 1) = ":" And devices.ContainsKey(Left(StringLine, 1)) Then ' we got a drive ref, of a drive this task copies
                    Dim Driveletter As String = StringLine.Remove(1)
                    Dim fullstring As String = devices(Driveletter) & StringLine.Substring(2)
                    PathExcludes.Add(LCase(fullstring))
                    debuglog.Send("filter", "adding path exclude rule " & fullstring)
                Else
                    PatternExcludes.Add(LCase(StringLine))
                    debuglog.Send("filter", "adding pattern exclude rule " & StringLine)
                End If
            Next
        End If

        LocalListWorker.WorkerSupportsCancellation = True
        LocalListWorker.WorkerReportsProgress = True
        AddHandler LocalListWorker.DoWork, AddressOf LocalListWorker_DoWork
        AddHandler LocalListWorker.ProgressChanged, AddressOf LocalListWorker_Progress
        AddHandler LocalListWorker.RunWorkerCompleted, AddressOf LocalListWorker_RunWorkerCompleted
        ' Peek leaves the source in the queue until its listing completes, and ThreadChecker
        ' starts polling from here.
        LocalListWorker.RunWorkerAsync(sourceslocal.Peek)
        ThreadChecker.Start()
    End Sub
    ''' <summary>
    ''' Replaces the letter and colon with the shadow device path, so "C:\data\" becomes the device
    ''' path plus "\data\". missingPath takes everything up to the last "\": the folder itself for a
    ''' folder source, or the containing folder for a single file. Each source overwrites it. The
    ''' worker's result is the failed flag.
    ''' </summary>
    Private Sub LocalListWorker_DoWork(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim TaskRoot As String = CStr(e.Argument)
        Dim driveletter = TaskRoot.Remove(1)

        Dim sourceMod As String = devices.Item(driveletter) & TaskRoot.Substring(2)
        missingPath = sourceMod.Substring(0, sourceMod.LastIndexOf("\") + 1) 'the folder, also for a source that is one file
        Dim failed As Boolean = False
        RecurseFolder(sourceMod, sourceMod, failed)
        e.Result = failed

    End Sub

    ''' <summary>
    ''' Lists depth first: every subfolder that is not excluded is recursed before the files of the
    ''' current folder are reported. failed is shared by reference through the whole recursion, so
    ''' one error stops every level at its next check. TaskRoot never changes, so relative names are
    ''' always measured from the source root.
    ''' </summary>
    Private Sub RecurseFolder(ByVal sourceMod As String, ByVal TaskRoot As String, ByRef failed As Boolean)
        debuglog.Send("locallist", "locally recursing " & sourceMod)

        ' Enables the backup, restore, security, take-ownership and create-token privileges for
        ' the listing. QueueFile and EndListWorker_DoWork enable the same set when opening files
        ' for backup reads.
        Using PE As New Security.PrivilegeEnabler(Security.Privilege.Restore, Security.Privilege.Backup, Security.Privilege.Security, Security.Privilege.TakeOwnership, Security.Privilege.CreateToken)
            Try
                If Filesystem.Directory.Exists(sourceMod) Then
                    Dim osourceDirs() As String = Filesystem.Directory.GetDirectories(sourceMod) 'List the directories
                    Dim iSourceDirs As Integer = 0
                    Do While iSourceDirs < osourceDirs.Length
                        Dim myFolder As String = osourceDirs(iSourceDirs)
                        Dim fileAttributes = Filesystem.File.GetFileSystemEntryInfo(myFolder)
                        debuglog.Send("locallist", myFolder & " " & fileAttributes.IsSymbolicLink & " " & fileAttributes.IsReparsePoint)
                        If LocalListWorker.CancellationPending = True Or failed = True Then
                            debuglog.Send("locallist", "cancelation pending exiting for")
                            Exit Do
                        Else
                            ' Folders that are symbolic links or reparse points are logged and
                            ' never entered.
                            If fileAttributes.IsSymbolicLink = True Or fileAttributes.IsReparsePoint = True Then
                                debuglog.Send("locallist", "ignored reparse/symlink " & myFolder)
                            Else
                                ' A folder path gets a trailing "\" so that prefix rules ending in
                                ' "\" match it; an excluded folder is skipped together with all
                                ' its content.
                                If CheckExclude(myFolder & "\") = True Then RecurseFolder(myFolder & "\", TaskRoot, failed)
                            End If

                        End If
                        iSourceDirs = iSourceDirs + 1
                    Loop

                    Dim osourceFiles() As String = Filesystem.Directory.GetFiles(sourceMod) 'List the files in this folder

                    For Each FoundFile In osourceFiles
                        debuglog.Send("locallist", "found filename1: " & FoundFile)
                        If LocalListWorker.CancellationPending = True Or failed = True Then
                            debuglog.Send("locallist", "cancelation pending exiting for")
                            Exit For
                        Else
                            If CheckExclude(FoundFile) = True Then
                                ' Waits until the previous name has been recorded, closes the gate
                                ' again, then hands this name to LocalListWorker_Progress. With
                                ' paths off, the name is cut after the last "\" of TaskRoot: root
                                ' "...\docs\" and file "...\docs\a\b.txt" give "a\b.txt".
                                listpause.WaitOne()
                                listpause.Reset()
                                If paths Then
                                    LocalListWorker.ReportProgress(0, FoundFile)
                                Else
                                    LocalListWorker.ReportProgress(0, FoundFile.Substring(TaskRoot.LastIndexOf("\") + 1))
                                End If
                            End If
                        End If
                    Next

                Else
                    debuglog.Send("locallist", "locally recursing2 " & sourceMod)
                    ' A single-file source is reported directly. A source that is neither a file
                    ' nor a folder sets failed, which ends the listing with "Error during file
                    ' listing".
                    If Filesystem.File.Exists(sourceMod) Then
                        debuglog.Send("locallist", "found filename2: " & sourceMod)
                        If LocalListWorker.CancellationPending = True Then
                            debuglog.Send("locallist", "cancelation pending exiting for")
                        Else
                            listpause.WaitOne()
                            listpause.Reset()
                            If paths Then
                                LocalListWorker.ReportProgress(0, sourceMod)
                            Else
                                LocalListWorker.ReportProgress(0, sourceMod.Substring(TaskRoot.LastIndexOf("\") + 1))
                            End If
                        End If
                    Else
                        RaiseEvent updatelog(taskname & "on " & agentname & ": source not found: " & sourceMod)
                        failed = True
                    End If
                End If
            Catch ex As Exception
                RaiseEvent updatelog(taskname & "on " & agentname & ": recurse folder error: " & ex.Message)
                failed = True
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Returns True when the name passes and False when a path prefix or a Like pattern matches.
    ''' Names and rules are both compared in lower case, and an empty ExcludesString skips both
    ''' lists.
    ''' </summary>
    Private Function CheckExclude(ByVal filename As String) As Boolean
        If ExcludesString <> "" Then
            For Each rule In PathExcludes
                If LCase(filename).StartsWith(rule) = True Then
                    debuglog.Send("locallist", "skipping " & filename & " due to path match " & rule)
                    Return False
                End If
            Next

            For Each rule In PatternExcludes
                If LCase(filename) Like rule Then
                    debuglog.Send("locallist", "skipping " & filename & " due to pattern match " & rule)
                    Return False
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Records one scanned name. If the server already listed it, it is removed from RemoteList;
    ''' otherwise it is added to LocalList once, and a repeat is only logged. Exceptions from
    ''' concurrent use of the shared lists are retried every 100 ms while no stop is pending.
    ''' listpause is set at the end in every case, so the scanner is always released.
    ''' </summary>
    Private Sub LocalListWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Dim filename As String = CStr(e.UserState)
        While stopPending = False
            Try
                If RemoteList.keys.Count > 0 Then
                    If RemoteList.Remove(filename) Then
                        debuglog.Send("locallist", "early removal: " & filename & "|" & RemoteList.count)
                    Else
                        If LocalList.ContainsKey(filename) = False Then
                            debuglog.Send("locallist", "check later1: " & filename & "|" & LocalList.count)
                            LocalList.Add(filename, Nothing)
                        Else
                            debuglog.Send("locallist", "duplicate entry: " & filename)
                        End If

                    End If
                Else
                    If LocalList.ContainsKey(filename) = False Then
                        debuglog.Send("locallist", "check later2: " & filename & "|" & LocalList.count)
                        LocalList.Add(filename, Nothing)
                    Else
                        debuglog.Send("locallist", "duplicate entry: " & filename)
                    End If
                End If
            Catch ex As Exception
                debuglog.Send("locallist", "race condition happened, will retry: " & ex.Message)
                System.Threading.Thread.Sleep(100)
                Continue While
            End Try

            Exit While
        End While

        listpause.Set()

    End Sub
    ''' <summary>
    ''' On success the finished source is dequeued and the next one started, so sources are listed
    ''' one after another, and LocalListDone is set only after the last. A failed listing stops the
    ''' task and leaves the queue as it is.
    ''' </summary>
    Private Sub LocalListWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim failed As Boolean = CBool(e.Result)

        Try
            If failed = True Then
                StopTask("Error during file listing")
            Else
                sourceslocal.Dequeue()

                If sourceslocal.Count > 0 Then
                    debuglog.Send("locallist", "Starting next item in queue")
                    LocalListWorker.RunWorkerAsync(sourceslocal.Peek)
                Else
                    debuglog.Send("locallist", "Sources empty, list worker finished completely")
                    LocalListDone = True
                End If
            End If
        Catch ex As Exception
            debuglog.Send("locallist", "Source dequeue failed " & ex.Message)
        End Try

    End Sub
    Private WithEvents GetRemoteList As New Timers.Timer(1000)
    ''' <summary>
    ''' Polls every second until the list connection exists, then sends the task parameters once and
    ''' starts RemoteListWorker. The layout on the list stream is: int32 byte count, UTF-16 target
    ''' path, int32 StartChunksize, int32 FileCacheLimit, one byte for finalChunk (1 or 0) and int32
    ''' finalFactor.
    ''' </summary>
    Private Sub GetRemoteList_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles GetRemoteList.Elapsed
        GetRemoteList.Stop()
        Try
            If MyListStream IsNot Nothing Then
                debuglog.Send("remotelist", "getremotelist sending parameters")
                Dim taskPath As String = Nothing
                Dim subPath As String = Nothing
                ' Agent "pc1" and task "docs" with createSub give subPath "pc1 docs\". A UNC
                ' target then becomes "\\host\share\pc1 docs\:user:password:domain:".
                If createSub Then
                    subPath = agentname & " " & taskname & "\"
                End If
                If paths Then
                    If serverpath_UNC Then
                        taskPath = serverpath & subPath & ":" & serverpath_user & ":" & serverpath_pass & ":" & serverpath_domain & ":"
                    Else
                        taskPath = serverpath & subPath
                    End If
                Else
                    If serverpath_UNC Then
                        taskPath = serverpath & subPath & ":" & serverpath_user & ":" & serverpath_pass & ":" & serverpath_domain & ":"
                    Else
                        taskPath = serverpath & subPath
                    End If
                End If

                Dim PathBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(taskPath)

                MyListStream.Write(BitConverter.GetBytes(PathBytes.Length), 0, 4)
                debuglog.Send("remotelist", "getremotelist path length " & PathBytes.Length)
                MyListStream.Write(PathBytes, 0, PathBytes.Length)

                MyListStream.Write(BitConverter.GetBytes(StartChunksize), 0, 4)
                MyListStream.Write(BitConverter.GetBytes(FileCacheLimit), 0, 4)

                If finalChunk Then
                    MyListStream.WriteByte(1)
                Else
                    MyListStream.WriteByte(0)
                End If

                MyListStream.Write(BitConverter.GetBytes(finalFactor), 0, 4)

                RemoteListWorker.RunWorkerAsync()
            Else
                debuglog.Send("remotelist", "listerconnection not up so retrying")
                GetRemoteList.Start()

            End If
        Catch ex As Exception
            ' A failed write restarts the timer, so the parameters are sent again in full on the
            ' next tick.
            debuglog.Send("remoteList", "Error starting remotelist, retry " & ex.Message)
            GetRemoteList.Start()

        End Try

    End Sub

    ''' <summary>
    ''' Reads server file records until an index of -1. Each record is an int32 file index, an int32
    ''' name byte count, an int64 date and a UTF-16 name. Folders missing locally and files missing
    ''' from the snapshot get delete records. Existing files are either counted as unchanged or
    ''' packed into FileCache objects by QueueFile. An exception sets the result to False, which
    ''' RunWorkerCompleted turns into StopTask; the normal end leaves the result empty.
    ''' </summary>
    Private Sub RemoteListWorker_DoWork(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim MyFileCache As New FileCache
        ' Cache IDs start at 1 and only increase, so every queued FileCache and data TransferSet
        ' ID is positive, which leaves -1 free as the commit marker used by the send stage.
        MyFileCache.MyListID = 1

        While RemoteListWorker.CancellationPending = False And stopPending = False
            Try
                debuglog.Send("remotelist", "read num")
                Dim incomingInt As Int32
                Dim buffer(3) As Byte
                ' A negative return is treated as a failed read and leaves the loop through the
                ' Catch.
                If MyListStream.Read(buffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If
                incomingInt = BitConverter.ToInt32(buffer, 0)

                debuglog.Send("remotelist", "Fileindex: " & incomingInt)
                ' End of list: a non-empty current cache is closed with byte 3 and its ID and then
                ' queued, and byte 6 tells the server the reply records are complete. An empty
                ' cache is dropped.
                If incomingInt = -1 Then 'at end of list so send missing files
                    debuglog.Send("remotelist", "end of list detected, sending final file cache")

                    If MyFileCache.count > 0 Then
                        MyListStream.WriteByte(3)
                        MyListStream.Write(BitConverter.GetBytes(MyFileCache.MyListID), 0, 4)
                        MyFileCache.Rewind()
                        RemoteListWorker.ReportProgress(0, MyFileCache)
                        debuglog.Send("remotelist", "final filecache sent")

                    Else
                        debuglog.Send("remotelist", "Final filecache empty so skipping")
                    End If
                    debuglog.Send("remotelist", "Sending end list message to the other side")
                    MyListStream.WriteByte(6)

                    Exit Sub
                End If
                If MyListStream.Read(buffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If
                Dim namelength As Int32 = BitConverter.ToInt32(buffer, 0)

                debuglog.Send("remotelist", "Namelength: " & namelength)
                Dim filesizeByte(7) As Byte
                If MyListStream.Read(filesizeByte, 0, 8, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If
                Dim fileDate As Int64 = BitConverter.ToInt64(filesizeByte, 0)

                debuglog.Send("remotelist", "read name")
                Dim namebuffer(namelength - 1) As Byte
                If MyListStream.Read(namebuffer, 0, namelength, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If
                Dim filename As String = System.Text.Encoding.Unicode.GetString(namebuffer, 0, namelength)
                debuglog.Send("remotelist", "Recieved name: " & filename)

                ' A name with any segment made only of two or more dots, such as "a\..\b", is
                ' skipped and gets no reply record.
                If HasParentSegment(filename) Then
                    debuglog.Send("remotelist", "ignoring name with parent directory reference: " & filename)
                    Continue While
                End If

                Dim devname As String = Nothing
                Dim filemod As String = Nothing

                ' With paths, the first character of the server name selects the devices entry and
                ' the rest is appended to its shadow path. Without paths, the name is joined to
                ' missingPath and the first drive in devices is used.
                If paths Then
                    devname = filename.Remove(1)
                    filemod = devices(devname) & filename.Substring(1)
                Else
                    devname = devices.Keys.First
                    filemod = missingPath & filename
                End If

                If filemod.EndsWith("\") Then 'its a dir.
                    If Filesystem.Directory.Exists(filemod) = True Then
                        debuglog.Send("remotelist", "dir exists")
                    Else
                        debuglog.Send("remotelist", "dir delete")
                        EncodeInfo(filename, 0, incomingInt, Nothing, False, True, False, Nothing, 0)
                    End If
                Else
                    ' The name is handed to RemoteListWorker_Progress to be reconciled against
                    ' LocalList. FilenameDone is reset before and waited on after, so the worker
                    ' continues only when that handler has finished.
                    Dim myDetails As New FileDetails(devname, filemod, incomingInt, filename)
                    FilenameDone.Reset()
                    RemoteListWorker.ReportProgress(1, myDetails)
                    FilenameDone.WaitOne()

                    Dim filesize As Long = 0
                    Dim thisFileDate As Long = 0

                    ' FileExists returns the local date and size through thisFileDate and
                    ' filesize. A size of -1 is an access failure and ends the task through the
                    ' Catch. With skip on, equal dates count the size as checked and send no
                    ' record.
                    If ycommon.FileExists(myDetails.MyFilename, thisFileDate, filesize) Then
                        debuglog.Send("remotelist", "exists")
                        If filesize = -1 Then
                            debuglog.Send("remotelist", "serious error occoured accessing file " & myDetails.MyFilename)
                            Throw New Exception("file access issue ending task")
                        End If

                        Dim exists As Boolean = False
                        If skip = True Then
                            If thisFileDate = fileDate Then
                                exists = True
                            End If
                        End If
                        If exists = True Then
                            debuglog.Send("remotelist", "skip as date and time match: " & myDetails.MyFilename)
                            RemoteListWorker.ReportProgress(2, filesize)
                        Else
                            ' QueueFile may flush, replace or keep the current cache, so the
                            ' worker always continues with the cache it returns.
                            MyFileCache = QueueFile(myDetails.MyFilename, filename, incomingInt, MyFileCache, filesize, thisFileDate)
                        End If
                    Else

                        debuglog.Send("remotelist", "delete")
                        EncodeInfo(filename, 0, incomingInt, Nothing, False, True, False, Nothing, 0)
                    End If
                End If
            Catch ex As Exception
                debuglog.Send("remotelist", "Remotelist loop error: " & ex.Message)
                e.Result = False
                Exit Sub
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Splits on both "\" and "/", trims spaces, and returns True for any part of two or more
    ''' characters that is made only of dots. "..", " .. " and "..." match, while "." and ".x" do
    ''' not.
    ''' </summary>
    Private Shared Function HasParentSegment(ByVal name As String) As Boolean
        For Each part As String In name.Split(New Char() {"\"c, "/"c})
            Dim t As String = part.Trim()
            If t.Length >= 2 AndAlso t.Trim("."c).Length = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds one file to the stream of caches and returns the cache to fill next. A zero-byte file
    ''' gets a record with no data in the current cache. A file larger than StartChunksize is
    ''' streamed in a cache of its own. A smaller file is copied into the current cache buffer, or
    ''' into a new cache when it would overflow. A file that cannot be opened stops the task and
    ''' returns Nothing.
    ''' </summary>
    Private Function QueueFile(ByVal filename As String, ByVal targetname As String, ByVal fileindex As Integer, ByVal MyFileCache As FileCache, ByVal filesize As Long, ByVal fileDate As Long) As FileCache
        If filesize = 0 Then 'its a zero byte file
            ' The zero-byte record joins the current cache's run of records but does not raise its
            ' count, so a cache holding only zero-byte files counts as empty when a big file
            ' arrives.
            EncodeInfo(targetname, filesize, fileindex, MyFileCache, False, False, True, Nothing, fileDate)
            Return MyFileCache
        Else
            Dim MyFileStream As FileStream = Nothing
            Using PE As New Security.PrivilegeEnabler(Security.Privilege.Restore, Security.Privilege.Backup, Security.Privilege.Security, Security.Privilege.TakeOwnership, Security.Privilege.CreateToken)
                Try
                    ' OpenBackupRead opens the file with backup semantics, which the privileges
                    ' enabled just above allow.
                    MyFileStream = Filesystem.File.OpenBackupRead(filename)
                Catch ex As Exception
                    RaiseEvent updatelog(taskname & "on " & agentname & ": unable to open file: " & filename & " | " & ex.Message)
                    RemoteListWorker.ReportProgress(3)
                    Return Nothing
                End Try

                Dim fsize As Long = MyFileStream.Length

                'first lets consider if the file is bigger than the cache size
                If fsize > StartChunksize Then

                    debuglog.Send("remotelist", "File needs to go as its big: " & fsize)

                    ' A big file's record must follow the records already written for the current
                    ' cache, so that cache is closed with byte 3 and its ID and queued first. The
                    ' worker then waits on TransferDone until a pool buffer is free. Example:
                    ' cache 4 holding three files is sent, the big file goes as cache 5 and the
                    ' next cache is 6; an empty cache 4 is not sent, but IDs 5 and 6 are still
                    ' used.
                    If MyFileCache.count > 0 Then 'send the current list as the file has to come first
                        debuglog.Send("remotelist", "Sending memory 1st " & MyFileCache.count & ", wait for the previous transfer to finish")

                        MyListStream.WriteByte(3)
                        MyListStream.Write(BitConverter.GetBytes(MyFileCache.MyListID), 0, 4)
                        MyFileCache.Rewind()
                        RemoteListWorker.ReportProgress(0, MyFileCache)

                        'block until this send is done.
                        debuglog.Send("remotelist", "waiting for ok to advance")
                        TransferDone.WaitOne()
                        TransferDone.Reset()
                    Else
                        debuglog.Send("remotelist", "Filecache " & MyFileCache.MyListID & " empty so will be abandoned")
                    End If

                    ' The big-file cache gets no pool buffer. HashWorker sees bigfile and reads
                    ' the file through the bound stream, so the stream is left open here and
                    ' belongs to that cache from now on.
                    Dim MyFilecache2 As New FileCache
                    MyFilecache2.count += 1
                    MyFilecache2.MyListID = MyFileCache.MyListID + 1

                    EncodeInfo(targetname, fsize, fileindex, MyFilecache2, False, False, False, Nothing, fileDate)

                    MyListStream.WriteByte(3)
                    MyListStream.Write(BitConverter.GetBytes(MyFilecache2.MyListID), 0, 4)
                    MyFilecache2.Rewind()
                    MyFilecache2.bigfile = True
                    MyFilecache2.bigFileName = filename
                    MyFilecache2.bigfileStream.BindStream(MyFileStream)
                    MyFilecache2.bigTargetName = targetname

                    RemoteListWorker.ReportProgress(0, MyFilecache2)

                    'block until this send is done.
                    debuglog.Send("remotelist", "waiting for ok to advance")
                    TransferDone.WaitOne()
                    TransferDone.Reset()

                    Dim MyFileCache3 As New FileCache
                    MyFileCache3.MyListID = MyFilecache2.MyListID + 1
                    Return MyFileCache3

                Else
                    ' fsize is at most StartChunksize here, so this branch means the offset is
                    ' above zero and the current cache always holds data when it is flushed.
                    ' Example: with StartChunksize 8 MiB, offset 7 MiB and a 2 MiB file, the 7 MiB
                    ' cache is sent and the file starts a new cache at offset 0.
                    If MyFileCache.offset + fsize > StartChunksize Then 'the memory cache wont fit the file

                        debuglog.Send("remotelist", "Sending memory 1st " & MyFileCache.count & ", wait for the previous transfer to finish2")

                        MyListStream.WriteByte(3)
                        MyListStream.Write(BitConverter.GetBytes(MyFileCache.MyListID), 0, 4)
                        MyFileCache.Rewind()
                        RemoteListWorker.ReportProgress(0, MyFileCache)

                        'block until this send is done.
                        debuglog.Send("remotelist", "waiting for ok to advance2")
                        TransferDone.WaitOne()
                        TransferDone.Reset()

                        Dim MyFilecache2 As New FileCache
                        MyFilecache2.count += 1
                        MyFilecache2.MyListID = MyFileCache.MyListID + 1
                        MyFilecache2.fileBuffer = Buffers.CheckOut()

                        debuglog.Send("remotelist", "File adding to memory stream (" & MyFileCache.count & "): " & filename & " " & fsize)

                        Dim readB As Integer = MyFileStream.Read(MyFilecache2.fileBuffer, MyFilecache2.offset, fsize)
                        debuglog.Send("remotelist", "read in " & readB & " for " & fsize & " for " & targetname)
                        Dim MyMD5 As New MD5CryptoServiceProvider
                        ' The MD5 covers only this file's bytes and goes into its record; the
                        ' offset then moves past the bytes read.
                        Dim EndHash As Byte() = MyMD5.ComputeHash(MyFilecache2.fileBuffer, MyFilecache2.offset, readB)
                        MyFilecache2.offset += readB

                        EncodeInfo(targetname, fsize, fileindex, MyFilecache2, True, False, False, EndHash, fileDate)

                        MyFileStream.Close()

                        Return MyFilecache2
                    Else
                        ' The file fits, so the buffer is checked out on first use, the file is
                        ' read at the current offset and the offset advances. Files therefore sit
                        ' back to back in the buffer in the same order as their records.
                        MyFileCache.count += 1
                        If MyFileCache.fileBuffer Is Nothing Then
                            MyFileCache.fileBuffer = Buffers.CheckOut()
                            debuglog.Send("remotelist", "Filecache without buffer " & MyFileCache.MyListID & " adding it")
                        End If
                        debuglog.Send("remotelist", "File adding to memory stream (" & MyFileCache.count & "): " & filename & " " & fsize)
                        Dim readB As Integer = MyFileStream.Read(MyFileCache.fileBuffer, MyFileCache.offset, fsize)
                        debuglog.Send("remotelist", "read in " & readB & " for " & fsize & " for " & targetname)
                        Dim MyMD5 As New MD5CryptoServiceProvider
                        Dim EndHash As Byte() = MyMD5.ComputeHash(MyFileCache.fileBuffer, MyFileCache.offset, readB)
                        MyFileCache.offset += readB

                        EncodeInfo(targetname, fsize, fileindex, MyFileCache, True, False, False, EndHash, fileDate)
                        MyFileStream.Close()
                        Return MyFileCache
                    End If
                End If
            End Using
        End If
    End Function

    ''' <summary>
    ''' Writes one reply record on the list stream. It starts with a type byte: 1 for a memory copy,
    ''' 2 for a delete, 5 for a zero-byte file and 0 for a streamed big file. Then come the int64
    ''' size and int32 index, the int64 date for every type except delete, and the 16-byte MD5 of
    ''' the file's bytes for memory copies. Records belong to the cache whose byte 3 boundary
    ''' follows them.
    ''' </summary>
    Private Sub EncodeInfo(ByVal filename As String, ByVal filesize As Long, ByVal fileindex As Integer, ByRef MyFileCache As FileCache, ByVal memTransfer As Boolean, ByVal delFile As Boolean, ByVal ZeroFile As Boolean, ByVal MyHash() As Byte, ByVal FileDate As Long)

        Dim myfullname As String = serverpath & agentname & " " & taskname & "\" & filename

        If memTransfer Then
            MyListStream.WriteByte(1)
        ElseIf delFile Then
            MyListStream.WriteByte(2)
        ElseIf ZeroFile Then
            MyListStream.WriteByte(5)
        Else
            MyListStream.WriteByte(0)
        End If

        MyListStream.Write(BitConverter.GetBytes(filesize), 0, 8)

        MyListStream.Write(BitConverter.GetBytes(fileindex), 0, 4)

        If delFile = False Then
            MyListStream.Write(BitConverter.GetBytes(FileDate), 0, 8) 'send the file date to replicate
        End If

        If delFile = False And ZeroFile = False Then
            If memTransfer Then
                MyListStream.Write(MyHash, 0, 16)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles RemoteListWorker reports by type. 0 queues a closed cache and opens or closes
    ''' TransferDone according to free buffers. 1 reconciles a server name with LocalList, 2 counts
    ''' an unchanged file, 3 stops the task and 4 does nothing.
    ''' </summary>
    Private Sub RemoteListWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        If e.ProgressPercentage = 0 Then
            Dim Filecache As FileCache = CType(e.UserState, FileCache)
            debuglog.Send("remotelist", "adding list to memory queue " & Filecache.count & " " & Filecache.MyListID)
            FileCacheQueue.Enqueue(Filecache)
            ' QueueFile waits on TransferDone after every flush. It stays closed while no pool
            ' buffer is free, and HashWorker_RunWorkerCompleted reopens it when a buffer comes
            ' back.
            If Buffers.AvailableBuffers = 0 Then
                debuglog.Send("remotelist", "available buffers exhasted (" & Buffers.AvailableBuffers & "), wait for transfers to finish")
                TransferDone.Reset()
            Else
                debuglog.Send("remotelist", "buffers availiable (" & Buffers.AvailableBuffers & "), continuing list")
                TransferDone.Set()
            End If
        ElseIf e.ProgressPercentage = 1 Then
            Dim filedetails As FileDetails = CType(e.UserState, FileDetails)
            Dim soughtfile As String = Nothing
            If paths Then
                soughtfile = filedetails.MyFilename
            Else
                soughtfile = filedetails.MyFilenameNoPath
            End If
            'is it in the list
            'is list updating?
            While stopPending = False
                Try
                    ' Mirror of LocalListWorker_Progress: a name already in LocalList is removed
                    ' from it, otherwise it is added once to RemoteList. Failures are retried
                    ' every 100 ms, and FilenameDone is set afterwards in every case to release
                    ' RemoteListWorker.
                    If LocalList.keys.Count > 0 Then
                        If LocalList.Remove(soughtfile) Then
                            debuglog.Send("remotelist", "early removal: " & soughtfile & "|" & LocalList.count)
                        Else
                            If RemoteList.ContainsKey(soughtfile) = False Then
                                debuglog.Send("remotelist", "check later1: " & soughtfile & "|" & RemoteList.count)
                                RemoteList.Add(soughtfile, Nothing)
                            Else
                                debuglog.Send("remotelist", "duplicate entry: " & soughtfile)
                            End If

                        End If
                    Else
                        If RemoteList.ContainsKey(soughtfile) = False Then
                            debuglog.Send("remotelist", "check later2: " & soughtfile & "|" & RemoteList.count)
                            RemoteList.Add(soughtfile, Nothing)
                        Else
                            debuglog.Send("remotelist", "duplicate entry: " & soughtfile)
                        End If
                    End If
                Catch ex As Exception
                    debuglog.Send("remotelist", "error, will retry: " & ex.Message)
                    System.Threading.Thread.Sleep(100)
                    Continue While
                End Try
                Exit While
            End While

            FilenameDone.Set()

            'if not add it to the remote list.
        ElseIf e.ProgressPercentage = 2 Then
            Dim filesize As Long = CLng(e.UserState)
            bytesChecked += filesize
            filesDone += 1
        ElseIf e.ProgressPercentage = 3 Then
            StopTask("File access problem")
        ElseIf e.ProgressPercentage = 4 Then
            'empty directories arent handled by the local list worker and we know the detail at this point so we deal with them here
            Exit Sub
        Else
            debuglog.Send("remotelist", "unknown fileworker progress type " & e.ProgressPercentage)
        End If
    End Sub
    Private RemoteListDone As Boolean = False
    ''' <summary>
    ''' FilenameDone starts signalled and RemoteListWorker resets it before each reconciliation.
    ''' TransferDone starts unsignalled, so the first flush always waits for the progress handler's
    ''' decision.
    ''' </summary>
    Private FilenameDone As New Threading.ManualResetEvent(True)
    Private TransferDone As New Threading.ManualResetEvent(False)
    Dim FileCacheQueue As New ConcurrentQueue(Of FileCache)
    ''' <summary>
    ''' Passed to both BufferManager pools and sent to the server in the list parameters.
    ''' </summary>
    Dim FileCacheLimit As Integer = 3
    Private RemoteListWorker As New System.ComponentModel.BackgroundWorker()
    Dim Buffers As BufferManager
    Dim RemoteList As New SafeDictionary
    ''' <summary>
    ''' A Boolean result comes only from a caught exception in the loop, so only that case stops the
    ''' task. RemoteListDone is set either way, and unless stopping, the missing-file search starts
    ''' here. That search therefore never begins before the server list is complete, and its writes
    ''' follow the end byte on the list stream.
    ''' </summary>
    Private Sub RemoteListWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If TypeOf (e.Result) Is Boolean Then
            Dim success As Boolean = CBool(e.Result)
            If success = False Then
                StopTask("File access error")
            End If
        End If

        debuglog.Send("remotelist", "RemoteListWorker complete")
        RemoteListDone = True
        If stopPending = False Then
            FindMissingFileCheck_tick(Nothing, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Set by LocalListWorker_DoWork. With paths off it turns relative names back into snapshot
    ''' paths, both for the server listing and for missing files.
    ''' </summary>
    Private missingPath As String = Nothing
    Private EndListWorker As New BackgroundWorker
    Private WithEvents FindMissingFileCheck As New Timers.Timer(1000)
    ''' <summary>
    ''' Sends one local file the server does not have, unless the name has since appeared in
    ''' RemoteList; then that entry is removed and nothing is sent. The record is an int64 length,
    ''' then an int64 last write time (UTC via ToBinary, 0 if unreadable), then an int32 byte count
    ''' and the UTF-16 server path. The data follows in SendCompressed pieces, and a 16-byte hash
    ''' from ReadAheadFile closes any file longer than zero.
    ''' </summary>
    Private Sub EndListWorker_DoWork(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim soughtfile As String = CStr(e.Argument)

        If RemoteList.ContainsKey(soughtfile) = True Then
            debuglog.Send("missing", "filename match, missed at ongoing sweep: " & soughtfile)
            RemoteList.Remove(soughtfile)
        Else

            debuglog.Send("missing", "Missing file found: " & soughtfile)
            Dim fileStream As New SafeFilestream
            Using PE As New Security.PrivilegeEnabler(Security.Privilege.Restore, Security.Privilege.Backup, Security.Privilege.Security, Security.Privilege.TakeOwnership, Security.Privilege.CreateToken)
                Try
                    Dim targetfilename As String = Nothing
                    If paths Then
                        targetfilename = soughtfile
                    Else
                        targetfilename = missingPath & soughtfile
                    End If

                    fileStream.BindStream(Filesystem.File.OpenBackupRead(targetfilename))

                    ' Both MissingBuffer arrays are shared by every missing file.
                    ' FindMissingFileCheck_tick starts this worker only when it is not busy, so
                    ' one file at a time uses them.
                    Dim MyReadAheadFile As New ReadAheadFile(fileStream, MissingBufferSize, MissingBufferA, MissingBufferB)
                    Dim ModifiedTime As Long = 0
                    Try
                        Dim myFileinfo As Filesystem.FileInfo = New Filesystem.FileInfo(targetfilename)
                        ModifiedTime = myFileinfo.LastWriteTimeUtc.ToBinary
                    Catch ex As Exception

                    End Try

                    MyListStream.Write(BitConverter.GetBytes(fileStream.Length), 0, 8)
                    MyListStream.Write(BitConverter.GetBytes(ModifiedTime), 0, 8)

                    ' With paths on, the text before the first "\" found from index 46 onward is
                    ' compared with each device path to find the drive letter. That letter
                    ' replaces the text in the name sent to the server. No match throws, which
                    ' reports type 2 and stops the task.
                    Dim fullstring As String = Nothing
                    If paths = True Then
                        Dim driveletter As String = Nothing
                        For Each dev In devices.Keys
                            Dim drivematch As String = soughtfile.Remove(soughtfile.IndexOf("\", 46))
                            If devices(dev) = drivematch Then
                                debuglog.Send("missing", "matched drive letter from device name: " & dev & "|" & drivematch)
                                driveletter = dev
                                Exit For
                            End If
                        Next
                        If driveletter Is Nothing Then
                            debuglog.Send("missing", "unmatched device name, this should not happen: " & soughtfile)
                            Throw New Exception("unmatched device name")
                        End If
                        fullstring = driveletter & soughtfile.Substring(soughtfile.IndexOf("\", 46))
                    Else
                        fullstring = soughtfile
                    End If
                    Dim subPath As String = Nothing
                    If createSub = True Then subPath = agentname & " " & taskname & "\"
                    Dim fullname = serverpath & subPath & fullstring
                    Dim PathBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(fullname)
                    MyListStream.Write(BitConverter.GetBytes(PathBytes.Length), 0, 4)
                    MyListStream.Write(PathBytes, 0, PathBytes.Length)

                    ' Each chunk adds its length to the checked bytes, and reaching EOF counts one
                    ' finished file.
                    If fileStream.Length > 0 Then
                        While stopPending = False And EndListWorker.CancellationPending = False
                            Dim readLength As Integer = 0
                            Dim byteChunk() As Byte = MyReadAheadFile.GetBuffer(readLength, MissingBufferSize)
                            SendCompressed(byteChunk, 0, readLength, MyListStream, "missing", EndListWorker)
                            EndListWorker.ReportProgress(0, readLength)

                            If MyReadAheadFile.EOF Then
                                debuglog.Send("missing", "finished chunking file: " & soughtfile)
                                EndListWorker.ReportProgress(1)
                                Exit While
                            End If
                        End While
                        MyListStream.Write(MyReadAheadFile.GetHash, 0, 16)
                    End If

                    fileStream.Close()
                Catch ex As Exception
                    RaiseEvent updatelog(taskname & "on " & agentname & ": missing file error: " & soughtfile & "|" & ex.Message)
                    fileStream.Close()
                    EndListWorker.ReportProgress(2)
                    Exit Sub
                End Try

            End Using
        End If
        debuglog.Send("missing", "endlist check complete: " & RemoteList.count) 'the above removes items from the remote list which doesnt need to be sent
    End Sub
    ''' <summary>
    ''' Type 0 adds the bytes sent, type 1 counts one finished file, and type 2 stops the task with
    ''' "Missing file error".
    ''' </summary>
    Private Sub EndListWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        If e.ProgressPercentage = 0 Then
            Dim newbytes As Long = CLng(e.UserState)
            bytesChecked += newbytes
        ElseIf e.ProgressPercentage = 1 Then
            'after each file this is sent
            filesDone += 1
        ElseIf e.ProgressPercentage = 2 Then

            StopTask("Missing file error")
        End If
    End Sub
    Private Sub EndListWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Each finished file schedules the next search at once rather than waiting a second for
        ' the timer.
        FindMissingFileCheck_tick(Nothing, Nothing)

    End Sub
    ''' <summary>
    ''' Picks the next missing file. If LocalList is empty after the local scan has ended, the
    ''' search is over: MissingFilesDone is set and an int64 -1 is written where the next file
    ''' length would go. Otherwise entries are taken from LocalList one at a time. An entry found in
    ''' RemoteList is dropped, and the first entry not found is sent by EndListWorker. Example: with
    ''' LocalList {a, b} and RemoteList {a}, a is dropped and b is sent. When nothing is chosen, the
    ''' timer retries after a second.
    ''' </summary>
    Private Sub FindMissingFileCheck_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles FindMissingFileCheck.Elapsed
        FindMissingFileCheck.Stop()
        ' A busy worker will call this method from its completion, so nothing is scheduled here.
        If EndListWorker.IsBusy = True Then
            debuglog.Send("missing", "endlist worker is busy so sleeping")
            'do nowt
        Else
            If LocalListDone = True And LocalList.count = 0 Then
                debuglog.Send("missing", "finding files complete and locallist finished so ending search")
                MissingFilesDone = True
                'send the terminator so the other side closes
                MyListStream.Write(BitConverter.GetBytes(CLng(-1)), 0, 8)
            ElseIf LocalList.keys.Count > 0 And (RemoteList.keys.Count > 0 Or RemoteListDone = True) And stopPending = False Then
                debuglog.Send("missing", "finding files complete but new items added so looping")
                Dim soughtfile As String = Nothing
                While soughtfile Is Nothing
                    Try
                        debuglog.Send("missing", "2")
                        If LocalList.keys.Count > 0 Then
                            Dim possiblefile As String = LocalList.FirstOrDefault
                            debuglog.Send("missing", "3")
                            If RemoteList.keys.Count > 0 And possiblefile IsNot Nothing Then
                                If RemoteList.ContainsKey(possiblefile) = True Then
                                    debuglog.Send("missing", "4")
                                    LocalList.Remove(possiblefile)
                                Else
                                    debuglog.Send("missing", "non excluded missing file found1: " & possiblefile)
                                    soughtfile = possiblefile
                                    LocalList.Remove(possiblefile)
                                End If

                            ElseIf RemoteListDone = True Then
                                debuglog.Send("missing", "non excluded missing file found2: " & possiblefile)
                                soughtfile = possiblefile
                                LocalList.Remove(possiblefile)
                            Else
                                Exit While
                            End If
                        Else
                            Exit While
                        End If
                    Catch ex As Exception
                        ' Exceptions from concurrent changes to the lists are retried after 100
                        ' ms; the loop runs until an entry is chosen or a branch exits.
                        debuglog.Send("missing", "error, will retry: " & ex.Message)
                        System.Threading.Thread.Sleep(100)

                    End Try
                End While

                If soughtfile IsNot Nothing Then
                    EndListWorker.RunWorkerAsync(soughtfile)
                Else
                    FindMissingFileCheck.Start()
                End If
            Else
                If stopPending = False Then
                    debuglog.Send("missing", "finding files complete but locallist not finished so waiting")
                    FindMissingFileCheck.Start()

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' 8388608 bytes is 8 MiB. It is the read size for missing files and the size of each of the
    ''' two read-ahead buffers.
    ''' </summary>
    Private MissingBufferSize As Integer = 8388608
    Private MissingBufferA(MissingBufferSize - 1) As Byte
    Private MissingBufferB(MissingBufferSize - 1) As Byte
    Private HashWorker As New BackgroundWorker
    Private WithEvents FilecacheQueueCheck As New Timers.Timer(1000)
    ''' <summary>
    ''' Dispatches a cache: big-file caches are compared with the server copy range by range in
    ''' HashFileV1, and memory caches as one block in HashMemory. The cache is returned as the
    ''' result so that completion can free its buffer.
    ''' </summary>
    Private Sub hashWorker_DoWork(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim MyFileCache As FileCache = CType(e.Argument, FileCache)
        If MyFileCache.bigfile Then
            HashFileV1(MyFileCache)
        Else
            HashMemory(MyFileCache)
        End If
        e.Result = MyFileCache

    End Sub

    ''' <summary>
    ''' On the hash stream the agent writes int32 main chunk size, int32 SubChunkFactor and int32
    ''' depth. It then reads the server's 16-byte MD5 and compares it with the MD5 of the first
    ''' offset bytes of the buffer. Reply byte 0 means equal, 1 sends the whole block as one range
    ''' at offset 0, and 2 splits it through ChecktheChunk. Any difference marks the cache as
    ''' changed, so a commit marker follows its data.
    ''' </summary>
    Private Sub HashMemory(ByVal MyFileCache As FileCache)
        debuglog.Send("chunk", "start hashing memory " & MyFileCache.count & " " & MyFileCache.MyListID)
        Dim InBytes As Byte() = MyFileCache.fileBuffer
        Dim InfoBytes(7) As Byte

        Dim MyMD5 As MD5 = MD5.Create()
        Dim MainChunkSize As Integer = 0
        Dim ChunkDepth As Integer = 0

        ycommon.AdjustChunkValues(MyFileCache.offset, StartChunksize, SubChunkLimit, SubChunkFactor, MainChunkSize, ChunkDepth)
        debuglog.Send("chunk", "Checking memory with chunksize: " & MainChunkSize & "  depth: " & ChunkDepth)

        Dim SkipSubChunk As Boolean = False

        Try

            Dim flen As Integer = MyFileCache.offset
            debuglog.Send("chunk", "chunk memory size " & InBytes.Length & " flen " & flen & " by " & MainChunkSize)

            MyHashStream.Write(BitConverter.GetBytes(MainChunkSize), 0, 4)
            MyHashStream.Write(BitConverter.GetBytes(SubChunkFactor), 0, 4)
            MyHashStream.Write(BitConverter.GetBytes(ChunkDepth), 0, 4)

            Dim MyMD5Full As New MD5CryptoServiceProvider
            Dim FullHash As Byte() = MyMD5Full.ComputeHash(InBytes, 0, flen)

            debuglog.Send("chunk", "looking for hash: " & System.Text.Encoding.Unicode.GetString(FullHash))

            Dim FullChunkHash(15) As Byte
            If MyHashStream.Read(FullChunkHash, 0, 16, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            debuglog.Send("chunk", "got hash " & System.Text.Encoding.Unicode.GetString(FullChunkHash))
            If ycommon.CompareHash(FullHash, FullChunkHash, 0, 16) Then
                debuglog.Send("chunk", "match")
                MyHashStream.WriteByte(0)
                bytesChecked += flen
            Else 'no match so lets go deeper
                ' Splitting needs a depth above 1 and sub-chunks of at least MinimumChunkSize.
                ' MainChunkSize 4,000,000 with factor 4 gives 1,000,000, so with a minimum of
                ' 2,000,000 the whole block goes as byte 1.
                If ChunkDepth > 1 Then
                    Dim SubMainChunkSize As Integer = Math.Ceiling(MainChunkSize / SubChunkFactor)
                    If SubMainChunkSize < MinimumChunkSize Then
                        'the math is saying that a sub chunk would be below minimum acceptable size so skip
                        debuglog.Send("chunk", "send2")
                        MyHashStream.WriteByte(1)

                        ' Waits for room in MemoryManager, closes the gate and checks out a
                        ' buffer. One range is then written as int64 offset, int32 length and the
                        ' data. ChunkHasQueued holds the hasher until hashWorker_Progress has
                        ' queued the set and decided whether ChunkCacheWait stays open.
                        ChunkCacheWait.WaitOne()
                        ChunkCacheWait.Reset()

                        debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")
                        Dim Buffer() As Byte = MemoryManager.CheckOut
                        ' The MemoryStream wraps the pooled array at a fixed size with
                        ' publiclyVisible True, so sendWorker_DoWork can call GetBuffer and
                        ' sendWorker_RunWorkerCompleted can return the same array to the pool.
                        Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                        BufferStream.Write(BitConverter.GetBytes(CLng(0)), 0, 8)

                        BufferStream.Write(BitConverter.GetBytes(flen), 0, 4)
                        BufferStream.Write(InBytes, 0, flen)

                        Dim MyTransferSet As New TransferSet
                        MyTransferSet.MyID = MyFileCache.MyListID
                        MyTransferSet.SendStream = BufferStream
                        HashWorker.ReportProgress(0, MyTransferSet)

                        ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                        ChunkHasQueued.Reset()

                        bytesChecked += flen
                    Else
                        debuglog.Send("chunk", "sub")

                        'do the subchunk here recursively
                        MyHashStream.WriteByte(2)

                        'create the sendstream
                        ChunkCacheWait.WaitOne()
                        ChunkCacheWait.Reset()

                        debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")
                        Dim Buffer() As Byte = MemoryManager.CheckOut
                        Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                        Dim MyTransferSet As New TransferSet
                        MyTransferSet.MyID = MyFileCache.MyListID
                        ' ChecktheChunk starts at depth 2 with ChunkDepth as its depth limit and
                        ' covers the flen bytes; each mismatched range it reaches is written into
                        ' this set.
                        MyTransferSet.SendStream = BufferStream
                        'send it as a chunk
                        ChecktheChunk(InBytes, flen, SubMainChunkSize, ChunkDepth, SubChunkFactor, 2, 0, 0, MyTransferSet, MyFileCache)

                        HashWorker.ReportProgress(0, MyTransferSet)
                        ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                        ChunkHasQueued.Reset()
                    End If
                    MyFileCache.changes = True 'we need perfectly replicate the files
                Else
                    debuglog.Send("chunk", "send")
                    MyHashStream.WriteByte(1)

                    ChunkCacheWait.WaitOne()
                    ChunkCacheWait.Reset()

                    debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")
                    Dim Buffer() As Byte = MemoryManager.CheckOut
                    Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                    BufferStream.Write(BitConverter.GetBytes(CLng(0)), 0, 8)

                    BufferStream.Write(BitConverter.GetBytes(flen), 0, 4)
                    BufferStream.Write(InBytes, 0, flen)

                    Dim MyTransferSet As New TransferSet
                    MyTransferSet.MyID = MyFileCache.MyListID
                    MyTransferSet.SendStream = BufferStream
                    HashWorker.ReportProgress(0, MyTransferSet)

                    ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                    ChunkHasQueued.Reset()
                    MyFileCache.changes = True 'we need perfectly replicate the files

                    bytesChecked += flen
                End If
            End If

        Catch ex As OutOfMemoryException
            ' Out of memory leaves without adding to filesDone. Other errors are logged, and the
            ' cache's files are still counted.
            debuglog.Send("chunk", "Hashworker out of memory erorr: " & ex.Message)
            Exit Sub
        Catch ex As Exception
            debuglog.Send("chunk", "hashworker loop error: " & ex.Message)
        End Try

        ' The cache's whole file count is added once hashing ends, whatever was sent.
        filesDone += MyFileCache.count
    End Sub

    ''' <summary>
    ''' Size of the server's copy of the current big file, read at the start of HashFileV1.
    ''' </summary>
    Dim targetsize As Long = 0
    Private filesDone As Integer = 0
    Private networkUsed As Long = 0
    Private networkSaved As Long = 0
    Private bytesChecked As Long = 0
    ''' <summary>
    ''' Set by hashWorker_Progress after each enqueue and reset by the hasher after it waits.
    ''' ChunkCacheWait starts open and is closed while MemoryManager has no free buffer.
    ''' </summary>
    Private ChunkHasQueued As New Threading.ManualResetEvent(False)

    Dim ChunkCacheWait As New Threading.ManualResetEvent(True)
    Dim BigChunkBufferA() As Byte
    ''' <summary>
    ''' Compares a big file with the server copy range by range, after first reading the server's
    ''' size as an int64. For each chunk the agent writes the int32 count of bytes read (0 ends the
    ''' file), then the chunk size, factor and depth. It then reads the server's MD5 and replies
    ''' with the 0/1/2 scheme of HashMemory, placing ranges at HashPosition. Every byte read also
    ''' feeds OverMD5, whose final hash is sent after the loop.
    ''' </summary>
    Private Sub HashFileV1(ByVal MyFileCache As FileCache)
        debuglog.Send("chunk", "start hashing file " & MyFileCache.count & " " & MyFileCache.MyListID)
        Dim HashPosition As Long = 0
        Dim InBytes As Byte()
        InBytes = BigChunkBufferA

        Dim TargetBytes(7) As Byte 'quicker than a filestream
        If MyHashStream.Read(TargetBytes, 0, 8, True) < 0 Then
            Throw New Exception("Network read length mismatch")
        End If
        targetsize = BitConverter.ToInt64(TargetBytes, 0)

        debuglog.Send("chunk", "Target size recieved of " & targetsize)

        Dim OverMD5 As MD5 = MD5.Create()

        Dim MainChunkSize As Integer = 0
        Dim ChunkDepth As Integer = 0

        ycommon.AdjustChunkValues(MyFileCache.bigfileStream.Length, StartChunksize, SubChunkLimit, SubChunkFactor, MainChunkSize, ChunkDepth)
        debuglog.Send("chunk", "Checking file with chunksize: " & MainChunkSize & "  depth: " & ChunkDepth)

        ' Once a chunk reaches targetsize, it is cut to end there and checkedEnd is set, and every
        ' later chunk is sent without hashing. Example: target 10 MB with 4 MB chunks compares the
        ' chunks at 0 and 4 MB and cuts the one at 8 MB to 2 MB. Data from 10 MB on is then sent
        ' raw until a read returns 0. A target of 0 sends the whole file raw.
        Dim checkedEnd As Boolean = (targetsize = 0)

        While stopPending = False And HashWorker.CancellationPending = False
            Try
                Dim read As Integer = 0
                If checkedEnd = False Then
                    Dim adjustedMainChunkSize As Integer = MainChunkSize
                    If HashPosition + MainChunkSize >= targetsize Then
                        adjustedMainChunkSize = CInt(targetsize - HashPosition)
                        checkedEnd = True
                        debuglog.Send("chunk", "old start size " & MainChunkSize & " altered to " & adjustedMainChunkSize)
                    End If

                    debuglog.Send("chunk", "position in file " & HashPosition & " chunk by " & adjustedMainChunkSize)
                    Try
                        read = MyFileCache.bigfileStream.SeekRead(HashPosition, InBytes, 0, adjustedMainChunkSize)
                    Catch ex As Exception
                        debuglog.Send("chunk", "error reading file stream " & ex.Message)
                        Exit Sub
                    End Try

                    debuglog.Send("chunk", "Read " & read)
                    ' The count is written before the test, so a read of 0 still tells the server
                    ' that the file has ended.
                    MyHashStream.Write(BitConverter.GetBytes(read), 0, 4)

                    If read = 0 Then
                        debuglog.Send("chunk", "either zero length file or end of file reached 1")
                        Exit While
                    End If
                    MyHashStream.Write(BitConverter.GetBytes(adjustedMainChunkSize), 0, 4)
                    MyHashStream.Write(BitConverter.GetBytes(SubChunkFactor), 0, 4)
                    MyHashStream.Write(BitConverter.GetBytes(ChunkDepth), 0, 4)

                    Dim MyMD5Full As New MD5CryptoServiceProvider
                    Dim FullHash As Byte() = MyMD5Full.ComputeHash(InBytes, 0, read)

                    debuglog.Send("chunk", "looking for hash: " & System.Text.Encoding.Unicode.GetString(FullHash))

                    OverMD5.TransformBlock(InBytes, 0, read, Nothing, 0)

                    Dim FullChunkHash(15) As Byte
                    If MyHashStream.Read(FullChunkHash, 0, 16, True) < 0 Then
                        Throw New Exception("Network read length mismatch")
                    End If

                    debuglog.Send("chunk", "got hash " & System.Text.Encoding.Unicode.GetString(FullChunkHash))
                    If ycommon.CompareHash(FullHash, FullChunkHash, 0, 16) Then
                        debuglog.Send("chunk", "match")
                        MyHashStream.WriteByte(0)
                        bytesChecked += read
                    Else 'no match so lets go deeper
                        If HashPosition <= targetsize And ChunkDepth > 1 Then
                            ' Same minimum-size test as in HashMemory, using the cut chunk size.
                            Dim SubMainChunkSize As Integer = Math.Ceiling(adjustedMainChunkSize / SubChunkFactor)
                            If SubMainChunkSize < MinimumChunkSize Then
                                'the math is saying that a sub chunk would be below minimum acceptable size so skip
                                debuglog.Send("chunk", "send2")
                                MyHashStream.WriteByte(1)

                                ChunkCacheWait.WaitOne()
                                ChunkCacheWait.Reset()

                                debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")
                                Dim Buffer() As Byte = MemoryManager.CheckOut
                                Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                                BufferStream.Write(BitConverter.GetBytes(HashPosition), 0, 8)

                                BufferStream.Write(BitConverter.GetBytes(read), 0, 4)
                                BufferStream.Write(InBytes, 0, read)

                                Dim MyTransferSet As New TransferSet
                                MyTransferSet.MyID = MyFileCache.MyListID
                                MyTransferSet.SendStream = BufferStream
                                HashWorker.ReportProgress(0, MyTransferSet)

                                ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                                ChunkHasQueued.Reset()

                                bytesChecked += read

                            Else
                                debuglog.Send("chunk", "sub")

                                'do the subchunk here recursively
                                MyHashStream.WriteByte(2)

                                'create the sendstream
                                ChunkCacheWait.WaitOne()
                                ChunkCacheWait.Reset()
                                debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")

                                Dim Buffer() As Byte = MemoryManager.CheckOut
                                Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                                Dim MyTransferSet As New TransferSet
                                MyTransferSet.MyID = MyFileCache.MyListID

                                ' ChecktheChunk adds HashPosition to positions within InBytes, so
                                ' the ranges it writes carry file offsets.
                                MyTransferSet.SendStream = BufferStream

                                'send it as a chunk
                                ChecktheChunk(InBytes, read, SubMainChunkSize, ChunkDepth, SubChunkFactor, 2, HashPosition, 0, MyTransferSet, MyFileCache)

                                HashWorker.ReportProgress(0, MyTransferSet)
                                ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                                ChunkHasQueued.Reset()
                            End If
                            MyFileCache.changes = True 'we need perfectly replicate the files
                        End If
                    End If
                Else
                    'we are at the end of the file lets just send it all over
                    debuglog.Send("chunk", "Sending end of file data at offset " & HashPosition)

                    debuglog.Send("chunk", "position in file " & HashPosition & " chunk by " & MainChunkSize)

                    ' Past the server's size nothing can match, so each chunk goes whole as a
                    ' range at HashPosition and marks the cache as changed.
                    read = MyFileCache.bigfileStream.SeekRead(HashPosition, InBytes, 0, MainChunkSize)
                    OverMD5.TransformBlock(InBytes, 0, read, Nothing, 0)
                    MyHashStream.Write(BitConverter.GetBytes(read), 0, 4)

                    If read = 0 Then
                        debuglog.Send("chunk", "either zero length file or end of file reached 2")
                        Exit While
                    End If

                    ChunkCacheWait.WaitOne()
                    ChunkCacheWait.Reset()

                    debuglog.Send("chunk", "sendcache checking out (" & MemoryManager.AvailableBuffers & ")")
                    Dim Buffer() As Byte = MemoryManager.CheckOut
                    Dim BufferStream As New IO.MemoryStream(Buffer, 0, Buffer.Length, True, True)
                    BufferStream.Write(BitConverter.GetBytes(HashPosition), 0, 8)

                    BufferStream.Write(BitConverter.GetBytes(read), 0, 4)
                    BufferStream.Write(InBytes, 0, read)

                    Dim MyTransferSet As New TransferSet
                    MyTransferSet.MyID = MyFileCache.MyListID

                    MyTransferSet.SendStream = BufferStream
                    HashWorker.ReportProgress(0, MyTransferSet)
                    MyFileCache.changes = True 'we need perfectly replicate the files

                    ChunkHasQueued.WaitOne() 'block until the transfer thread recognises that its been added
                    ChunkHasQueued.Reset()
                    bytesChecked += read

                End If
                ' Advances by the bytes actually read. An exception before this line leaves
                ' HashPosition unchanged, so the same range is tried again on the next pass.
                HashPosition += read

            Catch ex As OutOfMemoryException
                debuglog.Send("chunk", "Hashworker out of memory erorr: " & ex.Message)
                Exit Sub
            Catch ex As Exception
                debuglog.Send("chunk", "hashworker loop error: " & ex.Message)
            End Try

        End While

        Dim Hashednull(0) As Byte
        ' TransformFinalBlock with zero bytes closes the running hash, so Hash holds the MD5 of
        ' every byte read, and it is written as 16 bytes.
        OverMD5.TransformFinalBlock(Hashednull, 0, 0)
        debuglog.Send("hash", "send over the final hash")
        MyHashStream.Write(OverMD5.Hash, 0, 16)
        filesDone += MyFileCache.count
    End Sub

    ''' <summary>
    ''' Walks the range from ChunkOffset for MyChunkSize bytes of ChunkBuffer in pieces of
    ''' subchunksizeIn, with the last piece shortened: 10 bytes by 4 gives 4, 4, 2. For each piece
    ''' the server's MD5 is read and answered with 0 for a match or 1 to send. The answer is 2 to
    ''' split again while myDepth is below SubChunkLimit, with pieces of Ceiling(piece / factor).
    ''' ChunkOffset is ByRef, so a nested call advances the caller's position by exactly the piece
    ''' it covered.
    ''' </summary>
    Private Sub ChecktheChunk(ByVal ChunkBuffer As Byte(), ByVal MyChunkSize As Integer, ByVal subchunksizeIn As Integer, ByVal SubChunkLimit As Integer, ByVal subchunkfactor As Integer, ByVal myDepth As Integer, ByVal totalOffset As Long, ByRef ChunkOffset As Integer, ByRef MyTransferSet As TransferSet, ByRef MyFileCache As FileCache)
        Dim StartPosition As Integer = ChunkOffset

        While stopPending = False And HashWorker.CancellationPending = False
            Dim adjustedSubchunksize As Integer = subchunksizeIn
            If ChunkOffset + subchunksizeIn > StartPosition + MyChunkSize Then
                adjustedSubchunksize = (StartPosition + MyChunkSize) - ChunkOffset
                debuglog.Send("chunk", "adjusting for rounding2 " & adjustedSubchunksize)
            End If

            debuglog.Send("chunk", "position in chunk " & ChunkOffset & " chunk by " & adjustedSubchunksize)

            Dim MyMD5Full As New MD5CryptoServiceProvider
            Dim FullHash As Byte() = MyMD5Full.ComputeHash(ChunkBuffer, ChunkOffset, adjustedSubchunksize)

            debuglog.Send("chunk", "looking for hash: " & System.Text.Encoding.Unicode.GetString(FullHash))

            Dim FullChunkHash(15) As Byte
            If MyHashStream.Read(FullChunkHash, 0, 16, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            debuglog.Send("chunk", "got hash " & System.Text.Encoding.Unicode.GetString(FullChunkHash))
            If ycommon.CompareHash(FullHash, FullChunkHash, 0, 16) Then
                debuglog.Send("chunk", "match")
                MyHashStream.WriteByte(0)
                ChunkOffset += adjustedSubchunksize
                bytesChecked += adjustedSubchunksize
            Else 'no match so lets go deeper
                If myDepth < SubChunkLimit Then
                    debuglog.Send("chunk", "sub")
                    'do the subchunk here recursively
                    MyHashStream.WriteByte(2)
                    'populate the subchunk with the new depth
                    Dim NewSubchunksize As Integer = Math.Ceiling(adjustedSubchunksize / subchunkfactor)
                    debuglog.Send("chunk", adjustedSubchunksize & "|" & NewSubchunksize & "|" & subchunkfactor)
                    ChecktheChunk(ChunkBuffer, adjustedSubchunksize, NewSubchunksize, SubChunkLimit, subchunkfactor, myDepth + 1, totalOffset, ChunkOffset, MyTransferSet, MyFileCache)
                Else
                    debuglog.Send("chunk", "send")
                    MyHashStream.WriteByte(1)

                    ' The count of finer hashes read is Ceiling(piece / Ceiling(piece / (factor ×
                    ' finalFactor))), at 16 bytes each. With a piece of 1000, factor 4 and
                    ' finalFactor 2, the parts are 125 bytes and there are 8 of them, so 128 bytes
                    ' are read.
                    If finalChunk Then
                        Dim Chunky2Bytes As Integer = Math.Ceiling(adjustedSubchunksize / Math.Ceiling(adjustedSubchunksize / (subchunkfactor * Me.finalFactor))) * 16
                        Dim SubBuffer(Chunky2Bytes - 1) As Byte
                        If MyHashStream.Read(SubBuffer, 0, Chunky2Bytes, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        CompareSubHashesV1(ChunkBuffer, adjustedSubchunksize, ChunkOffset, subchunkfactor, MyTransferSet, SubBuffer, totalOffset)

                    Else

                        'add the offset to the start of the transferset
                        MyTransferSet.SendStream.Write(BitConverter.GetBytes(totalOffset + ChunkOffset), 0, 8)
                        'add the size to the start of the transferset
                        MyTransferSet.SendStream.Write(BitConverter.GetBytes(adjustedSubchunksize), 0, 4)
                        ' Without finalChunk the whole piece is written as one range at
                        ' totalOffset + ChunkOffset.
                        MyTransferSet.SendStream.Write(ChunkBuffer, ChunkOffset, adjustedSubchunksize)

                    End If

                    ChunkOffset += adjustedSubchunksize
                    bytesChecked += adjustedSubchunksize
                End If
            End If
            If ChunkOffset >= StartPosition + MyChunkSize Then
                debuglog.Send("chunk", "end")
                Exit While
            End If

        End While

    End Sub
    ''' <summary>
    ''' Splits a piece of ParentChunkSize bytes into parts of Ceiling(ParentChunkSize /
    ''' (SubChunkFactor × finalFactor)), with the last part shortened. Each part is compared with
    ''' its 16 bytes of IncomingHashes, and only differing parts are written to the set as int64
    ''' offset, int32 length and data. Example: 1000 bytes with factor 4 and finalFactor 2 give 8
    ''' parts of 125 bytes, checked against hash bytes 0–15, 16–31 and so on.
    ''' </summary>
    Private Sub CompareSubHashesV1(ByVal ChunkBuffer As Byte(), ByVal ParentChunkSize As Integer, ByVal StartChunkOffset As Integer, ByVal SubChunkFactor As Integer, ByRef MyTransferSet As TransferSet, ByVal IncomingHashes() As Byte, ByVal totalOffset As Long)
        Dim ChunkSize As Integer = Math.Ceiling(ParentChunkSize / (SubChunkFactor * finalFactor))
        Dim ChunkOffset As Integer = StartChunkOffset
        Dim ChunkPosition As Integer = 0
        While HashWorker.CancellationPending = False
            'need to adjust for the last round giving a smaller chunk size
            Dim adjustedSubchunksize As Integer = ChunkSize
            If ChunkOffset + ChunkSize > StartChunkOffset + ParentChunkSize Then
                adjustedSubchunksize = StartChunkOffset + ParentChunkSize - ChunkOffset
            End If

            debuglog.Send("chunk", "end chunk position in chunk " & ChunkOffset & " chunk by " & adjustedSubchunksize)
            Dim MyMD5Full As New MD5CryptoServiceProvider
            Dim FullHash As Byte() = MyMD5Full.ComputeHash(ChunkBuffer, ChunkOffset, adjustedSubchunksize)
            If ycommon.CompareHash(FullHash, IncomingHashes, ChunkPosition * 16, 16) Then
                debuglog.Send("chunk", "end chunk match")
            Else
                debuglog.Send("chunk", "end chunk send")
                MyTransferSet.SendStream.Write(BitConverter.GetBytes(totalOffset + ChunkOffset), 0, 8)
                MyTransferSet.SendStream.Write(BitConverter.GetBytes(adjustedSubchunksize), 0, 4)
                MyTransferSet.SendStream.Write(ChunkBuffer, ChunkOffset, adjustedSubchunksize)
            End If
            ChunkOffset += adjustedSubchunksize
            ChunkPosition += 1
            If ChunkOffset >= StartChunkOffset + ParentChunkSize Then
                Exit While
            End If

        End While
    End Sub
    ''' <summary>
    ''' Queues a TransferSet for the send stage and signals ChunkHasQueued. ChunkCacheWait is opened
    ''' only while MemoryManager still has a free buffer, so the hasher pauses until a finished send
    ''' returns one.
    ''' </summary>
    Private Sub hashWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        Dim ts As TransferSet = DirectCast(e.UserState, TransferSet)
        debuglog.Send("chunk", "adding chunk to memory queue " & SendQueue.Count & " " & ts.MyID)
        SendQueue.Enqueue(ts)
        ChunkHasQueued.Set()
        If MemoryManager.AvailableBuffers < 1 Then
            debuglog.Send("chunk", "sendcache size limit reached (" & MemoryManager.AvailableBuffers & "), wait for transfers to finish")
            ChunkCacheWait.Reset()
        Else
            debuglog.Send("chunk", "sendcache size ok (" & MemoryManager.AvailableBuffers & "), continuing hash")
            ChunkCacheWait.Set()
        End If
    End Sub
    ''' <summary>
    ''' A Nothing result stops the task. Otherwise the cache is cleared and a memory cache's buffer
    ''' goes back to Buffers, and TransferDone follows buffer availability to release
    ''' RemoteListWorker. A changed cache then queues a TransferSet with ID -1 after its data, so
    ''' the send stage waits for the server to commit. The next cache is dispatched at once.
    ''' </summary>
    Private Sub HashWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        If e.Result IsNot Nothing Then
            Dim fc As FileCache = DirectCast(e.Result, FileCache)
            debuglog.Send("chunk", "filecache finished hashing " & fc.MyListID & " clearing")
            fc.clear()
            If fc.bigfile = False And fc.fileBuffer IsNot Nothing Then
                Buffers.CheckIn(fc.fileBuffer)
                fc.fileBuffer = Nothing
                debuglog.Send("chunk", "returning buffer to the pool")
            End If
            If Buffers.AvailableBuffers > 0 Then
                debuglog.Send("chunk", "buffers availiable (" & Buffers.AvailableBuffers & "), unblocking thread")
                TransferDone.Set()
            Else
                debuglog.Send("chunk", "buffers exhasted (" & Buffers.AvailableBuffers & "), halting reads")
                TransferDone.Reset()
            End If

            If fc.changes = True Then
                'we need to worry about the item now it has actually changes and needs to be transferred
                Dim ts As New TransferSet
                ts.MyID = -1
                SendQueue.Enqueue(ts)
            End If
            FilecacheQueueCheck_tick(Nothing, Nothing)

        Else
            StopTask("Error during hash operation")
        End If
    End Sub
    ''' <summary>
    ''' The hash connection is opened only when a cache is waiting, and each cache's int32 ID is
    ''' written on the hash stream before its worker runs. When the queue is empty and the server
    ''' list has ended, int32 -1 tells the server that hashing is over and hasherDone is set.
    ''' Otherwise the timer polls every second.
    ''' </summary>
    Private Sub FilecacheQueueCheck_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles FilecacheQueueCheck.Elapsed
        FilecacheQueueCheck.Stop()

        If MyHashStream Is Nothing And FileCacheQueue.Count > 0 Then
            ConnectHasher.Start()
        Else
            ConnectHasher.Stop()
            If FileCacheQueue.Count > 0 Then
                debuglog.Send("chunk", "items remain in list, looping")
                If HashWorker.IsBusy = False And stopPending = False Then
                    Dim fc As FileCache = Nothing
                    If FileCacheQueue.TryDequeue(fc) Then
                        If fc IsNot Nothing Then
                            MyHashStream.Write(BitConverter.GetBytes(fc.MyListID), 0, 4)
                            HashWorker.RunWorkerAsync(fc)
                        Else
                            debuglog.Send("chunk", "queue dequeue failed1")
                        End If
                    Else
                        debuglog.Send("chunk", "queue dequeue failed2")
                    End If
                End If
            Else
                If RemoteListDone = True Then
                    debuglog.Send("chunk", "list empty and remote list finished")
                    hasherDone = True
                    'send the terminator so the other side closes
                    MyHashStream.Write(BitConverter.GetBytes(-1), 0, 4)

                Else
                    If stopPending = False Then
                        debuglog.Send("chunk", "list empty, waiting")
                        FilecacheQueueCheck.Start()
                    End If
                End If
            End If
        End If
    End Sub
    Private MemoryManager As BufferManager
    Private SendWorker As New BackgroundWorker
    Private WithEvents SendQueueCheck As New Timers.Timer(1000)
    Private SendQueue As New ConcurrentQueue(Of TransferSet)
    ''' <summary>
    ''' Same pattern for sends: the connection opens on demand, and each set's int32 ID is written
    ''' before SendWorker runs. When the queue is empty and hashing is over, int32 -2 ends the send
    ''' stream and senderDone is set.
    ''' </summary>
    Private Sub SendQueueCheck_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles SendQueueCheck.Elapsed

        SendQueueCheck.Stop()

        If MySendStream Is Nothing And SendQueue.Count > 0 Then
            ConnectSender.Start()
        Else
            ConnectSender.Stop()
            If SendQueue.Count > 0 Then
                debuglog.Send("send", "items in list, looping")
                If SendWorker.IsBusy = False And stopPending = False Then
                    Dim ts As TransferSet = Nothing
                    If SendQueue.TryDequeue(ts) Then
                        If ts IsNot Nothing Then
                            MySendStream.Write(BitConverter.GetBytes(ts.MyID), 0, 4)
                            SendWorker.RunWorkerAsync(ts)
                        Else
                            debuglog.Send("send", "queue dequeue failed1")
                        End If

                    Else
                        debuglog.Send("send", "queue dequeue failed2")
                    End If

                End If
            Else
                If hasherDone = True Then
                    debuglog.Send("send", "list empty and hasher finished")
                    If MySendStream IsNot Nothing Then
                        Dim term As Integer = -2
                        MySendStream.Write(BitConverter.GetBytes(term), 0, 4)
                    End If
                    senderDone = True
                Else
                    If stopPending = False Then
                        debuglog.Send("send", "list empty, waiting")
                        SendQueueCheck.Start()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A negative ID is a commit marker: nothing follows the ID, and the worker blocks until the
    ''' server returns one byte. For a data set the stream position is the number of bytes written;
    ''' it is sent as an int32, followed by the buffer through SendCompressed. A set with no ranges
    ''' sends only its ID.
    ''' </summary>
    Private Sub sendWorker_DoWork(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim ts As TransferSet = DirectCast(e.Argument, TransferSet)
        If ts.MyID < 0 Then
            debuglog.Send("send", "waiting for other side to commit changes")
            MySendStream.ReadByte()
            debuglog.Send("send", "waiting complete")
        Else

            Dim size As Integer = CInt(ts.SendStream.Position)
            If size > 0 Then
                debuglog.Send("send", "got " & size & " of changes, sending")
                MySendStream.Write(BitConverter.GetBytes(size), 0, 4)
                'now compress it or just send the original

                SendCompressed(ts.SendStream.GetBuffer, 0, size, MySendStream, "send", SendWorker)
            End If

        End If

        e.Result = ts
    End Sub
    ''' <summary>
    ''' Only data sets own a pool buffer, which goes back to MemoryManager, and ChunkCacheWait is
    ''' reopened so the hasher can continue. The next set is then dispatched at once.
    ''' </summary>
    Private Sub sendWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        If e.Result IsNot Nothing Then
            Dim ts As TransferSet = DirectCast(e.Result, TransferSet)
            If ts.MyID > 0 Then
                debuglog.Send("send", "finished transfering transferset " & ts.MyID)
                MemoryManager.CheckIn(ts.SendStream.GetBuffer)
                ts.SendStream.Dispose()
                debuglog.Send("send", "sendcache size limit reduced (" & MemoryManager.AvailableBuffers & "), unblocking thread")
                ChunkCacheWait.Set()
            End If

            SendQueueCheck_tick(Nothing, Nothing)
        Else
            debuglog.Send("send", "blank e result returned")
        End If

    End Sub
    ''' <summary>
    ''' Retries a failed snapshot after 60 seconds.
    ''' </summary>
    Private WithEvents CreateVSSRetry As New Timers.Timer(60000)
    Public oVSSImpl As Vss.IVssImplementation
    Public oVSS As Vss.IVssBackupComponents
    ''' <summary>
    ''' Loads the VSS implementation for this system and creates the backup components; on failure
    ''' the task stops before any snapshot is tried.
    ''' </summary>
    Private Sub InitialiseVSS()
        Try
            oVSSImpl = Vss.VssUtils.LoadImplementation()
            debuglog.Send("main", "Initializing VssBackupComponents Object")
            oVSS = oVSSImpl.CreateVssBackupComponents
        Catch ex As Exception
            debuglog.Send("main", "initialize vss components error " & ex.Message)
            StopTask("Shadow copy error")
        End Try
    End Sub
    ''' <summary>
    ''' Maps drive letters to snapshot IDs within the current set. gSnapshotSet holds the set ID,
    ''' and Nothing (the empty Guid) means no set exists.
    ''' </summary>
    Public gDictionary As New Dictionary(Of String, Guid)
    Public gSnapshotSet As Guid = Nothing
    ''' <summary>
    ''' Counts "set in progress" failures in a row; it is reset when a set starts and after the VSS
    ''' service restarts.
    ''' </summary>
    Private busyFail As Integer = 0
    ''' <summary>
    ''' Runs the VSS backup sequence: initialise, set a full backup state, gather writer metadata
    ''' and start a set. It then adds "X:\" for each drive in devices, prepares the writers, and
    ''' begins the snapshot asynchronously with HandleSnapshotDone as callback. Any failure retries
    ''' after 60 seconds.
    ''' </summary>
    Private Sub CreateVSS()

        Status = "Creating Shadow Set"
        Try
            oVSS.InitializeForBackup(Nothing)

            debuglog.Send("main", "Setting Backup State")
            oVSS.SetBackupState(False, True, Vss.VssBackupType.Full, False)

            debuglog.Send("main", "Waiting for VSS Writers to return their Metadata")
            oVSS.GatherWriterMetadata()

            debuglog.Send("main", "Starting Snapshot Set")
            gSnapshotSet = oVSS.StartSnapshotSet()

            gDictionary.Clear()
            For Each dev In devices.Keys
                debuglog.Send("main", "Adding Volume " & dev & " to the Snapshot Set.")
                Dim id As Guid = oVSS.AddToSnapshotSet(dev & ":\", Guid.Empty)
                gDictionary.Add(dev, id)
            Next

            ' The set ID is saved in the registry before the snapshot is made, so TidyShadows can
            ' remove the set on a later run even when this process ended without tidying.
            RegistryBits.Reg_WriteValue("shadows\" & taskname, "setID", gSnapshotSet.ToString)

            debuglog.Send("main", "Informing VSS Writers that they should prepare for a Backup.")
            oVSS.PrepareForBackup()

            debuglog.Send("main", "Tell VSS to create the actual Volume Shadow Copy.")
            oVSS.BeginDoSnapshotSet(New AsyncCallback(AddressOf HandleSnapshotDone), gDictionary)
            busyFail = 0
        Catch ex As Alphaleonis.Win32.Vss.VssSnapshotSetInProgressException
            RaiseEvent updatelog(taskname & "on " & agentname & ": shadow set creation failed as another set is already being created")
            Me.busyFail += 1
            ' After more than 10 busy failures in a row, the VSS service is stopped and started
            ' again before the next retry.
            If busyFail > 10 Then
                debuglog.Send("main", "VSS service has been busy " & busyFail & " times, will restart the service")
                ycommon.StopService("VSS")
                ycommon.StartService("VSS")
                busyFail = 0
            End If
            CreateVSSRetry.Start()
        Catch ex As Exception
            RaiseEvent updatelog(taskname & "on " & agentname & ": shadow set creation failed: " & ex.Message)
            CreateVSSRetry.Start()
        End Try

    End Sub

    ''' <summary>
    ''' If the snapshot completed and no stop is pending, each drive's snapshot device path replaces
    ''' its letter in devices, and a drive with no device path stops the task. Only after that do
    ''' the listing and the list connection start. Otherwise the snapshot is retried, or abandoned
    ''' when a stop is pending.
    ''' </summary>
    Private Sub HandleSnapshotDone(ByVal ar As IAsyncResult)
        If ar.IsCompleted = True And stopPending = False Then
            debuglog.Send("main", "Snapshot creation complete")

            'lets check and match the shadow device names
            For Each dev In gDictionary.Keys
                Dim SnapID As Guid = gDictionary(dev)

                Dim device As String = GetSnapshotDevice(SnapID)
                If device Is Nothing Then
                    RaiseEvent updatelog(taskname & "on " & agentname & ": shadow creation failed")
                    StopTask("Shadow Failure")
                    Exit Sub
                End If
                debuglog.Send("main", "Device for snapshot of " & dev & " found: " & device)
                devices.Item(dev) = device
            Next

            InitialiseLocalList()
            debuglog.Send("main", "Creating connection to server")
            ConnectLister_tick(Nothing, Nothing)
            Status = "Replicating"

        Else
            If stopPending = False Then
                debuglog.Send("main", "Snapshot creation failed")
                CreateVSSRetry.Start()
            Else
                debuglog.Send("main", "end task forced was here")
            End If
        End If
    End Sub
    Private Sub CreateVSSRetry_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CreateVSSRetry.Elapsed
        CreateVSSRetry.Stop()
        RetryVSS()
    End Sub
    ''' <summary>
    ''' Removes any partial set, replaces oVSS with fresh backup components and runs the creation
    ''' sequence again.
    ''' </summary>
    Private Sub RetryVSS()
        TidyShadows()
        oVSS.Dispose()
        oVSS = oVSSImpl.CreateVssBackupComponents
        CreateVSS()
    End Sub
    ''' <summary>
    ''' Removes up to two sets: the one recorded in the registry under "shadows\&lt;taskname&gt;"
    ''' when its value is not "FALSE", and the one in gSnapshotSet. Each break and delete has its
    ''' own Try, so one failed step still lets the others run. The registry key is deleted either
    ''' way.
    ''' </summary>
    Private Sub TidyShadows()
        If RegistryBits.Reg_CheckSubkey("shadows\" & taskname) = True Then
            Dim RegSetID As String = RegistryBits.Reg_ReadValue("shadows\" & taskname, "setID")
            If RegSetID <> "FALSE" Then
                Try
                    oVSS.BreakSnapshotSet(New Guid(RegSetID), CType(-1, Vss.VssHardwareOptions))
                    debuglog.Send("main", "Break Reg snapshot success")
                Catch ex As Exception
                    debuglog.Send("main", "Break Reg snapshot error: " & ex.Message)
                End Try

                Try
                    oVSS.DeleteSnapshotSet(New Guid(RegSetID), True)
                    debuglog.Send("main", "Delete Reg snapshot success")
                Catch ex As Exception
                    debuglog.Send("main", "Delete Reg snapshot error: " & ex.Message)
                End Try
            End If
            Try
                RegistryBits.Reg_DelSubkey("shadows\" & taskname)
            Catch ex As Exception
                debuglog.Send("main", "Delete snapshot info error: " & ex.Message)
            End Try
        Else
            debuglog.Send("main", "no snapshot info in the registry to tidy")
        End If
        If gSnapshotSet <> Nothing Then
            Try
                oVSS.BreakSnapshotSet(gSnapshotSet, CType(-1, Vss.VssHardwareOptions))
                debuglog.Send("main", "Break Mem snapshot success")
            Catch ex As Exception
                debuglog.Send("main", "Break Mem snapshot error: " & ex.Message)
            End Try
            Try
                oVSS.DeleteSnapshotSet(gSnapshotSet, True)
                debuglog.Send("main", "Delete Mem snapshot success")
            Catch ex As Exception
                debuglog.Send("main", "Delete Mem snapshot error: " & ex.Message)
            End Try

            gSnapshotSet = Nothing
        End If

    End Sub

    ''' <summary>
    ''' On retry, checks that every device path kept in devices (values longer than one character)
    ''' still opens as a folder. One missing device recreates the snapshot; otherwise listing and
    ''' the list connection start as after a new snapshot.
    ''' </summary>
    Private Sub CheckSnapshotset()
        Dim failed As Boolean = False
        For Each item In devices.Keys
            If devices(item).Length > 1 Then
                If Alphaleonis.Win32.Filesystem.Directory.Exists(devices(item) & "\") Then
                    debuglog.Send("main", "Device " & devices(item) & " checked ok")
                Else
                    debuglog.Send("main", "Device " & devices(item) & " check fail")
                    failed = True
                    Exit For
                End If
            End If
        Next
        If failed = True Then
            RaiseEvent updatelog(taskname & "on " & agentname & ": check shadow set failed")
            RetryVSS()
        Else
            InitialiseLocalList()
            debuglog.Send("main", "Creating connection to server")
            ConnectLister_tick(Nothing, Nothing)
            Status = "Replicating"
        End If
    End Sub
    ''' <summary>
    ''' Returns the snapshot's device object path, or Nothing if VSS cannot report the snapshot.
    ''' </summary>
    Private Function GetSnapshotDevice(ByVal SnapshotGUID As Guid) As String
        Try
            Dim thisSnap As Vss.VssSnapshotProperties = oVSS.GetSnapshotProperties(SnapshotGUID)
            Return thisSnap.SnapshotDeviceObject
        Catch ex As Exception
            debuglog.Send("main", "Check snapshot error: " & ex.Message)
            Return Nothing
        End Try
    End Function
    Private MyListStream As NetworkWrapper
    Private WithEvents ConnectLister As New Timers.Timer(1000)
    ''' <summary>
    ''' The first attempt runs at once from the snapshot code, and afterwards the interval becomes
    ''' 10 seconds between retries. The handshake names the channel "ydeltalist"; a reply of size 2
    ''' stops the task, and a missing or dead stream retries. Once connected, any drop ends the task
    ''' through handleDisconnect, and the remote-list, send and hash polling timers start.
    ''' </summary>
    Private Sub ConnectLister_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ConnectLister.Elapsed
        ConnectLister.Stop()
        ConnectLister.Interval = 10000
        If stopPending = False Then

            RaiseEvent updatelog(agentname & " connecting to store")
            Dim MyAgentConnect As New AgentConnection(ServerAddress, serverPort, agentname, taskname, "ydeltalist", myGuid.ToString, Version)
            Dim MyCreds As TCPEventArgs = MyAgentConnect.StartAgent
            If MyCreds Is Nothing Then
                RaiseEvent updatelog(agentname & " connecting to store failed, will retry")
                ConnectLister.Start()
            ElseIf MyCreds.getsize = 2 Then
                StopTask("Guid Missmatch rejected at handshake")
            Else
                MyListStream = MyCreds.getStream
                MyListStream.MySource = "liststream"
                AddHandler MyListStream.Disconnected, AddressOf Me.handleDisconnect
                If MyListStream.dead = True Then
                    RaiseEvent updatelog(agentname & " connecting to store failed, will retry")
                    ConnectLister.Start()
                Else
                    RaiseEvent updatelog("Connected to store")
                    GetRemoteList.Start()
                    SendQueueCheck.Start()
                    FilecacheQueueCheck.Start()
                End If
            End If
        End If
    End Sub

    Private MyHashStream As NetworkWrapper
    Private WithEvents ConnectHasher As New Timers.Timer(1000)
    ''' <summary>
    ''' Opened on demand by FilecacheQueueCheck_tick as channel "ydeltahash"; after a good handshake
    ''' the queue check runs at once.
    ''' </summary>
    Private Sub ConnectHasher_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ConnectHasher.Elapsed
        ConnectHasher.Stop()
        ConnectHasher.Interval = 10000
        If stopPending = False Then
            debuglog.Send("chunk", "hasher connecting")

            Dim MyHashConnect As New AgentConnection(ServerAddress, serverPort, agentname, taskname, "ydeltahash", myGuid.ToString, Version)
            Dim MyCreds As TCPEventArgs = MyHashConnect.StartAgent()
            If MyCreds Is Nothing Then
                debuglog.Send("main", "hasher connection failed1, will retry")
                ConnectHasher.Start()
            ElseIf MyCreds.getsize = 2 Then
                StopTask("Guid Missmatch rejected at handshake")
            Else
                MyHashStream = MyCreds.getStream
                MyHashStream.MySource = "hashstream"
                AddHandler MyHashStream.Disconnected, AddressOf Me.handleDisconnect
                If MyHashStream.dead = True Then
                    debuglog.Send("chunk", "hasher connection failed2, will retry")
                    ConnectHasher.Start()
                Else
                    debuglog.Send("chunk", "hasher has connected ok, starting hash check")
                    FilecacheQueueCheck_tick(Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    Private MySendStream As NetworkWrapper
    Private WithEvents ConnectSender As New Timers.Timer(1000)
    ''' <summary>
    ''' Opened on demand by SendQueueCheck_tick as channel "ydeltasend"; the queue check runs at
    ''' once after connecting.
    ''' </summary>
    Private Sub ConnectSender_tick(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ConnectSender.Elapsed
        ConnectSender.Stop()
        ConnectSender.Interval = 10000
        If stopPending = False Then
            debuglog.Send("send", "sender connecting")
            Dim MySendConnect As New AgentConnection(ServerAddress, serverPort, agentname, taskname, "ydeltasend", myGuid.ToString, Version)
            Dim MyCreds As TCPEventArgs = MySendConnect.StartAgent()
            If MyCreds Is Nothing Then
                debuglog.Send("main", "sender connection failed1, will retry")
                ConnectSender.Start()
            ElseIf MyCreds.getsize = 2 Then
                StopTask("Guid Missmatch rejected at handshake")
            Else
                MySendStream = MyCreds.getStream
                MySendStream.MySource = "sendstream"
                AddHandler MySendStream.Disconnected, AddressOf Me.handleDisconnect
                If MySendStream.dead = True Then
                    debuglog.Send("send", "sender connection failed2, will retry")
                    ConnectSender.Start()
                Else
                    debuglog.Send("send", "sender has connected ok, starting send check")
                    SendQueueCheck_tick(Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any of the three streams dropping stops the whole task with that stream's source name; the
    ''' guard in StopTask makes later drops do nothing.
    ''' </summary>
    Private Sub handleDisconnect(ByVal reason As String, ByVal source As String)
        StopTask("Network failure: " & source & ": " & reason)
    End Sub
End Class
