Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' What a server handshake gives: an accepted connection and its handshake text, or (stream and
''' socket Nothing, with a reset event) a request to close the old task target first.
''' </summary>
Public Class HandshakeResult
    Public ReadOnly getStream As NetworkWrapper
    Public ReadOnly getSocket As TcpClient
    Public ReadOnly getName As String
    Public ReadOnly getHandshakeType As String
    Public ReadOnly getReset As ManualResetEvent

    Public Sub New(ByVal stream As NetworkWrapper, ByVal socket As TcpClient, ByVal name As String, ByVal handshakeType As String, ByVal reset As ManualResetEvent)
        getStream = stream
        getSocket = socket
        getName = name
        getHandshakeType = handshakeType
        getReset = reset
    End Sub
End Class
