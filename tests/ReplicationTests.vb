Imports System.IO
Imports System.Windows.Forms
Imports elvono.RegistryBits
Imports jalvovel
Imports Xunit

''' <summary>A task saved through the task dialog and run from the frontend, localhost to localhost.</summary>
<Collection("service")>
Public Class ReplicationTests
    Private ReadOnly host As ServiceFixture

    Public Sub New(ByVal host As ServiceFixture)
        Me.host = host
    End Sub

    ''' <summary>
    ''' Turns a Unix path into the backslash form the dialog stores, with a trailing separator:
    ''' "/tmp/x" becomes "\tmp\x\", and sources then get "C:" in front.
    ''' </summary>
    Private Shared Function Windows(ByVal folder As String) As String
        Return folder.Replace("/", "\") & "\"
    End Function

    ''' <summary>
    ''' Fills the task dialog as a new task on agent localhost, with one source and localhost as the
    ''' only store. It lets options change any field, then calls the private save_Click by
    ''' reflection.
    ''' </summary>
    Private Shared Sub SaveTask(ByVal task As String, ByVal source As String, ByVal destination As String, Optional ByVal options As Action(Of task_settings) = Nothing)
        Dim dialog As New task_settings
        dialog.Name = "localhost"
        dialog.Tag = "new"
        dialog.task_name.Text = task
        dialog.source_list.Items.Add("C:" & Windows(source))
        dialog.store_list.Items.Add("localhost")
        dialog.store_list.SelectedItem = "localhost"
        dialog.destination_box.Text = Windows(destination)
        If options IsNot Nothing Then options(dialog)
        dialog.GetType.GetMethod("save_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dialog, {dialog.save, EventArgs.Empty})
    End Sub

    ''' <summary>Starts the task as the frontend does and waits for its result to be recorded.</summary>
    Private Sub Run(ByVal task As String, Optional ByVal whileRunning As Action = Nothing)
        ' Counting the task's earlier cnr messages first means only a new one ends the wait, not
        ' one left from a previous run.
        Dim done As Integer = host.Received(Function(m) m = "cnr|localhost|" & task & "|").Count
        host.Send("RunAgentTask|localhost|" & task & "|")
        ' Runs right after the start request, so it can act while the task is still going.
        If whileRunning IsNot Nothing Then whileRunning()
        ' 600 checks 100 ms apart bound the wait at about a minute before the TimeoutException
        ' naming the task.
        For i As Integer = 1 To 600
            If host.Received(Function(m) m = "cnr|localhost|" & task & "|").Count > done Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException(task)
    End Sub

    <Fact>
    Public Sub TaskCopiesTheFilesThenSendsOnlyWhatChanged()
        Dim root As String = Path.Combine(Path.GetTempPath(), "jalvovel-rep-" & Guid.NewGuid.ToString("N"))
        Dim source As String = Path.Combine(root, "src")
        Dim destination As String = Path.Combine(root, "dst")
        Directory.CreateDirectory(Path.Combine(source, "sub"))
        Directory.CreateDirectory(destination)
        File.WriteAllText(Path.Combine(source, "a.txt"), "first file")
        File.WriteAllText(Path.Combine(source, "sub", "b.txt"), "second file")
        File.WriteAllBytes(Path.Combine(source, "empty.dat"), New Byte() {})
        ' The upper bound gives 2,097,152 + 32,000 = 2,129,152 bytes, which is 8 × 262,144 plus
        ' 32,000. Seed 7 makes the content the same on every run.
        Dim big(2 * 1024 * 1024 + 31999) As Byte
        Dim random As New Random(7)
        random.NextBytes(big)
        File.WriteAllBytes(Path.Combine(source, "big.bin"), big)
        ' A fixed UTC write time lets the copy's timestamp be compared exactly.
        File.SetLastWriteTimeUtc(Path.Combine(source, "a.txt"), New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc))

        SaveTask("rep1", source, destination)
        ' Written after the dialog saved the task, so this value replaces any ssize the save
        ' stored.
        Reg_WriteValue("agents\localhost\tasks\rep1", "ssize", 262144)
        Run("rep1")
        For Each f As String In {"a.txt", Path.Combine("sub", "b.txt"), "empty.dat", "big.bin"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(source, f)), File.ReadAllBytes(Path.Combine(destination, f)))
        Next
        ' The copied a.txt must keep the source's write time, not the time of the copy.
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), File.GetLastWriteTimeUtc(Path.Combine(destination, "a.txt")))
        Assert.NotEqual("FALSE", Reg_ReadValue("agents\localhost\tasks\rep1", "lastsuccessstart"))
        ' A finished, successful run leaves lastsuccessstart set and inconsistent at "FALSE".
        Assert.Equal("FALSE", Reg_ReadValue("agents\localhost\tasks\rep1", "inconsistent"))

        ' change 4 KB in the middle of the big file, add one file and delete another
        Dim change(4095) As Byte
        random.NextBytes(change)
        ' Offset 1,048,576 is exactly 4 × 262,144, so the 4,096 new bytes sit inside one
        ' 262,144-byte span of the file.
        change.CopyTo(big, 1024 * 1024)
        File.WriteAllBytes(Path.Combine(source, "big.bin"), big)
        File.WriteAllText(Path.Combine(source, "c.txt"), "added")
        ' Deleting from the source must also delete from the destination on the next run.
        File.Delete(Path.Combine(source, "a.txt"))
        Run("rep1")
        Assert.Equal(big, File.ReadAllBytes(Path.Combine(destination, "big.bin")))
        Assert.Equal("added", File.ReadAllText(Path.Combine(destination, "c.txt")))
        Assert.False(File.Exists(Path.Combine(destination, "a.txt")))
        ' The ceiling is 2,129,152 \ 4 = 532,288 bytes, so a run that resent the whole file fails
        ' this check.
        Assert.InRange(Long.Parse(Reg_ReadValue("agents\localhost\tasks\rep1", "networkused")), 1, big.Length \ 4)

        ' the last byte changed: the last chunk's 1000-byte sub chunks have 91 final pieces, not sfactor * ffactor = 96
        big(big.Length - 1) = big(big.Length - 1) Xor CByte(255)
        File.WriteAllBytes(Path.Combine(source, "big.bin"), big)
        Run("rep1")
        Assert.Equal(big, File.ReadAllBytes(Path.Combine(destination, "big.bin")))

        ' every chunk changed: the store takes the largest transfer set the sender builds
        random.NextBytes(big)
        File.WriteAllBytes(Path.Combine(source, "big.bin"), big)
        Run("rep1")
        Assert.Equal(big, File.ReadAllBytes(Path.Combine(destination, "big.bin")))
    End Sub

    <Fact>
    Public Sub TaskOptionsShapeTheCopy()
        Dim root As String = Path.Combine(Path.GetTempPath(), "jalvovel-opt-" & Guid.NewGuid.ToString("N"))
        Dim source As String = Path.Combine(root, "src")
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "kept.txt"), "kept")
        File.WriteAllText(Path.Combine(source, "skipped.log"), "excluded")
        Reg_WriteValue("filters\nologs\patterns", "*.log", "nothing")
        ' hashlimit 1 is in force for both runs and removed afterwards.
        Reg_WriteValue("settings", "hashlimit", 1)
        SaveTask("opt1", source, Path.Combine(root, "dst"), Sub(dialog)
                                                                 dialog.Excludes.Items.Add("nologs", True)
                                                                 dialog.preservePaths.Checked = True
                                                                 dialog.createSub.Checked = True
                                                                 ' With the Compression checkbox off, the saved value
                                                                 ' must be "0", which is checked right after.
                                                                 dialog.Compression.Checked = False
                                                             End Sub)
        Assert.Equal("0", Reg_ReadValue("agents\localhost\tasks\opt1", "compression"))
        Run("opt1")
        ' After the two runs, exactly one .hash file may be in the task folder.
        Run("opt1")
        Reg_DelValue("settings", "hashlimit")
        ' sub folder "agent task", then the source's whole path under its drive letter
        Dim taskfolder As String = Path.Combine(root, "dst", "localhost opt1")
        ' source starts with "/", so for /tmp/jalvovel-opt-x/src this is <dst>/localhost
        ' opt1/C/tmp/jalvovel-opt-x/src.
        Dim copied As String = Path.Combine(taskfolder, "C" & source)
        Assert.Equal("kept", File.ReadAllText(Path.Combine(copied, "kept.txt")))
        Assert.False(File.Exists(Path.Combine(copied, "skipped.log")))
        Assert.Single(Directory.GetFiles(taskfolder, "*.hash"))
    End Sub

    <Fact>
    Public Sub TaskFailsWhereTheStoreCannotCreateAFile()
        Dim root As String = Path.Combine(Path.GetTempPath(), "jalvovel-fail-" & Guid.NewGuid.ToString("N"))
        Dim source As String = Path.Combine(root, "src")
        Dim locked As String = Path.Combine(root, "dst", "sub")
        Directory.CreateDirectory(Path.Combine(source, "sub"))
        Directory.CreateDirectory(locked)
        File.WriteAllText(Path.Combine(source, "sub", "new.txt"), "new")
        SaveTask("fail1", source, Path.Combine(root, "dst"))
        ' chattr +i makes the sub folder immutable, so nothing can be created in it, including
        ' sub/new.txt. The Finally clears the flag whether or not the run fails.
        Process.Start("chattr", "+i """ & locked & """").WaitForExit()
        Try
            Run("fail1")
            ' The task's result is checked through the log line the service writes.
            Assert.True(host.WaitForLog("fail1 on localhost: failed"))
        Finally
            Process.Start("chattr", "-i """ & locked & """").WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub StoppedTaskEndsForcedAndInconsistent()
        Dim root As String = Path.Combine(Path.GetTempPath(), "jalvovel-stop-" & Guid.NewGuid.ToString("N"))
        Dim source As String = Path.Combine(root, "src")
        Directory.CreateDirectory(source)
        ' The upper bound 127 × 1,048,576 gives 133,169,153 bytes of seed-3 random data.
        Dim big(127 * 1024 * 1024) As Byte
        Call New Random(3).NextBytes(big)
        File.WriteAllBytes(Path.Combine(source, "large.bin"), big)
        SaveTask("stop1", source, Path.Combine(root, "dst"))
        Run("stop1", Sub()
                         ' Waits up to 60 seconds for the first progress message of stop1, so the
                         ' stop request reaches a task that is already copying.
                         Assert.NotNull(host.WaitFor(Function(m) m.StartsWith("progress|stop1|"), 60))
                         host.Send("StopAgentTask|localhost|stop1|")
                     End Sub)
        ' A stopped run must leave inconsistent and forced at "TRUE" and log that it was forced to
        ' stop.
        Assert.Equal("TRUE", Reg_ReadValue("agents\localhost\tasks\stop1", "inconsistent"))
        Assert.Equal("TRUE", Reg_ReadValue("agents\localhost\tasks\stop1", "forced"))
        Assert.True(host.WaitForLog("stop1 on localhost: forced to stop"))
    End Sub
End Class
