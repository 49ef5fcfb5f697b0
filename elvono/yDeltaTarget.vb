Imports System.Threading
Imports System.IO.MemoryMappedFiles
Imports System.Security.Cryptography
Imports System.IO
Imports System.ComponentModel

Public Class yDeltaTarget
    Implements IDisposable

    'declarations
    Private disposed As Boolean = False                                             'is disposing

    'reference to main app folder
    Private app_path As String = AppDomain.CurrentDomain.BaseDirectory()


    'connection info
    Public MyAgentName As String
    Public MyTaskname As String
    Public MyGuid As String

    'debug 
    Dim debuglog As New DebugMessage

    'events passed between levels (agent/task) of this program
    Public Event updatelog(ByVal entry As String)
    Public Event endAgentSide(ByVal AgentName As String, ByVal Taskname As String, ByVal MyGuid As String)

    'control
    Private closing As Boolean = False                                                      'shutdown has been called

    'network streams and variables
    Private MyListStream As NetworkWrapper
    Private MyHashStream As NetworkWrapper
    Private MySendStream As NetworkWrapper


    'misc
    Private remoteused As Long = 0                                                  'monitor for bandwidth use
    Private finalChunk As Boolean = True                                            'does the client only send ahead data as far as the first chunk change is required
    Private createSub As Boolean = True                                             'does the client do sub chunk hash check on an unmatching chunk assuming the hash subchunk size is smaller?
    Private SendListWorker As New BackgroundWorker                                  'sendlist sends the whole list the worker sends a filename to the client when called from recursefolder
    Private destinationDir As String = Nothing                                      'destination directory the client will specify
    Private destinationDir_pass As String = Nothing                                 'destination password used when destination is unc
    Private destinationDir_user As String = Nothing                                 'destination user used when destination is unc
    Private destinationDir_domain As String = Nothing                               'destination domain used when destination is unc
    Private destinationDir_UNC As Boolean = False                                   'destination is unc so some path modifications are required

    'settings from client
    Private StartChunkSize As Integer = Nothing
    Private FileCacheLimit As Integer = Nothing                                     'how many files to proccess at once
    Private FinalFactor As Integer = Nothing


    'filenames
    Private filenames As New Concurrent.ConcurrentDictionary(Of Integer, String)    'store a filenames extracted form the file list so later procedures can reference the details by an index number
    Private FilenameDone As New ManualResetEvent(True)                              'allows sync between the list worker that builds the filelist and the get list worker that reads in shortened filelist then extracts the corresponding name and stores it in the dictionary

    'get list
    Private GetListWorker As New BackgroundWorker                                   'asyc task to store incoming filelist so it doesn't need to stay in the comms buffer
    Private ListQueue As New Concurrent.ConcurrentDictionary(Of Integer, FileCache) 'a queue for files transfer which have been broken into a memory stream already off the stream
    Private TotalCacheSize As Long = 0


    Private Buffers As BufferManager

    'missing files
    Private missingWorker As New BackgroundWorker                                   'worker for missing files
    Private currentMissingFile As System.IO.FileStream = Nothing                    'current file being written
    Private missingFileChunkSize As Integer = 8388608                               '8mb
    Private ActiveBufferA As Boolean = True                                         'flag determines if there is an even or odd number of missing files
    Private MissingTransferBufferA(missingFileChunkSize - 1) As Byte                'both big ones
    Private MissingZipBufferA(missingFileChunkSize - 1) As Byte
    Private MissingTransferBufferB(missingFileChunkSize - 1) As Byte
    Private MissingZipBufferB(missingFileChunkSize - 1) As Byte

    'get hash
    Private HashWorker As New BackgroundWorker                                      'asyc task to hash the incoming list and store differences 
    Private WithEvents ListQueueCheck As New Timers.Timer(100)                      'timer for get list to try to retrieve a file that it has started to read 
    Private NextFileCache As Integer = 0                                            'counter to try to start reading in a file
    Private hashPause As New ManualResetEvent(False)                                'to synch queueing and hashing (hashing shouldnt be far ahead)

    Private BigChunkBufferA() As Byte


    'send
    Private SendWorker As New BackgroundWorker                                      'this takes the hashes produced by hashworker and synchs the file up, looping on smaller hash size if chunk doesnt match
    Private SendQueue As New Concurrent.ConcurrentDictionary(Of Integer, FileCache) 'array of index numbers to pass to sendworker
    Private NextSendCache As Integer = 0                                            'counter to indicate which send index we want
    Private WithEvents SendQueueCheck As New Timers.Timer(100)                      'timer for get list to try to retrieve a file that it has finished hashing
    Private SendTransferBuffer As Byte()
    Private SendZipBuffer As Byte()

    'settings
    Private NetworkBufferSize As Integer = 8192
    'md5 log
    Private MD5LogName As String
    Private Md5Log As StreamWriter
    Private ReadOnly _Padlock As New Object()                                       'object to create critical sections

    Private Sub disconnected(ByVal reason As String, ByVal source As String)
    End Sub

    Public Sub close(ByVal reason As String)
        closing = True 'to control when internal clients try to disconnect this instance

        'info about the shutdown we received
        If reason <> "Incoming" And reason <> "Task end" Then
            RaiseEvent updatelog(MyTaskname & " on " & MyAgentName & ": closed by the server: " & reason)
        End If

        'close or abort everything and tidy up
        'for now just do an emergency break on the parent loop

        'even if the streams etc are already closed we want to shut everything down
        'close streams
        Try
            MyListStream.Close()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to close list stream: " & ex.Message)
        End Try

        Try
            MyHashStream.Close()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to close hash stream: " & ex.Message)
        End Try

        Try
            MySendStream.Close()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to close send stream: " & ex.Message)
        End Try

        'stop timers
        Try
            SendQueueCheck.Stop()
            ListQueueCheck.Stop()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to stop timers: " & ex.Message)
        End Try

        'stop workers
        Try
            SendListWorker.CancelAsync()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to stop send worker: " & ex.Message)
        End Try
        Try
            GetListWorker.CancelAsync()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to stop getlist worker: " & ex.Message)
        End Try
        Try
            HashWorker.CancelAsync()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to stop hash worker: " & ex.Message)
        End Try
        Try
            missingWorker.CancelAsync()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "unable to stop missing worker: " & ex.Message)
        End Try

        'close remaining file streams
        'step through all filecache entries and close their streams if they exist

        Try
            For Each counter As Integer In ListQueue.Keys
                Dim currentFileCache As FileCache = Nothing
                While currentFileCache Is Nothing
                    If ListQueue.TryGetValue(counter, currentFileCache) Then
                        If currentFileCache.bigfile Then
                            Try
                                currentFileCache.bigfileStream.Close()
                            Catch ex As Exception
                                debuglog.Send(MyAgentName & MyTaskname & " main", "Filecache close bigfile error " & ex.Message)
                            End Try
                            debuglog.Send(MyAgentName & MyTaskname & " main", "Successfully closed file1 " & currentFileCache.bigFileName)
                        Else

                        End If
                        Exit While
                    Else
                        debuglog.Send(MyAgentName & MyTaskname & " main", "failed to retrieve filecache1 " & counter)
                        Thread.Sleep(100)
                    End If
                End While
            Next
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Filecache close loop error1 " & ex.Message)
        End Try

        Try
            For Each counter As Integer In SendQueue.Keys
                Dim currentFileCache As FileCache = Nothing
                While currentFileCache Is Nothing
                    If SendQueue.TryGetValue(counter, currentFileCache) Then
                        If currentFileCache.bigfile Then
                            Try
                                currentFileCache.bigfileStream.Close()
                            Catch ex As Exception
                                debuglog.Send(MyAgentName & MyTaskname & " main", "Filecache close bigfile error2 " & ex.Message)
                            End Try
                            debuglog.Send(MyAgentName & MyTaskname & " main", "Successfully closed file2 " & currentFileCache.bigFileName)
                        Else

                        End If
                        Exit While
                    Else
                        debuglog.Send(MyAgentName & MyTaskname & " main", "failed to retrieve filecache2 " & counter)
                        Thread.Sleep(100)
                    End If
                End While
            Next
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Filecache close loop error2 " & ex.Message)
        End Try

        'close missing file stream if open
        Try
            If Not currentMissingFile Is Nothing Then
                currentMissingFile.Close()
                debuglog.Send(MyAgentName & MyTaskname & " main", "missing file closed ok")
            End If
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "missing file close error " & ex.Message)
        End Try

        'close md5LogFile
        Try
            Md5Log.Close()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Close md5log error " & ex.Message)
        End Try

        'housekeeping - delete old logfiles
        Try
            TidyHashes()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Tidy hashes error " & ex.Message)
        End Try

        Try
            TidyBuffers()
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Tidy buffers error " & ex.Message)
        End Try


        'trigger page update
        RaiseEvent endAgentSide(MyAgentName, MyTaskname, MyGuid)

        Dispose()

    End Sub

    Private Sub TidyBuffers()
        Try
            Dim myProc As Process = System.Diagnostics.Process.GetCurrentProcess
            debuglog.Send(MyAgentName & MyTaskname & " main", "Memory useage before buffer cleanup: " & myProc.WorkingSet64)

            Buffers.Clear()

            debuglog.Send(MyAgentName & MyTaskname & " main", "Memory useage after buffer cleanup1: " & myProc.WorkingSet64)
            SendZipBuffer = Nothing
            debuglog.Send(MyAgentName & MyTaskname & " main", "Memory useage after buffer cleanup3: " & myProc.WorkingSet64)
            SendTransferBuffer = Nothing
            debuglog.Send(MyAgentName & MyTaskname & " main", "Memory useage after buffer cleanup4: " & myProc.WorkingSet64)
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " main", "Memory cleanup error: " & ex.Message)
        End Try
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        'clean up code goes here.
        If disposed Then Return 'here for re-entry protection
        disposed = True

        GC.SuppressFinalize(Me) 'disposal finished
        debuglog.Send(MyAgentName & MyTaskname & " main", "Object " & GetHashCode() & " disposed.")
    End Sub

