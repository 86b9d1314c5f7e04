Public Module MetadataSimpleScheduler
    ''' <summary>
    ''' Simple Scheduler:
    ''' | At currentTime, plenty of hours since lastRunTime
    ''' |                     Yes,start running
    ''' | At currentTime, but not enough hours since lastRunTime
    ''' |                     No, don't start running
    ''' | At currentTime, not in quiet time between quietStartTime and quietEndTime
    ''' |                     Yes,start running
    ''' | At quietStartTime, when hours since lastRunTime is > .. not start again
    ''' |                     No, don't start running
    ''' </summary>
    ''' <param name="lastRunTime">last time the job has been run</param>
    ''' <param name="hoursBetweenRun">hours to wait between each execution</param>
    ''' <param name="quietTimeStart">hour quiet time starts, between 0 and 23</param>
    ''' <param name="quietTimeEnd">hour quiet time ends, between 0 and 23</param>
    Public Function ShouldRunNow(currentTime As Date, lastRunTime As Date?, hoursBetweenRun As Integer?, quietTimeStart As Integer?, quietTimeEnd As Integer?) As Boolean
        ' The recent-run check comes first, and either check on its own is enough to stop the
        ' job.
        If IsPreventedFromRunningByRunningTooRecently(currentTime, lastRunTime, hoursBetweenRun) Then
            Return False
        End If
        If IsPreventedFromRunningByQuietTime(currentTime, quietTimeStart, quietTimeEnd) Then
            Return False
        End If
        Return True
    End Function

    Public Function IsPreventedFromRunningByRunningTooRecently(currentTime As Date, lastRunTime As Date?, hoursBetweenRun As Integer?) As Boolean
        ' A job with no recorded last run is never held back by this check.
        If lastRunTime IsNot Nothing Then
            ' hoursBetweenRun must have a value whenever lastRunTime does, or .Value throws.
            ' Example: a last run at 08:00 with 6 hours gives a limit of 14:00. The job is
            ' blocked at 13:59 and allowed at 14:00, because the comparison is strictly
            ' greater.
            Dim limitTime As DateTime = lastRunTime.Value.AddHours(hoursBetweenRun.Value)

            If limitTime > currentTime Then
                Return True
            End If
        End If

        Return False
    End Function

    Public Function IsPreventedFromRunningByQuietTime(currentTime As Date, quietTimeStart As Integer?, quietTimeEnd As Integer?) As Boolean
        ' Quiet time applies only when both hours are set and differ, so equal hours disable
        ' it.
        If quietTimeStart IsNot Nothing AndAlso quietTimeEnd IsNot Nothing AndAlso quietTimeStart <> quietTimeEnd Then
            Dim currentHour As Integer = currentTime.Hour

            If quietTimeEnd > quietTimeStart Then
                ' The start hour is inclusive and the end hour is exclusive. Example: start 1
                ' and end 5 block 01:00 through 04:59.
                If (currentHour >= quietTimeStart) And (currentHour < quietTimeEnd) Then
                    Return True
                End If
            End If
            ' Here the window wraps past midnight. Example: start 22 and end 6 block 22:00
            ' through 05:59.
            If quietTimeEnd < quietTimeStart Then
                If (currentHour < quietTimeEnd) OrElse (currentHour >= quietTimeStart) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

End Module
