' Keeps the log for one document-metadata caching iteration, with a single event category for
' scheduled caching tasks whose events are loaded from the database only when first read. The
' table name and gateway connection overrides tell the base log where it is stored. LogException
' and GenerateLogEvent build events for callers to record. GenerateDescription turns the loaded
' events into a one-line summary, or into an explanation of why nothing was scheduled.
Imports FenvoRix.Foundation

Public Class DocumentMetaDataCachingIterationLog
  Inherits IterationLog
  Public Const DOCUMENT_META_DATA_CACHING_ITERATION_LOG_DATABASE_TABLE_NAME As String = "DocumentMetaDataCachingIterationLog"
  ''' <summary>
  ''' Stays Nothing until the property below is first read; after that every read returns the same
  ''' collection.
  ''' </summary>
  Private m_ScheduledDocumentMetaDataCachingTaskLog As IterationLogEventCollection

  Public Enum EventTypeEnum
    ScheduledDocumentMetaDataCachingTasks
  End Enum

  Public ReadOnly Property ScheduledDocumentMetaDataCachingTaskLog As IterationLogEventCollection
    Get
      If m_ScheduledDocumentMetaDataCachingTaskLog Is Nothing Then
        ' The field is returned right after this base-class call, so whatever collection the call
        ' leaves for this event type is what callers and GetLogEventCollections see.
        EnsureLogEventsAreLateLoaded(EventTypeEnum.ScheduledDocumentMetaDataCachingTasks, m_ScheduledDocumentMetaDataCachingTaskLog)
      End If

      Return m_ScheduledDocumentMetaDataCachingTaskLog
    End Get
  End Property

  ''' <summary>
  ''' Writes the full exception to the log file under a fixed source name and generic message, but
  ''' the returned event carries only exception.Message and is flagged erroneous; it is not added to
  ''' any collection here.
  ''' </summary>
  Public Function LogException(action As String, exception As Exception) As IterationLogEvent
    Dim errorMessage = "Error trying to update Document metadata"
    LogFile.EnterException("DocumentMetaDataCachingIterationLog.PerformIteration", exception, errorMessage)
    Return GenerateLogEvent(action, exception.Message, True)
  End Function

  Public Function GenerateLogEvent(action As String, description As String, Optional erroneousEntry As Boolean = False) As IterationLogEvent
    Return New IterationLogEvent() With {
        .ObjectAlias = "Document Metadata Caching",
        .Action = action,
        .Description = description,
        .ErroneousEntry = erroneousEntry}
  End Function

  ''' <summary>
  ''' Flattens every event collection, which forces the late load. With no events, it explains each
  ''' scheduler condition that blocked the run (quiet time from Integer2/Integer3, recency from
  ''' AuditDate1/Integer1), each on its own line, so both can appear. Otherwise, for example 5
  ''' events with 1 erroneous, it gives "Iteration completed with errors."
  ''' </summary>
  Public Function GenerateDescription(documentMetaDataCachingServiceProcessorCode As OnSiteServiceCode) As String
    Dim logEventCollections As IEnumerable(Of IterationLogEventCollection) = GetLogEventCollections()
    Dim allLogEvents = logEventCollections.SelectMany(Function(x) x).ToList
    Dim erroneousEntryCount As Integer = allLogEvents.AsEnumerable.Count(Function(x) x.ErroneousEntry)
    Dim result As String
    If allLogEvents.Count = 0 Then
      Dim sb As New System.Text.StringBuilder(256)
      sb.Append("Iteration completed, update not scheduled to run at this time")
      If MetadataSimpleScheduler.IsPreventedFromRunningByQuietTime(Date.Now, documentMetaDataCachingServiceProcessorCode.Integer2, documentMetaDataCachingServiceProcessorCode.Integer3) Then
        sb.AppendLine()
        sb.Append("  - Currently in Quiet Time")
      End If
      If MetadataSimpleScheduler.IsPreventedFromRunningByRunningTooRecently(Date.Now, documentMetaDataCachingServiceProcessorCode.AuditDate1, documentMetaDataCachingServiceProcessorCode.Integer1) Then
        sb.AppendLine()
        sb.Append("  - Ran too recently")
      End If

      result = sb.ToString
    Else
      result = "Iteration completed " & If(erroneousEntryCount = 0, "without", "with") & " errors."
    End If

    Return result

  End Function

  Protected Overrides Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)
    ' Reads the property rather than the field so the events are late-loaded before being
    ' enumerated.
    Return New IterationLogEventCollection() {Me.ScheduledDocumentMetaDataCachingTaskLog}
  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return DOCUMENT_META_DATA_CACHING_ITERATION_LOG_DATABASE_TABLE_NAME
    End Get
  End Property

  Protected Overrides Function GetGatewayConnectivity() As ConnectivitySqlConnection
    Return OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService
  End Function

  Public Shared Function GetSortByIterationStartDescending() As SortingSupporter(Of DocumentMetaDataCachingIterationLog)
    ' Static local: built on the first call, then the same instance is returned to every later
    ' caller.
    Static sortingSupporter As SortingSupporter(Of DocumentMetaDataCachingIterationLog)
    If sortingSupporter Is Nothing Then
      sortingSupporter = Foundation.SortingSupporter(Of DocumentMetaDataCachingIterationLog).Create(IterationLog.IterationStartDescriptor.Name, ComponentModel.ListSortDirection.Descending)
    End If

    Return sortingSupporter
  End Function

End Class
