Imports System.Net.Sockets

''' <summary>What AgentConnection.StartAgent gives: the connection and the server's answer byte.</summary>
Public Class TCPEventArgs
    Inherits EventArgs

    Public ReadOnly getSocket As TcpClient
    Public ReadOnly getStream As NetworkWrapper
    Public ReadOnly getsize As Integer

    Public Sub New(ByVal socket As TcpClient, ByVal stream As NetworkWrapper, ByVal size As Integer)
        getSocket = socket
        getStream = stream
        getsize = size
    End Sub
End Class
