' Stand-in for the XDMessaging library (TheCodeKing.Net.Messaging), written for this project.
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace TheCodeKing.Net.Messaging

    ''' <summary>Makes listeners. Every mode gives the same folder transport (see ChannelStore).</summary>
    Public NotInheritable Class XDListener

        Private Sub New()
        End Sub

        Public Shared Function CreateListener(ByVal mode As XDTransportMode) As IXDListener
            Return New FolderListener()
        End Function

        ''' <summary>
        ''' Polls its inboxes on a background thread and raises MessageReceived there, once per
        ''' message, in the order sent. Messages wait in the inbox until a handler is attached.
        ''' The running thread keeps the listener alive, so a caller may drop its reference.
        ''' </summary>
        Private Class FolderListener
            Implements IXDListener

            Private Const PollMilliseconds As Integer = 50

            Private ReadOnly inboxes As New Dictionary(Of String, String) ' channel -> inbox folder
            Private worker As Thread
            Private stopped As Boolean = False

            Public Event MessageReceived As XDMessageHandler Implements IXDListener.MessageReceived

            Public Sub RegisterChannel(ByVal channel As String) Implements IXDListener.RegisterChannel
                SyncLock inboxes
                    If stopped Then Throw New ObjectDisposedException("XDListener")
                    If inboxes.ContainsKey(channel) Then Return
                    inboxes(channel) = ChannelStore.CreateInbox(channel)
                    If worker Is Nothing Then
                        worker = New Thread(AddressOf Poll)
                        worker.IsBackground = True
                        worker.Name = "XDListener"
                        worker.Start()
                    End If
                End SyncLock
            End Sub

            Public Sub UnRegisterChannel(ByVal channel As String) Implements IXDListener.UnRegisterChannel
                Dim inbox As String = Nothing
                SyncLock inboxes
                    If inboxes.TryGetValue(channel, inbox) Then inboxes.Remove(channel)
                End SyncLock
                If inbox IsNot Nothing Then ChannelStore.DeleteInbox(inbox)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dim all As New List(Of String)
                SyncLock inboxes
                    stopped = True
                    all.AddRange(inboxes.Values)
                    inboxes.Clear()
                End SyncLock
                For Each inbox As String In all
                    ChannelStore.DeleteInbox(inbox)
                Next
            End Sub

            Private Sub Poll()
                Do
                    Dim pairs As KeyValuePair(Of String, String)()
                    SyncLock inboxes
                        If stopped Then Return
                        pairs = New List(Of KeyValuePair(Of String, String))(inboxes).ToArray()
                    End SyncLock
                    For Each pair As KeyValuePair(Of String, String) In pairs
                        Try
                            Deliver(pair.Key, pair.Value)
                        Catch ex As Exception
                            ' A folder problem this round; try again next round.
                        End Try
                    Next
                    Thread.Sleep(PollMilliseconds)
                Loop
            End Sub

            Private Sub Deliver(ByVal channel As String, ByVal inbox As String)
                If Not ChannelStore.EnsureInbox(inbox) Then Return
                Dim files() As String = Directory.GetFiles(inbox, ChannelStore.MessagePattern)
                Array.Sort(files, StringComparer.Ordinal)
                For Each f As String In files
                    If MessageReceivedEvent Is Nothing Then Return ' keep them until a handler is attached
                    SyncLock inboxes
                        If stopped OrElse Not inboxes.ContainsKey(channel) Then Return
                    End SyncLock
                    Dim text As String = File.ReadAllText(f, New UTF8Encoding(False))
                    File.Delete(f) ' before raising, so a throwing handler never gets it twice
                    Try
                        RaiseEvent MessageReceived(Me, New XDMessageEventArgs(New DataGram(channel, text)))
                    Catch ex As Exception
                        Trace.WriteLine("XDMessaging handler error: " & ex.ToString)
                    End Try
                Next
            End Sub
        End Class

    End Class

End Namespace
