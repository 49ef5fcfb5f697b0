' Stand-in for the XDMessaging library (TheCodeKing.Net.Messaging), written for this project.
' The folder transport shared by the broadcaster and the listener:
'   <temp>/xdmessaging/<channel>/             one folder per channel
'   <temp>/xdmessaging/<channel>/lock         cross-process lock; holds the last sequence number
'   <temp>/xdmessaging/<channel>/inbox-<pid>-<id>/   one inbox per registered listener
'   .../inbox-.../<seq, 19 digits>.msg        one UTF-8 file per message, renamed in when complete
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace TheCodeKing.Net.Messaging

    Friend NotInheritable Class ChannelStore

        Friend Const MessagePattern As String = "*.msg"
        Private Const InboxPrefix As String = "inbox-"

        Private Shared ReadOnly sendLock As New Object()
        Private Shared ReadOnly ownedInboxes As New List(Of String)
        Private Shared exitHooked As Boolean = False

        Private Sub New()
        End Sub

        Friend Shared Function RootFolder() As String
            Return Path.Combine(Path.GetTempPath(), "xdmessaging")
        End Function

        Friend Shared Function ChannelFolder(ByVal channel As String) As String
            If String.IsNullOrEmpty(channel) Then Throw New ArgumentException("channel is empty")
            Dim name As New StringBuilder()
            Dim bad() As Char = Path.GetInvalidFileNameChars()
            For Each c As Char In channel
                If Array.IndexOf(bad, c) >= 0 Then name.Append("_"c) Else name.Append(c)
            Next
            Return Path.Combine(RootFolder(), name.ToString())
        End Function

        ''' <summary>Makes a fresh inbox for a listener of this process; removed when the process exits.</summary>
        Friend Shared Function CreateInbox(ByVal channel As String) As String
            Dim dir As String = ChannelFolder(channel)
            RemoveDeadInboxes(dir)
            Dim inbox As String = Path.Combine(dir, InboxPrefix & CurrentPid() & "-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(inbox)
            SyncLock ownedInboxes
                ownedInboxes.Add(inbox)
                If Not exitHooked Then
                    AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf RemoveOwnedInboxes
                    exitHooked = True
                End If
            End SyncLock
            Return inbox
        End Function

        Friend Shared Sub DeleteInbox(ByVal inbox As String)
            SyncLock ownedInboxes
                ownedInboxes.Remove(inbox)
                Try
                    If Directory.Exists(inbox) Then Directory.Delete(inbox, True)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Makes the inbox again if someone (a temp cleaner) removed it, but only while this
        ''' process still owns it; False once it was deleted on purpose.
        ''' </summary>
        Friend Shared Function EnsureInbox(ByVal inbox As String) As Boolean
            SyncLock ownedInboxes
                If Not ownedInboxes.Contains(inbox) Then Return False
                If Not Directory.Exists(inbox) Then Directory.CreateDirectory(inbox)
                Return True
            End SyncLock
        End Function

        Private Shared Sub RemoveOwnedInboxes(ByVal sender As Object, ByVal e As EventArgs)
            Dim all As String()
            SyncLock ownedInboxes
                all = ownedInboxes.ToArray()
            End SyncLock
            For Each inbox As String In all
                DeleteInbox(inbox)
            Next
        End Sub

        ''' <summary>
        ''' Writes the message into every live inbox of the channel. The channel lock is held for
        ''' the whole send, so sequence numbers are handed out and written in one order across
        ''' all processes, and a listener never sees a later number before an earlier one.
        ''' </summary>
        Friend Shared Sub Send(ByVal channel As String, ByVal message As String)
            Dim dir As String = ChannelFolder(channel)
            If Not Directory.Exists(dir) Then Return ' nobody has ever listened here
            Dim bytes() As Byte = New UTF8Encoding(False).GetBytes(If(message, ""))

            SyncLock sendLock ' file locks do not keep apart two threads of one process
                Using fs As FileStream = OpenLock(dir)
                    Dim seq As Long = NextSequence(fs)
                    Dim name As String = seq.ToString("D19")
                    RemoveDeadInboxes(dir)
                    For Each inbox As String In Directory.GetDirectories(dir, InboxPrefix & "*")
                        Dim temp As String = Path.Combine(inbox, "~" & name & "-" & CurrentPid() & ".tmp")
                        Try
                            File.WriteAllBytes(temp, bytes)
                            File.Move(temp, Path.Combine(inbox, name & ".msg"))
                        Catch ex As Exception
                            ' The inbox went away while we wrote (its listener stopped).
                            Try
                                If File.Exists(temp) Then File.Delete(temp)
                            Catch ex2 As Exception
                            End Try
                        End Try
                    Next
                End Using
            End SyncLock
        End Sub

        ''' <summary>Opens the channel's lock file and takes a cross-process lock on it (released on Dispose).</summary>
        Private Shared Function OpenLock(ByVal dir As String) As FileStream
            Dim lockPath As String = Path.Combine(dir, "lock")
            Dim giveUp As DateTime = DateTime.UtcNow.AddSeconds(10)
            Dim fs As FileStream = Nothing
            Do
                Try
                    If fs Is Nothing Then fs = New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite Or FileShare.Delete)
                    fs.Lock(0, 1)
                    Return fs
                Catch ex As IOException
                    ' Held by another process; try again. After 10 s go on without it
                    ' rather than hang the caller.
                    If DateTime.UtcNow > giveUp AndAlso fs IsNot Nothing Then Return fs
                    Thread.Sleep(5)
                End Try
            Loop
        End Function

        ''' <summary>Reads the last number from the lock file, writes and returns the next one.</summary>
        Private Shared Function NextSequence(ByVal fs As FileStream) As Long
            Dim buffer(63) As Byte
            fs.Position = 0
            Dim n As Integer = fs.Read(buffer, 0, buffer.Length)
            Dim last As Long = 0
            Long.TryParse(Encoding.ASCII.GetString(buffer, 0, n).Trim(), last)
            ' Never go backwards even if the lock file was lost: at least the clock in ticks.
            Dim seq As Long = Math.Max(last + 1, DateTime.UtcNow.Ticks)
            Dim text() As Byte = Encoding.ASCII.GetBytes(seq.ToString())
            fs.Position = 0
            fs.SetLength(0)
            fs.Write(text, 0, text.Length)
            fs.Flush()
            Return seq
        End Function

        ''' <summary>Deletes inboxes whose owning process is gone.</summary>
        Friend Shared Sub RemoveDeadInboxes(ByVal dir As String)
            If Not Directory.Exists(dir) Then Return
            For Each inbox As String In Directory.GetDirectories(dir, InboxPrefix & "*")
                If Not OwnerAlive(inbox) Then
                    Try
                        Directory.Delete(inbox, True)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        Private Shared Function OwnerAlive(ByVal inbox As String) As Boolean
            Dim parts() As String = Path.GetFileName(inbox).Split("-"c)
            Dim pid As Integer
            If parts.Length < 3 OrElse Not Integer.TryParse(parts(1), pid) Then Return False
            If pid = CurrentPid() Then Return True
            Try
                Using p As Process = Process.GetProcessById(pid)
                    Return Not p.HasExited
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function CurrentPid() As Integer
            Using p As Process = Process.GetCurrentProcess()
                Return p.Id
            End Using
        End Function

    End Class

End Namespace