#Region "Send list"

    Public Sub InitialiseList(ByVal MyStreamIn As NetworkWrapper)
        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "initialising list")
        MyListStream = MyStreamIn
        AddHandler MyListStream.Disconnected, AddressOf disconnected
        'setup the first two helper threads to build and retrieve the filelist
        SendListWorker.WorkerReportsProgress = True                                 'set it to report progress
        SendListWorker.WorkerSupportsCancellation = True                            'enable cancelling
        AddHandler SendListWorker.DoWork, AddressOf SendListWorker_DoWork           'add the event which creates the main file list recursing
        AddHandler SendListWorker.ProgressChanged, AddressOf SendListWorker_Progress
        'these two are to asynchronously read in the data quickly so the files dont clog up the buffer
        GetListWorker.WorkerSupportsCancellation = True                             'enable cancelling
        GetListWorker.WorkerReportsProgress = True
        AddHandler GetListWorker.DoWork, AddressOf GetlistWorker_DoWork             'add the bgw event
        AddHandler GetListWorker.ProgressChanged, AddressOf GetListWorker_Progress
        AddHandler GetListWorker.RunWorkerCompleted, AddressOf GetListWorker_RunWorkerCompleted

        missingWorker.WorkerSupportsCancellation = True                             'enable cancelling
        missingWorker.WorkerReportsProgress = True
        AddHandler missingWorker.DoWork, AddressOf missingWorker_DoWork             'add the bgw event
        AddHandler missingWorker.ProgressChanged, AddressOf missingWorker_Progress
        AddHandler missingWorker.RunWorkerCompleted, AddressOf missingWorker_RunWorkerCompleted

        'get settings
        Dim bufferfourbytes(3) As Byte

        Try

            'receive destination direectory
            'get length of the string
            If MyListStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            Dim destinationDirLength As Integer = BitConverter.ToInt32(bufferfourbytes, 0)
            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Recieved destination length: " & destinationDirLength)

            Dim destinationbuffer(destinationDirLength - 1) As Byte

            'read in the destination string
            If MyListStream.Read(destinationbuffer, 0, destinationDirLength, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            destinationDir = System.Text.Encoding.Unicode.GetString(destinationbuffer, 0, destinationDirLength)
            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Recieved destination: " & If(destinationDir.StartsWith("\\"), Split(destinationDir, ":")(0), destinationDir))

            'check if it is a UNC
            'if so extract the unc auth details
            If destinationDir.StartsWith("\\") Then
                destinationDir_UNC = True

                Dim myarray As Array = Split(destinationDir, ":")
                destinationDir_user = myarray(1)
                destinationDir_pass = myarray(2)
                destinationDir_domain = myarray(3)

                destinationDir = myarray(0)

                Dim uncPath As String = destinationDir.Remove(ycommon.GetNthIndex(destinationDir, "\"c, 4))

                Dim UNCconnectionError As Integer = 0
                Dim conn As New UNCAuth(uncPath, destinationDir_user, destinationDir_pass, destinationDir_domain, UNCconnectionError)

                If UNCconnectionError <> 0 Then
                    debuglog.Send(MyAgentName & MyTaskname & " sendlist", "unable to connect UNC destination: " & destinationDir)
                    Throw New Exception("UNC connection error " & UNCconnectionError)
                End If
            End If


            'get length of the string
            If MyListStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            StartChunkSize = BitConverter.ToInt32(bufferfourbytes, 0)
            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Recieved start chunksize of: " & StartChunkSize)

            'get length of the string
            If MyListStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            FileCacheLimit = BitConverter.ToInt32(bufferfourbytes, 0)
            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Recieved filecachelimit of: " & FileCacheLimit)

            'store chunk data
            Dim NewBuffer(StartChunkSize - 1) As Byte
            BigChunkBufferA = NewBuffer

            'store network buffers
            Dim zeroBuffer2(StartChunkSize + 1048576) As Byte
            SendTransferBuffer = zeroBuffer2 'this is used to recieve the transfer and is as big as the sender's transfer buffer (start chunk size + 1 MB)
            zeroBuffer2 = Nothing

            Dim zeroBuffer3(StartChunkSize + 1048576) As Byte
            SendZipBuffer = zeroBuffer3 'this is used to recieve the transfer and is as big as the sender's transfer buffer (start chunk size + 1 MB)
            zeroBuffer3 = Nothing

            'initialise buffertank
            Buffers = New BufferManager(StartChunkSize, FileCacheLimit)

            'if false then disable final chunk
            Dim finalchunkchar As Integer = MyListStream.ReadByte()

            If finalchunkchar = 0 Then
                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Disabling final chunk")
                finalChunk = False
            Else
                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Enabling final chunk")
                finalChunk = True
            End If

            'get length of the string
            If MyListStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If
            FinalFactor = BitConverter.ToInt32(bufferfourbytes, 0)

            'initialise the md5log file
            GenerateMD5Log()

            'although we dont immediately need the hashes, the actions will block anyway so we may as well fill up that buffer
            'make sure any blocks are released again
            SendListWorker.RunWorkerAsync()
            GetListWorker.RunWorkerAsync()

            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "initialising list done")
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "initialising list error " & ex.Message)
            close("initialise list error")
        End Try
    End Sub


    Private Sub SendListWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        RecurseFolder(destinationDir, True, 0)
        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "done recursing")

        Dim finishbuffer() As Byte = BitConverter.GetBytes(-1)
        MyListStream.Write(finishbuffer, 0, 4)

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "sendlist worker finished")
    End Sub

    Private Sub RecurseFolder(ByVal dir As String, ByVal root As Boolean, ByRef index As Integer)
        'loop thru filelist
        Using (New Alphaleonis.Win32.Security.PrivilegeEnabler(Alphaleonis.Win32.Security.Privilege.Restore, Alphaleonis.Win32.Security.Privilege.Backup, Alphaleonis.Win32.Security.Privilege.Security, Alphaleonis.Win32.Security.Privilege.TakeOwnership, Alphaleonis.Win32.Security.Privilege.CreateToken))
            Try

                If Alphaleonis.Win32.Filesystem.Directory.Exists(dir) Then
                    'if it is a dir then expand it
                    'check each sub folder in main folder in turn
                    For Each sfolder In Alphaleonis.Win32.Filesystem.Directory.GetDirectories(dir)
                        If SendListWorker.CancellationPending Then
                            Exit For
                        Else
                            RecurseFolder(sfolder & "\", False, index)
                        End If
                    Next

                    'loop thru and save all files
                    For Each filename As String In Alphaleonis.Win32.Filesystem.Directory.GetFiles(dir)
                        If SendListWorker.CancellationPending Then
                            Exit For
                        Else
                            If filename.EndsWith(".hash") Then
                                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "ignoring root hash file " & filename)
                            Else
                                index += 1
                                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "sending filename1 " & filename)
                                SendInfo(filename, index)
                            End If
                        End If
                    Next

                    If SendListWorker.CancellationPending Then
                        'nowt
                    Else
                        'save folder too so we have the datestamp
                        If Not root Then
                            index += 1
                            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "sending foldername " & dir)
                            SendInfo(dir, index)
                        End If
                    End If
                Else
                    'if it is a file add to the main filelist
                    If Alphaleonis.Win32.Filesystem.File.Exists(dir) Then
                        If SendListWorker.CancellationPending Then
                            'nowt
                        Else
                            index += 1
                            debuglog.Send(MyAgentName & MyTaskname & " sendlist", "sending filename2 " & dir)
                            SendInfo(dir, index)
                        End If
                    End If
                End If
            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "Loop error: " & ex.Message)
                close("Error during file listing: " & ex.Message)
            End Try
        End Using
    End Sub


    Private Sub SendInfo(ByVal filename As String, ByVal index As Integer)
        'knock up the extra info and pass it to the senderworker
        Dim thisfiledetails As New FileDetails(Nothing, filename, index, Nothing)

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "1")

        FilenameDone.Reset()
        SendListWorker.ReportProgress(0, thisfiledetails)
        FilenameDone.WaitOne()

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "2")

        Dim listEntry As New IO.MemoryStream
        Dim filenamepart As Byte() = System.Text.Encoding.Unicode.GetBytes(filename.Substring(destinationDir.Length))

        Dim longnameprefix As String = Nothing
        If destinationDir_UNC = False Then longnameprefix = "\\?\"
        Dim filedate As Int64 = Nothing

        'if adding a file then get the filedate
        Dim MyFileInfo As Alphaleonis.Win32.Filesystem.FileInfo = Nothing
        If Not filename.EndsWith("\") Then
            MyFileInfo = New Alphaleonis.Win32.Filesystem.FileInfo(longnameprefix & filename)
            filedate = MyFileInfo.LastWriteTimeUtc.ToBinary
        End If

        listEntry.Write(BitConverter.GetBytes(index), 0, 4)                         'get the filecount
        listEntry.Write(BitConverter.GetBytes(filenamepart.Length), 0, 4)           'get the file name length
        listEntry.Write(BitConverter.GetBytes(filedate), 0, 8)
        listEntry.Write(filenamepart, 0, filenamepart.Length)                       'get the file namebinary

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "3")

        MyListStream.Write(listEntry.ToArray, 0, listEntry.Length)

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "4")
    End Sub

    Private Sub SendListWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        'get the passed info and add the filiname and size to the info
        Dim thisfiledetails As FileDetails = e.UserState

        'extract the name index stored by the list builder and extract the corresponding name from the reader then store them in the dictionary
        Dim myKey As Integer = thisfiledetails.MyIndex
        Dim myFilename As String = thisfiledetails.MyFilename

        While Not closing And Not SendListWorker.CancellationPending
            If filenames.TryAdd(myKey, myFilename) Then
                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "successfully added filindex " & myKey & "|" & myFilename)
                Exit While
            Else
                debuglog.Send(MyAgentName & MyTaskname & " sendlist", "failed to add filindex " & myKey & "|" & myFilename)
                Thread.Sleep(100)
            End If
        End While

        debuglog.Send(MyAgentName & MyTaskname & " sendlist", "sendlist worker progress " & closing & SendListWorker.CancellationPending)
        'release the sendlist worker to send more filenames
        FilenameDone.Set()
    End Sub


    Private Sub GetlistWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim myfileCache As New FileCache
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "loop the loop")
            Dim localcount As Integer = 0
            Dim myFilesize As Long = 0
            Dim myFilename As String = Nothing

            Dim eightbytebuffer(7) As Byte
            Dim fourbytebuffer(3) As Byte

            While Not closing
                Dim transferType As Integer = MyListStream.ReadByte()
                debuglog.Send(MyAgentName & MyTaskname & " getlist", "transfer type " & transferType & " initialised")
                Dim isDelete As Boolean = False
                Dim isZero As Boolean = False

                If transferType = 3 Then
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "end list recieved, read in list id")
                    If MyListStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                        Throw New Exception("Network read length mismatch")
                    End If

                    Dim listID As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "assigning list id of " & listID & " to filecache")
                    myfileCache.MyListID = listID

                    Exit While
                ElseIf transferType = 2 Then
                    isDelete = True
                ElseIf transferType = 5 Then
                    isZero = True
                ElseIf transferType = 0 Then
                    myfileCache.bigfile = True
                ElseIf transferType = 1 Then
                    myfileCache.bigfile = False
                    If myfileCache.fileBuffer Is Nothing Then
                        debuglog.Send(MyAgentName & MyTaskname & " getlist", "filecache has no file buffer connected, checking out " & Buffers.AvailableBuffers & "/" & Buffers.TotalBuffers)
                        myfileCache.fileBuffer = Buffers.CheckOut()
                    End If
                ElseIf transferType = 6 Then
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "end all remotelist recieved")
                    e.Result = 6
                    Exit Sub
                Else
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "invalid transfer type " & transferType & " exiting")
                    Throw New Exception("invalid transfer type")
                End If

                'increment the counters
                If Not isDelete And Not isZero Then
                    myfileCache.count += 1
                End If

                If Not isDelete And Not isZero Then
                    localcount += 1
                End If

                debuglog.Send(MyAgentName & MyTaskname & " getlist", "1")

                'get the filesize
                If MyListStream.Read(eightbytebuffer, 0, 8, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                myFilesize = BitConverter.ToInt64(eightbytebuffer, 0)

                If Not isDelete And Not isZero Then
                    myfileCache.index.Write(eightbytebuffer, 0, 8)                       'store the filesize in the index stream passed to the sendercache so that later on a valid file size index is present in the transfer
                End If


                debuglog.Send(MyAgentName & MyTaskname & " getlist", "2: " & myFilesize)

                'get the myindex from the stream then extract the corresponding filename from the dictionary and add it to the cache

                'get the fileindex
                If MyListStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim indexNo As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " getlist", "attempting to locate file index " & indexNo)
                While Not closing And Not GetListWorker.CancellationPending
                    If filenames.TryGetValue(indexNo, myFilename) Then
                        debuglog.Send(MyAgentName & MyTaskname & " getlist", "filename extraction success " & indexNo & "|" & myFilename)

                        Exit While
                    Else
                        debuglog.Send(MyAgentName & MyTaskname & " getlist", "filename extraction failed " & indexNo)
                        Thread.Sleep(100)
                    End If
                End While

                If Not isDelete And Not isZero Then
                    myfileCache.index.Write(fourbytebuffer, 0, 4)
                End If

                'get the filedatestamp if the file is not a delete
                Dim filedate As Int64 = 0
                If Not isDelete Then
                    Dim datebinarybuffer(7) As Byte

                    If MyListStream.Read(datebinarybuffer, 0, 8, True) < 0 Then
                        Throw New Exception("Network read length mismatch")
                    End If

                    If transferType = 1 Then
                        'for an alt file write the fileDate to the pseudo index stream
                        'at the normal index position for a file a zero filesize is stored followed by the system time so if no content is sent to disk the index structure remains correct
                        myfileCache.index.Write(datebinarybuffer, 0, 8)
                    Else
                        myfileCache.bigFileDateBinary = BitConverter.ToInt64(datebinarybuffer, 0)
                    End If

                    filedate = BitConverter.ToInt64(datebinarybuffer, 0)
                End If

                If transferType = 1 Then
                    Dim MD5Buffer(15) As Byte

                    If MyListStream.Read(MD5Buffer, 0, 16, True) < 0 Then
                        Throw New Exception("Network read length mismatch")
                    End If
                    UpdateMD5Log(MD5Buffer, myFilename, False)
                ElseIf transferType = 0 Then
                    myfileCache.bigFileName = myFilename
                End If


                If isDelete Then
                    debuglog.Send(MyAgentName & MyTaskname & " delete", "Recieved delete request: " & myFilename)

                    'see if we can find the file
                    Dim longnameprefix As String = Nothing
                    If destinationDir_UNC = False Then longnameprefix = "\\?\"

                    Try
                        'delete the file 
                        Alphaleonis.Win32.Filesystem.File.Delete(longnameprefix & myFilename)

                    Catch ex As Exception
                        debuglog.Send(MyAgentName & MyTaskname & " delete", "Delete request failed: " & ex.Message & "|" & myFilename)
                    End Try

                    'copied this in to trim the exta folders from the log file
                    Dim i As Integer = 0
                    While i < 2
                        Try
                            Dim tmp As String = longnameprefix & myFilename.Remove(myFilename.LastIndexOf("\"))
                            'test if dir has no files in it

                            If Alphaleonis.Win32.Filesystem.Directory.GetFiles(tmp).Length = 0 Then
                                Alphaleonis.Win32.Filesystem.Directory.Delete(tmp)
                            End If
                            Exit While
                        Catch ex As Exception
                            debuglog.Send(MyAgentName & MyTaskname & " delete", "Delete directory failed: " & ex.Message)
                            i += 1
                            Threading.Thread.Sleep(10)
                        End Try
                    End While
                ElseIf isZero Then
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "Recieved zero request: " & myFilename)
                    'the source file is now empty: empty the copy too and give it the source date
                    Dim longnameprefix As String = Nothing
                    If destinationDir_UNC = False Then longnameprefix = "\\?\"
                    Try
                        Alphaleonis.Win32.Filesystem.File.Create(longnameprefix & myFilename).Close()
                        If filedate > 0 Then Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & myFilename, DateTime.FromBinary(filedate))
                    Catch ex As Exception
                        debuglog.Send(MyAgentName & MyTaskname & " getlist", "Zero request failed: " & ex.Message & "|" & myFilename)
                    End Try
                Else
                    debuglog.Send(MyAgentName & MyTaskname & " getlist", "Recieved filename (" & myfileCache.count & "): " & myFilename & " size: " & myFilesize)
                    ReadFileStream(myFilename, myFilesize, localcount, myfileCache, filedate)
                End If
            End While
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Filelist complete " & localcount)
            'set the streamreader back to the beginning so it can be read back again later to do the hashing
            myfileCache.Rewind()

            e.Result = myfileCache
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Loop get list error: " & ex.Message)
        End Try
    End Sub

    Private Sub GetListWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        If e.ProgressPercentage = 0 Then
            'file size passback, handled in the function call
        ElseIf e.ProgressPercentage = 1 Then
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Close task called")
            close("Error during file read: " & e.UserState)
        End If
    End Sub


    Private Sub ReadFileStream(ByVal filename As String, ByVal myFilesize As Long, ByVal localcount As Integer, ByRef MyfileCache As FileCache, ByVal filedatebinary As Int64)
        'get the relevant file buffer to the file offset and length then calculate the chunks and take a basic hash of each one and send to the client 
        Dim longnameprefix As String = Nothing
        If destinationDir_UNC = False Then longnameprefix = "\\?\"

        If Alphaleonis.Win32.Filesystem.File.Exists(longnameprefix & filename) Then
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Found")
            Try
                'if the file is alt then just stream it to the file and get the created hash
                If MyfileCache.bigfile Then
                    'just pass the filesize
                    MyfileCache.bigFileSize = myFilesize

                Else
                    Dim myfilestream As System.IO.FileStream = Alphaleonis.Win32.Filesystem.File.Open(longnameprefix & filename, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite)
                    'read the file content into the buffer 
                    myfilestream.Read(MyfileCache.fileBuffer, MyfileCache.offset, myFilesize)
                    'compare the actual filesize with that in the index and set it to the original one if changed
                    If myfilestream.Length <> myFilesize Then
                        myfilestream.SetLength(myFilesize)
                        myfilestream.Close()
                        'set the last written directory 
                        If filedatebinary > 0 Then
                            Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & filename, DateTime.FromBinary(filedatebinary))
                        End If
                    Else
                        myfilestream.Close()
                    End If

                    'any non sub chunk files can be handled here then action removed
                    'basic hash each chunk in the chunk factor and store in the index stream
                    Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider
                    Dim tBasichash As Byte() = md5obj.ComputeHash(MyfileCache.fileBuffer, MyfileCache.offset, myFilesize)
                    MyfileCache.index.Write(tBasichash, 0, 16)

                    MyfileCache.offset += myFilesize
                End If

            Catch ex As Exception
                GetListWorker.ReportProgress(1, "Unable to open " & filename)
            End Try

        Else
            GetListWorker.ReportProgress(1, "Missing file after list " & filename)
        End If
    End Sub


    Private Sub GetListWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Result Is Nothing Then
            If TypeOf (e.Result) Is FileCache Then
                Dim myfilecache As FileCache = e.Result
                While Not closing
                    If ListQueue.TryAdd(myfilecache.MyListID, myfilecache) Then
                        debuglog.Send(MyAgentName & MyTaskname & " getlist", "Successfully queued filecache id " & myfilecache.MyListID)
                        If myfilecache.fileBuffer Is Nothing Then
                            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Null filecache")
                        Else
                            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Filecache " & myfilecache.fileBuffer.Length & "|" & myfilecache.offset)
                        End If
                        Exit While
                    Else
                        If ListQueue.ContainsKey(myfilecache.MyListID) Then
                            Dim oldfilecache As FileCache = ListQueue.Item(myfilecache.MyListID)
                            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Failed to queue filecache id as it is aleady present" & myfilecache.MyListID & "|" & myfilecache.bigfile & "|" & oldfilecache.bigfile & "|" & myfilecache.index.Length & "|" & oldfilecache.index.Length & "|")
                            Exit While 'dont loop as everything's broken
                        Else
                            debuglog.Send(MyAgentName & MyTaskname & " getlist", "Failed to queue filecache id will retry " & myfilecache.MyListID)
                            Thread.Sleep(100)
                        End If

                    End If
                End While
            ElseIf TypeOf (e.Result) Is Integer Then
                debuglog.Send(MyAgentName & MyTaskname & " getlist", "End of getlist loop recieved")
                missingWorker.RunWorkerAsync()
                Exit Sub
            End If
        Else
            debuglog.Send(MyAgentName & MyTaskname & " getlist", "empty e.result returned")
            close("Error during file listing")
        End If

        If Not closing Then GetListWorker.RunWorkerAsync() 'recursive call to get the next list entry
    End Sub

