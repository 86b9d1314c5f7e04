''' <summary>
''' Checks the description text that three iteration-log types build from the events added to them.
''' For the report emailer log, the tests expect a count of all events and a separate count of those
''' made by LogException. The service provider override log and the document metadata caching log
''' say "not scheduled" while they hold no events, then "without errors" or "with errors" once they
''' do. GenerateDescription on the caching log takes a code, and the fields of that code decide
''' which reasons are added when nothing ran.
''' </summary>
Public Class IterationLogTests
    <Fact>
    Public Sub ReportEmailerLogCountsItemsAndIssues()
        Dim log As New ReportEmailerIterationLog
        ' A new log holds no events, so both counts are zero.
        Assert.Equal("Iteration completed running through 0 item(s). 0 of which had issues.", log.GenerateDescription())
        Dim task As New ScheduledReportTask With {.Name = "Weekly"}
        log.ScheduledReportTaskLog.Add(log.GenerateLogEvent(task, "Run Report Task", "Ran to completion."))
        log.ScheduledReportTaskLog.Add(log.LogException(task, "Sending Smtp Email", New InvalidOperationException("refused")))
        ' There are two events and only the one from LogException counts as an issue, which gives
        ' 2 items and 1 with issues.
        Assert.Equal("Iteration completed running through 2 item(s). 1 of which had issues.", log.GenerateDescription())
    End Sub

    <Fact>
    Public Sub ServiceProviderOverrideLogSaysWhetherItRanAndWithErrors()
        Dim log As New ServiceproviderOverrideIterationLog
        Assert.Equal("Iteration completed, update not scheduled to run at this time", log.GenerateDescription())
        log.ScheduledServiceProviderOverrideTaskLog.Add(log.GenerateLogEvent("Run", "Ran Successfully"))
        Assert.Equal("Iteration completed without errors.", log.GenerateDescription())
        log.ScheduledServiceProviderOverrideTaskLog.Add(log.LogException("Run", New InvalidOperationException("failed")))
        Assert.Equal("Iteration completed with errors.", log.GenerateDescription())
    End Sub

    <Fact>
    Public Sub DocumentMetaDataCachingLogGivesTheReasonsItDidNotRun()
        Dim now = Date.Now
        ' Integer1 = 5 with AuditDate1 = now makes the last run too recent. Integer2 = the current
        ' hour and Integer3 = the next hour put now inside the quiet window. Mod 24 wraps hour 23
        ' to 0, so at 23:40 the window is 23 to 0.
        Dim code As New OnSiteServiceCode With {.Integer1 = 5, .AuditDate1 = now, .Integer2 = now.Hour, .Integer3 = (now.Hour + 1) Mod 24}
        Dim log As New DocumentMetaDataCachingIterationLog
        Assert.Equal("Iteration completed, update not scheduled to run at this time" & Environment.NewLine & "  - Currently in Quiet Time" &
                     Environment.NewLine & "  - Ran too recently", log.GenerateDescription(code))
        ' A default code gives the bare sentence with no reasons added.
        Assert.Equal("Iteration completed, update not scheduled to run at this time", log.GenerateDescription(New OnSiteServiceCode))

        log.ScheduledDocumentMetaDataCachingTaskLog.Add(log.GenerateLogEvent("Run", "Ran Successfully"))
        ' Once any event exists, the reasons are not added, even with the same code.
        Assert.Equal("Iteration completed without errors.", log.GenerateDescription(code))
        log.ScheduledDocumentMetaDataCachingTaskLog.Add(log.LogException("Run", New InvalidOperationException("failed")))
        ' A single exception event is enough to change the text to "with errors".
        Assert.Equal("Iteration completed with errors.", log.GenerateDescription(code))
    End Sub
End Class
