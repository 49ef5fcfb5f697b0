Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports Alphaleonis.Win32
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets
Imports TheCodeKing
Imports System.Security.Cryptography
Imports System.IO.Compression


Public Class Server
   ''' <summary>
   ''' File paths are built by appending names such as "cert.pfx", "update" and "log.log" directly
   ''' to this value, so it is expected to end with a directory separator.
   ''' </summary>
   Public Shared app_path As String = System.AppDomain.CurrentDomain.BaseDirectory
   ''' <summary>
   ''' Any message addressed to this name goes over the local sudo connection in
   ''' ServerMessagetoAgent instead of a network socket, and the scheduler and report treat this
   ''' agent as always online.
   ''' </summary>
   Public MyAgentName As String = "localhost"

   ''' <summary>
   ''' Keyed by agent name followed by the connection type; the main control connection has an empty
   ''' type, so its key is just the agent name. Entries stay after a disconnect and are reused when
   ''' the same key reconnects.
   ''' </summary>
   Dim agents As New Dictionary(Of String, NetworkConnection)
   ''' <summary>
   ''' Holds the full four-part version text; both handshakes and the agent "ready" message compare
   ''' against it exactly, so any difference starts an upgrade.
   ''' </summary>
   Dim version As String = My.Application.Info.Version.ToString
   Dim certFile As X509Certificates.X509Certificate2 = Nothing
   ''' <summary>
   ''' Held as text although StartStore parses an integer into it; the firewall helpers and the log
   ''' messages use it as the current listening port.
   ''' </summary>
   Dim MyPort As String = 443
   ''' <summary>
   ''' True when the instance was built with store = True; that skips licensing, the upgrade cache,
   ''' the frontend listener and the scheduler, and it sends log entries out through the LogEntry
   ''' event instead of to the log file.
   ''' </summary>
   Dim ImAStore As Boolean = False
   ''' <summary>
   ''' The number of agents allowed; it stays 2 unless a valid stored license replaces it with the
   ''' licensed quantity. The constructor and HandleAgent compare the registry agent count against
   ''' it.
   ''' </summary>
   Dim count As Integer = 2
   Dim debuglog As New DebugMessage
   ''' <summary>
   ''' The cross-process channel used by MessageToFrontend; it uses the same WindowsMessaging
   ''' transport as the listener the constructor registers for messages coming back.
   ''' </summary>
   Dim broadcast As TheCodeKing.Net.Messaging.IXDBroadcast = TheCodeKing.Net.Messaging.XDBroadcast.CreateBroadcast(TheCodeKing.Net.Messaging.XDTransportMode.WindowsMessaging)
   Dim ServerListener As TcpListener
   ''' <summary>
   ''' The connection to the local agent; its DataRecievedB event feeds LocalhostToServerMessage,
   ''' and SendMessageB is the way out for messages to MyAgentName.
   ''' </summary>
   Dim MyAgentSudo As SudoConnection
   ''' <summary>
   ''' Keyed by "agent|task". The list stream creates an entry, the hash and send streams attach to
   ''' it, and the entry is removed when a task ends, a new list stream replaces it, or the target
   ''' reports its agent side closed.
   ''' </summary>
   Dim yDeltaTargets As New Dictionary(Of String, yDeltaTarget)

   Event LogEntry(ByVal entry As String)
   Event CloseMe()

   ''' <summary>
   ''' Both caches are keyed by the file name without its folder and are filled only once, by
   ''' CacheUpgrade, at construction. The plain copies serve SendUpdateV2 and the gzip copies serve
   ''' SendUpdateV3 and SendUpdateV4.
   ''' </summary>
   Dim UpgradeCache As New Dictionary(Of String, MemoryStream)
   Dim CompressedCache As New Dictionary(Of String, MemoryStream)

   ''' <summary>
   ''' Set only by HandleAgentAuthenticate after a successful authentication. ServerHandshake does
   ''' not wait on this event; it waits on each stream's own IAsyncResult.
   ''' </summary>
   Private AuthenticateDone As New ManualResetEvent(False)

   ''' <summary>
   ''' Keyed by "agent|task". The value is the split progress message with element 0 replaced by the
   ''' time it arrived; the report uses that time to show only progress under 60 seconds old, and
   ''' the scheduler skips retrying any task that still has an entry.
   ''' </summary>
   Dim ProgressCache As New Dictionary(Of String, Array)
   ''' <summary>
   ''' Maps an agent name to the ProgressCache keys it owns, so that a reconnect of that agent can
   ''' drop all of its entries together.
   ''' </summary>
   Dim ProgressCache2Agent As New Dictionary(Of String, List(Of String))

   ''' <summary>
   ''' The order matters. The certificate is loaded first, and without it the constructor returns
   ''' before the local agent handler or the listener exist. Licensing, the upgrade cache, the
   ''' frontend listener and the scheduler come next, but only for a non-store. StartStore and the
   ''' firewall setup run last for both kinds.
   ''' </summary>
   Sub New(ByVal AgentSudoIn As SudoConnection, store As Boolean)

      ' A missing value ("FALSE") selects the built-in certificate password. Any other value is
      ' first tried as encrypted text.
      Dim key_password As String = RegistryBits.Reg_ReadValue("settings", "certpass")
      If key_password = "FALSE" Then
         key_password = "<default-cert-password>"
      Else
         Try
            ' If decryption throws, key_password keeps the stored text as it is, so a password
            ' stored in plain text still works.
            Dim newpass As String = TrippleDes.DecryptTripleDES(key_password, "<tripledes-key>")
            key_password = newpass
         Catch ex As Exception
            debuglog.Send("main", "Decrypt failed on ssl password, plain text? " & ex.Message)
         End Try
      End If
      'load the cert file
      ' show when errors, show success with expiray date

      Try
         ' An expired certificate is still loaded and used; the expiry is only written to the log.
         Dim certfilePath As String = app_path & "cert.pfx"
         If File.Exists(certfilePath) Then
            certFile = New X509Certificates.X509Certificate2(certfilePath, key_password)
            If certFile.NotAfter < Now Then
               updatelog("SSL Certificate (" & certFile.Subject & ") loaded but it has expired!")
            Else
               updatelog("SSL Certificate (" & certFile.Subject & ") loaded no errors.")
            End If
         Else
            ' With no certificate the constructor stops here, so no listener is started, no local
            ' agent handler is attached and no scheduler runs.
            updatelog("Unable to start server as no certificate found")
            Exit Sub
         End If

      Catch ex As Exception
         debuglog.Send("main", "Certificate error: " & ex.Message)
         Exit Sub
      End Try
      ' The handler is attached only after the certificate loads, so messages from the local agent
      ' are handled only by a server that is able to accept agents.
      MyAgentSudo = AgentSudoIn
      AddHandler MyAgentSudo.DataRecievedB, AddressOf LocalhostToServerMessage

      Dim license_status As String = "Free Edition"

      'check the current license key
      If store = True Then
         'we're a yinstersync store not an server and therefor do not care about licensing
         ImAStore = True
      Else
         ' A missing key leaves count at its default of 2.
         Dim license_key As String = RegistryBits.Reg_ReadValue("settings", "key")
         If license_key = "FALSE" Then
            'not set can be ignorned for 2 agents
         Else

            Dim company As String = RegistryBits.Reg_ReadValue("settings", "company")
            Dim email As String = RegistryBits.Reg_ReadValue("settings", "email")
            Dim quantity As String = RegistryBits.Reg_ReadValue("settings", "quantity")

            ' If any one of the three license fields is missing, the constructor returns here,
            ' which also skips the upgrade cache, the frontend listener, the scheduler and the
            ' network listener.
            If company = "FALSE" Or email = "FALSE" Or quantity = "FALSE" Then
               'license failed to load something is wrong
               Exit Sub
            End If

            ' The key is checked against company, email and quantity joined together, so changing
            ' any one of them makes the stored key invalid. For example, with quantity "10" and a
            ' matching key, count becomes 10.
            If ValidateKey(company & email & quantity, license_key) Then
               license_status = "Licensed"
               ' A quantity that does not parse as an integer throws here and out of the
               ' constructor.
               count = Integer.Parse(quantity)
            Else
               updatelog("stored license is invalid")

               ' An invalid key removes all four license values, so the next start runs as the
               ' free edition with count still 2.
               RegistryBits.Reg_DelValue("settings", "key")
               RegistryBits.Reg_DelValue("settings", "company")
               RegistryBits.Reg_DelValue("settings", "email")
               RegistryBits.Reg_DelValue("settings", "quantity")
            End If
         End If
         'get the upgrade files from the update folder
         CacheUpgrade()

         ' Registers the channel on which the frontend sends commands; each message arrives at
         ' FrontendToServerMessage.
         Dim MyListener As TheCodeKing.Net.Messaging.IXDListener = TheCodeKing.Net.Messaging.XDListener.CreateListener(TheCodeKing.Net.Messaging.XDTransportMode.WindowsMessaging)
         MyListener.RegisterChannel("jalvovelserver")
         AddHandler MyListener.MessageReceived, AddressOf FrontendToServerMessage

         If RegistryBits.Reg_CheckSubkey("agents") Then
            debuglog.Send("main", "1")

            ' At this point no agent has connected yet and agents is empty, so the loop below
            ' reports every configured agent as offline except "localhost".
            Dim total_agents As Integer = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length
            ' When the registry holds more agents than the license allows, the constructor raises
            ' CloseMe and returns before the scheduler, the listener or the firewall are set up.
            If total_agents > Count Then
               updatelog(total_agents & " agents exceeds license, please remove agents or change license")
               RaiseEvent CloseMe()
               Exit Sub
            End If

            'cycle all the agents
            For Each key As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames
               debuglog.Send("main", "11")
               ' The test against agents can only match after agents have connected; at
               ' construction it is the "localhost" name that marks an agent online.
               If agents.ContainsKey(key) Or key = "localhost" Then
                  debuglog.Send("main", "2")
                  MessageToFrontend("online|" & key & "|1|")
               Else
                  debuglog.Send("main", "3")
                  MessageToFrontend("online|" & key & "|0|")
               End If
            Next

            debuglog.Send("main", "5")

         End If
         'starting the scheduler
         Try
            ' Assigning the WithEvents field hooks Scheduler_Tick through its Handles clause. The
            ' 500 ms interval is only used to line up with the minute boundary, as Scheduler_Tick
            ' explains.
            scheduler = New System.Timers.Timer(500)
            scheduler.Enabled = True
            debuglog.Send("main", "Scheduler enabled")
         Catch ex As Exception
            debuglog.Send("main", "Unable to start scheduler: " & ex.Message)
         End Try

      End If

      'check the network and listen if told to

      StartStore()

      Try
         ' "1" means the firewall is already configured and "-1" means firewall setup is turned
         ' off. Any other value, including a missing one, clears the rules for MyPort and adds
         ' them again, and both results are logged. This method never writes the flag.
         Dim firewall_ok As String = RegistryBits.Reg_ReadValue("settings", "firewall_ok")
         If firewall_ok <> "1" And firewall_ok <> "-1" Then
            'do the firewall configuration
            updatelog("Firewall not configured or flagged to get reconfigured")
            updatelog(FirewallBits.ClearFirwall(MyPort))
            updatelog(FirewallBits.ConfigureFirwall(MyPort))
         ElseIf firewall_ok = "-1" Then
            updatelog("Firewall configuration disabled")
         Else
            'leave alone
         End If
      Catch ex As Exception
         debuglog.Send("main", "Firewall creation exception: " & ex.Message)
      End Try

   End Sub


   ''' <summary>
   ''' Reads every file in the update folder into memory twice, once as is and once gzip-compressed,
   ''' so that the handshakes can send upgrades without touching the disk. Each file gets up to 10
   ''' attempts one second apart, which allows for files still locked while they are being copied
   ''' in.
   ''' </summary>
   Private Sub CacheUpgrade()
      'cache the upgrade files
      For Each filePath As String In Directory.GetFiles(app_path & "update")
         ' This loop variable hides the count field, so the license limit is not affected here.
         For count As Integer = 0 To 9
            Try

               'get the filestream
               Dim upgradeStream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)

               'get the length of the filelength
               Dim fileLength As Long = upgradeStream.Length

               'get the name of the file
               Dim fileName As String = upgradeStream.Name.Substring(upgradeStream.Name.LastIndexOf("\") + 1)

               ' Adding the same name twice throws ArgumentException, which the catch below treats
               ' like an open failure and then retries.
               UpgradeCache.Add(fileName, New MemoryStream)

               CompressedCache.Add(fileName, New MemoryStream)

               ' The leaveOpen argument True lets CompressionStream.Close write the gzip footer
               ' without closing the MemoryStream in CompressedCache.
               Dim CompressionStream As New GZipStream(CompressedCache(fileName), CompressionMode.Compress, True)

               upgradeStream.CopyTo(UpgradeCache(fileName))
               ' The first CopyTo leaves the file at its end, so it is rewound before the same
               ' bytes go through the compressor. Both cache streams are left at their end
               ' position, but the senders read them with ToArray, so position does not matter
               ' there.
               upgradeStream.Seek(0, SeekOrigin.Begin)
               upgradeStream.CopyTo(CompressionStream)
               'mark the end of the compression stream
               CompressionStream.Close()
               debuglog.Send("main", "cached upgrade file " & fileName & " size " & upgradeStream.Length & "/" & CompressedCache(fileName).Length)

               upgradeStream.Close()

               ' Leaves the retry loop after the first success, so each file is cached once.
               Exit For
            Catch ex As Exception
               debuglog.Send("main", "Unable to open file " & filePath & ", will retry " & ex.Message)
               ' Waits one second before the next attempt. After 10 failures the file is simply
               ' missing from both caches.
               Thread.Sleep(1000)
            End Try
         Next

      Next
   End Sub


   ''' <summary>
   ''' Recomputes the expected key from the license fields and compares it with the stored key. The
   ''' lowercased fields plus a fixed seed are hashed with MD5 and Base64-encoded, giving 24
   ''' characters that end in "==". Each "+" and then each "/" is replaced by a character taken from
   ''' the same string. The first 20 characters are split into four groups of five joined by dashes
   ''' and uppercased. The comparison is exact and case-sensitive.
   ''' </summary>
   Private Function ValidateKey(ByVal Instring As String, ByVal Inkey As String) As Boolean
      Dim MyMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider()

      'Get the MD5 of the instring
      Dim MD5string As Byte() = System.Text.Encoding.ASCII.GetBytes(LCase(Instring) & "<license-seed>")
      'compte the hash
      Dim MD5Hash As String = Convert.ToBase64String(MyMD5.ComputeHash(MD5string))

      'delete any + or / characters

      Dim tempString As String = MD5Hash

      ' All "+" characters are replaced first. Once none are left, searchChar switches to "/", and
      ' the loop ends when no "/" is left either.
      Dim searchChar As String = "+"
      ' This is the index of the character copied in as the replacement. It starts at 20, moves to
      ' 21, then wraps to 0 and counts up. So the first "+" found takes the character at index 20,
      ' the second takes the one at index 21, and the third takes the one at index 0.
      Dim replaceChar As Integer = 20
      Dim foundPos As Integer

      Do
         foundPos = tempString.IndexOf(searchChar)
         If foundPos >= 0 Then
            ' Rebuilds the string with exactly one character swapped at foundPos, so the length
            ' stays 24 and the later Substring offsets stay valid.
            tempString = tempString.Remove(foundPos) & tempString.Substring(replaceChar, 1) & tempString.Substring(foundPos + 1, tempString.Length - 1 - foundPos)
            replaceChar += 1
            If replaceChar > 21 Then replaceChar = 0
         Else
            If searchChar = "+" Then
               searchChar = "/"
            Else
               Exit Do
            End If
         End If
      Loop

      Dim newKey As String

      ' For example, if the cleaned hash begins "abcdefghijklmnopqrstuv", the key becomes
      ' "ABCDE-FGHIJ-KLMNO-PQRST". Characters from index 20 onward are not used.
      newKey = UCase(tempString.Remove(5) & "-" & tempString.Substring(5, 5) & "-" & tempString.Substring(10, 5) & "-" & tempString.Substring(15, 5))

      'compares the two hashes
      If Inkey = newKey Then
         Return True
      Else
         Return False
      End If
   End Function

   ''' <summary>
   ''' Every entry is lowercased. A store passes it to its host through LogEntry; any other instance
   ''' writes it to the log file and to the frontend through WriteLog.
   ''' </summary>
   Public Sub updatelog(ByVal data As String)
      Dim logString As String = LCase(data)
      If ImAStore Then
         debuglog.Send("main", "raising log entry")
         RaiseEvent LogEntry(logString)
      Else
         WriteLog(logString)
      End If
   End Sub
   ''' <summary>
   ''' Appends a timestamped line to log.log with up to 10 tries, writes it to the debug channel,
   ''' and echoes the undated text to the frontend as "log|data". The tries follow each other
   ''' immediately, with no delay between them.
   ''' </summary>
   Private Sub WriteLog(ByVal data As String)
      debuglog.Send("main", data)

      Dim logData As String = Now & " - " & data

      'logging to file
      Dim LogPath As String = app_path & "log.log"

      Dim error_count As Integer = 0
      ' On success error_count stays below 10. It reaches exactly 10 only when every try threw,
      ' and in that case the line goes only to the debug channel.
      While error_count < 10
         Try
            ' Write a string to a text file.
            Dim fileWriter As New StreamWriter(LogPath, True)
            fileWriter.WriteLine(logData)
            'Close the stream.
            fileWriter.Close()
            Exit While
         Catch ex As Exception
            error_count += 1
         End Try
      End While
      If error_count = 10 Then
         debuglog.Send("main", "log overflow error: " & logData)
      End If

      Try
         Dim LogFileinfo As New FileInfo(app_path & "log.log")

         ' The size is checked after the write, so log.log can grow one line past 1 MiB (1048576
         ' bytes) before it is renamed to log.old.log. Any earlier old log is deleted first, so at
         ' most two files are kept.
         If LogFileinfo.Length > 1048576 Then

            If File.Exists(app_path & "log.old.log") Then
               File.Delete(app_path & "log.old.log")
            End If
            File.Move(app_path & "log.log", app_path & "log.old.log")
         End If
      Catch ex As Exception
      End Try

      ' The frontend gets the text without the timestamp that the file line carries.
      MessageToFrontend("log|" & data)

   End Sub

   ''' <summary>
   ''' The accept callback. It hands the new client to a fresh BackgroundWorker so that the TLS and
   ''' handshake work does not hold up accepting, then arms BeginAcceptTcpClient again for the next
   ''' client. If the registry holds more agents than the license allows, it raises CloseMe and does
   ''' not re-arm, so no further connections are accepted.
   ''' </summary>
   Public Sub HandleAgent(ByVal ar As IAsyncResult)
      debuglog.Send("main", "agent request accepted")
      Dim listener As TcpListener = DirectCast(ar.AsyncState, TcpListener)
      Try
         Dim workerasync As New BackgroundWorker
         workerasync.WorkerReportsProgress = True
         AddHandler workerasync.DoWork, AddressOf ServerWorker_DoWork
         AddHandler workerasync.ProgressChanged, AddressOf ServerWorker_Progress
         AddHandler workerasync.RunWorkerCompleted, AddressOf ServerWorker_RunWorkerCompleted
         ' EndAcceptTcpClient runs inside the Try. If it throws, for example after EndStore has
         ' stopped the listener, the error is logged and the code below still tries to re-arm.
         workerasync.RunWorkerAsync(listener.EndAcceptTcpClient(ar))
      Catch ex As Exception
         debuglog.Send("main", "handle agent error: " & ex.Message)
      End Try

      ' A store never applies the license limit here; it only re-arms in the Else branch.
      If RegistryBits.Reg_CheckSubkey("agents") And Not ImAStore Then
         debuglog.Send("main", "1")

         Dim total_agents As Integer = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length
         If total_agents > Count Then
            updatelog(total_agents & " agents exceeds license, please remove agents or change license")
            RaiseEvent CloseMe()
            Exit Sub
         End If
         'start listening for the next agent connection
         Try
            ' Both branches re-arm in the same way; they differ only in whether the license check
            ' ran first.
            listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf HandleAgent), listener)
         Catch ex As Exception
            debuglog.Send("main", "error restarting serverlistner1")
         End Try
      Else
         'start listening for the next agent connection
         Try
            listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf HandleAgent), listener)
         Catch ex As Exception
            debuglog.Send("main", "error restarting serverlistner2")
         End Try
      End If
      debuglog.Send("main", "agent request completed")
   End Sub

   ''' <summary>
   ''' Runs on a worker thread. Whatever ServerHandshake returns becomes e.Result for
   ''' ServerWorker_RunWorkerCompleted, and an exception leaves e.Result as Nothing, which that
   ''' handler ignores.
   ''' </summary>
   Private Sub ServerWorker_DoWork(ByVal sender As BackgroundWorker, ByVal e As DoWorkEventArgs)
      debuglog.Send("main", "server worker started")
      Dim MySocket As TcpClient = e.Argument
      'does handshaking
      Try
         e.Result = ServerHandshake(MySocket, sender)
      Catch ex As Exception
         debuglog.Send("main", "server worker error: " & ex.Message)
      End Try
   End Sub
   ''' <summary>
   ''' Completes TLS as the server with certFile, reads a 4-byte marker and sends the stream to the
   ''' v1, v2 or v3 handshake. Only a non-Nothing result from one of them is returned; every other
   ''' path falls through to close both the TLS stream and the socket and return Nothing.
   ''' </summary>
   Public Function ServerHandshake(ByVal MySocket As TcpClient, ByVal sender As BackgroundWorker) As HandshakeResult
      Dim remoteIPString As String = MySocket.Client.RemoteEndPoint.ToString
      ' Keeps the text before the first colon of the endpoint, which drops the port for the log
      ' messages.
      remoteIPString = remoteIPString.Remove(remoteIPString.IndexOf(":"))


      ' The second argument leaves the inner NetworkStream open when the SslStream closes, which
      ' is why the socket is closed on its own at the end of this method.
      Dim MyStream As New SslStream(MySocket.GetStream, True)

      'each handshake waits on its own authentication, as several agents and task streams connect at once
      Dim authentication As IAsyncResult = Nothing
      Try
         authentication = MyStream.BeginAuthenticateAsServer(certFile, New AsyncCallback(AddressOf HandleAgentAuthenticate), MyStream)
      Catch ex As Exception
         debuglog.Send("main", "authenticate as server error from: " & remoteIPString & " > " & ex.Message)
      End Try
      ' Waits up to 180000 ms (3 minutes) for the TLS handshake. A failed Begin call, a timeout or
      ' an unauthenticated stream all skip straight to the close path.
      If authentication IsNot Nothing AndAlso authentication.AsyncWaitHandle.WaitOne(180000, False) AndAlso MyStream.IsAuthenticated Then
         Dim handshake As String = ""
         Try

            Dim Buff(8192) As Byte
            Dim MyWrapper As New NetworkWrapper(MyStream, "Handshake")
            ' Reads exactly 4 bytes first. Their value tells newer clients apart from the
            ' text-based v1 protocol.
            Dim n As Integer = MyWrapper.Read(Buff, 0, 4, False)

            ' 333 selects v3 and 0 selects v2, both of which send length-prefixed fields next. Any
            ' other value is taken to be the first four bytes of a v1 text handshake.
            Dim version_check As Integer = BitConverter.ToInt32(Buff, 0)
            If version_check = 333 Then
               debuglog.Send("main", "v3 handshake from " & remoteIPString & ":" & n & ":" & version_check)
               Dim result As HandshakeResult = ServerHandshakev3(MySocket, MyWrapper, remoteIPString, sender)
               If result IsNot Nothing Then
                  Return result
               End If
            ElseIf version_check = 0 Then
               debuglog.Send("main", "v2 handshake from " & remoteIPString & ":" & n & ":" & version_check)
               Dim result As HandshakeResult = ServerHandshakev2(MySocket, MyStream, MyWrapper, remoteIPString, sender)
               If result IsNot Nothing Then
                  Return result
               End If
            Else
               ' Buff holds 8193 bytes, so the 8188 bytes read at offset 4 end at index 8191. A
               ' single read is taken as the rest of the v1 text, and the whole buffer is decoded
               ' as UTF-8, including the four bytes already read.
               n = n + MyWrapper.Read(Buff, 4, 8188, False)
               handshake = System.Text.Encoding.UTF8.GetString(Buff, 0, n)
               debuglog.Send("main", "v1 handshake from " & remoteIPString & ": " & n & ":" & handshake)
               Dim result As HandshakeResult = ServerHandshakev1(handshake, MySocket, MyWrapper, sender)
               If result IsNot Nothing Then
                  Return result
               End If

            End If

         Catch ex As Exception
            debuglog.Send("main", "read handshake error: " & remoteIPString & " > " & ex.Message)
         End Try
      End If

      ' Every unsuccessful handshake reaches this point, whatever the cause, and the message says
      ' timeout in all cases.
      debuglog.Send("main", "handshaking with " & remoteIPString & " has failed: timeout")
      Try
         MyStream.Close()
      Catch ex As Exception
         debuglog.Send("main", "close handshake stream error: " & ex.Message)
      End Try
      Try

         ' Turning lingering off before Close means the socket does not wait to send pending data.
         MySocket.LingerState.Enabled = False
         MySocket.Close()
      Catch ex As Exception
         debuglog.Send("main", "close handshake stream error: " & ex.Message)
      End Try
      Return Nothing
   End Function
   ''' <summary>
   ''' Parses a v1 text handshake of the form "name:::type:::password:::". For example
   ''' "pc1:::ydeltalist|t1|g1:::secret:::" gives name "pc1", handshakeText "ydeltalist|t1|g1" and
   ''' password "secret". The text reply sent to the client is whatever returnMessage holds at that
   ''' moment, and a HandshakeResult is returned only when it is still "ok|".
   ''' </summary>
   Private Function ServerHandshakev1(ByVal handshake As String, ByVal MySocket As TcpClient, ByVal MyStream As NetworkWrapper, ByVal sender As BackgroundWorker) As HandshakeResult
      Dim name As String = Nothing
      Dim handshakeText As String = Nothing
      Dim password As String = Nothing
      Dim returnMessage As String = "ok|"

      If handshake.Length > 0 Then
         Try

            ' If a ":::" separator is missing, IndexOf returns -1 and Remove or Substring throws.
            ' The outer catch then sets "mal|" and the method returns Nothing.
            name = handshake.Remove(handshake.IndexOf(":::"))
            handshakeText = handshake.Substring(handshake.IndexOf(":::") + 3)
            password = handshakeText.Substring(handshakeText.IndexOf(":::") + 3)
            handshakeText = handshakeText.Remove(handshakeText.IndexOf(":::"))
            password = password.Remove(password.IndexOf(":::"))
            'Password check on incoming connection
            If RegistryBits.Reg_CheckSubkey("agents\" & name) Then
               Dim Spassword As String = Nothing
               Spassword = RegistryBits.Reg_ReadValue("agents\" & name & "\settings", "pass")
               If Spassword = password Then
                  'everything ok password correct
               Else
                  updatelog("Invalid connection attempt, bad password for: " & name)
                  returnMessage = "badpass|"
               End If
            Else
               updatelog("Invalid connection attempt, unkown agent: " & name)
               returnMessage = "unkown|"
            End If


            ' A "|" in the type marks a task stream of the form "kind|task|guid"; without one,
            ' this is the agent's main control connection. Fewer than three fields make the array
            ' reads throw, which ends as "mal|".
            If handshakeText.Contains("|") = True Then
               'agent handshaking for a new connection
               Dim mssgArray As Array = Split(handshakeText, "|")
               Dim fieldOne As String = mssgArray(0)
               Dim fieldTwo As String = mssgArray(1)
               Dim fieldThree As String = mssgArray(2)

               ' An upgrade request. After the reply, the file set for the named protocol is
               ' streamed on the same TLS connection: V3 sends the compressed cache, V2 the plain
               ' cache through a wrapper, and V1 reads the files from disk.
               If fieldOne = "ydelta" Then
                  debuglog.Send("main", "starting ydelta connection with id " & fieldThree)
                  Try
                     debuglog.Send("main", "handshake responding to agent: " & returnMessage)
                     Dim responseBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(returnMessage)
                     MyStream.Write(responseBytes, 0, responseBytes.Length)
                  Catch ex As Exception
                     debuglog.Send("main", "Return handshake error: " & ex.Message)
                  End Try
                  ' Any other second field sends no files. Because returnMessage is still "ok|" at
                  ' the end, this connection is then returned as a result with type "ydelta|...".
                  If fieldTwo = "upgradev3" Then
                     SendUpdateV3(MyStream.InternalStream)
                  ElseIf fieldTwo = "upgradev2" Then
                     SendUpdateV2(MyStream.InternalStream)
                  ElseIf fieldTwo = "upgrade" Then
                     SendUpdateV1(MyStream.InternalStream)
                  End If


               ElseIf fieldOne = "ydeltalist" Then
                  ' The guid the client presents must equal the taskid stored for that task; a
                  ' different guid is answered "oldtask|" and the stream is dropped.
                  Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")
                  If task_guid = fieldThree Then
                     'we have an existing connection, close it and wait for it to be
                     Dim actionresult As New HandshakeResult(Nothing, Nothing, name, fieldTwo, New ManualResetEvent(False))
                     ' Hands the "agent" and "task" pair to ServerWorker_Progress, which closes
                     ' and removes any existing yDeltaTarget for that key and then sets the event.
                     ' Waiting here makes sure the old target is gone before RunWorkerCompleted
                     ' adds a new one under the same key.
                     sender.ReportProgress(0, actionresult)
                     ' Blocks the worker thread with no timeout until the progress handler
                     ' signals.
                     actionresult.getReset.WaitOne()
                     actionresult.getReset.Reset()

                     'successfully closed the old connection now ok to continue
                     'respond to the agent
                     Try
                        debuglog.Send("main", "handshake responding to agent: " & returnMessage)
                        Dim responseBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(returnMessage)
                        MyStream.Write(responseBytes, 0, responseBytes.Length)

                     Catch ex As Exception
                        debuglog.Send("main", "Return handshake error: " & ex.Message)
                     End Try

                  Else
                     returnMessage = "oldtask|"
                  End If


               ElseIf fieldOne = "ydeltahash" Or fieldOne = "ydeltasend" Then
                  ' Hash and send streams only need the guid to match; they join the target that
                  ' the list stream created earlier.
                  Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")

                  If task_guid = fieldThree Then
                     'we already have a connection
                     Try
                        debuglog.Send("main", "handshake responding to agent: " & returnMessage)
                        Dim responseBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(returnMessage)
                        MyStream.Write(responseBytes, 0, responseBytes.Length)

                     Catch ex As Exception
                        debuglog.Send("main", "Return handshake error: " & ex.Message)
                     End Try

                  Else
                     returnMessage = "oldtask|"
                  End If
               End If
            ElseIf ImAStore = False Then
               'login to server
               'this is a connection from an agent and it prooves they know their key
               'start the primary agent connection and respond

               Try
                  debuglog.Send("main", "handshake responding to agent: " & returnMessage)
                  Dim responseBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(returnMessage)
                  MyStream.Write(responseBytes, 0, responseBytes.Length)

               Catch ex As Exception
                  debuglog.Send("main", "Return handshake error: " & ex.Message)
               End Try

            Else
               returnMessage = "agenttostore|"
            End If
            ' Only "ok|" produces a result. The stream stored in it is the NetworkWrapper, which
            ' is what later handling expects.
            If returnMessage = "ok|" Then
               Return New HandshakeResult(MyStream, MySocket, name, handshakeText, Nothing)
            End If

         Catch ex As Exception
            ' Any parsing exception becomes "mal|". The method still returns Nothing, and this
            ' text is not sent to the client.
            returnMessage = "mal|"
         End Try
      Else
         returnMessage = "wrong|"
      End If

      Return Nothing
   End Function
   ''' <summary>
   ''' Reads four length-prefixed UTF-8 fields from the TLS stream in this order: name, connection
   ''' type, password, version. Each length is a 4-byte Int32. The reply is a single byte: 1
   ''' accepts, 2 rejects a stale task stream, and 3 announces an upgrade that follows on the same
   ''' stream. Only accepted connections return a HandshakeResult, and it wraps MyWrapper rather
   ''' than the raw SslStream.
   ''' </summary>
   Private Function ServerHandshakev2(ByVal MySocket As TcpClient, ByVal MyStream As SslStream, ByVal MyWrapper As NetworkWrapper, ByVal remoteIPString As String, ByVal sender As BackgroundWorker) As HandshakeResult

      Dim name As String = Nothing
      Dim handshakeText As String = Nothing
      Dim password As String = Nothing
      Dim version As String = Nothing

      Dim Buff(8191) As Byte
      Dim buffLen As Integer = 0

      Try
         Dim length As Integer = 0


         ' sizeof int (4bytes) to specify length of data to be sent
         ' the data itself

         'Send  Name
         MyStream.Read(Buff, 0, 4)
         ' Lengths are decoded with BitConverter, so they follow the machine's byte order. A
         ' length above 8192 makes Read throw, and the catch at the end returns Nothing.
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length)

         ' A single Read may return fewer bytes than asked for; a short field is treated as a
         ' failed handshake rather than read again.
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch1 " & length & "/" & buffLen)
         End If
         name = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send handshakeText
         MyStream.Read(Buff, 0, 4)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch2 " & length & "/" & buffLen)
         End If
         handshakeText = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send password
         MyStream.Read(Buff, 0, 4)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch3 " & length & "/" & buffLen)
         End If
         password = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send version
         MyStream.Read(Buff, 0, 4)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch4 " & length & "/" & buffLen)
         End If
         version = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)


         ' An empty name sends no reply byte at all, so the client only sees the connection close.
         If name.Length > 0 Then
            'Password check on incoming connection
            If RegistryBits.Reg_CheckSubkey("agents\" & name) Then
               Dim Spassword As String = Nothing
               Spassword = RegistryBits.Reg_ReadValue("agents\" & name & "\settings", "pass")
               If Spassword = password Then
                  ' The client's version must match the server's exactly. Otherwise the client is
                  ' sent byte 3 and the upgrade files, and the connection is then dropped by
                  ' returning Nothing.
                  If version = Me.version Then
                     'everything ok password correct

                     If handshakeText.Contains("|") = True Then
                        'agent handshaking for a new connection
                        Dim mssgArray As Array = Split(handshakeText, "|")
                        Dim fieldOne As String = mssgArray(0)
                        Dim fieldTwo As String = mssgArray(1)
                        Dim fieldThree As String = mssgArray(2)

                        If fieldOne = "ydeltalist" Then
                           'agent handshaking for a listener connection

                           Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")
                           ' The same close-then-wait step as in the v1 handshake, so that the
                           ' replacement list stream never meets an existing target under its key.
                           If task_guid = fieldThree Then
                              'we have an existing connection, close it and wait for it to be
                              Dim actionresult As New HandshakeResult(Nothing, Nothing, name, fieldTwo, New ManualResetEvent(False))
                              sender.ReportProgress(0, actionresult)
                              actionresult.getReset.WaitOne()
                              actionresult.getReset.Reset()

                              'successfully closed the old connection now ok to continue
                              'respond to the agent
                              Try
                                 debuglog.Send("main", "handshake respond 1 to list stream")
                                 ' Byte 1 is written before the result is returned; if the write
                                 ' throws, the catch logs it and the method falls through to
                                 ' return Nothing.
                                 MyStream.WriteByte(1)
                                 Return New HandshakeResult(MyWrapper, MySocket, name, handshakeText, Nothing)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           Else
                              'respond to agent 2 stop the connection
                              Try
                                 debuglog.Send("main", "handshake respond 2 to list stream")
                                 ' Byte 2 tells the client its guid no longer matches the stored
                                 ' task id, so the stream is rejected.
                                 MyStream.WriteByte(2)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           End If

                        ElseIf fieldOne = "ydeltahash" Or fieldOne = "ydeltasend" Then
                           Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")

                           If task_guid = fieldThree Then
                              'we already have a connection
                              Try
                                 debuglog.Send("main", "handshake respond 1 to send or hash stream")
                                 MyStream.WriteByte(1)
                                 Return New HandshakeResult(MyWrapper, MySocket, name, handshakeText, Nothing)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           Else
                              'respond to agent 2 stop the connection
                              Try
                                 debuglog.Send("main", "handshake respond 2 to send or hash stream")
                                 MyStream.WriteByte(2)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           End If
                        End If

                     ElseIf ImAStore = False Then
                        'login to server
                        'this is a connection from an agent and it prooves they know their key
                        'start the primary agent connection and respond

                        Try
                           debuglog.Send("main", "handshake respond 1 to agent stream")
                           MyStream.WriteByte(1)

                           Return New HandshakeResult(MyWrapper, MySocket, name, handshakeText, Nothing)
                        Catch ex As Exception
                           debuglog.Send("main", "Return handshake error: " & ex.Message)
                        End Try

                     End If

                  Else
                     'The version is old, needs upgrading
                     updatelog(name & " v" & version & " upgrading to server v" & Me.version)

                     Try
                        ' Byte 3 announces the upgrade; SendUpdateV3 then writes the compressed
                        ' files straight to the SslStream.
                        MyStream.WriteByte(3)
                     Catch ex As Exception
                        debuglog.Send("main", "Return handshake error: " & ex.Message)
                     End Try
                     ' Runs even when writing byte 3 threw; an exception from the transfer itself
                     ' is caught by the outer catch.
                     SendUpdateV3(MyStream)


                     updatelog(name & " downloading complete, starting upgrade")

                  End If
               Else
                  updatelog("Invalid connection attempt, bad password for: " & name)
               End If
            Else
               updatelog("Invalid connection attempt, unkown agent: " & name)
            End If
         End If
      Catch ex As Exception
         debuglog.Send("main", "Connection error: " & ex.Message)
      End Try
      debuglog.Send("main", "Invalid connection attempt returning nothing")
      Return Nothing
   End Function

   ''' <summary>
   ''' Same field order, reply bytes and decision tree as ServerHandshakev2. Here every read goes
   ''' through the NetworkWrapper, a successful check is written to the log with the remote address,
   ''' and an upgrade uses SendUpdateV4 on the wrapper.
   ''' </summary>
   Private Function ServerHandshakev3(ByVal MySocket As TcpClient, ByVal MyStream As NetworkWrapper, ByVal remoteIPString As String, ByVal sender As BackgroundWorker) As HandshakeResult

      Dim name As String = Nothing
      Dim handshakeText As String = Nothing
      Dim password As String = Nothing
      Dim version As String = Nothing

      Dim Buff(8191) As Byte
      Dim buffLen As Integer = 0

      Try
         Dim length As Integer = 0


         'Update Handshake to V3
         ' sizeof int (4bytes) to specify length of data to be sent
         ' the data itself

         'Send  Name
         MyStream.Read(Buff, 0, 4, True)
         length = BitConverter.ToInt32(Buff, 0)

         ' The passed True flag is given to every wrapper read in this version; a shorter read
         ' still throws through the length check below.
         buffLen = MyStream.Read(Buff, 0, length, True)

         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch1 " & length & "/" & buffLen)
         End If
         name = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send handshakeText
         MyStream.Read(Buff, 0, 4, True)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length, True)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch2 " & length & "/" & buffLen)
         End If
         handshakeText = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send password
         MyStream.Read(Buff, 0, 4, True)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length, True)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch3 " & length & "/" & buffLen)
         End If
         password = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)

         'send version
         MyStream.Read(Buff, 0, 4, True)
         length = BitConverter.ToInt32(Buff, 0)

         buffLen = MyStream.Read(Buff, 0, length, True)
         If buffLen <> length Then
            Throw New Exception("Handshake length missmatch4 " & length & "/" & buffLen)
         End If
         version = System.Text.Encoding.UTF8.GetString(Buff, 0, buffLen)


         If name.Length > 0 Then
            'Password check on incoming connection
            If RegistryBits.Reg_CheckSubkey("agents\" & name) Then
               Dim Spassword As String = Nothing
               Spassword = RegistryBits.Reg_ReadValue("agents\" & name & "\settings", "pass")
               If Spassword = password Then
                  ' An exact version match is required before any stream is accepted; a mismatch
                  ' is answered with byte 3 and the compressed files.
                  If version = Me.version Then
                     'everything ok password correct
                     updatelog(name & " Connected from " & remoteIPString & "")
                     ' The connection success is written to the log before the stream type is
                     ' checked, so a rejected stale task stream is logged as connected as well.
                     If handshakeText.Contains("|") = True Then
                        'agent handshaking for a new connection
                        Dim mssgArray As Array = Split(handshakeText, "|")
                        Dim fieldOne As String = mssgArray(0)
                        Dim fieldTwo As String = mssgArray(1)
                        Dim fieldThree As String = mssgArray(2)

                        If fieldOne = "ydeltalist" Then
                           'agent handshaking for a listener connection

                           Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")
                           If task_guid = fieldThree Then
                              'we have an existing connection, close it and wait for it to be
                              Dim actionresult As New HandshakeResult(Nothing, Nothing, name, fieldTwo, New ManualResetEvent(False))
                              sender.ReportProgress(0, actionresult)
                              actionresult.getReset.WaitOne()
                              actionresult.getReset.Reset()

                              'successfully closed the old connection now ok to continue
                              'respond to the agent
                              Try
                                 debuglog.Send("main", "handshake respond 1 to list stream")
                                 MyStream.WriteByte(1)
                                 ' The result carries the same wrapper that the handshake fields
                                 ' were read through.
                                 Return New HandshakeResult(MyStream, MySocket, name, handshakeText, Nothing)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           Else
                              'respond to agent 2 stop the connection
                              Try
                                 debuglog.Send("main", "handshake respond 2 to list stream")
                                 MyStream.WriteByte(2)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           End If

                        ElseIf fieldOne = "ydeltahash" Or fieldOne = "ydeltasend" Then
                           Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & name & "\tasks\" & fieldTwo, "taskid")

                           If task_guid = fieldThree Then
                              'we already have a connection
                              Try
                                 debuglog.Send("main", "handshake respond 1 to send or hash stream")
                                 MyStream.WriteByte(1)
                                 Return New HandshakeResult(MyStream, MySocket, name, handshakeText, Nothing)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           Else
                              'respond to agent 2 stop the connection
                              Try
                                 debuglog.Send("main", "handshake respond 2 to send or hash stream")
                                 MyStream.WriteByte(2)
                              Catch ex As Exception
                                 debuglog.Send("main", "Return handshake error: " & ex.Message)
                              End Try
                           End If
                        End If

                     ElseIf ImAStore = False Then
                        'login to server
                        'this is a connection from an agent and it prooves they know their key
                        'start the primary agent connection and respond

                        Try
                           debuglog.Send("main", "handshake respond 1 to agent stream")
                           MyStream.WriteByte(1)

                           Return New HandshakeResult(MyStream, MySocket, name, handshakeText, Nothing)
                        Catch ex As Exception
                           debuglog.Send("main", "Return handshake error: " & ex.Message)
                        End Try

                     End If

                  Else
                     'The version is old, needs upgrading
                     updatelog(name & " v" & version & " upgrading to server v" & Me.version)

                     Try
                        MyStream.WriteByte(3)
                     Catch ex As Exception
                        debuglog.Send("main", "Return handshake error: " & ex.Message)
                     End Try
                     ' Sends the compressed cache through the wrapper; the connection is then
                     ' closed, because this branch returns Nothing.
                     SendUpdateV4(MyStream)


                     updatelog(name & " downloading complete, starting upgrade")

                  End If
               Else
                  updatelog("Invalid connection attempt from " & remoteIPString & ", bad password for: " & name)
               End If
            Else
               updatelog("Invalid connection attempt from (" & remoteIPString & "), unkown agent: " & name)
            End If
         End If
      Catch ex As Exception
         debuglog.Send("main", "Connection error: " & ex.Message)
      End Try
      debuglog.Send("main", "Invalid connection attempt returning nothing")
      Return Nothing
   End Function

   ''' <summary>
   ''' Streams every file in CompressedCache through the wrapper. For each file it writes byte 1, an
   ''' 8-byte Int64 length, a 4-byte Int32 name length, the name as UTF-16 bytes and then the data
   ''' in chunks of at most 8192 bytes. Byte 0 ends the set. An empty cache sends only the final 0.
   ''' </summary>
   Private Sub SendUpdateV4(ByVal MyStream As NetworkWrapper)
      debuglog.Send("main", "Sending files in " & app_path & "update")


      'get all the files in the folder and send them
      For Each filename As String In CompressedCache.Keys

         'tell the agent another file is coming
         MyStream.WriteByte(1)

         ' Up to 10 attempts per file, one second apart. The marker byte 1 is written once before
         ' the attempts, and each attempt starts again from the length header.
         Dim sent As Boolean = False
         For count As Integer = 0 To 9
            If sent = True Then
               Exit For
            End If
            Try

               'get the filestream
               Dim cacheStream As MemoryStream = CompressedCache(filename)

               'get the length of the filelength
               Dim fileLength As Long = cacheStream.Length


               debuglog.Send("main", "Sending file " & filename & " " & fileLength)

               'send the length of the file
               MyStream.Write(System.BitConverter.GetBytes(fileLength), 0, 8)

               'get the name of the file as a byte
               Dim filenamebytes() As Byte = System.Text.Encoding.Unicode.GetBytes(filename)

               'Get the length of that also !THIS CAN BE HACKED!
               Dim filenameLength As Integer = filenamebytes.Length

               'send the length of the filename
               MyStream.Write(System.BitConverter.GetBytes(filenameLength), 0, 4)

               'write the filename to the stream
               MyStream.Write(filenamebytes, 0, filenamebytes.Length)

               'set up the initial length for transfer
               Dim sendLength As Integer = 8192


               'if the file is smaller than the buffer lenght, set the sendLength to be the same as the filelength
               If fileLength < 8192 Then
                  sendLength = fileLength
               End If

               'reset the transfer count
               Dim totalCount As Long = 0

               ' ToArray copies the whole cached stream whatever its position, so sending never
               ' changes the cache and each client sees the same bytes.
               Dim buffer() As Byte = cacheStream.ToArray

               'send the byte array
               While totalCount < fileLength
                  ' Chunk sizes for a 20000-byte file: 8192 and 8192, then sendLength becomes 3616
                  ' because only 3616 bytes remain. After that write totalCount is 20000 and the
                  ' loop ends. A zero-length file sends no chunks.
                  MyStream.Write(buffer, totalCount, sendLength)
                  'increment the count by the send length
                  totalCount += sendLength
                  ' Once fewer than 8192 bytes remain, the next chunk shrinks to exactly the rest,
                  ' so the last write ends on the last byte.
                  If (fileLength - totalCount) < 8192 Then
                     sendLength = fileLength - totalCount
                  End If
               End While

               sent = True

            Catch ex As Exception
               debuglog.Send("main", "upgrade error, will retry " & ex.Message)
               Thread.Sleep(1000)
            End Try

         Next

      Next
      debuglog.Send("main", "Done sending")


      ' Byte 0 tells the client that no more files follow.
      MyStream.WriteByte(0)

   End Sub

   ''' <summary>
   ''' The same framing and retry rules as SendUpdateV4, written straight to a raw SslStream. It is
   ''' used by the v2 upgrade path and by a v1 "upgradev3" request.
   ''' </summary>
   Private Sub SendUpdateV3(ByVal MyStream As SslStream)
      debuglog.Send("main", "Sending files in " & app_path & "update")


      'get all the files in the folder and send them
      For Each filename As String In CompressedCache.Keys

         'tell the agent another file is coming
         MyStream.WriteByte(1)

         Dim sent As Boolean = False
         For count As Integer = 0 To 9
            If sent = True Then
               Exit For
            End If
            Try

               'get the filestream
               Dim cacheStream As MemoryStream = CompressedCache(filename)

               'get the length of the filelength
               Dim fileLength As Long = cacheStream.Length


               debuglog.Send("main", "Sending file " & filename & " " & fileLength)

               'send the length of the file
               MyStream.Write(System.BitConverter.GetBytes(fileLength), 0, 8)

               'get the name of the file as a byte
               Dim filenamebytes() As Byte = System.Text.Encoding.Unicode.GetBytes(filename)

               'Get the length of that also !THIS CAN BE HACKED!
               Dim filenameLength As Integer = filenamebytes.Length

               'send the length of the filename
               MyStream.Write(System.BitConverter.GetBytes(filenameLength), 0, 4)

               'write the filename to the stream
               MyStream.Write(filenamebytes, 0, filenamebytes.Length)

               'set up the initial length for transfer
               Dim sendLength As Integer = 8192


               'if the file is smaller than the buffer lenght, set the sendLength to be the same as the filelength
               If fileLength < 8192 Then
                  sendLength = fileLength
               End If

               'reset the transfer count
               Dim totalCount As Long = 0

               Dim buffer() As Byte = cacheStream.ToArray

               'send the byte array
               While totalCount < fileLength
                  MyStream.Write(buffer, totalCount, sendLength)
                  'increment the count by the send length
                  totalCount += sendLength
                  If (fileLength - totalCount) < 8192 Then
                     sendLength = fileLength - totalCount
                  End If
               End While

               sent = True

            Catch ex As Exception
               debuglog.Send("main", "upgrade error, will retry " & ex.Message)
               Thread.Sleep(1000)
            End Try

         Next

      Next
      debuglog.Send("main", "Done sending")


      MyStream.WriteByte(0)

   End Sub


   ''' <summary>
   ''' The same framing as SendUpdateV4, but it sends the uncompressed UpgradeCache through a
   ''' wrapper built here. It serves v1 clients that ask for "upgradev2".
   ''' </summary>
   Private Sub SendUpdateV2(ByVal MyStream As SslStream)
      debuglog.Send("main", "Sending files in " & app_path & "update")

      ' The wrapper is created once and used for every marker, header and chunk, including the
      ' final 0.
      Dim MyWrapper As NetworkWrapper = New NetworkWrapper(MyStream, "updateStream")

      'get all the files in the folder and send them
      For Each filename As String In UpgradeCache.Keys

         'tell the agent another file is coming
         MyWrapper.WriteByte(1)

         Dim sent As Boolean = False
         For count As Integer = 0 To 9
            If sent = True Then
               Exit For
            End If
            Try

               'get the filestream
               Dim cacheStream As MemoryStream = UpgradeCache(filename)

               'get the length of the filelength
               Dim fileLength As Long = cacheStream.Length

               'send the length of the file
               MyWrapper.Write(System.BitConverter.GetBytes(fileLength), 0, 8)

               'get the name of the file as a byte
               Dim filenamebytes() As Byte = System.Text.Encoding.Unicode.GetBytes(filename)

               'Get the length of that also !THIS CAN BE HACKED!
               Dim filenameLength As Integer = filenamebytes.Length

               'send the length of the filename
               MyWrapper.Write(System.BitConverter.GetBytes(filenameLength), 0, 4)

               'write the filename to the stream
               MyWrapper.Write(filenamebytes, 0, filenamebytes.Length)

               'set up the initial length for transfer
               Dim sendLength As Integer = 8192


               'if the file is smaller than the buffer lenght, set the sendLength to be the same as the filelength
               If fileLength < 8192 Then
                  sendLength = fileLength
               End If

               'reset the transfer count
               Dim totalCount As Long = 0

               Dim buffer() As Byte = cacheStream.ToArray

               'send the byte array
               While totalCount < fileLength
                  MyWrapper.Write(buffer, totalCount, sendLength)
                  'increment the count by the send length
                  totalCount += sendLength
                  If (fileLength - totalCount) < 8192 Then
                     sendLength = fileLength - totalCount
                  End If
               End While

               sent = True

            Catch ex As Exception
               debuglog.Send("main", "upgrade error, will retry " & ex.Message)
               Thread.Sleep(1000)
            End Try

         Next

      Next
      debuglog.Send("main", "Done sending")


      MyWrapper.WriteByte(0)

   End Sub

   ''' <summary>
   ''' The oldest upgrade path: on every call it reads each file in the update folder from disk
   ''' instead of using a cache, then sends it with the same marker, length, name and chunk framing
   ''' as the other senders.
   ''' </summary>
   Private Sub SendUpdateV1(ByVal MyStream As SslStream)
      debuglog.Send("main", "Sending files in " & app_path & "update")

      'get all the files in the folder and send them
      For Each filePath As String In Directory.GetFiles(app_path & "update")

         'tell the agent another file is coming
         MyStream.WriteByte(1)

         Dim sent As Boolean = False
         For count As Integer = 0 To 9
            If sent = True Then
               Exit For
            End If
            Try

               'get the filestream
               Dim upgradeStream As FileStream = File.Open(filePath, FileMode.Open, FileAccess.Read)

               'get the length of the filelength
               Dim fileLength As Long = upgradeStream.Length

               'get the name of the file
               Dim fileName As String = upgradeStream.Name.Substring(upgradeStream.Name.LastIndexOf("\") + 1)

               'create a buffer with the size of the file
               Dim buffer(fileLength - 1) As Byte

               'read from the filestream into the buffer
               upgradeStream.Read(buffer, 0, fileLength)

               'close the filestream
               upgradeStream.Close()

               'send the length of the file
               MyStream.Write(System.BitConverter.GetBytes(fileLength), 0, 8)

               'get the name of the file as a byte
               Dim filenamebytes() As Byte = System.Text.Encoding.Unicode.GetBytes(fileName)

               'Get the length of that also !THIS CAN BE HACKED!
               Dim filenameLength As Integer = filenamebytes.Length

               'send the length of the filename
               MyStream.Write(System.BitConverter.GetBytes(filenameLength), 0, 4)

               'write the filename to the stream
               MyStream.Write(filenamebytes, 0, filenamebytes.Length)

               'set up the initial length for transfer
               Dim sendLength As Integer = 8192


               'if the file is smaller than the buffer lenght, set the sendLength to be the same as the filelength
               If fileLength < 8192 Then
                  sendLength = fileLength
               End If

               'reset the transfer count
               Dim totalCount As Long = 0

               'send the byte array
               While totalCount < fileLength
                  MyStream.Write(buffer, totalCount, sendLength)
                  'increment the count by the send length
                  totalCount += sendLength
                  If (fileLength - totalCount) < 8192 Then
                     sendLength = fileLength - totalCount
                  End If
               End While

               sent = True

            Catch ex As Exception
               debuglog.Send("main", "Unable to open file " & filePath & ", will retry " & ex.Message)
               Thread.Sleep(1000)
            End Try

         Next

      Next
      debuglog.Send("main", "Done sending")


      MyStream.WriteByte(0)

   End Sub
   ''' <summary>
   ''' Runs when a handshake worker reports a replacement list stream. It closes and removes the old
   ''' yDeltaTarget under "agent|task" and then releases the waiting worker. If no target exists, it
   ''' only sets the event, so the worker never stays blocked.
   ''' </summary>
   Private Sub ServerWorker_Progress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
      Dim acResult As HandshakeResult = DirectCast(e.UserState, HandshakeResult)
      Dim name As String = acResult.getName
      Dim handshakeType As String = acResult.getHandshakeType
      Dim getReset As ManualResetEvent = acResult.getReset

      If yDeltaTargets.ContainsKey(name & "|" & handshakeType) Then
         debuglog.Send("main", name & "|" & handshakeType & " old ydelta target found closing old files")
         yDeltaTargets(name & "|" & handshakeType).close("Incoming")
         yDeltaTargets.Remove(name & "|" & handshakeType)
      End If

      ' This must run on every path, because the handshake thread waits on this event with no
      ' timeout.
      getReset.Set()
      'this is where shared resources can be cleaned up if being bashed
   End Sub

   ''' <summary>
   ''' Turns a finished handshake into a live connection. Hash and send streams attach to an
   ''' existing yDeltaTarget, a list stream creates a new target, and anything else becomes, or
   ''' reuses, an entry in agents. The worker is disposed at the end whatever the result was.
   ''' </summary>
   Private Sub ServerWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
      Dim result As HandshakeResult = DirectCast(e.Result, HandshakeResult)
      If result IsNot Nothing Then
         Dim conntype As String = result.getHandshakeType
         Dim name As String = result.getName
         debuglog.Send("main", "authenticated stream returned (" & name & ") (" & conntype & ")")
         ' The connection type is "kind|task|guid", and the target key is "agent|task", taken from
         ' the first two fields.
         If conntype.StartsWith("ydeltahash|") Then
            Dim mssgArray As Array = Split(conntype, "|")
            Dim task As String = mssgArray(1)

            ' Hash and send streams depend on the list stream having created the target first;
            ' when they arrive without one, only a log line is written.
            If yDeltaTargets.ContainsKey(name & "|" & task) Then
               'get the initial controls and save them to the ydelta target for later
               'connect the target to the sequence

               Dim MyWrapper As NetworkWrapper = result.getStream
               MyWrapper.MySource = "hashstream"
               MyWrapper.agentname = name
               MyWrapper.taskname = task

               ' The wrapper is labelled with its role, agent and task before it is handed to the
               ' target.
               yDeltaTargets(name & "|" & task).InitialiseHash(MyWrapper)

            Else
               debuglog.Send("main", "no ydelta target found to atach this hash connection to")
            End If
         ElseIf conntype.StartsWith("ydeltasend|") Then

            Dim mssgArray As Array = Split(conntype, "|")
            Dim task As String = mssgArray(1)

            If yDeltaTargets.ContainsKey(name & "|" & task) Then
               'get the initial controls and save them to the ydelta target for later
               'connect the target to the sequence

               Dim MyWrapper As NetworkWrapper = result.getStream
               MyWrapper.MySource = "sendstream"
               MyWrapper.agentname = name
               MyWrapper.taskname = task

               yDeltaTargets(name & "|" & task).InitialiseSend(MyWrapper)
            Else
               debuglog.Send("main", "no ydelta target found to atach this send connection to")
            End If

         ElseIf conntype.StartsWith("ydeltalist|") Then
            Dim mssgArray As Array = Split(conntype, "|")
            Dim taskname As String = mssgArray(1)
            Dim taskGuid As String = mssgArray(2)

            ' An existing target should already have been removed by ServerWorker_Progress during
            ' the handshake. If one is still there, the new list stream is only logged and the old
            ' target is kept.
            If yDeltaTargets.ContainsKey(name & "|" & taskname) Then
               debuglog.Send("main", "existing ydelta target found this should not happen")
            Else
               ' The target's log entries go through HandleTargetLog, and its agent-side close
               ' goes through HandleTargetClose, which removes it from yDeltaTargets again.
               yDeltaTargets.Add(name & "|" & taskname, New yDeltaTarget)
               yDeltaTargets(name & "|" & taskname).MyTaskname = taskname
               yDeltaTargets(name & "|" & taskname).MyAgentName = name
               yDeltaTargets(name & "|" & taskname).MyGuid = taskGuid

               Dim MyWrapper As NetworkWrapper = result.getStream
               MyWrapper.MySource = "liststream"
               MyWrapper.agentname = name
               MyWrapper.taskname = taskname

               AddHandler yDeltaTargets(name & "|" & taskname).updatelog, AddressOf HandleTargetLog
               AddHandler yDeltaTargets(name & "|" & taskname).endAgentSide, AddressOf HandleTargetClose

               yDeltaTargets(name & "|" & taskname).InitialiseList(MyWrapper)

            End If
         Else
            debuglog.Send("main", "agent online raised: " & name & conntype)
            ' When the same key reconnects, the existing NetworkConnection object is reused: it is
            ' closed, all progress entries for this agent are dropped, and it is restarted below
            ' with the new socket. Its handlers were attached when it was created, so they are not
            ' added twice.
            If agents.ContainsKey(name & conntype) Then
               agents(name & conntype).close()
               'clear out the progress data for every task on this agent so the FE has a black slate to work from when it reconnects
               If ProgressCache2Agent.ContainsKey(name) Then
                  For Each task As String In ProgressCache2Agent(name)
                     ProgressCache.Remove(task)
                  Next
                  ProgressCache2Agent.Remove(name)
               End If
            Else
               ' Only the main control connection, whose type is empty, gets the message handler;
               ' other types only report disconnects.
               Dim MyConnection As New NetworkConnection(name, conntype)
               If conntype = "" Then
                  AddHandler MyConnection.DataRecieved, AddressOf AgentToServerMessage
               End If

               AddHandler MyConnection.disconnected, AddressOf HandleAgentOffline
               agents.Add(name & conntype, MyConnection)
            End If

            ' Only the main control connection is reported to the frontend as online.
            If conntype = "" Then
               MessageToFrontend("online|" & name & "|1|")
            End If
            agents(name & conntype).IamAgent = False
            ' Runs for both new and reused connections, with the socket and the stream the
            ' handshake produced.
            agents(name & conntype).start(result.getSocket, result.getStream)

         End If
      Else
         'the result is nothing, someone has prooven or forced themselves to be an agent just ignore them
         debuglog.Send("main", "blank handshake result, ignoring")
      End If

      debuglog.Send("main", "server worker closing")
      Dim sendingWorker As BackgroundWorker = DirectCast(sender, BackgroundWorker)
      ' Each accepted client has its own worker, so disposing it here affects no other connection.
      sendingWorker.Dispose()
   End Sub

   ''' <summary>
   ''' Handles a dropped connection. A main connection is reported offline unless the object already
   ''' shows online again, which can happen when a reconnect has restarted it. A task connection
   ''' only removes its "agent|type" progress entries, which stops the progress display in the
   ''' frontend.
   ''' </summary>
   Private Sub HandleAgentOffline(ByVal sender As NetworkConnection)
      Dim netName As String = sender.name
      Dim netType As String = sender.MyType
      debuglog.Send("main", "agent offline raised: " & netName & "/" & netType)
      If netType = "" Then
         If agents.ContainsKey(netName) Then
            'might nto exist if the connection coudl not be made anyway
            If agents.Item(netName).online = False Then
               MessageToFrontend("online|" & netName & "|0|")
            End If
         Else
            'handler should exist but you never know
            MessageToFrontend("online|" & netName & "|0|")
         End If

      Else
         'a task connection has has closed and passed here
         'end the progress alert in the frontend
         debuglog.Send("main", "Task connection for " & netType & " on " & netName)
         If ProgressCache.ContainsKey(netName & "|" & netType) Then
            ProgressCache.Remove(netName & "|" & netType)
         End If

         If ProgressCache2Agent.ContainsKey(netName) Then
            If ProgressCache2Agent(netName).Contains(netName & "|" & netType) Then
               ProgressCache2Agent(netName).Remove(netName & "|" & netType)
            End If
         End If

      End If

   End Sub
   ''' <summary>
   ''' The callback passed to BeginAuthenticateAsServer. It only writes the negotiated cipher and
   ''' hash to the log and sets AuthenticateDone; ServerHandshake decides on its own by waiting on
   ''' the IAsyncResult.
   ''' </summary>
   Private Sub HandleAgentAuthenticate(ByVal ar As IAsyncResult)
      debuglog.Send("main", "Authentication complete raised")

      Try
         Dim mySslStream As SslStream = DirectCast(ar.AsyncState, SslStream)
         If mySslStream.IsAuthenticated Then

            mySslStream.EndAuthenticateAsClient(ar)

            debuglog.Send("main", "Authentication successfull, ciper: " & mySslStream.CipherAlgorithm.ToString & "/" & mySslStream.CipherStrength & " hash: " & mySslStream.HashAlgorithm.ToString & "/" & mySslStream.HashStrength)
            AuthenticateDone.Set()
         Else
            debuglog.Send("main", "Authentication failed")
         End If
      Catch ex As Exception
         debuglog.Send("main", "agent to server connect error: " & ex.Message)
      End Try

   End Sub
   ''' <summary>
   ''' Tells an agent whether it should also accept storage connections. A remote setting of "1", or
   ''' the name "localhost", enables it on the agent's own port, or on 443 when no port is stored.
   ''' </summary>
   Private Sub EnableStorage(ByVal agentname As String)

      Dim enable As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\settings", "remote")
      If enable = "1" Or agentname = "localhost" Then
         Dim storeport As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\settings", "port")
         If storeport = "FALSE" Then
            storeport = 443
         End If

         ServerMessagetoAgent("remote|1|" & storeport & "|", agentname)
      Else
         ServerMessagetoAgent("remote|0|", agentname)
      End If
   End Sub
   ''' <summary>
   ''' Binds the listener on all interfaces to the stored port and arms the first accept; later
   ''' accepts are re-armed by HandleAgent. A stored port that does not parse keeps the previous
   ''' MyPort value.
   ''' </summary>
   Public Sub StartStore()
      Dim portString As String = RegistryBits.Reg_ReadValue("settings", "port")
      If portString <> "FALSE" Then
         Try
            MyPort = Integer.Parse(portString)
         Catch ex As Exception
            debuglog.Send("main", "Stored serverport value is invalid using 443 instead")
         End Try
      End If
      Try
         'create the server listener
         ServerListener = New TcpListener(IPAddress.Any, MyPort)

         ' A bind failure, such as a port already in use, is caught and logged, and no accept is
         ' then pending.
         ServerListener.Start()

         'start listening for the next agent connection
         ServerListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf HandleAgent), ServerListener)

         updatelog("Accepting connections on " & MyPort)
      Catch ex As Exception
         updatelog("Unable to bind to port " & MyPort & " remote agents will not be able to connect")
      End Try
   End Sub

   ''' <summary>
   ''' Stopping the listener makes any pending accept complete with an error inside HandleAgent.
   ''' </summary>
   Public Sub EndStore()
      Try
         ServerListener.Stop()
      Catch ex As Exception
         debuglog.Send("main", "end listner error: " & ex.Message)
      End Try
   End Sub
   ''' <summary>
   ''' Sends on the channel the frontend listens to; nothing here checks whether any frontend is
   ''' listening.
   ''' </summary>
   Private Sub MessageToFrontend(ByVal Message As String)

      'Messages to the form from the agent
      broadcast.SendToChannel("jalvovelfrontend", Message)
   End Sub

   ''' <summary>
   ''' Handles frontend commands. A command is text up to the first "|", followed by positional
   ''' fields. A message with no "|" is ignored, and an unknown command falls into the empty Case
   ''' Else.
   ''' </summary>
   Private Sub FrontendToServerMessage(ByVal sender As Object, ByVal e As TheCodeKing.Net.Messaging.XDMessageEventArgs)
      Dim Message As String = e.DataGram.Message
      'Messages to the server from the form
      If Message.Contains("|") Then
         debuglog.Send("main", "F>S: " & Message.Remove(Message.IndexOf("|")))

         ' Field positions are fixed per command, and a message with too few fields throws when
         ' the array is indexed.
         Dim mssgArray As Array = Message.Split("|")
         Select Case mssgArray(0)
            Case "CloseMe"
               RaiseEvent CloseMe()
            Case "SendReportNow"
               ' The fields are passed in this order: to-address (1), SMTP server (2),
               ' from-address (5), port (3), subject (4). Frontend values are used even when
               ' empty; the registry is read only for a parameter that is Nothing.
               Reporting_send_report(mssgArray(1), mssgArray(2), mssgArray(5), mssgArray(3), mssgArray(4))
            Case "RunAgentTask"
               Dim agentname As String = mssgArray(1)
               Dim taskname As String = mssgArray(2)
               ' Clearing forced lets a manual start take part in the inconsistent-retry logic
               ' again, after StopAgentTask had switched it off.
               RegistryBits.Reg_DelValue("agents\" & agentname & "\tasks\" & taskname, "forced")
               CheckTaskRunningAlready(agentname, taskname, "manual start")
            Case "StopAgentTask"
               'get the agent and the taskname
               StopAgentTask(mssgArray(1), mssgArray(2))
            Case "ClearReports"
               If RegistryBits.Reg_CheckSubkey("reports") Then
                  RegistryBits.Reg_DelSubkey("reports")
               End If
            Case "dir" ' an agents requesting a dir list in the drive tree
               Dim agentname As String = mssgArray(1)
               Dim location As String = mssgArray(2)
               Dim network As String = mssgArray(3)

               ' An empty network field means a local or mapped drive. Otherwise the stored
               ' credentials for that network name are sent along, and any missing value is sent
               ' as an empty field.
               If network = "" Then
                  'regular local or mounted drive
                  ServerMessagetoAgent("dir|" & location & "|", agentname)
               Else
                  Dim username As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\network\" & network, "username")
                  If username = "FALSE" Then
                     username = ""
                  End If
                  Dim password As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\network\" & network, "password")
                  If password = "FALSE" Then
                     password = ""
                  End If
                  Dim domain As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\network\" & network, "domain")
                  If domain = "FALSE" Then
                     domain = ""
                  End If
                  'network mounted path
                  ServerMessagetoAgent("dir|" & location & "|" & username & "|" & password & "|" & domain & "|", agentname)
               End If

            Case "perms"
               Dim agentname As String = mssgArray(1)
               Dim location As String = mssgArray(2)
               Dim username As String = mssgArray(3)
               Dim password As String = mssgArray(4)
               ServerMessagetoAgent("perms|" & location & "|" & username & "|" & password, agentname)
            Case "remote"
               Dim agentname As String = mssgArray(1)
               Dim mode As String = mssgArray(2)
               If mode = "1" Then
                  Dim storeport As String = mssgArray(3)
                  ServerMessagetoAgent("remote|1|" & storeport & "|", agentname)
               ElseIf mode = "0" Then
                  ServerMessagetoAgent("remote|0|", agentname)
               ElseIf mode = "add" Then
                  Dim newstorename As String = mssgArray(3)
                  Dim newstorepass As String = mssgArray(4)
                  ' Adding a store to an agent also sends the password stored for the new store's
                  ' own agent entry, as the fifth field.
                  Dim pass As String = RegistryBits.Reg_ReadValue("agents\" & newstorename & "\settings", "pass")
                  ServerMessagetoAgent("remote|" & mode & "|" & newstorename & "|" & newstorepass & "|" & pass & "|", agentname)
               ElseIf mode = "del" Then
                  Dim newstorename As String = mssgArray(3)
                  Dim newstorepass As String = mssgArray(4)
                  ServerMessagetoAgent("remote|" & mode & "|" & newstorename & "|" & newstorepass & "|", agentname)
               End If
            Case "newport"
               ' The order matters. The listener is stopped and the old port's firewall rules are
               ' cleared while MyPort still holds the old port; the new port is saved before
               ' StartStore reads it back and rebinds.
               EndStore()
               FirewallBits.ClearFirwall(MyPort)
               RegistryBits.Reg_WriteValue("settings", "port", mssgArray(1))
               FirewallBits.ConfigureFirwall(mssgArray(1))
               StartStore()
            ' A frontend that connects later gets the online state of every configured agent.
            ' Localhost is always reported online, and other agents only if they have a connection
            ' that shows online.
            Case "ready"
               debuglog.Send("main", "frontend has requested config")
               If RegistryBits.Reg_CheckSubkey("agents") Then
                  For Each agentname As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames
                     If agentname = "localhost" Then
                        'ignore localhost, there are seperate routines for it
                        MessageToFrontend("online|" & agentname & "|1|")
                     Else
                        If agents.ContainsKey(agentname) Then
                           If agents(agentname).online Then
                              MessageToFrontend("online|" & agentname & "|1|")
                           Else
                              MessageToFrontend("online|" & agentname & "|0|")
                           End If
                        Else
                           MessageToFrontend("online|" & agentname & "|0|")
                        End If
                     End If
                  Next

               End If
            Case "log"
               updatelog(mssgArray(2))
            Case Else
         End Select
      End If
   End Sub
   ''' <summary>
   ''' Messages from the local agent go through the same handler as network agents, under
   ''' MyAgentName and with no connection object.
   ''' </summary>
   Private Sub LocalhostToServerMessage(ByVal message As String)
      AgentToServerMessage(message, MyAgentName, Nothing)
   End Sub
   ''' <summary>
   ''' Handles messages from agents, split on "|" with the command first. Any exception, including a
   ''' message with too few fields, is caught and only logged, so one bad message does not affect
   ''' the connection.
   ''' </summary>
   Private Sub AgentToServerMessage(ByVal AgentMessage As String, ByVal agentname As String, ByVal sender As NetworkConnection)
      Try

         If AgentMessage.Contains("|") Then
            Dim mssgArray As Array = Split(AgentMessage, "|")
            Dim Command As String = mssgArray(0)
            debuglog.Send("main", "A(" & agentname & ")>Server: " & AgentMessage)
            Select Case Command
               Case "taskrunning"
                  Dim taskagent As String = mssgArray(1)
                  Dim taskname As String = mssgArray(2)
                  Dim task_guid As String = mssgArray(3)
                  'the type the agent sent as the identifier of the run of this task
                  Dim runtype As String = mssgArray(4)

                  ' The agent's reply to CheckTaskRunningAlready. A guid of "FALSE" means the task
                  ' is not running, so the start chain continues with CheckStoreOK. Any other guid
                  ' means it is already running and nothing is done.
                  If task_guid = "FALSE" Then
                     'no guid yet so the task has not been started
                     CheckStoreOK(taskagent, taskname, runtype)
                  End If

               Case "ping"
                  ServerMessagetoAgent("pong|", agentname)
               Case "log"
                  WriteLog(mssgArray(1))
               Case "dir" 'received directory structure for the agent
                  HandleAgentToFrontend(AgentMessage)
               Case "drives"
                  debuglog.Send("main", "1")
                  Dim olddrives As New List(Of String)
                  If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\drives") Then
                     For Each drive As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\drives").GetValueNames
                        olddrives.Add(drive)
                     Next
                  End If
                  debuglog.Send("main", "2")
                  ' The message has the form "drives|C:?free?percent|...". Each non-empty field is
                  ' stored under the drive name as "free|percent"; for example "C:?12 GB?40"
                  ' stores "12 GB|40" under "C:". The empty element after a trailing "|" is
                  ' skipped.
                  For count As Integer = 1 To mssgArray.Length - 1
                     debuglog.Send("main", "22 " & count)
                     Dim driveinfo As String = mssgArray(count)
                     If driveinfo.Length > 0 Then
                        Dim newdrive As Array = Split(driveinfo, "?")

                        RegistryBits.Reg_WriteValue("agents\" & agentname & "\drives", newdrive(0), newdrive(1) & "|" & newdrive(2))
                        If olddrives.Contains(newdrive(0)) Then
                           olddrives.Remove(newdrive(0))
                        End If
                     End If
                  Next
                  debuglog.Send("main", "3")
                  ' Drives stored earlier but missing from this message are deleted, so the
                  ' registry mirrors the agent's last report.
                  For Each drive As String In olddrives
                     RegistryBits.Reg_DelValue("agents\" & agentname & "\drives", drive)
                  Next

               Case "progress"
                  ' A progress message carries the task guid in field 9. If it differs from the
                  ' stored taskid, the run is stale and the agent is told to close it instead of
                  ' showing its progress.
                  Dim taskid As String = mssgArray(9)
                  Dim taskname As String = mssgArray(1)
                  Dim ydelta_task_guid As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "taskid")
                  If taskid <> ydelta_task_guid Then
                     ServerMessagetoAgent("close|" & taskname & "|" & taskid & "|", agentname)
                  Else
                     'only send progress messages to the frontend
                     HandleAgentToFrontend(AgentMessage)

                     ' The message has already been forwarded unchanged to the frontend, so
                     ' replacing field 0 with the arrival time only affects the cached copy, which
                     ' later age checks read.
                     mssgArray(0) = Now
                     'update the progress cache
                     If ProgressCache.ContainsKey(agentname & "|" & taskname) Then
                        'update the value
                        ProgressCache(agentname & "|" & taskname) = mssgArray

                     Else
                        'set the new value
                        ProgressCache.Add(agentname & "|" & taskname, mssgArray)
                        ' The reverse index is only filled when a new key is added, which keeps
                        ' each "agent|task" key in the list once.
                        If Not ProgressCache2Agent.ContainsKey(agentname) Then ProgressCache2Agent.Add(agentname, New List(Of String))
                        ProgressCache2Agent(agentname).Add(agentname & "|" & taskname)
                     End If
                  End If

               Case "stats"
                  Dim statsAgent As String = mssgArray(2)
                  Dim taskname As String = mssgArray(1)
                  ' The numeric fields are parsed strictly; a bad number throws to the outer catch
                  ' before anything is written.
                  Dim totalBytes As Long = Long.Parse(mssgArray(3))
                  Dim NetworkUsed As Long = Long.Parse(mssgArray(4))
                  Dim NetworkSaved As Long = Long.Parse(mssgArray(5))
                  Dim bytesChecked As Long = Long.Parse(mssgArray(6))
                  Dim filecount As Integer = Integer.Parse(mssgArray(7))
                  Dim runSeconds As String = mssgArray(8)

                  RegistryBits.Reg_WriteValue("agents\" & statsAgent & "\tasks\" & taskname, "totalbytes", totalBytes)
                  RegistryBits.Reg_WriteValue("agents\" & statsAgent & "\tasks\" & taskname, "networkused", NetworkUsed)
                  RegistryBits.Reg_WriteValue("agents\" & statsAgent & "\tasks\" & taskname, "networkSaved", NetworkSaved)
                  RegistryBits.Reg_WriteValue("agents\" & statsAgent & "\tasks\" & taskname, "byteschecked", bytesChecked)
                  RegistryBits.Reg_WriteValue("agents\" & statsAgent & "\tasks\" & taskname, "filecount", filecount)

                  updatelog(taskname & " on " & statsAgent & ": completed in " & runSeconds & " replicating " & filecount & " files totaling " & ycommon.SetBytes(totalBytes) & " using " & ycommon.SetBytes(NetworkUsed))

                  'only send stats updates to the frontend
                  HandleAgentToFrontend(AgentMessage)


               Case "ready" 'A agent reporting in ready to start the agent
                  Dim agent_version As String = mssgArray(3)
                  ' A version mismatch asks the agent to upgrade and shows it offline in the
                  ' frontend; storage and task checks wait for a matching version.
                  If version = agent_version Then
                     'agent and server version numbers match 
                     EnableStorage(agentname)
                     ' Field 1 carries the agent's running tasks as "task:guid?task:guid", which
                     ' CheckTasks compares with the stored task ids.
                     CheckTasks(agentname, mssgArray(1))
                  Else
                     'agent and server version number don't match so ask the agent to upgrade
                     ServerMessagetoAgent("upgrade|" & version & "|", agentname)
                     MessageToFrontend("online|" & agentname & "|0|")
                  End If
               Case "guid"
                  Dim guidAgent As String = mssgArray(1)
                  Dim taskname As String = mssgArray(2)
                  Dim MyGuid As String = mssgArray(3)
                  ' Received by a store. The task guid sent by CheckStoreOK is recorded so that
                  ' the store's handshake accepts the task's streams.
                  RegistryBits.Reg_WriteValue("agents\" & guidAgent & "\tasks\" & taskname, "taskid", MyGuid)
                  ycommon.UpdateEventLog("Task " & taskname & " on " & guidAgent & " starting", 10)
               Case "storeclose"
                  Dim closeAgent As String = mssgArray(1)
                  Dim taskname As String = mssgArray(2)
                  Dim myGuid As String = mssgArray(3)
                  HandleTargetClose(closeAgent, taskname, myGuid)
               Case "task"
                  Dim incomingAgent As String = mssgArray(1)
                  Dim incomingTask As String = mssgArray(2)
                  Dim incomingaction As String = mssgArray(3)
                  Dim incomingGUID As String = mssgArray(4)


                  ' "ok" only records the transfer start time. Any other action ends the run: its
                  ' ydelta target is closed, and on the main server RecordResults is called, with
                  ' the fifth field passed as the reason.
                  If incomingaction = "ok" Then
                     'start time is when the store makes a note that the agent has confirmed that it's proceeding with the ydelta handshake
                     RegistryBits.Reg_WriteValue("agents\" & incomingAgent & "\tasks\" & incomingTask, "transferstart", ycommon.Date2String(Now))
                  Else
                     If ImAStore = False Then
                        ' agent side handling of task logs when task closes
                        Dim store As String = RegistryBits.Reg_ReadValue("agents\" & incomingAgent & "\tasks\" & incomingTask, "store")
                        ' When the store is this server, the target is closed here; otherwise the
                        ' remote store is told to close its own target.
                        If store = "localhost" Then
                           debuglog.Send("main", "Close the ydelta connection as localhost")
                           If yDeltaTargets.ContainsKey(incomingAgent & "|" & incomingTask) Then
                              RemoveHandler yDeltaTargets(incomingAgent & "|" & incomingTask).updatelog, AddressOf HandleTargetLog
                              RemoveHandler yDeltaTargets(incomingAgent & "|" & incomingTask).endAgentSide, AddressOf HandleTargetClose
                              yDeltaTargets(incomingAgent & "|" & incomingTask).close("Task end")
                              yDeltaTargets.Remove(incomingAgent & "|" & incomingTask)
                           End If
                        Else
                           debuglog.Send("main", "Tell the store to close their connections")
                           ' The "complete" action field tells the store to end its side of the
                           ' task.
                           ServerMessagetoAgent("task|" & incomingAgent & "|" & incomingTask & "|complete|", store)
                        End If

                        'store logging of task logs when task closes
                        RecordResults(incomingAgent, incomingTask, incomingaction, incomingGUID, ycommon.Date2String(Now))


                     Else
                        'store side handling of task logs when task closes
                        debuglog.Send("main", "Close the ydelta connection as a store")
                        ycommon.UpdateEventLog("Task " & incomingTask & " on " & incomingAgent & " stopping", 11)
                        If yDeltaTargets.ContainsKey(incomingAgent & "|" & incomingTask) Then
                           RemoveHandler yDeltaTargets(incomingAgent & "|" & incomingTask).updatelog, AddressOf HandleTargetLog
                           RemoveHandler yDeltaTargets(incomingAgent & "|" & incomingTask).endAgentSide, AddressOf HandleTargetClose
                           yDeltaTargets(incomingAgent & "|" & incomingTask).close("Task end")
                           yDeltaTargets.Remove(incomingAgent & "|" & incomingTask)
                        Else
                           debuglog.Send("main", "no ydelta connection found " & incomingAgent & "|" & incomingTask)
                        End If
                     End If
                  End If
                  ' A store handles the task message but does not show it in a frontend.
                  If ImAStore = False Then
                     HandleAgentToFrontend(AgentMessage)
                  End If


               Case Else
            End Select
         End If
      Catch ex As Exception
         debuglog.Send("main", "a to s error: " & ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Sends to the local agent through the sudo connection, or to a network connection keyed by
   ''' agent name plus the optional type. A name with no connection is only logged, so the message
   ''' is dropped.
   ''' </summary>
   Public Sub ServerMessagetoAgent(ByVal message As String, ByVal agentname As String, Optional ByVal taskname As String = "")
      If agentname = MyAgentName Then
         MyAgentSudo.SendMessageB(message)
      ElseIf agents.ContainsKey(agentname & taskname) Then
         Dim agent As NetworkConnection = agents(agentname & taskname)
         debuglog.Send("main", "Agent '" & agentname & "' (type:" & taskname & ") on socket " & agent.name & " getting: " & Split(message, "|")(0))
         agent.SendMessage(message)
      Else
         debuglog.Send("main", "No agent found called '" & agentname & "' to receive the following message: " & Split(message, "|")(0))
      End If
   End Sub
   Public Sub HandleAgentToFrontend(ByVal message As String)
      debuglog.Send("main", "A>F " & message)
      MessageToFrontend(message)
   End Sub
   Private Sub HandleTargetLog(ByVal entry As String)

      updatelog(entry)
   End Sub
   ''' <summary>
   ''' Runs when a yDeltaTarget's agent side ends, and also for a "storeclose" message. The stored
   ''' taskid is deleted only when the guid matches, so a stale close cannot clear the id of a newer
   ''' run.
   ''' </summary>
   Private Sub HandleTargetClose(ByVal IncomingAgent As String, ByVal IncomingTask As String, ByVal IncomingGUID As String)
      'get the guid of the task

      Dim task_guid As String = RegistryBits.Reg_ReadValue("agents\" & IncomingAgent & "\tasks\" & IncomingTask, "taskid")
      If IncomingGUID = task_guid Then
         'ok to delete the guid
         RegistryBits.Reg_DelValue("agents\" & IncomingAgent & "\tasks\" & IncomingTask, "taskid")
      Else
         debuglog.Send("main", "task guid delete missmatch")
      End If

      ' A store passes the close to its local host process; the main server tells the agent to
      ' close its end of that run.
      If ImAStore Then
         ' update the frontend that the store is closing the connection
         MyAgentSudo.SendMessageB("storeclose|" & IncomingAgent & "|" & IncomingTask & "|" & IncomingGUID & "|")
      Else
         ' tell the agent to close it's end of the connection
         ServerMessagetoAgent("close|" & IncomingTask & "|" & IncomingGUID & "|", IncomingAgent)

      End If

      ' The handlers are removed along with the entry, so a target that outlives its removal can
      ' no longer call back in.
      If yDeltaTargets.ContainsKey(IncomingAgent & "|" & IncomingTask) Then
         RemoveHandler yDeltaTargets(IncomingAgent & "|" & IncomingTask).updatelog, AddressOf HandleTargetLog
         RemoveHandler yDeltaTargets(IncomingAgent & "|" & IncomingTask).endAgentSide, AddressOf HandleTargetClose
         yDeltaTargets.Remove(IncomingAgent & "|" & IncomingTask)
      End If

   End Sub


   ''' <summary>
   ''' Created only when the server is not a store; its Elapsed event drives Scheduler_Tick through
   ''' the Handles clause.
   ''' </summary>
   Friend WithEvents scheduler As System.Timers.Timer

   ''' <summary>
   ''' Runs once a minute after the start-up alignment. Minute 0 runs the hourly schedules, odd
   ''' minutes retry unfinished or missed tasks, and minute 10 sends the report on enabled days and
   ''' hours. These branches are exclusive, so a minute does at most one of them.
   ''' </summary>
   Private Sub Scheduler_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles scheduler.Elapsed
      ' While the interval is still 500 ms, ticks only look for the clock's second reaching 0. The
      ' first such tick switches to 60000 ms and calls itself once, which now takes the Else
      ' branch. Later ticks then fall close to the start of each minute.
      If scheduler.Interval = 500 Then
         If Now.Second = 0 Then
            scheduler.Interval = 60000
            Scheduler_Tick(Nothing, Nothing)
         End If
      Else
         ' Each schedule subkey is checked once per hour against the current day and hour.
         If Now.Minute = 0 Then
            'new hour look for scheduled hours config
            If RegistryBits.Reg_CheckSubkey("schedules") Then
               For Each schedule As String In RegistryBits.Reg_GetSubkey("schedules").GetSubKeyNames
                  CheckSchedule(schedule)
               Next
            End If
         ElseIf Now.Minute Mod 2 Then
            ' Mod 2 is nonzero on odd minutes, so this retry pass runs every two minutes. It only
            ' covers agents that are reachable: the local agent, or a connection that shows
            ' online.
            If RegistryBits.Reg_CheckSubkey("agents") Then
               For Each agentname As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames
                  'the local agent is on the sudo connection, never in agents, and always online
                  If agents.ContainsKey(agentname) Or agentname = MyAgentName Then
                     If agentname = MyAgentName OrElse agents(agentname).online Then
                        If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\tasks") Then
                           For Each taskname As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\tasks").GetSubKeyNames
                              'check if the task is already running or if there is a progress value for the task
                              If ProgressCache.ContainsKey(agentname & "|" & taskname) = False Then
                                 ' A task with a recent progress entry is taken to be running and
                                 ' is skipped. Otherwise an unfinished run (inconsistent "TRUE"),
                                 ' unless stopped by the user, is retried while retry is "1" or
                                 ' unset; failing that, a pending schedule flag starts it as a
                                 ' missed schedule.
                                 Dim inconsistent As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "inconsistent")
                                 Dim forced As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "forced")
                                 Dim scheduled As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "scheduled")
                                 If inconsistent = "TRUE" And forced = "FALSE" Then
                                    Dim retry As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "retry")
                                    If retry = "FALSE" Then
                                       retry = "1"
                                    End If
                                    If retry = "1" Then
                                       CheckTaskRunningAlready(agentname, taskname, "inconsistent")
                                    End If

                                 ElseIf scheduled = "1" Then
                                    CheckTaskRunningAlready(agentname, taskname, "missed schedule")
                                 End If

                              End If
                           Next
                        End If
                     End If
                  End If
               Next

            End If
         ElseIf Now.Minute = 10 Then
            ' Reports need both the days and the times subkeys. The current weekday and hour must
            ' each have a stored value, for example "time14" between 14:00 and 14:59.
            If RegistryBits.Reg_CheckSubkey("reports\settings\days") And RegistryBits.Reg_CheckSubkey("reports\settings\times") Then
               If RegistryBits.Reg_ReadValue("reports\settings\days", "day" & Now.DayOfWeek) <> "FALSE" Then
                  If RegistryBits.Reg_ReadValue("reports\settings\times", "time" & Now.Hour) <> "FALSE" Then
                     Reporting_send_report()
                  End If
               End If
            End If
         End If
      End If
   End Sub
   ''' <summary>
   ''' Starts the tasks of one schedule when its day and hour are enabled, for example "day3" and
   ''' "time14" on a Wednesday at 14:xx. The schedule's task list holds value names of the form
   ''' "agent::task".
   ''' </summary>
   Private Sub CheckSchedule(ByVal schedule As String)
      Dim DayOfWeek As Integer = Now.DayOfWeek
      Dim Hour As Integer = Now.Hour
      If RegistryBits.Reg_ReadValue("schedules\" & schedule & "\days", "day" & DayOfWeek) <> "FALSE" Then 'This is a day when this schedule sould run
         'if so check the times
         If RegistryBits.Reg_ReadValue("schedules\" & schedule & "\times", "time" & Hour) <> "FALSE" Then 'This is a time that this schedule is expected to run

            updatelog("Schedule '" & schedule & "' running tasks")
            If RegistryBits.Reg_CheckSubkey("schedules\" & schedule & "\tasks") Then


               For Each key As String In RegistryBits.Reg_GetSubkey("schedules\" & schedule & "\tasks").GetValueNames
                  ' For example "pc1::backup" splits into agent "pc1" and task "backup". A name
                  ' without "::" makes IndexOf return -1, and Remove throws.
                  Dim agentname As String = key.Remove(key.IndexOf("::"))
                  Dim taskname As String = key.Substring(key.IndexOf("::") + 2)
                  If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\tasks\" & taskname) Then
                     RegistryBits.Reg_DelValue("agents\" & agentname & "\tasks\" & taskname, "forced")

                     ' Setting scheduled to 1 before asking the agent means that if the start does
                     ' not happen now, the odd-minute pass retries it as a missed schedule.
                     ' StartClientTask clears the flag once the command is sent.
                     RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "scheduled", 1)
                     CheckTaskRunningAlready(agentname, taskname, "scheduled")
                  End If
               Next
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Each argument left as Nothing is filled from the report settings; if any of those is missing,
   ''' the send is abandoned with a log entry. The result text of SendMail is not used.
   ''' </summary>
   Private Sub Reporting_send_report(Optional ByVal regemailaddress As String = Nothing, Optional ByVal smtpaddress As String = Nothing, Optional ByVal regemailfrom As String = Nothing, Optional ByVal smtpport As String = Nothing, Optional ByVal subject As String = Nothing)

      If regemailaddress Is Nothing Then
         'get from dictionary location (per agent)
         regemailaddress = RegistryBits.Reg_ReadValue("reports\settings", "email_address")
         If regemailaddress = "FALSE" Then
            updatelog("Unable to send report: Email address not set")
            Exit Sub
         End If
      End If
      If smtpaddress Is Nothing Then
         'get from dictionary location (per agent)
         smtpaddress = RegistryBits.Reg_ReadValue("reports\settings", "smtp_server")
         If smtpaddress = "FALSE" Then
            updatelog("Unable to send report: Email server not set")
            Exit Sub
         End If
      End If
      If regemailfrom Is Nothing Then
         'get from dictionary location (per agent)
         regemailfrom = RegistryBits.Reg_ReadValue("reports\settings", "email_from")
         If regemailfrom = "FALSE" Then
            updatelog("Unable to send report: Email from address not set")
            Exit Sub
         End If
      End If
      If smtpport Is Nothing Then
         'get from dictionary location (per agent)
         smtpport = RegistryBits.Reg_ReadValue("reports\settings", "smtp_port")
         If smtpport = "FALSE" Then
            updatelog("Unable to send report: Email server port not set")
            Exit Sub
         End If
      End If
      If subject Is Nothing Then
         'get from dictionary location (per agent)
         subject = RegistryBits.Reg_ReadValue("reports\settings", "email_subject")
         If subject = "FALSE" Then
            updatelog("Unable to send report: Email subject not set")
            Exit Sub
         End If
      End If

      debuglog.Send("main", "Generating email")

      ' Reporting_GenerateReport returns Nothing when the agent count exceeds the license, and it
      ' returns an error text when building the report fails; either value is passed on as the
      ' body.
      Dim messagebody As String = Reporting_GenerateReport()
      debuglog.Send("main", "generated email ok")

      SendMail(regemailaddress, regemailfrom, subject, messagebody, smtpaddress, smtpport)
      debuglog.Send("main", "sent mail ok")


   End Sub
   ''' <summary>
   ''' Rounds the total hours to a whole number; for example 36.6 hours gives "37 hours".
   ''' </summary>
   Private Function FormatTimespan(ByVal data As TimeSpan) As String

      Return Format(data.TotalHours, "0") & " hours"

   End Function
   ''' <summary>
   ''' Builds the HTML report. It checks the license again, then fills three tables (task results,
   ''' task outline, resources) in one pass over agents and tasks, then appends recent log lines and
   ''' a timestamp. Over the licensed agent count it returns Nothing, and any exception returns an
   ''' error text instead of the report.
   ''' </summary>
   Public Function Reporting_GenerateReport()
      Try
         Dim beta As String = Nothing
         Dim version As String = My.Application.Info.Version.ToString
         version = version.Remove(version.LastIndexOf("."))
         If version.StartsWith("0") Then
            beta = "BETA"
         End If
         Dim license_status As String = "Free Edition"
         Dim license_key As String = RegistryBits.Reg_ReadValue("settings", "key")

         ' Without a key, the free limit of 2 agents is hard-coded here instead of using count.
         If license_key = "FALSE" Then
            'not set can be ignorned for 2 agents
            Dim total_agents As Integer = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length

            If total_agents > 2 Then
               updatelog("Agent count exceeds free license, please remove agents or change license")
               Return Nothing
            End If
         Else
            Dim company As String = RegistryBits.Reg_ReadValue("settings", "company")
            Dim email As String = RegistryBits.Reg_ReadValue("settings", "email")
            Dim quantity As String = RegistryBits.Reg_ReadValue("settings", "quantity")

            If company = "FALSE" Or email = "FALSE" Or quantity = "FALSE" Then
               'license failed to load something is wrong
               Return Nothing
            End If

            If ValidateKey(company & email & quantity, license_key) Then
               license_status = "Licensed to " & company & " - " & email
               Dim total_agents As Integer = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length
               If total_agents > Integer.Parse(quantity) Then
                  updatelog("Agent count exceeds license, please remove agents or change license")
                  Return Nothing
               End If
            Else
               license_status = "Free Edition"
               ' An invalid key is deleted here just as in the constructor, and the free limit
               ' then applies.
               RegistryBits.Reg_DelValue("settings", "key")
               RegistryBits.Reg_DelValue("settings", "company")
               RegistryBits.Reg_DelValue("settings", "email")
               RegistryBits.Reg_DelValue("settings", "quantity")
               Dim total_agents As Integer = RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames.Length

               If total_agents > 2 Then
                  updatelog("Agent count exceeds free license, please remove agents or change license")
                  Return Nothing
               End If
            End If
         End If

         Dim title As String = Nothing


         title = "Jalvovel.NET " & version & " " & beta & " - " & license_status
         Dim messagebody As String = "<b><font face=arial size=3>" & title & "</font></b><br><br>"

         'resources
         Dim driveString As String = "<b><font face=arial size=2>Resources</font></b><br><br>"
         driveString = driveString & "<table border=0 width=100% cellpadding=3 cellspacing=0>" _
            & "<tr>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Name</font></th>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Status</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Type</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Free Space</font></th>" _
         & "</tr>"

         'task results
         Dim resultsString As String = "<b><font face=arial size=2>Task Results</font></b><br><br>"
         resultsString = resultsString & "<table border=0 width=100% cellpadding=3 cellspacing=0>" _
            & "<tr>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Name</font></th>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Age of Data</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Agent Status</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Next Run</font></th>" _
            & "</tr>"

         'outline
         Dim outlineString As String = "<b><font face=arial size=2>Task Outline</font></b><br><br>"
         outlineString = outlineString & "<table border=0 width=100% cellpadding=3 cellspacing=0>" _
            & "<tr>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Name</font></th>" _
            & "<th bgcolor=#EFEFEF width=150><font face=arial size=2>Sources</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Destination</font></th>" _
            & "<th bgcolor=#EFEFEF width=100><font face=arial size=2>Total Size</font></th>" _
            & "</tr>"

         Dim RowColour As String = Nothing
         Dim DriveColour As String = Nothing

         ' Storage entries that are not also agents are listed as external destinations with no
         ' status and no drives.
         If RegistryBits.Reg_CheckSubkey("storage") Then
            For Each storagename As String In RegistryBits.Reg_GetSubkey("storage").GetSubKeyNames
               'These are storage targets
               'agent's cannot yet be storage targets for backing up to USB based drives they're just not guarenteed to be there
               'an agents should be listed in the storage keys for it's own synced files to another agent
               'But these lines basically just say "external storage location outside of agent control
               If RegistryBits.Reg_CheckSubkey("agents\" & storagename) = False Then
                  'this is a storage store that is not in the agents list, so it's NOT an agent, 
                  driveString = driveString & "<tr><td><font face=arial size=2>" & storagename & "</font></td>"
                  driveString = driveString & "<td><font face=arial size=2></font></td>" ' no status for external storage
                  driveString = driveString & "<td><font face=arial size=2>External Destination</font></td>"
                  driveString = driveString & "<td><font face=arial size=2></font></td>" ' need to add drives mapped on to this entry
               End If
            Next
         End If
         If RegistryBits.Reg_CheckSubkey("agents") Then
            'but agents can be expected to be sources, so we have to report their health
            'and their mounted drives too
            For Each agentname As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames

               Dim drivestring2 As String = Nothing
               DriveColour = Nothing 'an agent with no drives must not take the previous agent's colour

               If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\drives") Then

                  ' The alert threshold is a free-space percentage that defaults to 10; drive
                  ' values are stored as "free|percent" by the agent's "drives" message.
                  Dim drive_threshold As String = RegistryBits.Reg_ReadValue("settings", "space_threshold")
                  If drive_threshold = "FALSE" Then
                     drive_threshold = 10
                  End If

                  Dim alert As Boolean = False
                  For Each drive As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\drives").GetValueNames
                     Dim drivespace As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\drives", drive)

                     Dim freespace As String = drivespace.Remove(drivespace.IndexOf("|"))
                     Dim freepercent As String = drivespace.Substring(drivespace.IndexOf("|") + 1)

                     drivestring2 = drivestring2 & " - " & drive & " " & freespace & " (" & freepercent & "%)"

                     'check cofiguration here
                     If Integer.Parse(freepercent) < Integer.Parse(drive_threshold) Then
                        ' One drive below the threshold is enough to colour the agent's whole
                        ' resources row; for example, 8% free against 10 sets the alert.
                        alert = True
                     End If
                  Next

                  If alert Then
                     DriveColour = " bgcolor=#eecece"
                  Else
                     DriveColour = Nothing
                  End If
               End If

               driveString = driveString & "<tr><td" & DriveColour & "><font face=arial size=2>" & agentname & "</font></td>"
               'localhost is on the sudo connection; an agent that went offline stays in agents
               If agentname = MyAgentName OrElse (agents.ContainsKey(agentname) AndAlso agents(agentname).online) Then
                  ' The same online rule as the scheduler: the local agent counts as online, and a
                  ' network agent counts only if its connection shows online.
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2>Online</font></td>"
               Else
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2>Offline</font></td>"
               End If
               'then put the store name in this field, as we are not reporting on the storage target from here
               Dim remote As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\settings", "remote")
               If remote = "1" Or agentname = "localhost" Then
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2>Source & Destination</font></td>"
               Else
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2>Source</font></td>"
               End If

               'finish the entry with the listings
               If drivestring2 Is Nothing Then
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2></font></td>"
               Else
                  ' Substring(3) removes the " - " added in front of the first drive.
                  driveString = driveString & "<td" & DriveColour & "><font face=arial size=2>" & drivestring2.Substring(3) & "</font></td>"
               End If

               'do the task outline and task results bit
               If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\tasks") Then
                  For Each taskname As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\tasks").GetSubKeyNames
                     Dim failCount As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "failcount")
                     If failCount = "FALSE" Then
                        failCount = "0"
                     End If
                     Dim agentStatus As String = "Idle"

                     Dim totalBytes As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "totalbytes")

                     'true total bytes is stored as a value known as total bytes
                     ' in progress values is a percentage, use the total bytes value with the checked bytes to get the real value
                     ' while current time is less than the agentprogress settings time then we overwright the status to IFROM the progress val

                     If ProgressCache.ContainsKey(agentname & "|" & taskname) Then
                        'restore the progress value if less than a minute old
                        Dim progressVal As Array = ProgressCache(agentname & "|" & taskname)
                        ' Field 0 is the arrival time that AgentToServerMessage stored in place of
                        ' the command name.
                        Dim progressDate As DateTime = CDate(progressVal(0))
                        Dim timedifference As TimeSpan = (Now - progressDate)
                        ' Progress under 60 seconds old replaces "Idle" with field 8, the bytes
                        ' from field 5 over the last recorded total, and field 7.
                        If timedifference.TotalSeconds < 60 Then
                           Dim bytesTransfered As Long = Long.Parse(progressVal(5))
                           Dim byteTotal As Long = Long.Parse(progressVal(3))
                           Dim lastTotal As Long = 0
                           If totalBytes <> "FALSE" Then
                              lastTotal = Long.Parse(totalBytes)
                           End If
                           ' The total shown comes from the stored totalbytes of the last
                           ' completed run, not from field 3 of the progress message.
                           agentStatus = progressVal(8) & ": " & ycommon.SetBytes(bytesTransfered) & "/" & ycommon.SetBytes(lastTotal) & " in " & progressVal(7)

                        End If
                     End If


                     Dim nextRun As String = ycommon.WhenIsNextSchedule(agentname, taskname)
                     Dim lastSuccessfulStart As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "lastsuccessstart")
                     Dim dataAge As String = "Unknown (new task)"
                     ' A task that has never completed is shown as "Degraded"; otherwise the age
                     ' is the whole hours since its last successful start.
                     If lastSuccessfulStart = "FALSE" Then
                        'no last successful start
                        dataAge = "Degraded"
                     Else
                        'work out the data difference between the last successful start and now
                        Dim lastdatetimetemp As Date = ycommon.String2Date(lastSuccessfulStart)
                        Dim DateDiff As TimeSpan = Now - lastdatetimetemp
                        dataAge = FormatTimespan(DateDiff)
                     End If
                     RowColour = "#ceeece"
                     Dim AgentStatusColour As String = "N/A"

                     'write the task results data on to the table
                     resultsString = resultsString & "<tr><td bgcolor=" & RowColour & "><font face=arial size=2>" & taskname & " on " & agentname & "</font></td>"
                     resultsString = resultsString & "<td bgcolor=" & RowColour & "><font face=arial size=2>" & dataAge & "</font></td>"
                     resultsString = resultsString & "<td bgcolor=" & RowColour & "><font face=arial size=2>" & agentStatus & "</font></td>"
                     resultsString = resultsString & "<td bgcolor=" & RowColour & "><font face=arial size=2>" & nextRun & "</font></td>"

                     Dim pathString As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "agentpath")
                     Dim store As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "store")
                     Dim deploystring As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "serverpath")

                     Dim totalBytesTemp As Long = 0
                     If totalBytes <> "FALSE" Then
                        totalBytesTemp = Long.Parse(totalBytes)
                     End If

                     ' A missing or zero total from the last completed run is shown as "Unknown
                     ' (new task)".
                     If totalBytesTemp = 0 Then

                        totalBytes = "Unknown (new task)"
                     Else
                        totalBytes = ycommon.SetBytes(totalBytesTemp)
                     End If

                     'write the line for the next table

                     outlineString = outlineString & "<tr><td><font face=arial size=2>" & taskname & " on " & agentname & "</font></td>"
                     ' Source paths are stored separated by "?", and each one is put on its own
                     ' line.
                     outlineString = outlineString & "<td><font face=arial size=2>" & pathString.Replace("?", "<br>") & "</font></td>"
                     outlineString = outlineString & "<td><font face=arial size=2>" & deploystring & " on " & store & "</font></td>"
                     outlineString = outlineString & "<td><font face=arial size=2>" & totalBytes & "</font></td></tr>"


                  Next
               End If
            Next
         End If

         driveString = driveString & "</table>"
         resultsString = resultsString & "</table>"
         outlineString = outlineString & "</table>"

         'Append the content to the report
         messagebody = messagebody & resultsString
         messagebody = messagebody & "<br><br>"
         messagebody = messagebody & outlineString

         messagebody = messagebody & "<br><br>"
         messagebody = messagebody & driveString

         messagebody = messagebody & "<br><br>"

         '#################
         'log entries
         messagebody = messagebody & "<font face=arial size=2><b>Recent log entries:</b><br><br>"

         ' Log lines are appended as they are, each followed by a line break.
         Dim loglines As List(Of String) = ycommon.ReadLog
         For Each s As String In loglines
            messagebody = messagebody & s & "<br />"
         Next
         messagebody = messagebody & "</font><br><br>"
         '#################

         messagebody = messagebody & "<font face=arial size=2>Report generated: " & Now

         messagebody = messagebody & "</font>"
         Return messagebody
      Catch ex As Exception
         debuglog.Send("main", "Report generation failed: " & ex.Message)
         Return "Report generation failed: " & ex.Message

      End Try

   End Function
   ''' <summary>
   ''' Sends one HTML message from strFrom to strTo through the given server and port. It returns a
   ''' status text instead of throwing, and logs any failure.
   ''' </summary>
   Public Function SendMail(ByVal strTo As String, ByVal strFrom As String, ByVal strSubject As String, ByVal messagebody As String, ByVal smtp_server As String, ByVal smtp_port As String) As String
      'send the Email
      Try

         Dim email_client As New SmtpClient
         Dim email_message As New MailMessage

         With email_message
            .From = New MailAddress(strFrom)
            .[To].Add(New MailAddress(strTo))
            .Subject = strSubject
            .Body = messagebody
            .IsBodyHtml = True
            'the report is one long line; Mono sends an ASCII body unwrapped (7bit), which SMTP refuses
            .BodyEncoding = System.Text.Encoding.UTF8
         End With

         'set the data properties for mailing
         email_client.Host = smtp_server
         ' The port text is converted implicitly, so a port that is not numeric throws and is
         ' reported through the returned error text.
         email_client.Port = smtp_port
         email_client.Send(email_message)
      Catch ex As Exception
         debuglog.Send("main", "send mail error: " & ex.Message)
         Return "Unable to send message to " & strTo & ": " & ex.Message
      End Try

      Return "Message sent to " & strTo & " successfully"

   End Function

   ''' <summary>
   ''' Runs when an agent reports ready. The tasks it reports as running are compared with the
   ''' stored task ids, tasks it is not running are restarted when unfinished or missed, and then
   ''' the same restart check is applied to other agents' tasks that use this agent as their store.
   ''' </summary>
   Private Sub CheckTasks(ByVal agentname As String, ByVal CurrentTasksString As String)
      Dim CurrentTasks As New Dictionary(Of String, String)

      'get all the tasks running on the server
      If CurrentTasksString.Length > 0 Then
         ' "t1:g1?t2:g2" becomes t1 mapped to g1 and t2 mapped to g2. An entry with no ":" throws,
         ' and a repeated task name throws on Add.
         For Each task As String In Split(CurrentTasksString, "?")
            CurrentTasks.Add(task.Remove(task.IndexOf(":")), task.Substring(task.IndexOf(":") + 1))
         Next
      End If

      If RegistryBits.Reg_CheckSubkey("agents\" & agentname & "\tasks\") Then
         For Each taskname As String In RegistryBits.Reg_GetSubkey("agents\" & agentname & "\tasks\").GetSubKeyNames
            'cycle all the tasks configured for this agent
            If CurrentTasks.ContainsKey(taskname) Then
               'cycle all the tasks reported by the agent back to this connection

               Dim agentGuid As Object = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "taskid")
               Dim serverGuid As String = CurrentTasks(taskname)

               ' agentGuid is read from the registry and serverGuid is the one the agent reported.
               ' When they differ, the agent is told to close the run it reported.
               If Not (agentGuid = serverGuid) Then
                  ServerMessagetoAgent("close|" & taskname & "|" & serverGuid & "|", agentname)
               End If

            Else
               'reset the tasks inconsistent switch
               Dim inconsistent As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "inconsistent")
               Dim forced As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "forced")

               Dim scheduled As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "scheduled")
               ' The same retry rules as the odd-minute pass in Scheduler_Tick: unfinished and not
               ' stopped by the user means retry while retry is "1" or unset; otherwise a pending
               ' schedule counts as missed.
               If inconsistent = "TRUE" And forced = "FALSE" Then
                  'incorrect close sent recover from it

                  Dim retry As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "retry")
                  If retry = "FALSE" Then
                     retry = "1"
                  End If
                  If retry = "1" Then
                     CheckTaskRunningAlready(agentname, taskname, "inconsistent")
                  End If
               ElseIf scheduled = "1" Then
                  CheckTaskRunningAlready(agentname, taskname, "missed schedule")

               End If

            End If

         Next
      End If
      'Check the store server task guids are all cool,
      If RegistryBits.Reg_CheckSubkey("agents") Then
         ' A store reconnecting may allow tasks of other agents to start again, so those tasks are
         ' checked as well.
         For Each scan_agentname As String In RegistryBits.Reg_GetSubkey("agents").GetSubKeyNames
            If RegistryBits.Reg_CheckSubkey("agents\" & scan_agentname & "\tasks") Then
               For Each scan_taskname As String In RegistryBits.Reg_GetSubkey("agents\" & scan_agentname & "\tasks").GetSubKeyNames
                  Dim store_agent As String = RegistryBits.Reg_ReadValue("agents\" & scan_agentname & "\tasks\" & scan_taskname, "store")
                  ' The connecting agent's own tasks were already handled above and are excluded
                  ' here.
                  If store_agent = agentname And scan_agentname <> agentname Then
                     'this task is hosted on the store that is just connecting to us (its own tasks were checked above)
                     Dim inconsistent As String = RegistryBits.Reg_ReadValue("agents\" & scan_agentname & "\tasks\" & scan_taskname, "inconsistent")
                     Dim forced As String = RegistryBits.Reg_ReadValue("agents\" & scan_agentname & "\tasks\" & scan_taskname, "forced")

                     Dim scheduled As String = RegistryBits.Reg_ReadValue("agents\" & scan_agentname & "\tasks\" & scan_taskname, "scheduled")
                     If inconsistent = "TRUE" And forced = "FALSE" Then
                        'incorrect close sent recover from it

                        Dim retry As String = RegistryBits.Reg_ReadValue("agents\" & scan_agentname & "\tasks\" & scan_taskname, "retry")
                        If retry = "FALSE" Then
                           retry = "1"
                        End If
                        If retry = "1" Then
                           CheckTaskRunningAlready(scan_agentname, scan_taskname, "inconsistent")
                        End If
                     ElseIf scheduled = "1" Then
                        CheckTaskRunningAlready(scan_agentname, scan_taskname, "missed schedule")
                     End If

                  End If

               Next
            End If
         Next
      End If
   End Sub
   ''' <summary>
   ''' The first step of every task start. The agent's taskrunning reply, handled in
   ''' AgentToServerMessage, decides whether CheckStoreOK runs.
   ''' </summary>
   Private Sub CheckTaskRunningAlready(ByVal agentname As String, ByVal taskname As String, ByVal type As String)
      ServerMessagetoAgent("taskrunning|" & taskname & "|" & type & "|", agentname)

   End Sub
   ''' <summary>
   ''' Gives the run a new guid and records it as the task's taskid before the start continues. For
   ''' a remote store, the guid is also sent to that store, so that the store accepts only streams
   ''' that carry the same guid.
   ''' </summary>
   Private Sub CheckStoreOK(ByVal agentname As String, ByRef taskname As String, ByVal type As String)
      debuglog.Send("main", "Checking store ready to start task")

      Dim task_store As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "store")
      Dim MyGuid As Guid = System.Guid.NewGuid
      ' A local store needs no guid message; the guid goes straight into the local registry.
      If task_store = "localhost" Then
         RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "taskid", MyGuid.ToString)
         CheckAgentReady(agentname, taskname, MyGuid, type)

      ElseIf agents.ContainsKey(task_store) Then
         If agents(task_store).online Then
            'if the store is up and running we can set the guid in the main config and register with the deploy server
            'this ensures a 2 way lock on the connection

            RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "taskid", MyGuid.ToString)

            ' Sent before the agent gets its command, so the store knows the guid before the
            ' agent's streams reach it.
            ServerMessagetoAgent("guid|" & agentname & "|" & taskname & "|" & MyGuid.ToString & "|", task_store)

            CheckAgentReady(agentname, taskname, MyGuid, type)

         Else
            'store offline and cannot start the job
            MessageToFrontend("online|" & task_store & "|0|")
            updatelog("Unable to start task " & taskname & " on " & agentname & " as store " & task_store & " is offline")
         End If
      Else
         'store offline and cannot start the job
         MessageToFrontend("online|" & task_store & "|0|")
         updatelog("Unable to start task " & taskname & " on " & agentname & " as store " & task_store & " is offline")
      End If
   End Sub
   ''' <summary>
   ''' Localhost is started without the online check and without the start log line that network
   ''' agents get.
   ''' </summary>
   Private Sub CheckAgentReady(ByVal agentname As String, ByRef taskname As String, ByVal MyGuid As System.Guid, ByVal type As String)
      If agentname = "localhost" Then
         StartClientTask(agentname, taskname, MyGuid)

      ElseIf agents.ContainsKey(agentname) Then
         If agents(agentname).online Then
            updatelog(taskname & " on " & agentname & " " & type & " start")
            StartClientTask(agentname, taskname, MyGuid)
         Else
            'agent offline and cannot start the job
            MessageToFrontend("online|" & agentname & "|0|")
            updatelog("Unable to start task " & taskname & " on " & agentname & " as agent is offline")
         End If
      Else
         'agent offline and cannot start the job
         MessageToFrontend("online|" & agentname & "|0|")
         updatelog("Unable to start task " & taskname & " on " & agentname & " as agent is offline")
      End If
   End Sub

   ''' <summary>
   ''' Builds and sends the task command. Store addressing, credentials and tuning values are
   ''' gathered from the registry, with each tuning value coming from the task, then the global
   ''' settings, then a built-in default. Before sending, the task is marked inconsistent so that a
   ''' run that never completes is retried later.
   ''' </summary>
   Private Sub StartClientTask(ByVal agentname As String, ByRef taskname As String, ByVal MyGuid As System.Guid)
      Dim store As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "store")

      Dim storeLocal As String = "0"
      Dim storeadress As String = Nothing
      Dim storeport As String = Nothing
      If store = agentname Then
         storeLocal = "1"
         storeadress = "127.0.0.1"
         If agentname = "localhost" Then
            storeport = RegistryBits.Reg_ReadValue("settings", "port")
            If storeport = "FALSE" Then
               storeport = "443"
            End If
         Else
            storeport = RegistryBits.Reg_ReadValue("agents\" & store & "\settings", "port")
         End If
      ElseIf store <> "localhost" Then
         ' When the store is localhost and the agent is not, address and port stay Nothing and go
         ' out as empty fields.
         storeadress = RegistryBits.Reg_ReadValue("agents\" & store & "\settings", "address")
         storeport = RegistryBits.Reg_ReadValue("agents\" & store & "\settings", "port")
      End If
      Dim sourcepath As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "agentpath")
      Dim deploypath As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "serverpath")

      'intercept UNC paths here !

      If deploypath.StartsWith("\\") Then
         'this is a UNC path
         'get the name of the UNC path
         'try to get credentials for it
         Dim uncName As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "uncname")
         Dim username As String = RegistryBits.Reg_ReadValue("agents\" & store & "\network\" & uncName, "username")
         Dim password As String = RegistryBits.Reg_ReadValue("agents\" & store & "\network\" & uncName, "password")
         Dim domain As String = RegistryBits.Reg_ReadValue("agents\" & store & "\network\" & uncName, "domain")
         If domain = "FALSE" Then
            domain = ""
         End If
         ' A UNC destination such as "\\host\share" gets ":user:pass:domain:" appended, taken from
         ' the store's saved network entry for the task's uncname. A missing domain becomes an
         ' empty field.
         deploypath = deploypath & ":" & username & ":" & password & ":" & domain & ":"
      End If

      ' The order of fallbacks is task value, then global setting, then fixed default; ssize,
      ' sfactor, slimit, fchunk and ffactor all follow it.
      Dim ssize As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "ssize")
      If ssize = "FALSE" Then
         ssize = RegistryBits.Reg_ReadValue("settings", "ssize")
      End If
      If ssize = "FALSE" Then
         ssize = "100663296"
      End If

      Dim sfactor As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "sfactor")
      If sfactor = "FALSE" Then
         sfactor = RegistryBits.Reg_ReadValue("settings", "sfactor")
      End If
      If sfactor = "FALSE" Then
         sfactor = "32"
      End If

      Dim slimit As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "slimit")
      If slimit = "FALSE" Then
         slimit = RegistryBits.Reg_ReadValue("settings", "slimit")
      End If
      If slimit = "FALSE" Then
         slimit = "2"
      End If

      Dim fchunk As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "fchunk")
      If fchunk = "FALSE" Then
         fchunk = RegistryBits.Reg_ReadValue("settings", "fchunk")
      End If
      If fchunk = "FALSE" Then
         fchunk = "1"
      End If

      Dim ffactor As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "ffactor")
      If ffactor = "FALSE" Then
         ffactor = RegistryBits.Reg_ReadValue("settings", "ffactor")
      End If
      If ffactor = "FALSE" Then
         ffactor = "3"
      End If

      Dim skip As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "skip")
      If skip = "FALSE" Then
         skip = "0"
      End If

      ' A stored skip of "2" is sent as "0", the same as unset.
      If skip = "2" Then
         skip = "0"
      End If
      Dim comp As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "compression")
      If comp = "FALSE" Then
         comp = "1"
      End If
      Dim paths As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "paths")
      If paths = "FALSE" Then
         paths = "1"
      End If

      Dim createsub As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "createsub")
      If createsub = "FALSE" Then
         createsub = "1"
      End If

      Dim filters As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "lists")
      Dim filterstring As String = Nothing
      ' Filter list names are stored separated by "¬". The pattern value names of every existing
      ' filter are joined with ":::", so two filters holding "*.tmp" and "*.bak" give
      ' "*.tmp:::*.bak".
      If filters <> "FALSE" And filters <> "" Then
         For Each filterName As String In Split(filters, "¬")
            If RegistryBits.Reg_CheckSubkey("filters\" & filterName) Then
               For Each key As String In RegistryBits.Reg_GetSubkey("filters\" & filterName & "\patterns").GetValueNames
                  filterstring = filterstring & ":::" & key
               Next
            End If
         Next
         ' Remains Nothing when no listed filter exists, and is then sent as an empty field.
         If filterstring IsNot Nothing Then
            'strips the separator off of the front of the filter string
            filterstring = filterstring.Substring(3)
         End If
      End If

      'clear the scheduled value
      RegistryBits.Reg_DelValue("agents\" & agentname & "\tasks\" & taskname, "scheduled")
      ' The inconsistent flag is only cleared by RecordResults on "complete", so any run that
      ' fails or is lost is picked up again by the retry checks.
      RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "inconsistent", "TRUE")

      'send the message and update the log

      ServerMessagetoAgent("command|" & taskname & "|" & sourcepath & "|" & storeLocal & "|" & storeadress & "|" & storeport & "|" & deploypath & "|" & skip & "|" & paths & "|" & ssize & "|" & sfactor & "|" & slimit & "|" & fchunk & "|" & ffactor & "|" & MyGuid.ToString & "|" & comp & "|" & filterstring & "|" & createsub & "|", agentname)

      ' Tells the frontend that the task's state changed; RecordResults sends the same message
      ' with a trailing "|" when the task ends.
      Dim agent_message As String = "cnr|" & agentname & "|" & taskname
      HandleAgentToFrontend(agent_message)
      ycommon.UpdateEventLog("Task " & taskname & " on " & agentname & " starting", 10)

   End Sub

   ''' <summary>
   ''' Sends the stop request and sets forced to "TRUE", which keeps the retry checks from
   ''' restarting the task until a manual or scheduled start clears the flag.
   ''' </summary>
   Private Sub StopAgentTask(ByVal agentname As String, ByVal task As String)
      'set the forced value
      'send a force task end command
      ServerMessagetoAgent("stop|" & task & "|", agentname)
      RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & task, "forced", "TRUE")
      updatelog("Request to stop task " & task & " on " & agentname & " sent")

   End Sub

   ''' <summary>
   ''' Closes out a task run: its progress entries are dropped, the taskid is deleted, the result is
   ''' logged, and on "complete" the start and end times are recorded and the inconsistent flag is
   ''' cleared. The frontend and the event log are told in every case.
   ''' </summary>
   Private Sub RecordResults(ByVal agentname As String, ByVal taskname As String, ByVal result As String, ByVal reason As String, ByVal endDate As String)
      debuglog.Send("main", "record|" & agentname & "|" & taskname & "|" & result)

      'remove the progress value if present for this task
      If ProgressCache.ContainsKey(agentname & "|" & taskname) Then
         ProgressCache.Remove(agentname & "|" & taskname)
      End If
      If ProgressCache2Agent.ContainsKey(agentname) Then
         If ProgressCache2Agent(agentname).Contains(agentname & "|" & taskname) Then
            ProgressCache2Agent(agentname).Remove(agentname & "|" & taskname)
         End If
      End If
      ' Deleting the taskid makes any late stream or progress message for this run count as stale.
      RegistryBits.Reg_DelValue("agents\" & agentname & "\tasks\" & taskname, "taskid")
      If result = "fail" Then
         ' The reason "Server" is written to the log as a halt by the store; any other reason is
         ' logged as it is.
         If reason = "Server" Then
            updatelog(taskname & " on " & agentname & ": failed, halted by the store")
         Else
            updatelog(taskname & " on " & agentname & ": failed, " & reason)
         End If
      ElseIf result = "forced" Then
         updatelog(taskname & " on " & agentname & ": forced to stop")
      ElseIf result = "complete" Then
         'record when the last successful start was
         Dim success As String = RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "transferstart")
         ' The start time saved by the task "ok" message becomes the last successful start, which
         ' the report uses for the age of the data.
         RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "lastsuccessstart", success)
         RegistryBits.Reg_WriteValue("agents\" & agentname & "\tasks\" & taskname, "transferend", endDate)
         RegistryBits.Reg_DelValue("agents\" & agentname & "\tasks\" & taskname, "inconsistent")

      End If

      ' The frontend gets this message for every result, so its task display resets whether the
      ' run failed, was stopped or completed.
      Dim agent_message As String = "cnr|" & agentname & "|" & taskname & "|"

      HandleAgentToFrontend(agent_message)

      ycommon.UpdateEventLog("Task " & taskname & " on " & agentname & " stopped: " & result, 11)
   End Sub

End Class
