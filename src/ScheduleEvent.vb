' Models a recurring schedule entry that is stored as one row of the ScheduleEvent table, keyed by
' its own ID together with its owning Schedule's ID. The entry holds a start time, a duration in
' minutes or hours, and a repeat rule of every N days, weeks or months. Weekly rules add a set of
' weekdays, and monthly rules use either the same day number or the same weekday position.
' Property setters normalise their input, raise change notifications for dependent text such as
' Summary, and re-check the duration against the repeat cycle. IsEventOccuring and
' ShouldEventOccur go through TryGetCalendarEvent, which walks back from the checked time to find
' the occurrence that covers it. GetSaveBuilder and GetLoadBuilder map the same descriptors to
' database columns.
Imports FenvoRix.Foundation

Public Class ScheduleEvent
   Inherits BusinessEntityBaseWithSavePattern

   Public Enum RepeatTypeEnum
      Days
      Weeks
      Months 'by day
   End Enum

   ''' <summary>
   ''' Bit flags, so any set of weekdays can be stored in one integer column and tested with
   ''' HasFlag.
   ''' </summary>
   <Flags>
   Public Enum DayToRepeatEnum
      ''' <summary>
      ''' -1 has every bit set, so HasFlag returns True for each single day, and GetSummaryEnd
      ''' reports it as "Every day".
      ''' </summary>
      All = -1
      None = 0
      Monday = 1
      Tuesday = 2
      Wednesday = 4
      Thursday = 8
      Friday = 16
      Saturday = 32
      Sunday = 64
   End Enum

   Public Enum MonthlyRepeatTypeEnum
      SameDay
      RelativePosition
   End Enum

   Public Enum DurationTypeEnum
      Minutes
      Hours
   End Enum

   Private m_Schedule As Schedule
   ''' <summary>
   ''' Nullable so the getter can fill it lazily, either from the loaded data key or with a new
   ''' Guid.
   ''' </summary>
   Private m_ScheduleEventID As Guid? 'Primary Key
   Private m_Name As String
   ''' <summary>
   ''' The constructor overwrites this with the current time truncated to the minute.
   ''' </summary>
   Private m_StartPoint As DateTime = DateTime.Now '(LocalTime as UTC)
   Private m_Duration As Integer = 30
   Private m_DurationType As DurationTypeEnum = DurationTypeEnum.Minutes
   ''' <summary>
   ''' Only consulted when RepeatType is Weeks.
   ''' </summary>
   Private m_WeeklyRepeatDays As DayToRepeatEnum
   ''' <summary>
   ''' Only consulted when RepeatType is Months.
   ''' </summary>
   Private m_MonthlyRepeatType As MonthlyRepeatTypeEnum
   Private m_RepeatType As RepeatTypeEnum
   Private m_RepeatUnitCount As Integer = 1

   ''' <summary>
   ''' One concrete occurrence produced by TryGetCalendarEvent, with fixed start and end times.
   ''' </summary>
   Public Class CalendarEvent
      Private m_Name As String
      Private m_StartTime As DateTime
      Private m_EndTime As DateTime

      Public Sub New(startTime As DateTime, endTime As DateTime, name As String)
         m_StartTime = startTime
         m_EndTime = endTime
         m_Name = name
      End Sub

      Public ReadOnly Property Name As String
         Get
            Return m_Name
         End Get
      End Property

      Public ReadOnly Property StartTime As DateTime
         Get
            Return m_StartTime
         End Get
      End Property

      Public ReadOnly Property EndTime As DateTime
         Get
            Return m_EndTime
         End Get
      End Property

      ''' <summary>
      ''' Both ends are inclusive, so a check made exactly at the end time still counts as inside
      ''' the occurrence.
      ''' </summary>
      Public Function IsEventOccuring(dateTimeToCheck As DateTime) As Boolean
         Return dateTimeToCheck >= m_StartTime And dateTimeToCheck <= m_EndTime
      End Function
   End Class

   ''' <summary>
   ''' The descriptors below are built from property lambdas and shared by the change notifications,
   ''' validation, the save builder and the load builder.
   ''' </summary>
   Public Shared ReadOnly ScheduleDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As ScheduleEvent) a.Schedule)

   Public Shared ReadOnly ScheduleEventIDDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(a As ScheduleEvent) a.ScheduleEventID)

   Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.Name)

   Public Shared ReadOnly StartPointDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.StartPoint)

   Public Shared ReadOnly DurationDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.Duration)

   Public Shared ReadOnly DurationTypeDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.DurationType)

   Public Shared ReadOnly WeeklyRepeatDaysDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.WeeklyRepeatDays)

   Public Shared ReadOnly MonthlyRepeatTypeDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.MonthlyRepeatType)

   Public Shared ReadOnly RepeatTypeDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.RepeatType)

   Public Shared ReadOnly RepeatUnitCountDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.RepeatUnitCount)

   Public Shared ReadOnly RelativeDayOfMonthDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.RelativeDayOfMonth)

   Public Shared ReadOnly SummaryDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As ScheduleEvent) x.Summary)

   Public Const SCHEDULE_EVENT_DATABASE_TABLE = "ScheduleEvent"

   ''' <summary>
   ''' The load factory in GetLoadBuilder uses this parameterless constructor, and the loaded
   ''' columns then overwrite these defaults. Seconds are dropped so that a fresh entry's start time
   ''' matches what the StartPoint setter would store.
   ''' </summary>
   Private Sub New()
      Dim n = DateTime.Now
      m_StartPoint = New DateTime(n.Year, n.Month, n.Day, n.Hour, n.Minute, 0)
      ' A new entry repeats by default on today's weekday, so a weekly rule has at least one day
      ' selected.
      m_WeeklyRepeatDays = ConvertDayOfWeekToDayRepeat(DateTime.Now.DayOfWeek)
   End Sub

   Public Sub New(owningSchedule As Schedule)
      Me.New()
      m_Schedule = owningSchedule
   End Sub

   ''' <summary>
   ''' The composite key is (event ID, schedule ID), matching the two primary-key columns in
   ''' GetSaveBuilder. Reading ScheduleEventID here creates and caches a new Guid if no key has been
   ''' loaded yet.
   ''' </summary>
   Protected Overrides Function GetNewDataKey() As DataKey
      Dim DK As New DataKey(Of Guid, Guid)()
      DK.Element1 = DK.GetNewElement(ScheduleEventIDDescriptor, ScheduleEventID)
      DK.Element2 = DK.GetNewElement(ScheduleDescriptor, Me.Schedule.ScheduleID)
      Return DK
   End Function

   <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ScheduleID")>
   Public ReadOnly Property Schedule As Schedule
      Get
         Return m_Schedule
      End Get
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
   Public ReadOnly Property ScheduleEventID As Guid
      Get
         If Not m_ScheduleEventID.HasValue Then
            ' Once read, the value is cached, so later key building and saving use the same ID.
            m_ScheduleEventID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
         End If
         Return m_ScheduleEventID.Value
      End Get
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=255, IsNullable:=False)>
   Public Property Name As String
      Get
         Return m_Name
      End Get
      Set(value As String)
         ' Null and empty values are kept as they are; anything else is trimmed before comparison,
         ' so " A " and "A" count as the same name.
         If Not String.IsNullOrEmpty(value) Then
            value = value.Trim()
         End If
         If String.Equals(m_Name, value) = False Then
            m_Name = value
            ValidateStringProperty(NameDescriptor, Name)
            OnPropertyChanged(NameDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="StartPointUTC")>
   Public Property StartPoint As DateTime
      Get
         Return m_StartPoint
      End Get
      Set(value As DateTime)
         ' Seconds and milliseconds are dropped, as in the constructor.
         value = value.AddTicks(-(value.Ticks Mod TimeSpan.TicksPerMinute))
         If Equals(m_StartPoint, value) = False Then
            m_StartPoint = value
            OnPropertyChanged(StartPointDescriptor)
            ' Summary and RelativeDayOfMonth are computed from StartPoint, so their listeners are
            ' told to re-read as well.
            OnPropertyChanged(SummaryDescriptor)
            OnPropertyChanged(RelativeDayOfMonthDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1)>
   Public Property Duration As Integer
      Get
         Return m_Duration
      End Get
      Set(value As Integer)
         ' Zero and negative durations are clamped to 1 rather than rejected.
         If value <= 0 Then
            value = 1
         End If
         If Equals(m_Duration, value) = False Then
            m_Duration = value
            ' This runs after assignment because ValidateDuration reads the new Duration and
            ' compares it with the repeat cycle.
            ValidateDuration()
            OnPropertyChanged(DurationDescriptor)
            OnPropertyChanged(SummaryDescriptor)
            OnPropertyChanged(RelativeDayOfMonthDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
   Public Property DurationType As DurationTypeEnum
      Get
         Return m_DurationType
      End Get
      Set(value As DurationTypeEnum)
         If Equals(m_DurationType, value) = False Then
            m_DurationType = value
            ' Switching between minutes and hours changes the real length of the event, so the
            ' cycle check is repeated.
            ValidateDuration()
            OnPropertyChanged(DurationTypeDescriptor)
            OnPropertyChanged(SummaryDescriptor)
            OnPropertyChanged(RelativeDayOfMonthDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
   Public Property WeeklyRepeatDays As DayToRepeatEnum
      Get
         Return m_WeeklyRepeatDays
      End Get
      Set(value As DayToRepeatEnum)
         If Not Equals(m_WeeklyRepeatDays, value) Then
            m_WeeklyRepeatDays = value
            OnPropertyChanged(WeeklyRepeatDaysDescriptor)
            OnPropertyChanged(SummaryDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
   Public Property MonthlyRepeatType As MonthlyRepeatTypeEnum
      Get
         Return m_MonthlyRepeatType
      End Get
      Set(value As MonthlyRepeatTypeEnum)
         If Not Equals(m_MonthlyRepeatType, value) Then
            m_MonthlyRepeatType = value
            OnPropertyChanged(MonthlyRepeatTypeDescriptor)
            OnPropertyChanged(SummaryDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
   Public Property RepeatType As RepeatTypeEnum
      Get
         Return m_RepeatType
      End Get
      Set(value As RepeatTypeEnum)
         If Not Equals(m_RepeatType, value) Then
            m_RepeatType = value
            OnPropertyChanged(RepeatTypeDescriptor)
            OnPropertyChanged(SummaryDescriptor)
         End If
      End Set
   End Property

   <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1)>
   Public Property RepeatUnitCount As Integer
      Get
         Return m_RepeatUnitCount
      End Get
      Set(value As Integer)
         ' Clamped like Duration, because IsDateIntervalValid divides by this count with Mod, and
         ' a zero count would fail there.
         If value <= 0 Then
            value = 1
         End If
         If Not Equals(m_RepeatUnitCount, value) Then
            m_RepeatUnitCount = value
            ValidateIntegerProperty(RepeatUnitCountDescriptor, RepeatUnitCount)
            OnPropertyChanged(RepeatUnitCountDescriptor)
            OnPropertyChanged(SummaryDescriptor)
         End If
      End Set
   End Property

   Public ReadOnly Property StartDate As DateTime
      Get
         Return StartPoint.Date
      End Get
   End Property

   ''' <summary>
   ''' Derived from StartPoint plus the duration. For example, 23:30 plus 90 minutes gives 01:00 on
   ''' the next day, so EndDate differs from StartDate.
   ''' </summary>
   Public ReadOnly Property EndPoint As DateTime
      Get
         Return StartPoint + GetDurationAsTimespan()
      End Get
   End Property

   Public ReadOnly Property EndDate As DateTime
      Get
         Return EndPoint.Date
      End Get
   End Property

   <BusinessEntityPropertyDescriptor>
   Public ReadOnly Property RelativeDayOfMonth As String
      Get
         ' Built from StartPoint's date. A date on the 15th whose weekday first falls on the 1st
         ' gives occurrence count 3, followed by that weekday's name.
         Return $"On the {GetDayOfWeekOccuranceCount(StartDate).ToStringWithSuffix} {StartDate.DayOfWeek.ToString} of the Month."
      End Get
   End Property

   <BusinessEntityPropertyDescriptor>
   Public ReadOnly Property Summary As String
      Get
         Dim sb = New Text.StringBuilder(256)
         ' The end time gets the "g" format, which includes the date, only when the event ends on
         ' a later day than it starts; otherwise both times use the short "t" format.
         sb.Append(GetRepeaterSummary(StartDate)).Append(" between ").
             Append(StartPoint.ToString("t")).Append(" and ").
             Append(EndPoint.ToString(If(StartDate.Date = EndDate.Date, "t", "g")))
         Return sb.ToString()
      End Get
   End Property

   ''' <summary>
   ''' Weekly with a count of 1 has no beginning, so the day list stands alone, and daily has no
   ''' end, so the beginning stands alone; otherwise both parts are joined, as in "Every 2 weeks,
   ''' Every Monday, Friday".
   ''' </summary>
   Private Function GetRepeaterSummary(startDate As DateTime) As String
      Dim s = GetSummaryBeginning()
      Dim e = GetSummaryEnd(startDate)
      If Not String.IsNullOrEmpty(s) Then
         Return If(String.IsNullOrEmpty(e), s, $"{s}, {e}")
      End If
      Return e
   End Function

   Private Function GetSummaryBeginning() As String
      Select Case RepeatType
         Case RepeatTypeEnum.Days
            ' A count of 1 gives a single word; larger counts use N0 formatting, for example
            ' "Every 2 days".
            Return If(RepeatUnitCount = 1, "Daily", $"Every {RepeatUnitCount:N0} days")
         Case RepeatTypeEnum.Weeks
            If RepeatUnitCount = 1 Then
               Return Nothing
            Else
               Return $"Every {RepeatUnitCount:N0} weeks"
            End If
         Case RepeatTypeEnum.Months
            Return If(RepeatUnitCount = 1, "Monthly", $"Every {RepeatUnitCount:N0} months")
         Case Else
            Throw New NotImplementedException($"Value ""{RepeatType.ToString}"" not implemented.")
      End Select
   End Function

   Private Function GetSummaryEnd(startDate As DateTime) As String
      Select Case RepeatType
         Case RepeatTypeEnum.Weeks
            ' All and None are removed so that only the seven single-day flags remain. They are
            ' listed in enum order, from Monday to Sunday.
            Dim AllDays = [Enum].GetValues(GetType(DayToRepeatEnum)).OfType(Of DayToRepeatEnum)().Except(
                                                                      {DayToRepeatEnum.All, DayToRepeatEnum.None})
            Dim DaysChecked = AllDays.Where(Function(d) WeeklyRepeatDays.HasFlag(d))
            If DaysChecked.IsNullOrEmpty() Then
               Return "On no particular day"
            Else
               ' When all seven days are set, either one by one or through All, "Every day"
               ' replaces a seven-name list.
               If DaysChecked.Count = 7 Then
                  Return "Every day"
               Else
                  Return $"Every {String.Join(", ", DaysChecked.Select(Function(vd) vd.ToString))}"
               End If
            End If
         Case RepeatTypeEnum.Months
            Select Case MonthlyRepeatType
               Case MonthlyRepeatTypeEnum.SameDay
                  ' SameDay uses the start date's day number; RelativePosition uses the weekday
                  ' and its occurrence count within the month, as IsEventStartingOnDay does.
                  Return $"on the {startDate.Day.ToStringWithSuffix} day"
               Case MonthlyRepeatTypeEnum.RelativePosition
                  Return $"on the {GetDayOfWeekOccuranceCount(startDate).ToStringWithSuffix()} {startDate.DayOfWeek.ToString()}"
               Case Else
                  Throw New NotImplementedException("Value """ & CInt(MonthlyRepeatType) & """ not implemented.")
            End Select
         Case RepeatTypeEnum.Days
            Return Nothing
         Case Else
            Throw New NotImplementedException($"Value ""{RepeatType.ToString}"" not implemented.")
      End Select
   End Function

   ''' <summary>
   ''' System.DayOfWeek starts at Sunday = 0, but the flag values start at Monday = 1, so each day
   ''' is mapped by name rather than by number.
   ''' </summary>
   Public Shared Function ConvertDayOfWeekToDayRepeat(dayOfWeek As DayOfWeek) As DayToRepeatEnum
      Select Case dayOfWeek
         Case DayOfWeek.Monday
            Return DayToRepeatEnum.Monday
         Case DayOfWeek.Tuesday
            Return DayToRepeatEnum.Tuesday
         Case DayOfWeek.Thursday
            Return DayToRepeatEnum.Thursday
         Case DayOfWeek.Wednesday
            Return DayToRepeatEnum.Wednesday
         Case DayOfWeek.Friday
            Return DayToRepeatEnum.Friday
         Case DayOfWeek.Saturday
            Return DayToRepeatEnum.Saturday
         Case DayOfWeek.Sunday
            Return DayToRepeatEnum.Sunday
         Case Else
            ' All seven DayOfWeek values are matched above, so only an out-of-range cast value
            ' reaches this branch.
            Throw New NotImplementedException($"Day of Week ""{dayOfWeek.ToString}"" not implemented.")
      End Select
   End Function


   ''' <summary>
   ''' Edge-triggered: True only for the first check that falls inside an occurrence. With an
   ''' occurrence from 09:00 to 09:30, a last run at 08:55 and a check at 09:01, the result is True.
   ''' A later check at 09:05 with the last run at 09:01 gives False.
   ''' </summary>
   Public Function ShouldEventOccur(dateTimeToCheck As DateTime, lastRunTime As DateTime) As Boolean
      Dim CE = TryGetCalendarEvent(dateTimeToCheck)
      If CE Is Nothing Then Return False

      ' lastRunTime is tested against the occurrence found for dateTimeToCheck, so a last run
      ' inside an earlier occurrence still lets this one fire.
      Return CE.IsEventOccuring(dateTimeToCheck) And (Not CE.IsEventOccuring(lastRunTime))
   End Function

   Public Function IsEventOccuring(dateTimeToCheck As DateTime) As Boolean
      Dim CE = TryGetCalendarEvent(dateTimeToCheck)
      If CE Is Nothing Then Return False

      Return CE.IsEventOccuring(dateTimeToCheck)
   End Function

   ''' <summary>
   ''' Finds the first day in the month with the same weekday, then counts whole weeks from it. The
   ''' result ranges from 1 to 5.
   ''' </summary>
   Private Function GetDayOfWeekOccuranceCount(dateToCheck As DateTime) As Integer
      Dim StartOfMonth = DateSerial(dateToCheck.Year, dateToCheck.Month, 1)
      Do While StartOfMonth.DayOfWeek <> dateToCheck.DayOfWeek
         StartOfMonth = StartOfMonth.AddDays(1)
      Loop
      ' The difference is always a multiple of 7. For example, on the 23rd with the first matching
      ' weekday on the 2nd, (23 - 2) / 7 = 3, plus 1 gives 4.
      Return CInt(Math.Floor((dateToCheck.Day - StartOfMonth.Day) / 7.0)) + 1
   End Function

   ''' <summary>
   ''' This is a date-only test: the time of day is matched separately in DoesEventStartAtDateTime.
   ''' The interval test comes first and rules out dates before the start or off the N-unit cycle.
   ''' The per-type checks below then narrow the result to the chosen day of the month or of the
   ''' week.
   ''' </summary>
   Private Function IsEventStartingOnDay(initialEventStartDate As DateTime, dateToCheck As DateTime) As Boolean
      If Not IsDateIntervalValid(initialEventStartDate, dateToCheck) Then
         Return False
      End If
      Select Case RepeatType
         Case RepeatTypeEnum.Months
            Select Case MonthlyRepeatType
               Case MonthlyRepeatTypeEnum.SameDay
                  If Not dateToCheck.Day = initialEventStartDate.Day Then
                     Return False
                  End If
               Case MonthlyRepeatTypeEnum.RelativePosition
                  If Not initialEventStartDate.DayOfWeek = dateToCheck.DayOfWeek Then
                     Return False
                  End If
                  ' Matching the weekday alone is not enough; for example, a start on the 2nd
                  ' Tuesday also needs the checked Tuesday to be the 2nd in its month.
                  If Not GetDayOfWeekOccuranceCount(initialEventStartDate) = GetDayOfWeekOccuranceCount(dateToCheck) Then
                     Return False
                  End If
               Case Else
                  Throw New NotImplementedException($"RepeatType ""{RepeatType.ToString}"" not implemented.")
            End Select
         Case RepeatTypeEnum.Weeks
            ' Weekly rules need the checked date's weekday flag to be set; the week cycle itself
            ' has already been checked in IsDateIntervalValid.
            If Not WeeklyRepeatDays.HasFlag(ConvertDayOfWeekToDayRepeat(dateToCheck.DayOfWeek)) Then
               Return False
            End If
         Case RepeatTypeEnum.Days
            'No check needed.
         Case Else
            Throw New NotImplementedException($"Repeat Type ""{RepeatType.ToString}"" not implemented.")
      End Select
      Return True
   End Function

   ''' <summary>
   ''' The start takes its date from startDate and its time of day from StartPoint. The end is
   ''' measured from startDate itself, so any seconds that startDate carries also appear in EndTime.
   ''' </summary>
   Private Function CreateNewCalendarEvent(startDate As DateTime) As CalendarEvent
      Dim NewStartTime = New DateTime(startDate.Year, startDate.Month, startDate.Day, StartPoint.Hour, StartPoint.Minute, StartPoint.Second)
      Return New CalendarEvent(NewStartTime, startDate + GetDurationAsTimespan(), Name)
   End Function

   ''' <summary>
   ''' Counts whole units from the first start date to the checked date, compared without time of
   ''' day. A date passes if the count is not negative and is a multiple of RepeatUnitCount.
   ''' </summary>
   Private Function IsDateIntervalValid(initialEventStartDate As DateTime, dateToCheck As DateTime) As Boolean
      Dim DI As DateInterval
      Select Case RepeatType
         Case RepeatTypeEnum.Days : DI = DateInterval.Day
         Case RepeatTypeEnum.Months : DI = DateInterval.Month
         ' DateDiff with Weekday counts whole 7-day spans rather than calendar weeks. For example,
         ' with a start on a Monday and a count of 2, a Wednesday 2 days later gives 0 and passes,
         ' while one 9 days later gives 1 and fails.
         Case RepeatTypeEnum.Weeks : DI = DateInterval.Weekday
         Case Else
            Throw New NotImplementedException($"Repeat Type ""{RepeatType.ToString}"" not implemented.")
      End Select
      Dim difference = DateDiff(DI, initialEventStartDate.Date, dateToCheck.Date)
      Return difference >= 0 And (difference Mod RepeatUnitCount = 0)
   End Function

   Private Function GetDurationAsTimespan() As TimeSpan
      Select Case DurationType
         Case DurationTypeEnum.Minutes
            Return New TimeSpan(0, Duration, 0)
         Case DurationTypeEnum.Hours
            Return New TimeSpan(Duration, 0, 0)
         Case Else
            Throw New NotImplementedException($"DurationType ""{DurationType.ToString}"" not implemented.")
      End Select
   End Function

   ''' <summary>
   ''' Used by ValidateDuration to decide whether one occurrence could still be running when the
   ''' next begins.
   ''' </summary>
   Private Function GetRepeatCycleAsTimeSpan() As TimeSpan
      Select Case RepeatType
         Case RepeatTypeEnum.Days
            Return New TimeSpan(RepeatUnitCount, 0, 0, 0)
         Case RepeatTypeEnum.Months
            ' A month is taken as 30 days here, so "every 2 months" counts as a 60-day cycle.
            Return New TimeSpan(30 * RepeatUnitCount, 0, 0, 0)
         Case RepeatTypeEnum.Weeks
            Return New TimeSpan(7 * RepeatUnitCount, 0, 0, 0)
         Case Else
            Throw New NotImplementedException($"RepeatType ""{RepeatType.ToString} not implemented.")
      End Select
   End Function

   ''' <summary>
   ''' Walks backwards from dateToCheck, one candidate start at StartPoint's time of day after
   ''' another, until the walked-back distance reaches the event's duration. The first candidate
   ''' where the repeat rule lets an occurrence start becomes the result. Nothing is returned when
   ''' no start lies within one duration before dateToCheck.
   ''' </summary>
   Private Function TryGetCalendarEvent(dateToCheck As DateTime) As CalendarEvent

      Dim durationExtractor As Func(Of TimeSpan, Double)
      Select Case DurationType
         Case DurationTypeEnum.Hours
            durationExtractor = Function(x) x.TotalHours
         Case DurationTypeEnum.Minutes
            durationExtractor = Function(x) x.TotalMinutes
         Case Else
            Throw New NotImplementedException($"Duration Type ""{DurationType.ToString}"" not implemented.")
      End Select

      Dim DurationLeft = GetDurationAsTimespan()
      Dim CurrentDate = dateToCheck
      ' Take a start at 09:00, a 90-minute duration and a check at 10:15. The first step moves
      ' back 1:15 to 09:00 and leaves 15 minutes. If that day is not valid, the next step moves
      ' back 24 hours, the remaining time goes negative, and the loop ends.
      While durationExtractor(DurationLeft) > 0
         If (DoesEventStartAtDateTime(CurrentDate)) Then
            Return CreateNewCalendarEvent(CurrentDate)
         End If

         ' Each step lands exactly on StartPoint's time of day, so the next
         ' DoesEventStartAtDateTime call compares like with like.
         Dim Adjustment = HowFarShouldDateBePushedBack(StartPoint.TimeOfDay, CurrentDate)
         CurrentDate -= Adjustment
         DurationLeft = DurationLeft.Subtract(Adjustment)
      End While

      Return Nothing 'Event doesn't occur.
   End Function

   ''' <summary>
   ''' Returns the distance back to the previous StartPoint time of day. When the time is already at
   ''' or before that time, the distance reaches into the day before.
   ''' </summary>
   Private Function HowFarShouldDateBePushedBack(timeOfDate As TimeSpan, dateToCalculate As DateTime) As TimeSpan
      If dateToCalculate.TimeOfDay <= timeOfDate Then
         ' An exact match gives a full 24 hours. Without it, the walk would never leave a
         ' candidate that has just been rejected.
         Return dateToCalculate.TimeOfDay.Add(New TimeSpan(1, 0, 0, 0)) - StartPoint.TimeOfDay
      Else
         Return dateToCalculate.TimeOfDay - StartPoint.TimeOfDay
      End If
   End Function

   Private Function DoesEventStartAtDateTime(dateTimeToCheck As DateTime) As Boolean
      ' Seconds are ignored, so a check at 09:00:30 still matches a 09:00 start.
      Dim TS = New TimeSpan(dateTimeToCheck.Hour, dateTimeToCheck.Minute, 0)
      If StartPoint.TimeOfDay <> TS Then
         Return False
      End If
      Return IsEventStartingOnDay(StartPoint, dateTimeToCheck)
   End Function


   Protected Overrides ReadOnly Property DatabaseTableName As String
      Get
         Return SCHEDULE_EVENT_DATABASE_TABLE
      End Get
   End Property

   ''' <summary>
   ''' Both ID columns are flagged as primary key, matching the two elements in GetNewDataKey.
   ''' StartPoint goes through the UTC date column helper.
   ''' </summary>
   Protected Overrides Function GetSaveBuilder() As SqlBuilder
      Dim SB = MyBase.GetSaveBuilder()
      SB.AddColumn(ScheduleEventIDDescriptor, ScheduleEventID).IsPrimaryKeyColumn = True
      SB.AddColumn(ScheduleDescriptor, Schedule.ScheduleID).IsPrimaryKeyColumn = True
      SB.AddColumn(NameDescriptor, Name)
      SB.AddUtcDateColumn(StartPointDescriptor, StartPoint)
      SB.AddColumn(DurationDescriptor, Duration)
      SB.AddColumn(DurationTypeDescriptor, DurationType)
      SB.AddColumn(RepeatTypeDescriptor, RepeatType)
      SB.AddColumn(WeeklyRepeatDaysDescriptor, WeeklyRepeatDays)
      SB.AddColumn(MonthlyRepeatTypeDescriptor, MonthlyRepeatType)
      SB.AddColumn(RepeatUnitCountDescriptor, RepeatUnitCount)
      Return SB.GetSelf()
   End Function

   ''' <summary>
   ''' Each loaded row's ScheduleID is resolved against the given schedules, so the list must
   ''' contain the owner of every row returned.
   ''' </summary>
   Protected Shared Function GetLoadBuilder(schedules As List(Of Schedule)) As SqlLoadBuilderWithContext(Of ScheduleEvent)
      Dim LB = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of ScheduleEvent)()
      ' ToDictionary throws if two schedules share an ID, and the lookup on the loading line below
      ' throws if a row's ScheduleID is not in the list.
      Dim DictSchedules = schedules.ToDictionary(Function(s) s.ScheduleID)
      LB.DatabaseTable = SCHEDULE_EVENT_DATABASE_TABLE

      ' Rows are created through the private constructor, and the two key elements are read in the
      ' same order as in GetNewDataKey.
      With LB.GetAndSetEntityFactory(Of Guid, Guid)(Function() New ScheduleEvent(), KeyCanBeNull:=False)
         .AddDataKeyElement(ScheduleEventIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)
         .AddDataKeyElement(ScheduleDescriptor, Sub(x, valueFromDatabase) x.Element2 = valueFromDatabase)
      End With


      ' The loaders write the fields directly, so no clamping, trimming, validation or change
      ' notification runs while a row is loaded.
      LB.AddColumn(ScheduleDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Guid) x.m_Schedule = DictSchedules(valueFromDatabase))
      LB.AddColumn(NameDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As String) x.m_Name = valueFromDatabase)
      ' The value is read as a nullable type but unwrapped with .Value, so a null StartPointUTC in
      ' the database would throw here.
      LB.AddUtcDateColumn(StartPointDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As DateTime?) x.m_StartPoint = valueFromDatabase.Value)
      LB.AddColumn(DurationDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_Duration = valueFromDatabase)
      LB.AddColumn(DurationTypeDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_DurationType = CType(valueFromDatabase, DurationTypeEnum))
      LB.AddColumn(WeeklyRepeatDaysDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_WeeklyRepeatDays = CType(valueFromDatabase, DayToRepeatEnum))
      LB.AddColumn(MonthlyRepeatTypeDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_MonthlyRepeatType = CType(valueFromDatabase, MonthlyRepeatTypeEnum))
      LB.AddColumn(RepeatUnitCountDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_RepeatUnitCount = valueFromDatabase)
      LB.AddColumn(RepeatTypeDescriptor, Sub(x As ScheduleEvent, valueFromDatabase As Integer) x.m_RepeatType = CType(valueFromDatabase, RepeatTypeEnum))
      Return LB.GetSelf()
   End Function

   Public Shared Function Load(schedules As List(Of Schedule),
                               sqlConn As SqlClient.SqlConnection,
                               Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of ScheduleEvent)
      Return GetLoadBuilder(schedules).Load(sqlConn, sqlTrans)
   End Function

   Public Shared Function LoadSchedulesEvents(schedule As Schedule,
                                              sqlConn As SqlClient.SqlConnection,
                                              Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of ScheduleEvent)
      ' Restricts the shared load builder to a single schedule by adding a ScheduleID filter.
      Dim LB = GetLoadBuilder({schedule}.ToList())
      LB.WhereBuilder.Where(ScheduleDescriptor, Op.Equals, schedule.ScheduleID)
      Return LB.Load(sqlConn, sqlTrans)
   End Function

   ''' <summary>
   ''' Re-runs each property check in turn, then raises OnEntityChanged once at the end.
   ''' </summary>
   Public Overrides Sub Validate()
      MyBase.Validate()
      ValidateStringProperty(NameDescriptor, Name)
      ValidateIntegerProperty(RepeatUnitCountDescriptor, RepeatUnitCount)
      ValidateDuration()

      OnEntityChanged()
   End Sub

   ''' <summary>
   ''' The integer check runs first; the cycle comparison is only made when that check left no error
   ''' on Duration.
   ''' </summary>
   Private Sub ValidateDuration()
      ValidateIntegerProperty(DurationDescriptor, Duration)

      'Only check if valid if other checks pass.
      If Not HasError(DurationDescriptor) Then
         Dim warning As String = Nothing
         ' For example, a daily rule with a 25-hour duration has a 24-hour cycle that is shorter
         ' than the event, so the warning is set. Otherwise the error is set to Nothing.
         If GetRepeatCycleAsTimeSpan() < GetDurationAsTimespan() Then
            warning = "Event will never end."
         End If
         SetError(DurationDescriptor, warning)
      End If
   End Sub
End Class
