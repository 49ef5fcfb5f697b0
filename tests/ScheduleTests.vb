Imports elvono
Imports elvono.RegistryBits
Imports Xunit

<Collection("service")>
Public Class ScheduleTests

    <Fact>
    Public Sub NextRunOfATaskComesFromItsSchedules()
        ' Clearing every schedule first means nothing can name n1, so the answer is the lower-case
        ' "never" while the task holds only its store value.
        Reg_DelSubkey("schedules")
        Reg_WriteValue("agents\localhost\tasks\n1", "store", "localhost")
        Assert.Equal("never", ycommon.WhenIsNextSchedule("localhost", "n1"))

        ' the next whole hour, on the day it falls on, across midnight and the week's end too
        Dim expected As Date = Now.AddHours(1)
        ' Ticked times and days are value names holding "nothing": "time" plus the hour, and "day"
        ' plus DayOfWeek as a number, with Sunday as 0. For example, at 23:30 on a Saturday,
        ' expected is 00:30 on Sunday, so time0 and day0 are written.
        Reg_WriteValue("schedules\s1\times", "time" & expected.Hour, "nothing")
        Reg_WriteValue("schedules\s1\days", "day" & CInt(expected.DayOfWeek), "nothing")
        ' The other six days are written "FALSE", so exactly one day is ticked.
        For d As Integer = 0 To 6
            If d <> CInt(expected.DayOfWeek) Then Reg_WriteValue("schedules\s1\days", "day" & d, "FALSE")
        Next
        ' s1 exists but does not list n1 yet, and the expected answer here is "Never",
        ' capitalised.
        Assert.Equal("Never", ycommon.WhenIsNextSchedule("localhost", "n1"))
        ' A schedule links a task by the value name "agent::task" under its tasks key.
        Reg_WriteValue("schedules\s1\tasks", "localhost::n1", "nothing")
        Dim nextrun As Date = ycommon.ScheduleNextRun("s1")
        ' Only the date and the hour are compared, because a schedule ticks whole hours and Now
        ' carries minutes.
        Assert.Equal(expected.Date, nextrun.Date)
        Assert.Equal(expected.Hour, nextrun.Hour)
        ' The text begins with the English day name and a space.
        Assert.StartsWith(expected.DayOfWeek.ToString & " ", ycommon.WhenIsNextSchedule("localhost", "n1"))
        ' a schedule with no ticked day leaves the next run as it is, read before or after the other
        Reg_WriteValue("schedules\s9\times", "time" & expected.Hour, "nothing")
        Reg_WriteValue("schedules\s9\tasks", "localhost::n1", "nothing")
        For Each emptied As String In {"s9", "s1"}
            For d As Integer = 0 To 6
                ' In the first pass only s9 is all "FALSE" and s1 keeps the expected day. In the
                ' second pass the two swap, so the same answer must come from either schedule.
                Reg_WriteValue("schedules\s1\days", "day" & d, If(emptied = "s1" Or d <> CInt(expected.DayOfWeek), "FALSE", "nothing"))
                Reg_WriteValue("schedules\s9\days", "day" & d, If(emptied = "s9" Or d <> CInt(expected.DayOfWeek), "FALSE", "nothing"))
            Next
            Assert.StartsWith(expected.DayOfWeek.ToString & " ", ycommon.WhenIsNextSchedule("localhost", "n1"))
        Next

        ' The scheduled flag overrides the schedules entirely.
        Reg_WriteValue("agents\localhost\tasks\n1", "scheduled", "1")
        Assert.Equal("On Connect", ycommon.WhenIsNextSchedule("localhost", "n1"))
        ' The keys are removed because every class in the "service" collection shares this
        ' registry.
        Reg_DelSubkey("agents\localhost\tasks\n1")
        Reg_DelSubkey("schedules")
    End Sub

    <Fact>
    Public Sub NextRunIsTheEarliestTickedHourOfTheNextTickedDay()
        Reg_DelSubkey("schedules")
        ' ticked: the hour after this one and the hour before it, only on the day after tomorrow
        Dim later As Integer = (Now.Hour + 1) Mod 24
        Dim earlier As Integer = (Now.Hour + 23) Mod 24
        ' Two days ahead, both ticked hours lie in the future, so the earliest one on that day is
        ' expected.
        Dim day As Date = Now.AddDays(2)
        Reg_WriteValue("schedules\s2\times", "time" & later, "nothing")
        Reg_WriteValue("schedules\s2\times", "time" & earlier, "nothing")
        For d As Integer = 0 To 6
            Reg_WriteValue("schedules\s2\days", "day" & d, If(d = CInt(day.DayOfWeek), "nothing", "FALSE"))
        Next
        Dim nextrun As Date = ycommon.ScheduleNextRun("s2")
        Assert.Equal(day.Date, nextrun.Date)
        ' At hour 23 this expects 0, and at hour 5 it expects 4.
        Assert.Equal(Math.Min(later, earlier), nextrun.Hour)
        Reg_DelSubkey("schedules")
    End Sub
End Class
