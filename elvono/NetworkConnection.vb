Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Text messages over a NetworkWrapper, each an Int32 length and that many bytes of UTF-8. One
''' reader thread per started stream raises DataRecieved in arrival order; sends are serialized.
''' When the stream fails, disconnected is raised, unless close or a later start replaced it. The
''' agent side (IamAgent) sends "ping|" every minute so that a dead server is noticed.
''' </summary>
Public Class NetworkConnection
    Public name As String
    Public MyType As String
    Public online As Boolean = False
    Public IamAgent As Boolean = True

    Event DataRecieved(ByVal message As String, ByVal agentname As String, ByVal sender As NetworkConnection)
    Event disconnected(ByVal sender As NetworkConnection)

    Private MySocket As TcpClient
    Private MyStream As NetworkWrapper
    Private SendLock As New Object
    Private debuglog As New DebugMessage
    Private WithEvents PingTimer As New Timers.Timer(60000)

    Public Sub New(ByVal name As String, ByVal type As String)
        Me.name = name
        MyType = type
    End Sub

    Public Sub start(ByVal socket As TcpClient, ByVal stream As NetworkWrapper)
        MySocket = socket
        MyStream = stream
        online = True
        PingTimer.Enabled = IamAgent
        Dim reader As New Thread(AddressOf ReadMessages)
        reader.IsBackground = True
        reader.Start(stream)
    End Sub

    Private Sub ReadMessages(ByVal stream As NetworkWrapper)
        Dim lengthBytes(3) As Byte
        Try
            While stream.Read(lengthBytes, 0, 4, True) = 4
                Dim data(BitConverter.ToInt32(lengthBytes, 0) - 1) As Byte
                If stream.Read(data, 0, data.Length, True) < 0 Then Exit While
                Try
                    RaiseEvent DataRecieved(Encoding.UTF8.GetString(data), name, Me)
                Catch ex As Exception
                    debuglog.Send("main", "message handler error on " & name & ": " & ex.Message)
                End Try
            End While
        Catch ex As Exception
            debuglog.Send("main", "connection read error on " & name & ": " & ex.Message)
        End Try
        stream.Close()
        If stream Is MyStream Then
            debuglog.Send("main", "connection " & name & " lost")
            close()
            RaiseEvent disconnected(Me)
        End If
    End Sub

    Public Sub SendMessage(ByVal message As String)
        Dim data() As Byte = Encoding.UTF8.GetBytes(message)
        Dim frame(data.Length + 3) As Byte
        BitConverter.GetBytes(data.Length).CopyTo(frame, 0)
        data.CopyTo(frame, 4)
        SyncLock SendLock
            Dim stream As NetworkWrapper = MyStream
            If stream IsNot Nothing Then stream.Write(frame, 0, frame.Length)
        End SyncLock
    End Sub

    Private Sub PingTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles PingTimer.Elapsed
        SendMessage("ping|")
    End Sub

    Public Sub close()
        online = False
        PingTimer.Stop()
        Dim stream As NetworkWrapper = MyStream
        MyStream = Nothing
        If stream IsNot Nothing Then stream.Close()
        Try
            If MySocket IsNot Nothing Then MySocket.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
