''' <summary>
''' Shared helpers used across the program, with no instance state. They write to the Windows event
''' log, convert byte counts to and from size strings, format seconds and timestamps, and compare or
''' hex-format hash bytes. They also size chunks, start system32 programs and read or control
''' services. Two methods work out a task's next run from schedule values read through RegistryBits:
''' WhenIsNextSchedule calls ScheduleNextRun once per schedule subkey and keeps the earliest date.
''' FileExists and GetNthIndex are standalone file and string helpers.
''' </summary>
Public Class ycommon
    Public Shared Sub UpdateEventLog(ByVal entry As String, ByVal id As Integer)
        Dim EventSource As Diagnostics.EventLog = New Diagnostics.EventLog
        ' Registering a missing event source needs rights to create it, so on a first run without
        ' them this line can throw and the entry is never written.
        If Not EventLog.SourceExists("Jalvovel") Then EventLog.CreateEventSource("Jalvovel", "Jalvovel")
        EventSource.Source = "Jalvovel"
        ' The entry goes through the shared WriteEntry method under the same source name, so the
        ' EventSource instance above plays no part in the write.
        EventLog.WriteEntry("Jalvovel", entry, EventLogEntryType.Information, id)
        EventSource.Close()
    End Sub
    Public Shared Function SetBytes(ByVal Bytes) As String
        ' The thresholds are powers of 1024, and each branch divides that many times and keeps two
        ' decimals. For example, 1572864 gives "1.50MB" and 500 gives "500Bytes", with no space
        ' before the unit.
        If Bytes >= 1099511627776 Then
            Return Format((Bytes / 1024) / 1024 / 1024 / 1024, "#0.00") & "TB"
        ElseIf Bytes >= 1073741824 Then
            Return Format((Bytes / 1024) / 1024 / 1024, "#0.00") & "GB"
        ElseIf Bytes >= 1048576 Then
            Return Format((Bytes / 1024) / 1024, "#0.00") & "MB"
        ElseIf Bytes >= 1024 Then
            Return Format(Bytes / 1024, "#0.00") & "KB"
        ElseIf Bytes < 1024 Then
            Return Fix(Bytes) & "Bytes"
        Else : Return 0
        End If
    End Function
    Public Shared Function FormatSeconds(nSeconds As Long)
        Dim t As TimeSpan = TimeSpan.FromSeconds(nSeconds)
        ' Days are folded into the hour field so long spans are not cut off at 24 hours: 90061
        ' seconds gives "25:01:01".
        Return String.Format("{0:D2}:{1:D2}:{2:D2}", t.Hours + (t.Days * 24), t.Minutes, t.Seconds)
    End Function
    Public Shared Function Hash2String(ByVal buffer() As Byte) As String
        Dim builder As New System.Text.StringBuilder

        ' Only bytes 0 to 15 are read, so the result is always 32 lowercase hex characters; a
        ' buffer shorter than 16 bytes throws, and extra bytes are ignored.
        For nLoop As Integer = 0 To 15 ' NOTE: Code assumes MD5 hash
            builder.Append(buffer(nLoop).ToString("x2"))
        Next
        Return builder.ToString
    End Function
    Public Shared Function UnSetBytes(ByVal setbytes As String) As Long
        Dim lcbytes As String = LCase(setbytes)
        Dim bytesvar As Double = 0
        ' "bytes" is tested first and the text before the unit is converted to Double, so this
        ' reverses SetBytes: "1.50MB" gives 1.5 * 1048576 = 1572864. Strings with no known unit
        ' return 0.
        If lcbytes.Contains("bytes") = True Then
            bytesvar = lcbytes.Remove(lcbytes.IndexOf("bytes"))
            Return Math.Round(bytesvar)
        ElseIf lcbytes.Contains("kb") = True Then
            bytesvar = lcbytes.Remove(lcbytes.IndexOf("kb"))
            Return Math.Round(bytesvar * 1024)
        ElseIf lcbytes.Contains("mb") = True Then
            bytesvar = lcbytes.Remove(lcbytes.IndexOf("mb"))
            Return Math.Round(bytesvar * 1024 * 1024)
        ElseIf lcbytes.Contains("gb") = True Then
            bytesvar = lcbytes.Remove(lcbytes.IndexOf("gb"))
            Return Math.Round(bytesvar * 1024 * 1024 * 1024)
        ElseIf lcbytes.Contains("tb") = True Then
            bytesvar = lcbytes.Remove(lcbytes.IndexOf("tb"))
            Return Math.Round(bytesvar * 1024 * 1024 * 1024 * 1024)
        Else : Return 0
        End If
    End Function
    Public Shared Function ReadLog() As List(Of String)
        Dim loglist As New List(Of String)
        Try
            Dim logreader As New IO.StreamReader(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.log"))
            While logreader.EndOfStream = False
                Dim line As String = logreader.ReadLine
                ' Each line is kept only if it is not already in the list, so repeated log lines
                ' appear once.
                If loglist.Contains(line) Then Continue While
                loglist.Add(line)
                ' Only the newest 1000 distinct lines are kept, oldest first. Once a line is
                ' dropped here, it can be added again if it shows up later.
                If loglist.Count > 1000 Then loglist.RemoveAt(0)
            End While
            logreader.Close()
        Catch ex As Exception

        End Try

        Return loglist
    End Function
    Public Shared Function CompareHash(ByVal Hash1() As Byte, ByVal Hash2() As Byte, ByVal Hash2Offset As Integer, ByVal Hash2Length As Integer) As Boolean
        Dim nPos As Integer

        CompareHash = False
        ' Hash1 is compared with the slice of Hash2 that starts at Hash2Offset. A length mismatch
        ' returns False before any bytes are read.
        If Hash1.Length <> Hash2Length Then Exit Function
        For nPos = 0 To Hash1.Length - 1
            If Hash1(nPos) <> Hash2(nPos + Hash2Offset) Then Exit For
        Next
        ' nPos reaches Hash1.Length only when the loop ran to the end without Exit For, meaning
        ' every byte matched.
        If nPos = Hash1.Length Then CompareHash = True
    End Function
    Public Shared Sub AdjustChunkValues(ByVal datalength As Long, ByVal OverallStartSize As Integer, ByVal OverallChunkLimit As Integer, ByVal SubChunkFactor As Integer, ByRef StartSize As Integer, ByRef ChunkLimit As Integer)
        Dim curStartSize As Integer = OverallStartSize
        Dim curChunkLimit As Integer = OverallChunkLimit
        StartSize = OverallStartSize
        ChunkLimit = OverallChunkLimit
        ' Each pass records the current level, then divides the start size by SubChunkFactor
        ' (rounding up) and lowers the limit by one, until the start size fits within datalength.
        ' For example, datalength 100, start 1000, limit 3, factor 4: levels 1000/3, then 250/2,
        ' then 63 is not above 100, so the outputs are 250 and 2.
        Do While datalength < curStartSize
            ' Level 1 is the floor: the loop stops there even if the data is still smaller than
            ' the start size.
            If curChunkLimit = 1 Then
                ChunkLimit = curChunkLimit
                StartSize = curStartSize
                Exit Sub
            End If
            StartSize = curStartSize
            ChunkLimit = curChunkLimit

            ' Prepare for next iteration
            curStartSize = Math.Ceiling(curStartSize / SubChunkFactor)
            curChunkLimit -= 1
        Loop
    End Sub
    Public Shared Function MinimumChunkSizeCalc(ByVal StartSize As Integer, ByVal ChunkLimit As Integer, ByVal SubChunkFactor As Integer) As Integer
        '   Current logic uses a variable to track the chunk sizesCur over each iteration.
        '   It assumes the original must have progressed #ChunkLimit times to get to
        '   that level. 
        Dim Cur As Integer = 1 ' Iteration counter
        Dim CurChunkSize As Integer = StartSize
        While Cur <= ChunkLimit
            ' Assigning the Double quotient to an Integer rounds to the nearest even value. For
            ' example, 1000, 3, 4 gives 250, then 62.5 rounds to 62, then 15.5 rounds to 16, so
            ' the result is 16.
            CurChunkSize = CurChunkSize / SubChunkFactor
            Cur += 1
        End While
        Return CurChunkSize
    End Function
    Public Shared Function GetSystemExe(ByVal executable As String, ByVal nowindow As Boolean, ByVal r_error As Boolean, ByVal r_output As Boolean, ByVal r_input As Boolean, ByVal arguments As String, Optional useshell As Boolean = False, Optional AllowEvents As Boolean = False) As Process
        Dim winDir As String = Environment.GetEnvironmentVariable("WINDIR")
        ' The program path is always under WINDIR's system32 folder, so executable is a file name
        ' relative to it.
        Dim getSysExe As ProcessStartInfo = New ProcessStartInfo(winDir & "\system32\" & executable)

        getSysExe.UseShellExecute = False
        getSysExe.CreateNoWindow = nowindow
        getSysExe.RedirectStandardError = r_error
        getSysExe.RedirectStandardInput = r_input
        getSysExe.RedirectStandardOutput = r_output
        ' This overrides the assignment above, so useshell decides. Turning on the shell together
        ' with any redirection makes Start fail, and this method then returns Nothing.
        getSysExe.UseShellExecute = useshell

        ' you can pass a command string here or paramaters
        ' to eventually understand what you are
        ' executing for your window
        getSysExe.Arguments = arguments

        Dim procReturn As Process = Nothing
        Dim p As New Process
        Try ' try it and check for an exception
            p.StartInfo = getSysExe
            p.EnableRaisingEvents = AllowEvents
            p.Start()
            procReturn = p
        Catch ex As Exception
            ' just let it go
        End Try
        ' Callers must check for Nothing: any failure to start is swallowed here.
        Return procReturn
    End Function
    Public Shared Function RemoveMultipleSpaces(ByVal strIn As String) As String
        ' Strings that are empty or only spaces come back unchanged. Otherwise only runs of
        ' literal spaces collapse to one; tabs and other whitespace are left alone.
        If strIn.Trim(" "c).Length = 0 Then
            Return strIn
        Else
            Return Text.RegularExpressions.Regex.Replace(strIn, " {2,}", " ")
        End If
    End Function
    Public Shared Function Date2String(input As Date) As String
        ' This is a fixed 14-digit, 24-hour form that String2Date parses back. The round trip
        ' keeps whole seconds only.
        Return input.ToString("yyyyMMddHHmmss")
    End Function
    Public Shared Function String2Date(input As String) As Date
        Dim d As Date
        ' The input must hold at least 14 digits in yyyyMMddHHmmss order. Short or non-numeric
        ' text, or out-of-range fields, throw instead of returning a default.
        Dim y As Integer = Integer.Parse(input.Remove(4))
        Dim mo As Integer = Integer.Parse(input.Substring(4, 2))
        Dim da As Integer = Integer.Parse(input.Substring(6, 2))
        Dim h As Integer = Integer.Parse(input.Substring(8, 2))
        Dim mi As Integer = Integer.Parse(input.Substring(10, 2))
        Dim se As Integer = Integer.Parse(input.Substring(12, 2))
        d = New Date(y, mo, da, h, mi, se)
        Return d
    End Function
    Public Shared Function GetServiceStatus(ByVal strServiceName As String) As String
        Dim servicestatus As String
        Try
            'Declare and instantiate ONE service
            Dim scCurrentService As ServiceProcess.ServiceController = New ServiceProcess.ServiceController(strServiceName)
            Dim currentstatus As ServiceProcess.ServiceControllerStatus = scCurrentService.Status
            scCurrentService.Dispose() 'Clean up your resources when you are done with them
            ' The result is the enum name, such as "Running" or "Stopped"; any failure, including
            ' an unknown service name, gives "Error".
            servicestatus = currentstatus.ToString
        Catch ex As Exception
            servicestatus = "Error"
        End Try

        Return servicestatus
    End Function
    Public Shared Sub StartService(ByVal strServiceName As String)
        Dim scToStart As ServiceProcess.ServiceController

        Try
            scToStart = New ServiceProcess.ServiceController(strServiceName)
            ' Start only sends the request and does not wait for the service to reach Running, so
            ' callers reading the status right away may see a pending state.
            scToStart.Start()    'Use .Start() to start a service manually
            scToStart.Dispose()
            scToStart = Nothing
        Catch ex As Exception
            'If service was not found, or you do not have permission to start services this code would be executed.

        End Try

    End Sub
    Public Shared Sub StopService(ByVal strServiceName As String)
        Dim scToStop As ServiceProcess.ServiceController

        Try
            scToStop = New ServiceProcess.ServiceController(strServiceName)
            ' As with StartService, Stop returns before the service has stopped, and every error
            ' is swallowed.
            scToStop.Stop() 'Use .Stop() to stop a service manually
            scToStop.Dispose()
            scToStop = Nothing
        Catch ex As Exception
            'If service was not found, or you do not have permission to stop services this code would be executed.
        End Try

    End Sub

    Public Shared Function WhenIsNextSchedule(agentname As String, taskname As String) As String


        ' if task is connect select that
        If RegistryBits.Reg_ReadValue("agents\" & agentname & "\tasks\" & taskname, "scheduled") = "1" Then
            Return "On Connect"
        End If

        Dim schedulekeys() As String
        Dim schedulekey As String

        If RegistryBits.Reg_CheckSubkey("schedules") = True Then ' if there are schedules
            Dim nextrundate As Date = Date.MinValue
            Dim subkey As Microsoft.Win32.RegistryKey = RegistryBits.Reg_GetSubkey("schedules")
            schedulekeys = subkey.GetSubKeyNames

            For Each schedulekey In schedulekeys
                ' skip over this schedule if it is disabled
                If RegistryBits.Reg_ReadValue("schedules\" & schedulekey & "\tasks", agentname & "::" & taskname) = "FALSE" Then
                    Continue For
                End If

                Dim nextrun As Date = ycommon.ScheduleNextRun(schedulekey)
                ' Date.MinValue is the "none yet" marker. A schedule with no ticked slot leaves
                ' nextrundate unset, so the next schedule can still fill it, and later MinValue
                ' results never replace a real date.
                If nextrundate = Date.MinValue Then
                    ' no date has been set yet
                    ' write nextrun as next schedule date
                    nextrundate = nextrun
                Else
                    ' nextrun date has been set before
                    ' only change it if it is earlier than currently set next run date
                    If nextrundate > nextrun And nextrun > Date.MinValue Then
                        nextrundate = nextrun
                    End If
                End If
            Next

            If nextrundate = Date.MinValue Then
                Return "Never"
            End If

            ' Hour 0 becomes "midnight", 12 "midday", 13 to 23 a "pm" hour, and 1 to 11 the number
            ' with "am". The result is the weekday name plus this text.
            Dim formattedhour As String = nextrundate.Hour
            Select Case formattedhour
                Case "12"
                    formattedhour = "midday"
                Case "13"
                    formattedhour = "1pm"
                Case "14"
                    formattedhour = "2pm"
                Case "15"
                    formattedhour = "3pm"
                Case "16"
                    formattedhour = "4pm"
                Case "17"
                    formattedhour = "5pm"
                Case "18"
                    formattedhour = "6pm"
                Case "19"
                    formattedhour = "7pm"
                Case "20"
                    formattedhour = "8pm"
                Case "21"
                    formattedhour = "9pm"
                Case "22"
                    formattedhour = "10pm"
                Case "23"
                    formattedhour = "11pm"
                Case "0"
                    formattedhour = "midnight"
                Case Else
                    formattedhour = formattedhour & "am"
            End Select

            Return nextrundate.DayOfWeek.ToString & " " & formattedhour
        Else
            ' With no schedules subkey the answer is lower-case "never", while schedules with no
            ' usable slot give "Never".
            Return "never"
        End If
    End Function

    Public Shared Function ScheduleNextRun(schedule As String) As Date
        ' The search starts at the next whole hour, moving to the next weekday when the current
        ' hour is 23; hourstoadd counts how far ahead that is.
        Dim currenthour As Integer = (Now.Hour + 1) Mod 24
        Dim hourstoadd As Integer = 1
        Dim currentday As Integer = (CInt(Now.DayOfWeek) + (Now.Hour + 1) \ 24) Mod 7

        ' find the next schedule: the first hour ahead that is ticked on a ticked day
        Do While RegistryBits.Reg_ReadValue("schedules\" & schedule & "\times", "time" & currenthour) = "FALSE" OrElse RegistryBits.Reg_ReadValue("schedules\" & schedule & "\days", "day" & currentday) = "FALSE"
            currenthour += 1
            hourstoadd += 1
            If currenthour > 23 Then
                currenthour = 0
                currentday = (currentday + 1) Mod 7
            End If
            ' After a whole week every hour of every day has been read as "FALSE".
            If hourstoadd > 168 Then
                ' the schedule is never set
                Return Date.MinValue
            End If
        Loop

        ' at this stage currentday is a ticked day, so the loop below finds it at once


        Dim startingday As Integer = currentday
        ' The first loop only exits on a ticked day, so daystoadd stays 0 and the result depends
        ' on hourstoadd alone.
        Dim daystoadd As Integer = 0

        Do While RegistryBits.Reg_ReadValue("schedules\" & schedule & "\days", "day" & currentday) = "FALSE"
            currentday += 1
            daystoadd += 1

            If currentday > 6 Then
                currentday = 0
            End If

            If currentday = startingday Then
                'fail
                Return Date.MinValue
            End If

        Loop

        Dim returnTimeSpan As TimeSpan = TimeSpan.FromDays(daystoadd)
        returnTimeSpan += TimeSpan.FromHours(hourstoadd)

        Dim returnedDate As Date = Now + returnTimeSpan

        Return returnedDate
    End Function

    Public Shared Function FileExists(path As String, ByRef filedate As Long, ByRef filesize As Long) As Boolean
        If Alphaleonis.Win32.Filesystem.File.Exists(path) = True Then
            Dim fileinfo As Alphaleonis.Win32.Filesystem.FileInfo = New Alphaleonis.Win32.Filesystem.FileInfo(path)
            ' Normal access reports the last write time as a UTC binary value, which
            ' DateTime.FromBinary turns back into a date.
            filedate = fileinfo.LastWriteTimeUtc.ToBinary
            filesize = fileinfo.Length
            Return True

        Else
            'try reading with backup privileges
            Using priv As Alphaleonis.Win32.Security.PrivilegeEnabler = New Alphaleonis.Win32.Security.PrivilegeEnabler(Alphaleonis.Win32.Security.Privilege.Restore, Alphaleonis.Win32.Security.Privilege.Backup, Alphaleonis.Win32.Security.Privilege.Security, Alphaleonis.Win32.Security.Privilege.TakeOwnership, Alphaleonis.Win32.Security.Privilege.CreateToken)
                Dim found As Boolean = False
                Try
                    ' This fallback opens the file for backup reading with the privileges above
                    ' enabled, and fills in only filesize; filedate keeps whatever the caller
                    ' passed in.
                    Dim openfilestream As IO.FileStream = Alphaleonis.Win32.Filesystem.File.OpenBackupRead(path)
                    filesize = openfilestream.Length
                    openfilestream.Close()
                    found = True
                Catch ex As IO.FileNotFoundException
                Catch ex2 As Exception
                    ' A missing file returns False with filesize unchanged, while any other
                    ' failure also returns False but sets filesize to -1, so callers can tell the
                    ' two cases apart.
                    filesize = -1
                End Try
                Return found
            End Using

        End If

    End Function

    ' START OF SLICE AND DICE HELPER ROUTINES
    ' ========================================

    Public Shared Function GetNthIndex(ByVal s As String, ByVal t As Char, ByVal n As Integer) As Integer
        ' n counts from 1: ("a\b\c", "\"c, 2) returns 3. An n of zero or less, or more matches
        ' than exist, returns -1.
        Dim count As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s(i) = t Then
                count += 1
                If count = n Then
                    Return i
                End If
            End If
        Next i
        Return -1
    End Function


End Class
