''' <summary>
''' A fixed pool of TotalBuffers byte arrays of one size, made on first need. CheckOut waits while
''' all are out; Clear lets the pooled ones go.
''' </summary>
Public Class BufferManager
    Public ReadOnly TotalBuffers As Integer
    Private ReadOnly size As Integer
    Private ReadOnly pool As New Stack(Of Byte())
    Private made As Integer = 0

    Public Sub New(ByVal bufferSize As Integer, ByVal count As Integer)
        size = bufferSize
        TotalBuffers = count
    End Sub

    Public ReadOnly Property AvailableBuffers As Integer
        Get
            SyncLock pool
                Return TotalBuffers - made + pool.Count
            End SyncLock
        End Get
    End Property

    Public Function CheckOut() As Byte()
        SyncLock pool
            While pool.Count = 0 And made >= TotalBuffers
                Threading.Monitor.Wait(pool)
            End While
            If pool.Count > 0 Then Return pool.Pop()
            made += 1
        End SyncLock
        Return New Byte(size - 1) {}
    End Function

    Public Sub CheckIn(ByVal buffer() As Byte)
        SyncLock pool
            pool.Push(buffer)
            Threading.Monitor.PulseAll(pool)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock pool
            made -= pool.Count
            pool.Clear()
        End SyncLock
    End Sub
End Class
