''' <summary>A file stream whose seek-and-read and seek-and-write are atomic, so a hash thread and a write thread share one file.</summary>
Public Class SafeFilestream
    Private stream As IO.Stream
    Private ReadOnly padlock As New Object

    Public Sub BindStream(ByVal fileStream As IO.Stream)
        SyncLock padlock
            stream = fileStream
        End SyncLock
    End Sub

    Public ReadOnly Property Length As Long
        Get
            SyncLock padlock
                Return stream.Length
            End SyncLock
        End Get
    End Property

    ''' <summary>Reads count bytes at position; fewer only at the end of the file, 0 past it.</summary>
    Public Function SeekRead(ByVal position As Long, ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        SyncLock padlock
            stream.Position = position
            Dim total As Integer = 0
            While total < count
                Dim read As Integer = stream.Read(buffer, offset + total, count - total)
                If read = 0 Then Exit While
                total += read
            End While
            Return total
        End SyncLock
    End Function

    Public Sub SeekWrite(ByVal position As Long, ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        SyncLock padlock
            stream.Position = position
            stream.Write(buffer, offset, count)
        End SyncLock
    End Sub

    Public Sub SetLength(ByVal value As Long)
        SyncLock padlock
            stream.SetLength(value)
        End SyncLock
    End Sub

    ''' <summary>Closes the bound file, if any; again is harmless.</summary>
    Public Sub Close()
        SyncLock padlock
            If stream IsNot Nothing Then stream.Close()
        End SyncLock
    End Sub
End Class
