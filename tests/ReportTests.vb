Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Collection("service")>
Public Class ReportTests
    Private ReadOnly host As ServiceFixture

    Public Sub New(ByVal host As ServiceFixture)
        Me.host = host
    End Sub

    ''' <summary>An SMTP sink on loopback that takes one mail and answers its text.</summary>
    Private Shared Function ReceiveOneMail(ByVal sink As TcpListener) As Threading.Tasks.Task(Of String)
        Return Threading.Tasks.Task.Run(Function()
                                            ' AcceptTcpClient blocks until the service connects;
                                            ' disposing the client and stream ends the session
                                            ' after QUIT.
                                            Using client As TcpClient = sink.AcceptTcpClient, stream As NetworkStream = client.GetStream
                                                Dim reader As New StreamReader(stream)
                                                Dim writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                Dim mail As New Text.StringBuilder
                                                writer.WriteLine("220 sink")
                                                Do
                                                    Dim line As String = reader.ReadLine
                                                    If line Is Nothing Then Exit Do
                                                    If line.StartsWith("DATA") Then
                                                        writer.WriteLine("354 go on")
                                                        line = reader.ReadLine
                                                        ' Lines starting with a dot are kept as sent; only
                                                        ' the lone "." ends the data.
                                                        While line IsNot Nothing AndAlso line <> "."
                                                            mail.AppendLine(line)
                                                            line = reader.ReadLine
                                                        End While
                                                        writer.WriteLine("250 queued")
                                                    ElseIf line.StartsWith("QUIT") Then
                                                        writer.WriteLine("221 bye")
                                                        Exit Do
                                                    Else
                                                        writer.WriteLine("250 ok")
                                                    End If
                                                Loop
                                                Return mail.ToString
                                            End Using
                                        End Function)
    End Function

    <Fact>
    Public Sub SendNowMailsTheReportThroughTheGivenServer()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint for the
        ' request. The sink is started before the request, so the connect is not refused.
        Dim sink As New TcpListener(IPAddress.Loopback, 0)
        sink.Start()
        Dim port As Integer = CType(sink.LocalEndpoint, IPEndPoint).Port
        Dim mail As Threading.Tasks.Task(Of String) = ReceiveOneMail(sink)
        host.Send("SendReportNow|admin@example.org|127.0.0.1|" & port & "|nightly|jalvovel@example.org|")
        ' A mail not received within 60 seconds fails here rather than blocking on Result.
        Assert.True(mail.Wait(60000))
        sink.Stop()
        Assert.Contains("Subject: nightly", mail.Result)
        Assert.Contains("admin@example.org", mail.Result)
        ' ReadLine drops the CRLFs and AppendLine adds the platform newline, so on Linux the blank
        ' line between headers and body shows as two line feeds. Splitting at the first one
        ' separates headers from body.
        Dim parts As String() = mail.Result.Split({vbLf & vbLf}, 2, StringSplitOptions.None)
        Dim body As String = parts(1)
        ' A base64 body is joined into one string and decoded as UTF-8 before the checks.
        If parts(0).Contains("base64") Then body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbLf, "")))
        Assert.Contains("Task Results", body)
        Assert.Contains("localhost", body)
    End Sub
End Class