#End Region

#Region "missing files"
    Private Sub missingWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        debuglog.Send(MyAgentName & MyTaskname & " missing", "getting missing file")
        Try
            While Not closing And Not missingWorker.CancellationPending

                Dim eightbytebuffer(7) As Byte
                'get the size

                If MyListStream.Read(eightbytebuffer, 0, 8, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim myEntrySize As Long = BitConverter.ToInt64(eightbytebuffer, 0)

                If myEntrySize = -1 Then
                    debuglog.Send(MyAgentName & MyTaskname & " missing", "recieved end missing file loop")
                    Exit While
                End If

                debuglog.Send(MyAgentName & MyTaskname & " missing", "recieved size " & myEntrySize)

                'now get the date
                If MyListStream.Read(eightbytebuffer, 0, 8, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim myEntrydate As Long = BitConverter.ToInt64(eightbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " missing", "recieved date " & myEntrydate)

                'get the missing filename entry
                Dim fourbytebuffer(3) As Byte

                If MyListStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim myEntryLength As Integer = BitConverter.ToInt32(fourbytebuffer, 0)

                debuglog.Send(MyAgentName & MyTaskname & " missing", "recieved name length " & myEntryLength)

                Dim missingbuffer(myEntryLength - 1) As Byte
                'read in the destination string

                If MyListStream.Read(missingbuffer, 0, myEntryLength, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim missingfilename As String = System.Text.Encoding.Unicode.GetString(missingbuffer)

                If Not IsInsideDestination(missingfilename) Then
                    debuglog.Send(MyAgentName & MyTaskname & " missing", "missing file outside destination " & missingfilename)
                    Throw New Exception("Missing file outside destination: " & missingfilename)
                End If

                debuglog.Send(MyAgentName & MyTaskname & " missing", "new file chunk started " & missingfilename)

                'check the folder exists
                Dim myFolder As String = missingfilename.Remove(missingfilename.LastIndexOf("\"))
                Dim longnameprefix As String = Nothing
                If destinationDir_UNC = False Then longnameprefix = "\\?\"

                If Not Alphaleonis.Win32.Filesystem.Directory.Exists(longnameprefix & myFolder) Then
                    Try
                        debuglog.Send(MyAgentName & MyTaskname & " missing", "creating folder " & longnameprefix & myFolder)
                        Alphaleonis.Win32.Filesystem.Directory.CreateDirectory(longnameprefix & myFolder)
                    Catch ex As Exception
                        RaiseEvent updatelog(MyTaskname & " on " & MyAgentName & ": Unable to create directory for missing files: " & myFolder)
                        close("Missing file error")
                        Exit Sub
                    End Try
                End If

                Dim thisfile As FileStream = Nothing
                Using (New Alphaleonis.Win32.Security.PrivilegeEnabler(Alphaleonis.Win32.Security.Privilege.Restore, Alphaleonis.Win32.Security.Privilege.Backup, Alphaleonis.Win32.Security.Privilege.Security, Alphaleonis.Win32.Security.Privilege.TakeOwnership, Alphaleonis.Win32.Security.Privilege.CreateToken))
                    Try
                        thisfile = Alphaleonis.Win32.Filesystem.File.Create(longnameprefix & missingfilename)
                        missingWorker.ReportProgress(0, thisfile)
                    Catch ex As Exception
                        RaiseEvent updatelog(MyTaskname & " on " & MyAgentName & ": Unable to create missing file: " & longnameprefix & missingfilename & " | " & ex.Message)
                        close("Missing file error")
                        Exit Sub
                    End Try
                End Using


                'recieve the network chunk from the network stream direct to the diskstream
                'write a chunk of data to the disk
                'check if the chunk to write is the size of our buffers
                Try
                    'write just the one chunk and close the stream
                    If myEntrySize > 0 Then
                        Dim MyFilestream As New WriteBehindFile(thisfile)

                        While MyFilestream.length < myEntrySize And Not closing
                            Dim chunksize As Integer = missingFileChunkSize
                            If chunksize > myEntrySize - MyFilestream.length Then
                                chunksize = myEntrySize - MyFilestream.length
                            ElseIf myEntrySize < chunksize Then
                                chunksize = myEntrySize
                            End If
                            debuglog.Send(MyAgentName & MyTaskname & " missing", "Reading chunk " & chunksize)

                            If ActiveBufferA Then
                                If RecievedCompressedChunk(chunksize, MyListStream, MyAgentName & MyTaskname & " missing", MissingTransferBufferA, MissingZipBufferA) Then
                                    debuglog.Send(MyAgentName & MyTaskname & " missing", "Writing chunk " & chunksize)
                                    MyFilestream.WriteBuffer(MissingZipBufferA, 0, chunksize)
                                Else
                                    debuglog.Send(MyAgentName & MyTaskname & " missing", "Writing chunk " & chunksize)
                                    MyFilestream.WriteBuffer(MissingTransferBufferA, 0, chunksize)
                                End If
                                ActiveBufferA = False
                            Else
                                If RecievedCompressedChunk(chunksize, MyListStream, MyAgentName & MyTaskname & " missing", MissingTransferBufferB, MissingZipBufferB) Then
                                    debuglog.Send(MyAgentName & MyTaskname & " missing", "Writing chunk " & chunksize)
                                    MyFilestream.WriteBuffer(MissingZipBufferB, 0, chunksize)
                                Else
                                    debuglog.Send(MyAgentName & MyTaskname & " missing", "Writing chunk " & chunksize)
                                    MyFilestream.WriteBuffer(MissingTransferBufferB, 0, chunksize)
                                End If
                                ActiveBufferA = True
                            End If
                        End While

                        MyFilestream.writingDone.WaitOne()

                        'get hash
                        Dim MD5Buffer(15) As Byte
                        If MyListStream.Read(MD5Buffer, 0, 16, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If
                        UpdateMD5Log(MD5Buffer, missingfilename, True)
                    End If
                    debuglog.Send(MyAgentName & MyTaskname & " missing", "File Complete " & thisfile.Length)

                    thisfile.Close()

                    If myEntrydate > 0 Then
                        Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & missingfilename, DateTime.FromBinary(myEntrydate))
                    End If
                Catch ex As Exception
                    debuglog.Send(MyAgentName & MyTaskname & " missing", "Missing file error " & ex.Message)
                    close("Missing file error " & ex.Message)
                    Exit Sub
                End Try
            End While
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " missing", "Missing file error" & ex.Message)
            close("Missing file error")
        End Try
    End Sub


    Private Sub missingWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        currentMissingFile = e.UserState
    End Sub

    Private Function IsInsideDestination(ByVal fullname As String) As Boolean
        'the name must start with the destination folder and must not climb out of it
        If fullname Is Nothing Then Return False
        Dim baseDir As String = If(destinationDir, "")
        If Not fullname.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim relative As String = fullname.Substring(baseDir.Length)
        If baseDir.Length > 0 AndAlso Not baseDir.EndsWith("\") AndAlso Not baseDir.EndsWith("/") Then
            If relative.Length = 0 OrElse (relative(0) <> "\"c AndAlso relative(0) <> "/"c) Then Return False
        End If

        For Each part As String In relative.Split("\"c, "/"c)
            If part.Contains(".") AndAlso part.Trim("."c, " "c).Length = 0 Then Return False
        Next
        Return True
    End Function

    Private Sub missingWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        currentMissingFile = Nothing
        debuglog.Send(MyAgentName & MyTaskname & " missing", "missing files complete")
    End Sub

#End Region

#Region "Get Hashes"
    Public Sub InitialiseHash(ByVal MyStreamIn As NetworkWrapper)
        debuglog.Send(MyAgentName & MyTaskname & " chunk", "initialising hash")
        MyHashStream = MyStreamIn
        AddHandler MyHashStream.Disconnected, AddressOf disconnected
        'set up the third helper thread to collect the list, chunk the files and hash the chunks 
        HashWorker.WorkerSupportsCancellation = True
        HashWorker.WorkerReportsProgress = True
        AddHandler HashWorker.DoWork, AddressOf hashWorker_DoWork
        AddHandler HashWorker.ProgressChanged, AddressOf HashWorker_Progress
        AddHandler HashWorker.RunWorkerCompleted, AddressOf HashWorker_RunWorkerCompleted

        debuglog.Send(MyAgentName & MyTaskname & " chunk", "Read in the first list id")
        Dim bufferfourbytes(3) As Byte

        Try
            'get length of the string
            If MyHashStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            NextFileCache = BitConverter.ToInt32(bufferfourbytes, 0)
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Recieved list id of " & NextFileCache & " for first filecache")
            ListQueueCheck.Start()

            debuglog.Send(MyAgentName & MyTaskname & " chunk", "initialising hash done")
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "initialising hash error " & ex.Message)
            close("initialising hash error")
        End Try
    End Sub

    Private Sub hashWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim myfileCache As FileCache = e.Argument
        If myfileCache.bigfile Then
            HashFileV1(myfileCache)
        Else
            HashMemory(myfileCache)
        End If

        If Not HashWorker.CancellationPending Then
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Filelist(" & myfileCache.MyListID & ") complete, read in next list id")
            Dim bufferfourbytes(3) As Byte

            Try
                'get the next list id from the sender now
                If MyHashStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim NextListID As Integer = BitConverter.ToInt32(bufferfourbytes, 0)
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Recieved list id of " & NextListID & " for next filecache")
                e.Result = NextListID
            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Recieve list id error " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub HashMemory(ByRef MyFileCache As FileCache)
        'HASH AND STORED DATA VERIFICATION
        'set up the md5 routine
        'only do the below if dealing with a chunk file!
        Try
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker starting on memory " & MyFileCache.count)
            'start reading from the cache
            Dim memorybuffer() As Byte = MyFileCache.fileBuffer

            Try
                Dim bytesRead As Integer = MyFileCache.offset

                Dim KB4 As Integer = 4
                Dim fourbytebuffer(3) As Byte

                If MyHashStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim ParentChunkSize As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunksize of " & ParentChunkSize)

                If MyHashStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim SubChunkFactor As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunkfactor of " & SubChunkFactor)

                If MyHashStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                Dim SubChunkLimit As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunklimit of " & SubChunkLimit)


                '##chunkloop begin
                Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider
                'do the basic hash first then check the constituent size subhashes if differences are found
                '##parent chunk begin
                Dim ParentChunkHash As Byte() = md5obj.ComputeHash(memorybuffer, 0, bytesRead)
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "sending hash: " & System.Text.Encoding.Unicode.GetString(ParentChunkHash))
                MyHashStream.Write(ParentChunkHash, 0, 16)

                Dim resp As Integer = MyHashStream.ReadByte()

                If resp = 0 Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "match")
                    'no changes found
                ElseIf resp = 1 Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "send")
                    'changes found
                    'only register changes in the sendercache if it hasnt already been done 
                    'file will ether get zeroth chunk size as setup or first chunk difference found
                    If Not MyFileCache.changes Then
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache registering transfers for the first time so queuing it")
                        'add it do the queue and then updtae the progress bar
                        HashWorker.ReportProgress(0, MyFileCache)
                        hashPause.WaitOne()
                        hashPause.Reset()
                        MyFileCache.changes = True
                    End If

                ElseIf resp = 2 Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "Sub")
                    'only register changes in the sendercache if it hasnt already been done 
                    'file will ether get zeroth chunk size as setup or first chunk difference found
                    If Not MyFileCache.changes Then
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache registering transfers for the first time so queuing it")
                        'add it do the queue and then updtae the progress bar
                        HashWorker.ReportProgress(0, MyFileCache)
                        hashPause.WaitOne()
                        hashPause.Reset()
                        MyFileCache.changes = True
                    End If

                    'if it has failed then get more detail and return an index which has a fraction of the size of the original one
                    'otherwise full size will be sent which will be unnecessary

                    Dim subChunkSize As Integer = Math.Ceiling(ParentChunkSize / SubChunkFactor)
                    If Not ChecktheChunk(bytesRead, subChunkSize, SubChunkFactor, memorybuffer, 0, 0, MyFileCache) Then
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker check the chunk error: Unkown response")
                        HashWorker.ReportProgress(1, "Unkown response")
                        Exit Sub
                    End If

                Else
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "unknown response " & resp)
                    HashWorker.ReportProgress(1, "Unkown response")
                    Exit Sub
                End If

            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "chunk loop error " & ex.Message & "|" & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))
                HashWorker.ReportProgress(1, "Chunk loop error: " & ex.Message)
                Exit Sub
            End Try
            '##chunkloop end

            '##HASH AND STORED DATA VERIFICATION

            'clear up if no changes 
            If Not MyFileCache.changes Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache has no transfers so clearing it")
                'free up the buffer in the filecache
                MyFileCache.clear()
            End If

        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "hasworker dowork " & ex.Message)
        End Try
    End Sub

    Private Sub HashFileV1(ByRef MyFileCache As FileCache)
        'HASH AND STORED DATA VERIFICATION
        'set up the md5 routine
        Try
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker starting " & MyFileCache.count & " " & MyFileCache.bigfile)
            'start reading from the cache

            Try
                'open the current bfile in a stream then match its size to the client version as the file appended may have been less than expected after some transfers failed
                Dim MyFilestream = Alphaleonis.Win32.Filesystem.File.Open(MyFileCache.bigFileName, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite)
                MyFileCache.bigfileStream.BindStream(MyFilestream)

                'mismatches only happen if sender does a delete midway through a file 
                MyHashStream.Write(BitConverter.GetBytes(MyFileCache.bigfileStream.Length), 0, 8)

            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker open file error " & ex.Message)
                HashWorker.ReportProgress(1, "Open file error: " & ex.Message)
                Exit Sub
            End Try

            Dim LocalFileOffset As Long = 0 'used to keep track of the position in the base client file


            Dim memorybuffer() As Byte = BigChunkBufferA

            'flags used to turn the client request for the next chunk into an end of read.
            Dim ClientEndOfFile As Boolean = (MyFileCache.bigfileStream.Length = 0)

            Try
                While Not closing And Not HashWorker.CancellationPending
                    Dim RemoteChunkSize As Integer = 0 'each loop deal with the file to the end or the chunk size

                    If Not ClientEndOfFile Then
                        'get the size and just get the client to send the whole file on one go rather than split it
                        Dim fourbytebuffer2(3) As Byte

                        If MyHashStream.Read(fourbytebuffer2, 0, 4, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        'if the file is empty then drop out of the loop
                        RemoteChunkSize = BitConverter.ToInt32(fourbytebuffer2, 0)

                        If RemoteChunkSize = 0 Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "either zero length file or end of file reached 1")
                            Exit While
                        Else
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote flen of " & RemoteChunkSize)
                        End If

                        If MyHashStream.Read(fourbytebuffer2, 0, 4, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        Dim ParentChunkSize As Integer = BitConverter.ToInt32(fourbytebuffer2, 0)
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunksize of " & ParentChunkSize)

                        If MyHashStream.Read(fourbytebuffer2, 0, 4, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        Dim SubChunkFactor As Integer = BitConverter.ToInt32(fourbytebuffer2, 0)
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunkfactor of " & SubChunkFactor)

                        If MyHashStream.Read(fourbytebuffer2, 0, 4, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        Dim SubChunkLimit As Integer = BitConverter.ToInt32(fourbytebuffer2, 0)
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "recieved remote chunklimit of " & SubChunkLimit)

                        Dim bytesRead As Integer = 0

                        '##chunkloop begin
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "position in file " & LocalFileOffset & " flen " & RemoteChunkSize)

                        'start reading from the bigfilestream
                        Try
                            'this reads directly using the atomic overlapped method but returns 0 at the end of the file! hence the above filesize check
                            bytesRead = MyFileCache.bigfileStream.SeekRead(LocalFileOffset, memorybuffer, 0, RemoteChunkSize)

                        Catch ex As Exception
                            debuglog.Send("chunk", "error reading file stream " & ex.Message)
                            HashWorker.ReportProgress(1, "Read file error: " & ex.Message)
                            Exit Sub
                        End Try

                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "Read " & bytesRead & "/" & RemoteChunkSize)
                        'check if the bytesread = size to request otherwise pass a flag for end of file.

                        If LocalFileOffset + bytesRead = MyFileCache.bigfileStream.Length Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "end of file detected")
                            ClientEndOfFile = True
                        End If

                        '##parent chunk begin
                        'hash the chunk and send the hash to the client
                        Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider
                        Dim ParentChunkHash As Byte() = md5obj.ComputeHash(memorybuffer, 0, RemoteChunkSize)
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "sending hash: " & System.Text.Encoding.Unicode.GetString(ParentChunkHash))
                        MyHashStream.Write(ParentChunkHash, 0, 16)
                        Dim resp As Integer = MyHashStream.ReadByte()

                        If resp = 0 Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "match")
                            'no changes found
                        ElseIf resp = 1 Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "send")
                            'changes found
                            'only register changes in the sendercache if it hasnt already been done 
                            'file will ether get zeroth chunk size as setup or first chunk difference found
                            If Not MyFileCache.changes Then
                                debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache registering transfers for the first time so queuing it")
                                'add it do the queue and then updtae the progress bar
                                HashWorker.ReportProgress(0, MyFileCache)
                                hashPause.WaitOne()
                                hashPause.Reset()
                                MyFileCache.changes = True
                            End If

                        ElseIf resp = 2 Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Sub")
                            'only register changes in the sendercache if it hasnt already been done 
                            'file will ether get zeroth chunk size as setup or first chunk difference found
                            If Not MyFileCache.changes Then
                                debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache registering transfers for the first time so queuing it")
                                'add it do the queue and then updtae the progress bar
                                HashWorker.ReportProgress(0, MyFileCache)
                                hashPause.WaitOne()
                                hashPause.Reset()
                                MyFileCache.changes = True
                            End If

                            'if it has failed then get more detail and return an index which has a fraction of the size of the original one
                            'otherwise full size will be sent which will be unnecessary

                            Dim subChunkSize As Integer = Math.Ceiling(ParentChunkSize / SubChunkFactor)
                            If Not ChecktheChunk(RemoteChunkSize, subChunkSize, SubChunkFactor, memorybuffer, LocalFileOffset, 0, MyFileCache) Then
                                debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker check the chunk error: Unkown response")
                                HashWorker.ReportProgress(1, "Unkown response")
                                Exit Sub
                            End If

                        Else
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "unknown response " & resp)
                            HashWorker.ReportProgress(1, "Unkown response")
                            Exit Sub
                        End If

                        If Not resp = -1 Then
                            '##chunkloop end
                            LocalFileOffset = LocalFileOffset + RemoteChunkSize
                        End If

                    Else 'last chunk complete so dont read any more
                        Dim fourbytebuffer2(3) As Byte

                        If MyHashStream.Read(fourbytebuffer2, 0, 4, True) < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If
                        RemoteChunkSize = BitConverter.ToInt32(fourbytebuffer2, 0)

                        If RemoteChunkSize = 0 Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "either zero length file or end of file reached 2")
                            Exit While
                        Else
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "expecting chunk size " & RemoteChunkSize)
                        End If


                        If Not MyFileCache.changes Then
                            debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache registering transfers for the first time so queuing it")

                            HashWorker.ReportProgress(0, MyFileCache)
                            hashPause.WaitOne()
                            hashPause.Reset()
                            MyFileCache.changes = True
                        End If

                        LocalFileOffset = LocalFileOffset + RemoteChunkSize
                    End If

                End While
            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "chunk loop error " & ex.Message & "|" & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))
                HashWorker.ReportProgress(1, "Chunk loop error: " & ex.Message)
                Exit Sub
            End Try
            '##chunkloop end

            'HASH AND STORED DATA VERIFICATION

            'clear up if no changes 
            If Not MyFileCache.changes Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache has no transfers so clearing it")
                MyFileCache.bigfileStream.SetLength(MyFileCache.bigFileSize)
                'free up the buffer in the filecache
                MyFileCache.clear()
                'SetLength stamps the file with the current time, so give it the source date again
                Dim longnameprefix As String = Nothing
                If destinationDir_UNC = False Then longnameprefix = "\\?\"
                If MyFileCache.bigFileDateBinary > 0 Then Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & MyFileCache.bigFileName, DateTime.FromBinary(MyFileCache.bigFileDateBinary))
            End If

            'read in an extra the last hash and add to log
            Dim md5Buffer(15) As Byte
            Try
                If MyHashStream.Read(md5Buffer, 0, 16, True) < 0 Then Throw New Exception("Network read length mismatch")
            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Recieve final hash error " & ex.Message)
                HashWorker.ReportProgress(1, "Recieve final hash error: " & ex.Message)
                Exit Sub
            End Try
            'update the md5 log with the final hash
            UpdateMD5Log(md5Buffer, MyFileCache.bigFileName, True)

        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "hasworker dowork " & ex.Message)
        End Try
    End Sub

    Private Function ChecktheChunk(myChunkSize As Integer, subchunksizeIn As Integer, subchunkfactor As Integer, chunk As Byte(), totalOffset As Long, ByRef chunkOffset As Integer, ByRef MyFileCache As FileCache) As Boolean
        Dim startOffset As Integer = chunkOffset
        'loop thru subchunks of size and collect their hashes
        While Not closing And Not HashWorker.CancellationPending
            Dim subchunksize As Integer = subchunksizeIn
            If chunkOffset + subchunksizeIn > startOffset + myChunkSize Then
                subchunksize = startOffset + myChunkSize - chunkOffset
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "adjusting for rounding2 " & subchunksize)
            End If

            debuglog.Send(MyAgentName & MyTaskname & " chunk", "position in chunk (" & chunk.Length & ") " & chunkOffset & " chunk by " & subchunksize)


            'do the md5 for each of the subchunks here!
            Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim CurrentSubChunkHash As Byte() = md5obj.ComputeHash(chunk, chunkOffset, subchunksize)
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "sending hash: " & System.Text.Encoding.Unicode.GetString(CurrentSubChunkHash))
            MyHashStream.Write(CurrentSubChunkHash, 0, 16)
            Dim respSub As Integer = MyHashStream.ReadByte()

            If respSub = 0 Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Match")
                remoteused += subchunksize
                'compute the bandwidth freed up by skipping the  chunk(zeroth smallsize chunks)
                chunkOffset = chunkOffset + subchunksize
            ElseIf respSub = 1 Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Send")
                'if the final chunk mode is enabled then fill the hash stream with all the final chunk size subhashes for the current chunk size

                If Me.finalChunk Then
                    Dim MyStream As IO.MemoryStream = generateSubHashes(chunk, subchunksize, chunkOffset, subchunkfactor)
                    MyHashStream.Write(MyStream.ToArray, 0, MyStream.Length)
                End If
                chunkOffset = chunkOffset + subchunksize

            ElseIf respSub = 2 Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Sub")
                'if all subhashes of the subchunk dont match do it again with a smaller subchunk
                Dim SubSubChunkSize As Integer = Math.Ceiling(subchunksize / subchunkfactor)
                If Not ChecktheChunk(subchunksize, SubSubChunkSize, subchunkfactor, chunk, totalOffset, chunkOffset, MyFileCache) Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "hashworker check the subchunk error: Unkown response")
                    Return False
                End If

            Else
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Unknown response " & respSub)
                Return False
            End If

            'if the end of the subchunk is within outstanding ChunkLength then loop else jump out
            If chunkOffset < startOffset + myChunkSize Then
                'carry on looping
            Else
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "end " & chunkOffset & " > " & startOffset & " + " & myChunkSize)
                Exit While
            End If
        End While
        Return True
    End Function

    Private Function generateSubHashes(Chunk As Byte(), ParentChunkSize As Integer, StartChunkOffset As Integer, SubChunkFactor As Integer) As IO.MemoryStream
        'only save the subhashes for the final chunk
        Dim FinalChunkSize As Integer = Math.Ceiling(ParentChunkSize / (SubChunkFactor * Me.FinalFactor))
        Dim CurrentSubChunkStart As Integer = StartChunkOffset
        Dim SubHashStream As New IO.MemoryStream

        debuglog.Send(MyAgentName & MyTaskname & " chunk", "end chunk begin generating hashes of chunksize " & FinalChunkSize)
        While Not closing And Not HashWorker.CancellationPending
            'define a next smaller subchunk of the latest subsize
            Dim CurrentChunkLength As Integer = FinalChunkSize

            'in case it overruns the main chunk, cap it!
            If CurrentSubChunkStart + FinalChunkSize > StartChunkOffset + ParentChunkSize Then
                CurrentChunkLength = StartChunkOffset + ParentChunkSize - CurrentSubChunkStart
            End If

            'read in it and compute its hash
            Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim CurrentSubChunkHash As Byte() = md5obj.ComputeHash(Chunk, CurrentSubChunkStart, CurrentChunkLength)
            SubHashStream.Write(CurrentSubChunkHash, 0, 16)

            'prepare for the next pass
            CurrentSubChunkStart = CurrentSubChunkStart + CurrentChunkLength

            'check the smaller chunk is inside the main chunk limit
            If CurrentSubChunkStart < StartChunkOffset + ParentChunkSize Then 'carry on
            Else
                Exit While 'else exit the loop as it has gone outside of the chunk limit
            End If

        End While
        debuglog.Send(MyAgentName & MyTaskname & " chunk", "end chunk finish generating hashes of size " & SubHashStream.Length)
        Return SubHashStream
    End Function

    Private Sub HashWorker_Progress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        If e.ProgressPercentage = 0 Then
            'progress 0 = add to the sendercache queue
            Dim myfilecache As FileCache = e.UserState
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "filecache has transfers so queuing it")
            While Not closing

                If SendQueue.TryAdd(myfilecache.MyListID, myfilecache) Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "Successfully queued filecache id " & myfilecache.MyListID & "|" & SendQueue.Count)

                    Exit While
                Else
                    If SendQueue.ContainsKey(myfilecache.MyListID) Then
                        Dim oldfilecache As FileCache = SendQueue.Item(myfilecache.MyListID)
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "Failed to queue filecache id as it is aleady present" & myfilecache.MyListID & "|" & myfilecache.bigfile & "|" & oldfilecache.bigfile & "|" & myfilecache.index.Length & "|" & oldfilecache.index.Length & "|")
                        Exit While 'dont loop as everything's broken
                    Else
                        debuglog.Send(MyAgentName & MyTaskname & " chunk", "Failed to queue filecache id will retry " & myfilecache.MyListID)
                        Thread.Sleep(100)
                    End If

                End If
            End While

            hashPause.Set()


        ElseIf e.ProgressPercentage = 1 Then
            'progress 1 an error occurred. kill everything
            'dont kill send stream or the sender may not have cleaned up due to this error yet

            RaiseEvent updatelog(MyTaskname & " on " & MyAgentName & ": error during file hasing: " & e.UserState)
            close("Hashstream error")
        End If
    End Sub

    Private Sub HashWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Result Is Nothing Then
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Hash worker complete")
            'remove the old filecache
            While Not closing
                Dim myfilecache As FileCache = Nothing

                'store so it can be reused
                If ListQueue.TryRemove(NextFileCache, myfilecache) Then
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "Successfully removed filecache id " & myfilecache.MyListID)
                    If Not myfilecache.changes Then
                        myfilecache.clear()
                        If Not myfilecache.bigfile And Not myfilecache.fileBuffer Is Nothing Then
                            Buffers.CheckIn(myfilecache.fileBuffer)
                            myfilecache.fileBuffer = Nothing
                            debuglog.Send("chunk", "returning buffer to the pool, " & Buffers.AvailableBuffers & "/" & Buffers.TotalBuffers)
                        End If
                    End If

                    Exit While
                Else
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "Failed to removefilecache id " & NextFileCache & " will retry")
                    Thread.Sleep(100)
                End If
            End While

            NextFileCache = e.Result
            'if the result is -1 then all transfers are complete so close eerything down
            If NextFileCache < 0 Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "Hash worker complete with next id of " & NextFileCache & " end of task")
                'sender endindex will always (should) be 0? so end is index read from stream wil be 0?
                Exit Sub
            End If
        Else
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Hash worker complete with no next id, cancelled?")
        End If

        ListQueueCheck_tick(Nothing, Nothing)
    End Sub

    Private Sub ListQueueCheck_tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ListQueueCheck.Elapsed
        ListQueueCheck.Stop()
        If Not ListQueue.ContainsKey(NextFileCache) And Not closing Then 'if the filecache index is invalid then dont try to start a hash as none will happen
            debuglog.Send(MyAgentName & MyTaskname & " chunk", "Filelist id " & NextFileCache & " invalid, try read in next list id")
            ListQueueCheck.Start()
        Else
            If ListQueue.Count > 0 And Not MyHashStream.dead And Not NextFileCache = 0 Then
                'if the queue contains items then if the hash worker has completed a hash assume there are more files in the queue
                'remember inports contain filecache indexes and exports the file cache items themselves

                debuglog.Send(MyAgentName & MyTaskname & " chunk", "attempting to get filecache " & NextFileCache)

                'run the hash worker with a variable to create a cache in a bit of memory and
                'return a status variable when complete
                'access it by just reading the relative dictionary info

                Dim fileCacheIn As FileCache = Nothing

                'make a copy of the cache then queue it for send
                If ListQueue.TryGetValue(NextFileCache, fileCacheIn) Then
                    'start the worker thread
                    HashWorker.RunWorkerAsync(fileCacheIn)
                Else
                    debuglog.Send(MyAgentName & MyTaskname & " chunk", "queue dequeue failed so will retry")
                    ListQueueCheck.Start()
                End If

                'once the sender has completed then it will set its send id counter to the id of the next file cache recieved from the client which will be available

            ElseIf Not closing Then
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "list empty, waiting")

                ListQueueCheck.Start()
            Else
                debuglog.Send(MyAgentName & MyTaskname & " chunk", "all listqueue check criteria failed")
            End If
        End If

    End Sub

