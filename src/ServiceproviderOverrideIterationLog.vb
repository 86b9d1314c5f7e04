' Iteration log for the service provider override processor; it holds one late-loaded event
' collection and builds its events and summary text. The processor adds the event from its run to
' ScheduledServiceProviderOverrideTaskLog, which GetLogEventCollections exposes to the base class.
' GenerateDescription reads those collections back to summarise the iteration. Logs go to the
' ServiceProviderOverrideIterationLog table through the service connectivity.
Imports FenvoRix.Foundation

Public Class ServiceproviderOverrideIterationLog
    Inherits IterationLog

    Private m_ScheduledServiceProviderOverrideTaskLog As IterationLogEventCollection

    ''' <summary>
    ''' Table name for logging
    ''' </summary>
    Public Const SERVICE_PROVIDER_OVERRIDE_ITERATION_LOG_DATABASE_TABLE_NAME As String = "ServiceProviderOverrideIterationLog"

#Region "Event Types"

    Public Enum EventTypeEnum As Int32
        ' 100 - 200 Whole System
        ScheduledServiceProviderOverrideTasks = 100
    End Enum

#End Region

    ''' <summary>
    ''' On first access the base class late-loads events of type
    ''' ScheduledServiceProviderOverrideTasks into the field; later reads return the same
    ''' collection.
    ''' </summary>
    Public ReadOnly Property ScheduledServiceProviderOverrideTaskLog As IterationLogEventCollection
        Get
            If m_ScheduledServiceProviderOverrideTaskLog Is Nothing Then
                MyBase.EnsureLogEventsAreLateLoaded(EventTypeEnum.ScheduledServiceProviderOverrideTasks, m_ScheduledServiceProviderOverrideTaskLog)
            End If

            Return m_ScheduledServiceProviderOverrideTaskLog
        End Get
    End Property

    ''' <summary>
    ''' Writes the exception to the log file under a fixed description, then returns an event
    ''' carrying the exception message and flagged erroneous, so the iteration is marked as failed.
    ''' </summary>
    Public Function LogException(action As String, exception As Exception) As IterationLogEvent
        Dim description As String = "Error trying to clear override statutory requirements flag"

        LogFile.EnterException("ServiceproviderOverrideIterationLog.PerformIteration", exception, description)

        Dim result As IterationLogEvent = GenerateLogEvent(action, exception.Message)
        result.ErroneousEntry = True

        Return result

    End Function

    Public Function GenerateLogEvent(action As String, description As String) As IterationLogEvent

        Return New IterationLogEvent With {.ObjectAlias = "Service Provider Override",
            .Action = action,
            .Description = description}

    End Function

    ''' <summary>
    ''' Flattens every collection. No events means the run was not scheduled, because the processor
    ''' adds none when nothing was due; otherwise the text states with or without errors, e.g. one
    ''' event flagged erroneous gives "Iteration completed with errors."
    ''' </summary>
    Public Function GenerateDescription() As String

        Dim logEvents = GetLogEventCollections().SelectMany(Function(x) x).ToList()
        Dim erroneousEvents = logEvents.Where(Function(x) x.ErroneousEntry).Count()

        Dim result As String
        If logEvents.Count = 0 Then
            result = "Iteration completed, update not scheduled to run at this time"
        Else
            result = "Iteration completed " & If(erroneousEvents = 0, "without", "with") & " errors."
        End If

        Return result

    End Function

    Protected Overrides Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)

        Return New IterationLogEventCollection() {ScheduledServiceProviderOverrideTaskLog}

    End Function

    Protected Overrides ReadOnly Property DatabaseTableName() As String
        Get
            Return SERVICE_PROVIDER_OVERRIDE_ITERATION_LOG_DATABASE_TABLE_NAME
        End Get
    End Property

    ''' <summary>
    ''' Iteration logs for this processor are read and written through the service database
    ''' connectivity.
    ''' </summary>
    Protected Overrides Function GetGatewayConnectivity() As ConnectivitySqlConnection
        Return OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService
    End Function

#Region "Common Sortings"

    Public Shared Function GetSortByIterationStartDescending() As SortingSupporter(Of ServiceproviderOverrideIterationLog)
        Return SortingSupporter(Of ServiceproviderOverrideIterationLog).Create(IterationStartDescriptor.Name, ComponentModel.ListSortDirection.Descending)
    End Function

#End Region

End Class
