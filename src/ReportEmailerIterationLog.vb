' Records the per-item outcomes of one report-emailing iteration on top of the base IterationLog,
' with a single event collection for scheduled report tasks. LogException and GenerateLogEvent
' build events from a task, and GenerateDescription summarises every collection that
' GetLogEventCollections returns. The overrides tell the base class which table and SQL
' connectivity it persists to. A weakly cached sorter orders logs by iteration start, newest
' first.
Imports FenvoRix.Foundation

Public Class ReportEmailerIterationLog
    Inherits IterationLog

    Public ReadOnly Property ScheduledReportTaskLog As IterationLogEventCollection
        Get
            ' Loaded on first access by handing the still-empty field and its event type to the
            ' base class; later reads return the cached collection.
            If m_ScheduledReportTaskLog Is Nothing Then _
                EnsureLogEventsAreLateLoaded(EventTypeEnum.ScheduledReportTasks, m_ScheduledReportTaskLog)
            Return m_ScheduledReportTaskLog
        End Get
    End Property
    Private m_ScheduledReportTaskLog As IterationLogEventCollection

    ''' <summary>
    ''' Writes the full exception to the log file, then returns an event marked erroneous that
    ''' carries only the exception message. The event is not added to ScheduledReportTaskLog here,
    ''' so the caller must add it.
    ''' </summary>
    Public Function LogException(reportTask As ScheduledReportTask,
                                 action As String, exception As Exception) As IterationLogEvent
        Dim exceptionMessage = "Exception Encountered while trying to " + action + " for the Report Email """ +
                                reportTask.Name + """ that has an ID of """ + reportTask.ReportEmailID.ToString() +
                                """"
        LogFile.EnterException("ReportEmailProcessor.PerformIteration", exception, exceptionMessage)

        Dim logEvent = GenerateLogEvent(reportTask, action, exception.Message)
        logEvent.ErroneousEntry = True
        Return logEvent
    End Function

    Public Function GenerateLogEvent(reportTask As ScheduledReportTask, action As String, description As String) _
        As IterationLogEvent
        Return New IterationLogEvent With
        {
            .ObjectAlias = reportTask.Name,
            .Action = action,
            .Description = description
        }
    End Function

    Public Function GenerateDescription() As String
        ' Flattens every collection, so the counts cover all event types; for example, 5 events
        ' with 2 marked erroneous give "Iteration completed running through 5 item(s). 2 of which
        ' had issues."
        Dim allLogEvents = GetLogEventCollections.SelectMany(Function(x) x).ToList()
        Dim errors = allLogEvents.AsEnumerable.Count(Function(x) x.ErroneousEntry)

        Return $"Iteration completed running through {allLogEvents.Count().ToString("N0")} item(s). {errors.ToString("N0")} of which had issues."
    End Function

    ''' <summary>
    ''' Gets all properties that are derived from IterationLogEventCollection
    ''' </summary>
    Protected Overrides Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)
        ' Reading the property here triggers its late load, so summarising or saving through the
        ' base class loads these events first.
        Return {ScheduledReportTaskLog}
    End Function


    ''' <summary>
    ''' Database table where Iteration statuses are kept
    ''' </summary>
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return REPORT_EMAILER_ITERATION_LOG_DATABASE_TABLE_NAME
        End Get
    End Property
    Public Const REPORT_EMAILER_ITERATION_LOG_DATABASE_TABLE_NAME As String = "ReportEmailerIterationLog"

    ''' <summary>
    ''' Gets the sql connectivity to the gateway where data is stored
    ''' </summary>
    Protected Overrides Function GetGatewayConnectivity() As ConnectivitySqlConnection
        Return OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService
    End Function

    Private Shared m_SortByIterationStartDescending As WeakReference

    ''' <summary>
    ''' The sorter is held only through a weak reference, so it can be collected and rebuilt on a
    ''' later call. When a sorter is already stored by the time the new one is offered, the stored
    ''' instance is returned instead.
    ''' </summary>
    Public Shared Function GetSortByIterationStartDescending() As SortingSupporter(Of ReportEmailerIterationLog)
        If m_SortByIterationStartDescending Is Nothing Then _
            Threading.Interlocked.CompareExchange(m_SortByIterationStartDescending, New WeakReference(Nothing), Nothing)

        Dim supporter = DirectCast(m_SortByIterationStartDescending.Target, SortingSupporter(Of ReportEmailerIterationLog))
        If supporter Is Nothing Then
            supporter = SortingSupporter(Of ReportEmailerIterationLog).Create(
                IterationStartDescriptor.Name, ComponentModel.ListSortDirection.Descending)
            If Threading.Interlocked.CompareExchange(m_SortByIterationStartDescending.Target, supporter, Nothing) IsNot Nothing Then
                supporter = DirectCast(m_SortByIterationStartDescending.Target, SortingSupporter(Of ReportEmailerIterationLog))
            End If
        End If
        Return supporter
    End Function

    Public Enum EventTypeEnum
        ScheduledReportTasks
    End Enum
End Class
