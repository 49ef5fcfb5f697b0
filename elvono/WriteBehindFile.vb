Imports System.Threading.Tasks

''' <summary>
''' Writes each buffer to the file on another thread while the caller fills the next one. length
''' counts the bytes handed over; writingDone is set when no write is pending.
''' </summary>
Public Class WriteBehindFile
    Public length As Long = 0
    Public writingDone As New Threading.ManualResetEvent(True)
    Private ReadOnly target As IO.Stream
    Private failure As Exception

    Public Sub New(ByVal fileStream As IO.Stream)
        target = fileStream
    End Sub

    ''' <summary>Waits for the previous write, then starts this one; a failed write throws here.</summary>
    Public Sub WriteBuffer(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        writingDone.WaitOne()
        If failure IsNot Nothing Then Throw failure
        writingDone.Reset()
        length += count
        Task.Run(Sub()
                     Try
                         target.Write(buffer, offset, count)
                     Catch ex As Exception
                         failure = ex
                     End Try
                     writingDone.Set()
                 End Sub)
    End Sub
End Class
