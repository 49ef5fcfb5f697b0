Imports System.Reflection
Imports System.Windows.Forms
Imports elvono.RegistryBits
Imports jalvovel
Imports Xunit

''' <summary>The frontend's dialogs as a user drives them: fields filled, then their handlers.</summary>
<Collection("service")>
Public Class FrontendTests

    ''' <summary>
    ''' Invokes the named private instance handler as the control's event would, with the given
    ''' sender and args. A misspelt name makes GetMethod return Nothing, so the call throws.
    ''' </summary>
    Private Shared Sub Handle(ByVal target As Object, ByVal handler As String, ByVal sender As Object, ByVal e As EventArgs)
        target.GetType.GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {sender, e})
    End Sub

    ''' <summary>Answers each message box a handler shows, as the user would, until disposed.</summary>
    Private Shared Function AnswerMessageBoxes() As Timer
        Dim answer As New Timer With {.Interval = 100}
        ' A Windows Forms Timer ticks on the UI thread's message loop, which a modal message box
        ' keeps pumping. Each tick therefore closes any open MessageBoxForm while the handler
        ' waits on it.
        AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList.ForEach(Sub(f) f.Close())
        ' The caller disposes the timer, which stops the ticks.
        answer.Start()
        Return answer
    End Function

    <Fact>
    Public Sub AddAgentStoresThePasswordHash()
        Dim dialog As New Agent_settings
        ' The dialog is set up as an add, with Tag "new" and the Add Agent title. The expected
        ' hash below is Base64 of MD5 over the ASCII bytes of the password.
        dialog.Tag = "new"
        dialog.Text = "Add Agent"
        dialog.agent_name.Text = "agent3"
        dialog.password.Text = "secret"
        Handle(dialog, "save_Click", dialog.save, EventArgs.Empty)
        Dim hash As Byte() = New Security.Cryptography.MD5CryptoServiceProvider().ComputeHash(Text.Encoding.ASCII.GetBytes("secret"))
        Assert.Equal(Convert.ToBase64String(hash), Reg_ReadValue("agents\agent3\settings", "pass"))
        Assert.Equal("0", Reg_ReadValue("agents\agent3\settings", "remote"))
        ' Deletes the agent so later tests in the collection do not see it.
        Reg_DelSubkey("agents\agent3")
    End Sub

    <Fact>
    Public Sub ANewShareAfterAnEditedOneStartsWithNoDomain()
        Reg_WriteValue("agents\agent9\network\filer", "domain", "CORP")
        ' The test sets the agent name on the default Agent_settings form instance, where the
        ' network dialog is expected to read it.
        Global.jalvovel.My.MyProject.Forms.Agent_settings.agent_name.Text = "agent9"
        Dim dialog As New NetworkSettings
        dialog.Tag = "filer"
        dialog.Show()
        Assert.Equal("CORP", dialog.domain_textbox.Text)
        dialog.Hide()
        ' Reusing the same dialog with Tag "new" must clear the domain left from showing "filer".
        dialog.Tag = "new"
        dialog.Show()
        Assert.Equal("", dialog.domain_textbox.Text)
        dialog.Close()
        Reg_DelSubkey("agents\agent9")
    End Sub

    <Fact>
    Public Sub ColumnClickSortsAscendingThenDescending()
        Dim main As New frontend
        main.CreateControl()
        ' Reading Handle forces the list view's window handle to exist, so the items added next
        ' belong to a created control before sorting.
        main.agent_listview.Handle.ToInt64()
        For Each name As String In {"beta", "alpha", "gamma"}
            main.agent_listview.Items.Add(name)
        Next
        ' Two clicks on column 0: the first sorts ascending, and the second on the same column
        ' reverses it.
        Handle(main, "lists_ColumnClick", main.agent_listview, New ColumnClickEventArgs(0))
        Assert.Equal({"alpha", "beta", "gamma"}, main.agent_listview.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        Handle(main, "lists_ColumnClick", main.agent_listview, New ColumnClickEventArgs(0))
        Assert.Equal({"gamma", "beta", "alpha"}, main.agent_listview.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Sub

    <Fact>
    Public Sub AnInventedLicenceKeyIsRefused()
        ' The key was not produced by the licence scheme, so ValidateKey must return False.
        Assert.False(New About().ValidateKey("Acme" & "admin@acme.test" & "5", "ABCDE-FGHIJ-KLMNO-PQRST"))
    End Sub

    <Fact>
    Public Sub RenamingAnExcludeListRenamesItInTheTasks()
        Reg_WriteValue("filters\old\patterns", "*.tmp", "nothing")
        ' The task's lists value joins names with "¬". After "old" is renamed, only that entry may
        ' change, giving "keep¬renamed".
        Reg_WriteValue("agents\localhost\tasks\l1", "lists", "keep¬old")
        Dim dialog As New Lists
        dialog.Name = "old"
        ' Name and Tag carry the list's current name, while ExcludeName holds the new one.
        dialog.Tag = "old"
        dialog.ExcludeName.Text = "renamed"
        dialog.Exclude_List_box.Items.Add("*.tmp")
        Handle(dialog, "ok_Click", dialog.ok, EventArgs.Empty)
        Assert.Equal("keep¬renamed", Reg_ReadValue("agents\localhost\tasks\l1", "lists"))
        Assert.False(Reg_CheckSubkey("filters\old"))
        Assert.Equal("nothing", Reg_ReadValue("filters\renamed\patterns", "*.tmp"))
        Reg_DelSubkey("agents\localhost\tasks\l1")
        Reg_DelSubkey("filters\renamed")
    End Sub

    <Fact>
    Public Sub TickingAFolderAfterItsDriveWasUntickedTicksItsSubfolders()
        Dim dialog As New browse
        dialog.browse_tree.CheckBoxes = True
        Dim drive As TreeNode = dialog.browse_tree.Nodes.Add("C:")
        Dim folder As TreeNode = drive.Nodes.Add("data")
        Dim subfolder As TreeNode = folder.Nodes.Add("old")
        dialog.Show()
        ' The sequence under test is ticking and then unticking the drive before ticking the
        ' folder; the subfolder must follow the folder.
        drive.Checked = True
        drive.Checked = False
        folder.Checked = True
        Assert.True(folder.Checked)
        Assert.True(subfolder.Checked)
        dialog.Close()
    End Sub

    <Fact>
    Public Sub ARenameWithNoTimeTickedKeepsTheSchedule()
        Reg_WriteValue("schedules\nightly\days", "day1", "nothing")
        Reg_WriteValue("schedules\nightly\times", "time2", "nothing")
        Dim dialog As New schedule_settings
        dialog.Name = "nightly"
        dialog.Tag = "nightly"
        dialog.Show()
        dialog.schedulename_box.Text = "weekly"
        ' Unticking time2 leaves the renamed schedule with no time. The save must then change
        ' nothing, keeping nightly and not creating weekly.
        dialog.time2.Checked = False
        Using AnswerMessageBoxes()
            ' The timer closes any message box the handler shows, so the call returns instead of
            ' waiting for a user.
            Handle(dialog, "save_Click", dialog.save, EventArgs.Empty)
        End Using
        Assert.Equal("nothing", Reg_ReadValue("schedules\nightly\times", "time2"))
        Assert.False(Reg_CheckSubkey("schedules\weekly"))
        dialog.Close()
        Reg_DelSubkey("schedules\nightly")
    End Sub

    <Fact>
    Public Sub AScheduleWithNoTimesOpens()
        ' Only days are written, with no times subkey, and the dialog must still open and tick
        ' day1.
        Reg_WriteValue("schedules\half\days", "day1", "nothing")
        Dim dialog As New schedule_settings
        dialog.Name = "half"
        dialog.Tag = "half"
        dialog.Show()
        Assert.True(dialog.day1.Checked)
        dialog.Close()
        Reg_DelSubkey("schedules\half")
    End Sub
End Class
