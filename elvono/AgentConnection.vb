Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The client side of handshake v3: TLS to the server or store, then Int32 333 and the name,
''' handshake text, password and version, each an Int32 length and UTF-8. The handshake text is
''' the task's "type|task|guid" when a type is given, otherwise the text passed as task ("" for
''' the agent's login).
''' </summary>
Public Class AgentConnection
    Public MyWorker As BackgroundWorker
    Event LogEntry(ByVal sender As BackgroundWorker, ByVal entry As String)

    Private address As String
    Private port As String
    Private name As String
    Private handshakeText As String
    Private version As String

    Public Sub New(ByVal address As String, ByVal port As String, ByVal name As String, ByVal task As String, ByVal type As String, ByVal guid As String, ByVal version As String)
        Me.address = address
        Me.port = port
        Me.name = name
        Me.version = version
        If String.IsNullOrEmpty(type) Then
            handshakeText = task
        Else
            handshakeText = type & "|" & task & "|" & guid
        End If
    End Sub

    ''' <summary>
    ''' The connection with getsize the server's answer byte (1 ok, 2 task guid mismatch), or
    ''' Nothing when it failed, was refused, or brought upgrade files (answer 3).
    ''' </summary>
    Public Function StartAgent() As TCPEventArgs
        Dim socket As New TcpClient
        Dim wrapper As NetworkWrapper = Nothing
        Try
            socket.Connect(address, CInt(port))
            Dim ssl As New SslStream(socket.GetStream, False, AddressOf CheckCertificate)
            ssl.AuthenticateAsClient(address)
            wrapper = New NetworkWrapper(ssl, "handshake")
            wrapper.Write(BitConverter.GetBytes(333), 0, 4)
            For Each field As String In New String() {name, handshakeText, RegistryBits.Reg_ReadValue("settings", "serverpass"), version}
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(If(field, ""))
                wrapper.Write(BitConverter.GetBytes(bytes.Length), 0, 4)
                wrapper.Write(bytes, 0, bytes.Length)
            Next
            Dim answer As Integer = wrapper.ReadByte()
            If answer = 1 Or answer = 2 Then
                If answer = 2 Then wrapper.Close()
                Return New TCPEventArgs(socket, wrapper, answer)
            ElseIf answer = 3 Then
                ReceiveUpdate(wrapper)
                RaiseEvent LogEntry(MyWorker, "Upgrade files received from " & address & " into the update folder")
            Else
                RaiseEvent LogEntry(MyWorker, "Login to " & address & ":" & port & " refused (bad password or unknown agent)")
            End If
        Catch ex As Exception
            RaiseEvent LogEntry(MyWorker, "Unable to connect to " & address & ":" & port & ": " & ex.Message)
        End Try
        If wrapper IsNot Nothing Then wrapper.Close()
        socket.Close()
        Return Nothing
    End Function

    Private Function CheckCertificate(ByVal sender As Object, ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As Security.Cryptography.X509Certificates.X509Chain, ByVal errors As SslPolicyErrors) As Boolean
        Return errors = SslPolicyErrors.None Or RegistryBits.Reg_ReadValue("settings", "ignoressl") = "1"
    End Function

    ''' <summary>
    ''' Mirrors Server.SendUpdateV4: while a 1 byte comes, an Int64 gzip length, an Int32 name
    ''' length, the name in UTF-16 and the gzip data; a 0 byte ends. Only the file name part of
    ''' the name is kept.
    ''' </summary>
    Private Sub ReceiveUpdate(ByVal wrapper As NetworkWrapper)
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update")
        Directory.CreateDirectory(folder)
        Dim header(7) As Byte
        While wrapper.ReadByte() = 1
            If wrapper.Read(header, 0, 8, True) < 0 Then Throw New IOException("upgrade length missing")
            Dim data(BitConverter.ToInt64(header, 0) - 1) As Byte
            If wrapper.Read(header, 0, 4, True) < 0 Then Throw New IOException("upgrade name length missing")
            Dim nameBytes(BitConverter.ToInt32(header, 0) - 1) As Byte
            If wrapper.Read(nameBytes, 0, nameBytes.Length, True) < 0 Or wrapper.Read(data, 0, data.Length, True) < 0 Then Throw New IOException("upgrade file cut short")
            Dim fileName As String = Path.GetFileName(Encoding.Unicode.GetString(nameBytes).Replace("\"c, "/"c))
            Using unzip As New GZipStream(New MemoryStream(data), CompressionMode.Decompress), target As FileStream = File.Create(Path.Combine(folder, fileName))
                unzip.CopyTo(target)
            End Using
        End While
        If wrapper.dead Then Throw New IOException("upgrade cut short")
    End Sub
End Class
