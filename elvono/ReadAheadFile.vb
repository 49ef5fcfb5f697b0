Imports System.Security.Cryptography
Imports System.Threading.Tasks

''' <summary>
''' Reads a file in chunks into two buffers in turn: while the caller sends one, the next is read.
''' GetHash gives the MD5 of all the chunks handed out.
''' </summary>
Public Class ReadAheadFile
    Public EOF As Boolean = False
    Private ReadOnly source As SafeFilestream
    Private ReadOnly buffers()() As Byte
    Private ReadOnly fileLength As Long
    Private ReadOnly md5 As MD5 = MD5.Create()
    Private current As Integer = 0
    Private position As Long = 0
    Private reading As Task(Of Integer)

    Public Sub New(ByVal stream As SafeFilestream, ByVal size As Integer, ByVal bufferA() As Byte, ByVal bufferB() As Byte)
        source = stream
        buffers = {bufferA, bufferB}
        fileLength = stream.Length
        reading = StartRead(size)
    End Sub

    Private Function StartRead(ByVal size As Integer) As Task(Of Integer)
        Dim buffer() As Byte = buffers(current)
        Dim at As Long = position
        Return Task.Run(Function()
                            Dim read As Integer = source.SeekRead(at, buffer, 0, size)
                            md5.TransformBlock(buffer, 0, read, Nothing, 0)
                            Return read
                        End Function)
    End Function

    ''' <summary>The next chunk (readLength bytes from 0), and starts reading the one after.</summary>
    Public Function GetBuffer(ByRef readLength As Integer, ByVal size As Integer) As Byte()
        readLength = reading.GetAwaiter().GetResult()
        Dim buffer() As Byte = buffers(current)
        position += readLength
        EOF = readLength < size Or position >= fileLength
        current = 1 - current
        If Not EOF Then reading = StartRead(size)
        Return buffer
    End Function

    Public Function GetHash() As Byte()
        Try
            reading.Wait()
        Catch ex As Exception
        End Try
        md5.TransformFinalBlock(New Byte() {}, 0, 0)
        Return md5.Hash
    End Function
End Class
