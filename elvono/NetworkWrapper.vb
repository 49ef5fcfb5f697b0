Imports System.Net.Security

''' <summary>
''' One TLS stream of a connection. A failed read or write marks it dead, closes it and raises
''' Disconnected once; Close marks it dead without the event. Read answers -1 on a failed read
''' and, when exact, on a short one.
''' </summary>
Public Class NetworkWrapper
    Public ReadOnly InternalStream As SslStream
    Public MySource As String
    Public agentname As String
    Public taskname As String
    Public dead As Boolean = False

    Event Disconnected(ByVal reason As String, ByVal source As String)

    Public Sub New(ByVal stream As SslStream, ByVal source As String)
        InternalStream = stream
        MySource = source
    End Sub

    ''' <summary>Exact reads until count bytes have come; otherwise one read of up to count.</summary>
    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal exact As Boolean) As Integer
        Dim total As Integer = 0
        Try
            While total < count
                Dim n As Integer = InternalStream.Read(buffer, offset + total, count - total)
                If n <= 0 Then Throw New IO.IOException("connection closed by the other side")
                total += n
                If Not exact Then Exit While
            End While
            Return total
        Catch ex As Exception
            Shutdown(ex.Message)
            Return -1
        End Try
    End Function

    Public Function ReadByte() As Integer
        Dim one(0) As Byte
        If Read(one, 0, 1, True) < 0 Then Return -1
        Return one(0)
    End Function

    Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Try
            InternalStream.Write(buffer, offset, count)
        Catch ex As Exception
            Shutdown(ex.Message)
        End Try
    End Sub

    Public Sub WriteByte(ByVal value As Byte)
        Write(New Byte() {value}, 0, 1)
    End Sub

    Public Sub Close()
        Shutdown(Nothing)
    End Sub

    Private Sub Shutdown(ByVal reason As String)
        SyncLock Me
            If dead Then Exit Sub
            dead = True
        End SyncLock
        Try
            InternalStream.Close()
        Catch ex As Exception
        End Try
        If reason IsNot Nothing Then RaiseEvent Disconnected(reason, MySource)
    End Sub
End Class
