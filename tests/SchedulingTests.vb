Imports System.Globalization

''' <summary>
''' The tests read `ShouldRunNow` as taking the current time, the last run, a minimum number of
''' hours between runs, and a quiet start and end hour. Nothing for a value turns that check off.
''' </summary>
Public Class MetadataSimpleSchedulerTests
    ''' <summary>
    ''' Every case runs at 14:00, so the quiet-hour tests probe both edges of a window at that hour.
    ''' </summary>
    Private ReadOnly m_Now As New Date(2026, 1, 7, 14, 0, 0)

    <Fact>
    Public Sub RunTooRecentlyIsHeldBackUntilTheHoursHavePassed()
        Assert.False(MetadataSimpleScheduler.ShouldRunNow(m_Now, m_Now.AddHours(-5), 6, Nothing, Nothing))
        ' Exactly six hours after the last run is enough, so the gap check includes its limit:
        ' five hours fails, six hours passes.
        Assert.True(MetadataSimpleScheduler.ShouldRunNow(m_Now, m_Now.AddHours(-6), 6, Nothing, Nothing))
        Assert.True(MetadataSimpleScheduler.ShouldRunNow(m_Now, Nothing, Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub QuietTimeWithinADayIncludesItsStartAndExcludesItsEnd()
        Assert.False(MetadataSimpleScheduler.ShouldRunNow(m_Now, Nothing, Nothing, 14, 16))
        Assert.True(MetadataSimpleScheduler.ShouldRunNow(m_Now, Nothing, Nothing, 10, 14))
    End Sub

    <Fact>
    Public Sub QuietTimeAcrossMidnightCoversBothSides()
        ' With a window of 22 to 6, 23:00 and 05:00 both fall inside it and 14:00 does not, so a
        ' start hour above the end hour wraps past midnight.
        Assert.False(MetadataSimpleScheduler.ShouldRunNow(m_Now.Date.AddHours(23), Nothing, Nothing, 22, 6))
        Assert.False(MetadataSimpleScheduler.ShouldRunNow(m_Now.Date.AddHours(5), Nothing, Nothing, 22, 6))
        Assert.True(MetadataSimpleScheduler.ShouldRunNow(m_Now, Nothing, Nothing, 22, 6))
    End Sub

    <Fact>
    Public Sub EqualQuietHoursDisableQuietTime()
        Assert.True(MetadataSimpleScheduler.ShouldRunNow(m_Now, Nothing, Nothing, 14, 14))
    End Sub
End Class

Public Class ScheduleEventTests
    ' Monday 5 January 2026 at 09:00, the first Monday of its month.
    Private Shared ReadOnly s_Start As New Date(2026, 1, 5, 9, 0, 0)

    Public Sub New()
        ' `Summary` and `RelativeDayOfMonth` are compared as fixed text, so the thread culture is
        ' pinned for each test instance.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' The default event repeats daily, and the summaries below show its window running from 09:00
    ''' to 09:30.
    ''' </summary>
    Private Shared Function NewEvent(Optional schedule As Schedule = Nothing) As ScheduleEvent
        Return New ScheduleEvent(If(schedule, New Schedule(Schedule.ScheduleTypeEnum.ReportEmailer))) With {.Name = "Event", .StartPoint = s_Start}
    End Function

    <Fact>
    Public Sub ShouldEventOccurFiresOncePerOccurrence()
        Dim ev = NewEvent()
        Dim check = New Date(2026, 1, 7, 9, 10, 0)
        Assert.True(ev.ShouldEventOccur(check, check.AddDays(-1)))
        Assert.False(ev.ShouldEventOccur(check, check.AddMinutes(-5)))
        Assert.False(ev.ShouldEventOccur(check.AddMinutes(30), check.AddDays(-1)))
        ev.StartPoint = s_Start.AddSeconds(42)
        Assert.True(ev.ShouldEventOccur(check, check.AddDays(-1)))
    End Sub

    <Fact>
    Public Sub DailyEveryNDays()
        Dim ev = NewEvent()
        ' With `RepeatUnitCount` set to 2, days 2 after the start match, days 3 after do not, and
        ' a day before the start never matches.
        ev.RepeatUnitCount = 2
        Assert.True(ev.IsEventOccuring(New Date(2026, 1, 7, 9, 10, 0)))
        Assert.False(ev.IsEventOccuring(New Date(2026, 1, 8, 9, 10, 0)))
        Assert.False(ev.IsEventOccuring(New Date(2026, 1, 3, 9, 10, 0)))
        Assert.Equal("Every 2 days between 09:00 and 09:30", ev.Summary)
    End Sub

    <Fact>
    Public Sub WeeklyOnChosenDays()
        Dim ev = NewEvent()
        ev.RepeatType = ScheduleEvent.RepeatTypeEnum.Weeks
        ev.WeeklyRepeatDays = ScheduleEvent.DayToRepeatEnum.Monday Or ScheduleEvent.DayToRepeatEnum.Friday
        Assert.True(ev.IsEventOccuring(New Date(2026, 1, 9, 9, 10, 0)))
        Assert.False(ev.IsEventOccuring(New Date(2026, 1, 7, 9, 10, 0)))
        Assert.Equal("Every Monday, Friday between 09:00 and 09:30", ev.Summary)
        ' With a two-week cycle, the Monday one week after the start falls in the skipped week.
        ev.RepeatUnitCount = 2
        Assert.False(ev.IsEventOccuring(New Date(2026, 1, 12, 9, 10, 0)))
        Assert.Equal("Every 2 weeks, Every Monday, Friday between 09:00 and 09:30", ev.Summary)
    End Sub

    <Fact>
    Public Sub MonthlyOnTheSameDayAndOnTheRelativeWeekday()
        Dim ev = NewEvent()
        ev.RepeatType = ScheduleEvent.RepeatTypeEnum.Months
        ' Same-day mode matches the 5th of the next month. Relative mode instead matches that
        ' month's first Monday (the 2nd) and not its second Monday (the 9th).
        Assert.True(ev.IsEventOccuring(New Date(2026, 2, 5, 9, 10, 0)))
        Assert.False(ev.IsEventOccuring(New Date(2026, 2, 2, 9, 10, 0)))
        Assert.Equal("Monthly, on the 5th day between 09:00 and 09:30", ev.Summary)

        ev.MonthlyRepeatType = ScheduleEvent.MonthlyRepeatTypeEnum.RelativePosition
        Assert.True(ev.IsEventOccuring(New Date(2026, 2, 2, 9, 10, 0)))
        Assert.False(ev.IsEventOccuring(New Date(2026, 2, 9, 9, 10, 0)))
        Assert.Equal("Monthly, on the 1st Monday between 09:00 and 09:30", ev.Summary)
        Assert.Equal("On the 1st Monday of the Month.", ev.RelativeDayOfMonth)
    End Sub

    <Fact>
    Public Sub DurationLongerThanTheCycleWarnsThatTheEventWillNeverEnd()
        Dim ev = NewEvent()
        ' For a daily event the cycle is 24 hours: a 23-hour duration is accepted, while 25 hours
        ' sets `HasErrors`.
        ev.DurationType = ScheduleEvent.DurationTypeEnum.Hours
        ev.Duration = 23
        Assert.False(ev.HasErrors)
        ev.Duration = 25
        Assert.True(ev.HasErrors)
    End Sub

    <Fact>
    Public Sub NewScheduleRunsAndDescribesItselfThroughItsEvents()
        Dim schedule As New Schedule(Schedule.ScheduleTypeEnum.ReportEmailer) With {.Name = "Morning"}
        Assert.Equal("No Events", schedule.Description)
        Assert.False(schedule.ShouldRun(New Date(2026, 1, 7, 9, 10, 0)))

        Dim changed As New List(Of String)
        AddHandler schedule.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        schedule.Events.Add(NewEvent(schedule))

        Assert.Contains("Description", changed)
        Assert.Equal("Daily between 09:00 and 09:30", schedule.Description)
        Assert.True(schedule.ShouldRun(New Date(2026, 1, 7, 9, 10, 0), New Date(2026, 1, 6, 9, 10, 0)))
        Assert.False(schedule.ShouldRun(New Date(2026, 1, 7, 9, 10, 0), New Date(2026, 1, 7, 9, 5, 0)))
        Assert.False(schedule.ShouldRun(New Date(2026, 1, 7, 10, 0, 0)))
    End Sub
End Class