#End Region

#Region "Send Chunk"

    Public Sub InitialiseSend(ByVal MyStreamIn As NetworkWrapper)
        debuglog.Send(MyAgentName & MyTaskname & " send", "initialising send")
        MySendStream = MyStreamIn
        AddHandler MySendStream.Disconnected, AddressOf disconnected
        'set up the helper thread to write the transfers
        SendWorker.WorkerSupportsCancellation = True
        SendWorker.WorkerReportsProgress = True
        AddHandler SendWorker.DoWork, AddressOf sendWorker_DoWork
        AddHandler SendWorker.RunWorkerCompleted, AddressOf SendWorker_RunWorkerCompleted

        debuglog.Send(MyAgentName & MyTaskname & " send", "Read in the first send id")
        Dim bufferfourbytes(3) As Byte

        Try
            'get length of the string
            If MySendStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            NextSendCache = BitConverter.ToInt32(bufferfourbytes, 0)
            debuglog.Send(MyAgentName & MyTaskname & " send", "Recieved send id of " & NextSendCache & " for first sendcache")
            SendQueueCheck.Start()

            debuglog.Send(MyAgentName & MyTaskname & " send", "initialising send done")
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " send", "initialising send error")
            close("initialising send error")
        End Try
    End Sub

    Private Sub sendWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '=== SEND CHUNK
        Try 'main try to avoid dieing without being able to close this end of the streams
            Dim MyfileCache As FileCache = e.Argument
            Dim bufferfourbytes(3) As Byte

            'first we need the count of how many subchunlks are being sent
            If MySendStream.Read(bufferfourbytes, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            Dim SubChunkCount As Integer = BitConverter.ToInt32(bufferfourbytes, 0)

            'get the compressed data
            Dim transferbuffer() As Byte

            If RecievedCompressedChunk(SubChunkCount, MySendStream, MyAgentName & MyTaskname & " send", SendTransferBuffer, SendZipBuffer) Then
                transferbuffer = SendZipBuffer
            Else
                transferbuffer = SendTransferBuffer
            End If

            Dim TransferOffset As Integer = 0

            While Not closing And TransferOffset < SubChunkCount
                'Get the stored memory offset point and subchunksize
                'write at the memoryOffset in the filecache memorystream
                Dim datapacketmemoryoffset As Long = BitConverter.ToInt64(transferbuffer, TransferOffset)
                TransferOffset += 8
                Dim SubChunkLength As Integer = BitConverter.ToInt32(transferbuffer, TransferOffset)
                TransferOffset += 4

                debuglog.Send(MyAgentName & MyTaskname & " send", "Extracted the subchunk(" & SubChunkLength & ") writing to stream " & datapacketmemoryoffset)

                Try

                    If MyfileCache.bigfile Then
                        'write directly to the disk
                        MyfileCache.bigfileStream.SeekWrite(datapacketmemoryoffset, transferbuffer, TransferOffset, SubChunkLength)
                        debuglog.Send(MyAgentName & MyTaskname & " send", "Successfully wrote data at " & datapacketmemoryoffset & "/" & SubChunkLength & " directly to file")
                    Else
                        'dicrectly to memory
                        Array.Copy(transferbuffer, TransferOffset, MyfileCache.fileBuffer, datapacketmemoryoffset, SubChunkLength)
                        debuglog.Send(MyAgentName & MyTaskname & " send", "Successfully stored data1 at " & datapacketmemoryoffset & "/" & SubChunkLength & " in memory stream")
                    End If

                Catch ex As Exception
                    e.Result = "Write error: " & ex.Message
                    Exit Sub
                End Try


                'increment the reader and writer offsets
                TransferOffset += SubChunkLength
            End While

            debuglog.Send(MyAgentName & MyTaskname & " send", "Successfully extracted all subchunks from the transfer")

            'AFTER READING ALL THE DATA PACKETS, READ IN THE NEXT SEND ID
            debuglog.Send(MyAgentName & MyTaskname & " send", "Read in the next send id")

            Dim fourbytebuffer As Byte() = New Byte(3) {}

            If MySendStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                Throw New Exception("Network read length mismatch")
            End If

            Dim SendIndex As Integer = BitConverter.ToInt32(fourbytebuffer, 0)
            debuglog.Send(MyAgentName & MyTaskname & " send", "Recieved send id of " & SendIndex & " for next sendcache")

            If SendIndex > 0 Then
                e.Result = SendIndex

            Else
                'no more transfers for this filecache so commit it
                If MyfileCache.bigfile Then
                    debuglog.Send(MyAgentName & MyTaskname & " send", "Big to disk Commiting changes started")
                    Try

                        MyfileCache.bigfileStream.SetLength(MyfileCache.bigFileSize)
                        MyfileCache.bigfileStream.Close()

                        Dim longnameprefix As String = Nothing
                        If destinationDir_UNC = False Then longnameprefix = "\\?\"

                        debuglog.Send(MyAgentName & MyTaskname & " send", "setting time " & longnameprefix & MyfileCache.bigFileName)
                        If MyfileCache.bigFileDateBinary > 0 Then
                            Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & MyfileCache.bigFileName, DateTime.FromBinary(MyfileCache.bigFileDateBinary))
                        End If

                        debuglog.Send(MyAgentName & MyTaskname & " send", "Big to disk Commiting changes complete")
                    Catch ex As Exception
                        debuglog.Send(MyAgentName & MyTaskname & " send", "Big to disk Commiting changes error" & ex.Message)
                        e.Result = "Write error: " & ex.Message
                        Exit Sub
                    End Try

                Else
                    Try
                        WritetoDisk(MyfileCache)
                        debuglog.Send(MyAgentName & MyTaskname & " send", "Small to disk Commiting changes ok")
                    Catch ex As Exception
                        debuglog.Send(MyAgentName & MyTaskname & " send", "Small to disk Commiting changes error" & ex.Message)
                        e.Result = "Write error: " & ex.Message
                        Exit Sub
                    End Try
                End If

                MyfileCache.clear()

                'reply with an ack 
                MySendStream.WriteByte(1)

                debuglog.Send(MyAgentName & MyTaskname & " send", "Finished commiting, read in the next send id")


                If MySendStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                SendIndex = BitConverter.ToInt32(fourbytebuffer, 0)
                debuglog.Send(MyAgentName & MyTaskname & " send", "Recieved send id of " & SendIndex & " for next sendcache")
                e.Result = SendIndex
            End If
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " send", "sendworker dowork error " & ex.Message)
            e.Result = "Send error: " & ex.Message
        End Try
    End Sub

    Private Sub SendWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If Not e.Result Is Nothing Then
            If TypeOf (e.Result) Is Integer Then
                debuglog.Send(MyAgentName & MyTaskname & " send", "Send worker complete with next send queue")
                Dim nextValue As Integer = e.Result
                If nextValue > 0 Then
                    If NextSendCache <> nextValue Then 'if close has already been called then the ending count will already have taken over and we do not need to repeat this action
                        While Not closing

                            Dim filecacheOut As FileCache = Nothing
                            If SendQueue.TryRemove(NextSendCache, filecacheOut) Then
                                debuglog.Send(MyAgentName & MyTaskname & " send", "successfully removed filecache " & NextSendCache)

                                filecacheOut.clear()

                                If Not filecacheOut.bigfile And Not filecacheOut.fileBuffer Is Nothing Then
                                    Buffers.CheckIn(filecacheOut.fileBuffer)
                                    filecacheOut.fileBuffer = Nothing
                                    debuglog.Send("chunk", "returning buffer to the pool, " & Buffers.AvailableBuffers & "/" & Buffers.TotalBuffers)
                                End If

                                Exit While
                            Else
                                debuglog.Send(MyAgentName & MyTaskname & " send", "failed to add remove, will retry " & NextSendCache)
                                Thread.Sleep(100)
                            End If
                        End While
                    End If

                    NextSendCache = nextValue
                    SendQueueCheck_tick(Nothing, Nothing)

                Else
                    debuglog.Send(MyAgentName & MyTaskname & " send", "Send worker complete with " & nextValue & ", end of task?")
                    'sender endindex will always (should) be 0? so end is index read from stream wil be 0?
                End If
            ElseIf TypeOf (e.Result) Is String Then
                debuglog.Send(MyAgentName & MyTaskname & " send", "Send worker complete with message")
                close(e.Result)
            End If
        Else
            debuglog.Send(MyAgentName & MyTaskname & " send", "Send worker complete with no next id, cancelled?")
        End If
    End Sub

    Private Sub SendQueueCheck_tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles SendQueueCheck.Elapsed
        SendQueueCheck.Stop()
        If Not SendQueue.ContainsKey(NextSendCache) And Not closing Then 'if the filecache index is invalid then dont try to start a send as none will happen
            debuglog.Send(MyAgentName & MyTaskname & " send", "Filelist id " & NextSendCache & " invalid, try read in next list id")
            SendQueueCheck.Start()
        Else
            If SendQueue.Count > 0 And Not MySendStream.dead And Not NextSendCache = 0 Then
                'if the queue contains items then if the hash worker has completed a hash assume there are more files in the queue
                'remember inports contain filecache indexes and exports the file cache items themselves

                debuglog.Send(MyAgentName & MyTaskname & " send", "attempting to get sendcache " & NextSendCache)

                Dim fileCacheOut As FileCache = Nothing
                'make a copy of the cache then queue it for send
                Dim count As Integer = 0
                If SendQueue.TryGetValue(NextSendCache, fileCacheOut) Then
                    'start the worker thread
                    SendWorker.RunWorkerAsync(fileCacheOut)
                ElseIf count < 0 Then
                    'if the fails then jobcount gives a unique number so we can see which thread fails
                    debuglog.Send(MyAgentName & MyTaskname & " send", "queue dequeue failed " & count & " so will retry")
                    count += 1
                    SendQueueCheck.Start()
                End If

            ElseIf Not closing Then
                debuglog.Send(MyAgentName & MyTaskname & " send", "list empty, waiting")

                SendQueueCheck.Start()
            Else
                debuglog.Send(MyAgentName & MyTaskname & " send", "all sendqueue check criteria failed")
            End If
        End If
    End Sub

    Private Function RecievedCompressedChunk(size As Integer, MyStream As NetworkWrapper, debugPrefix As String, ByRef TransferBuffer As Byte(), ByRef ZipBuffer As Byte()) As Boolean
        Dim CompressedLength As Integer = 0
        Dim ChunkStream As MemoryStream = New MemoryStream(TransferBuffer, True)

        Try
            While Not MyStream.dead And Not closing
                Dim fourbytebuffer(3) As Byte

                If MyStream.Read(fourbytebuffer, 0, 4, True) < 0 Then
                    Throw New Exception("Network read length mismatch")
                End If

                CompressedLength = BitConverter.ToInt32(fourbytebuffer, 0)

                If CompressedLength = -1 Then 'recieve every last detail
                    debuglog.Send(debugPrefix, "Expecting uncompressed file size: " & size)
                    Dim totalread As Integer = 0
                    Dim buffersize As Integer = NetworkBufferSize
                    Dim readbuffer(NetworkBufferSize - 1) As Byte
                    If size < NetworkBufferSize Then
                        buffersize = size
                    End If

                    'keep reading in until the full filesize
                    While totalread < size And Not closing
                        Dim currentread As Integer = MyStream.Read(readbuffer, 0, buffersize, True)

                        If currentread < 0 Then
                            Throw New Exception("Network read length mismatch")
                        End If

                        ChunkStream.Write(readbuffer, 0, currentread)

                        totalread += currentread

                        If size - totalread < NetworkBufferSize Then buffersize = size - totalread
                    End While

                    debuglog.Send(debugPrefix, "Done recieving " & size & " of data")
                    Exit While
                End If

                debuglog.Send(debugPrefix, "Expecting compressed file size: " & CompressedLength & "/" & size)

                'read in from the network stream and add it to the chunk stream
                Dim readbuffer2(NetworkBufferSize - 1) As Byte
                Dim buffersize2 As Integer = NetworkBufferSize
                Dim totalread2 As Integer = 0
                If CompressedLength < NetworkBufferSize Then buffersize2 = CompressedLength

                'keep reading in until the full filesize
                While totalread2 < CompressedLength And Not closing
                    Dim currentread2 As Integer = MyStream.Read(readbuffer2, 0, buffersize2, True)

                    If currentread2 < 0 Then
                        Throw New Exception("Network read length mismatch")
                    End If

                    ChunkStream.Write(readbuffer2, 0, currentread2)

                    totalread2 += currentread2
                    If CompressedLength - totalread2 < NetworkBufferSize Then buffersize2 = CompressedLength - totalread2
                End While

                ChunkStream.Seek(0, SeekOrigin.Begin)
                Dim gZipper As New Compression.GZipStream(ChunkStream, Compression.CompressionMode.Decompress, True)

                Dim UnZippedBytes As Integer = 0
                Dim unzipped As Integer = -1
                While UnZippedBytes < size And unzipped <> 0
                    unzipped = gZipper.Read(ZipBuffer, UnZippedBytes, size - UnZippedBytes)
                    UnZippedBytes += unzipped
                End While
                debuglog.Send(debugPrefix, "Done recieving " & totalread2 & " of compressed data, unzipped " & UnZippedBytes & "/" & size)
                gZipper.Dispose()

                Exit While
            End While

            If CompressedLength = -1 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            debuglog.Send(debugPrefix, "Error recieving data " & ex.Message)
            Throw
        End Try

        Return Nothing
    End Function
#End Region

    Public Sub WritetoDisk(ByVal MyFilecache As FileCache)
        '=== HASH 7 COMPARE THEN CONDITIONALLY COMMIT for small files

        debuglog.Send(MyAgentName & MyTaskname & " writeback", "writing to disk " & MyFilecache.offset & " " & MyFilecache.index.Length)

        'set the streamreader back to the beginning so it can be read back again
        MyFilecache.Rewind()
        Dim BufferPointer As Integer = 0
        Dim num_8byte(7) As Byte
        Dim num_4byte(3) As Byte
        Dim num_16byte(15) As Byte

        While MyFilecache.index.Position < MyFilecache.index.Length

            'read in the metadata details
            MyFilecache.index.Read(num_8byte, 0, 8)
            Dim realLength As Long = BitConverter.ToInt64(num_8byte, 0)
            MyFilecache.index.Read(num_4byte, 0, 4)
            Dim filename As String = filenames.Item(BitConverter.ToInt32(num_4byte, 0))

            'get filedate
            MyFilecache.index.Read(num_8byte, 0, 8)
            Dim filedate As Long = BitConverter.ToInt64(num_8byte, 0)


            'read in the first hash and compare
            Dim thishash As Byte() = New Byte(15) {}
            MyFilecache.index.Read(thishash, 0, 16)

            'and the file hash it
            Dim md5obj As New System.Security.Cryptography.MD5CryptoServiceProvider

            Dim filehash As Byte() = md5obj.ComputeHash(MyFilecache.fileBuffer, BufferPointer, realLength)

            If Not ycommon.CompareHash(filehash, thishash, 0, 16) Then  ' only if they dont match then write the file to disk otherwise drop out
                debuglog.Send(MyAgentName & MyTaskname & " writeback", "File hash different, writing to disk " & filename)

                'if the path doesnt exist create it
                Dim tmp As String = filename.Remove(filename.LastIndexOf("\"))
                Dim longnameprefix As String = Nothing
                If destinationDir_UNC = False Then longnameprefix = "\\?\"

                If Not Alphaleonis.Win32.Filesystem.Directory.Exists(longnameprefix & tmp) Then
                    Try
                        debuglog.Send(MyAgentName & MyTaskname & " writeback", "creating folder " & longnameprefix & tmp)
                        Alphaleonis.Win32.Filesystem.Directory.CreateDirectory(longnameprefix & tmp)
                    Catch ex As Exception
                        debuglog.Send(MyAgentName & MyTaskname & " writeback", "directory creation error " & ex.Message)
                        Throw New Exception("Folder error")
                    End Try
                End If

                'copy in the memory stream contents
                Dim myfilestream As System.IO.FileStream = Nothing
                Try
                    debuglog.Send(MyAgentName & MyTaskname & " writeback", "looking for file " & longnameprefix & filename & " size: " & realLength)
                    myfilestream = Alphaleonis.Win32.Filesystem.File.Open(longnameprefix & filename, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    debuglog.Send(MyAgentName & MyTaskname & " writeback", "got file " & myfilestream.Name & " size: " & myfilestream.Length)

                Catch ex As Exception
                    debuglog.Send(MyAgentName & MyTaskname & " writeback", "file open error " & ex.Message)
                    Throw New Exception("File error")
                End Try
                'if the file exists then set its length to the recorded realFilelength
                debuglog.Send(MyAgentName & MyTaskname & " writeback", "writing " & realLength & " to " & myfilestream.Position)

                myfilestream.Write(MyFilecache.fileBuffer, BufferPointer, realLength)
                debuglog.Send(MyAgentName & MyTaskname & " writeback", "writen " & realLength & " offset now " & myfilestream.Position)
                myfilestream.SetLength(realLength)
                debuglog.Send(MyAgentName & MyTaskname & " writeback", "closed file, new length " & myfilestream.Length)
                myfilestream.Close()

                'set the last written date
                debuglog.Send(MyAgentName & MyTaskname & " writeback", "setting time " & longnameprefix & filename)

                If filedate > 0 Then
                    Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & filename, DateTime.FromBinary(filedate))
                End If
            Else
                'list the file in the log file but skip writing it to disk
                Dim longnameprefix As String = Nothing
                If destinationDir_UNC = False Then longnameprefix = "\\?\"

                debuglog.Send(MyAgentName & MyTaskname & " writeback", "skipping file as hashes match " & filename)

                debuglog.Send(MyAgentName & MyTaskname & " writeback", "setting time " & longnameprefix & filename)
                If filedate > 0 Then
                    Alphaleonis.Win32.Filesystem.File.SetLastWriteTimeUtc(longnameprefix & filename, DateTime.FromBinary(filedate))
                End If

            End If

            BufferPointer += realLength

        End While


        debuglog.Send(MyAgentName & MyTaskname & " writeback", "Finished writing to disk")

    End Sub

#Region "logging"
    Private Sub GenerateMD5Log()
        'create the path if it doesnt exist

        Try
            If Not Alphaleonis.Win32.Filesystem.Directory.Exists(destinationDir) Then
                Alphaleonis.Win32.Filesystem.Directory.CreateDirectory(destinationDir)
            End If
        Catch ex As Exception
            close("Error creating directory: " & destinationDir & " : " & ex.Message)
            Exit Sub
        End Try

        debuglog.Send(MyAgentName & MyTaskname & " md5log", "creating hash file " & destinationDir & ycommon.Date2String(Now) & ".hash")
        Try
            MD5LogName = destinationDir & ycommon.Date2String(Now) & ".hash"
            Md5Log = New StreamWriter(MD5LogName, False)
            Md5Log.WriteLine("# made by ysync to tbe compatible with checksum.. point-and-click hashing for windows.")
            Md5Log.WriteLine("# from corz.org.. http://corz.org/windows/software/checksum/")
            debuglog.Send(MyAgentName & MyTaskname & " md5log", "creating hash file done")
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " md5log", "Error Creating hash file " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateMD5Log(ByVal Hash As Byte(), ByVal filename As String, ByVal flush As Boolean)
        debuglog.Send(MyAgentName & MyTaskname & " md5log", "updating hash file")
        SyncLock (_Padlock)

            If Md5Log Is Nothing Then
                GenerateMD5Log()
            End If

            Dim hashstring As String = ycommon.Hash2String(Hash)

            'save to file
            If destinationDir_UNC Then
                Md5Log.WriteLine(hashstring & " " & filename)
            Else
                Md5Log.WriteLine(hashstring & " " & "\\?\" & filename)
            End If

            If flush Then
                Md5Log.Flush()
            End If
        End SyncLock

        debuglog.Send(MyAgentName & MyTaskname & " md5log", "updating hash file done")
    End Sub

    Private Sub TidyHashes()
        Dim limit As Integer = 7

        Try
            Dim tmp As String = RegistryBits.Reg_ReadValue("settings", "hashlimit")
            If Not tmp = "FALSE" Then
                limit = Integer.Parse(tmp)
            End If

        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " md5log", "Tidying hash files error1: " & ex.Message)
        End Try

        debuglog.Send(MyAgentName & MyTaskname & " md5log", "Tidying hash files at " & destinationDir)
        ' Find all hash files in the destination directory
        Dim fileEntries As New List(Of String)()

        Try
            For Each s As String In Alphaleonis.Win32.Filesystem.Directory.GetFiles(destinationDir)
                If s.EndsWith(".hash") Then fileEntries.Add(s)
            Next
        Catch ex As Exception
            debuglog.Send(MyAgentName & MyTaskname & " md5log", "Tidying hash files error2: " & ex.Message)
        End Try

        debuglog.Send(MyAgentName & MyTaskname & " md5log", "Found " & fileEntries.Count & " hash files")

        ' Sort array elements in an array.
        fileEntries.Sort()

        While fileEntries.Count > limit
            Try
                Alphaleonis.Win32.Filesystem.File.Delete(fileEntries.Item(0), True)
                debuglog.Send(MyAgentName & MyTaskname & " md5log", "removing old hash file " & fileEntries.Item(0))
                fileEntries.RemoveAt(0)
            Catch ex As Exception
                debuglog.Send(MyAgentName & MyTaskname & " md5log", "Tidying hash files error3: " & ex.Message)
                If fileEntries.Count > 0 Then fileEntries.RemoveAt(0) Else Exit While
            End Try
        End While
    End Sub
#End Region

End Class
