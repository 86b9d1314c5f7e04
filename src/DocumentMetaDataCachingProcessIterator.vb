' Runs one scheduled pass of document metadata caching and records it as an iteration log.
' PerformIteration opens the service and companion connections. PerformIterations wraps the work
' in a log and turns an escaping exception into an erroneous event. The private PerformIteration
' runs the update inside one transaction per connection and saves both codes.
' UpdateCachedMetaDataForDocuments checks whether the schedule is due, sends the update command
' through the mediator and stamps the run time on both codes; the first item of its tuple decides
' which log event, if any, is written.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSite.Application.Documents.Commands.UpdateAllDocumentMetaData
Imports FenvoRix.OnSiteBusinessEntities
Imports MediatR
Imports System.Data.SqlClient

Public NotInheritable Class DocumentMetaDataCachingProcessIterator
    Implements iProcessorIterator

    Private m_OnSiteCompanionConnectivity As ConnectivitySqlConnection
    Private m_OnSiteServiceConnectivity As ConnectivitySqlConnection
    ''' <summary>
    ''' Service-side code whose Integer1, Integer2 and Integer3 are handed to the scheduler and
    ''' whose AuditDate1 holds the last run time; it is saved through the service transaction each
    ''' time the save step is reached.
    ''' </summary>
    Private m_DocumentMetaDataCachingServiceProcessorCode As OnSiteServiceCode
    ''' <summary>
    ''' Companion-side code that receives the run time in UTC in Date1 and is saved through the
    ''' companion transaction.
    ''' </summary>
    Private m_DocumentMetaDataCachingOnSiteCode As Code
    ''' <summary>
    ''' When set, the schedule check no longer gates the run, and the log description names this
    ''' user as having run it manually.
    ''' </summary>
    Private m_RunOnceOverrideUser As User

    Private m_Mediator As IMediator
    ''' <summary>
    ''' GetValueOrDefault turns an unset AuditDate1 into the default Date value, so the scheduler
    ''' receives a date rather than Nothing.
    ''' </summary>
    Private ReadOnly Property LastRunTime() As Date?
        Get
            Return m_DocumentMetaDataCachingServiceProcessorCode.AuditDate1.GetValueOrDefault()
        End Get
    End Property

    Public Sub New(onSiteServiceConnectivity As ConnectivitySqlConnection,
                   onSiteCompanionConnectivity As ConnectivitySqlConnection,
                   documentMetaDataCachingServiceProcessorCode As OnSiteServiceCode,
                   documentMetaDataCachingOnSiteCode As Code,
                   mediator As IMediator,
                   Optional runOnceOverrideUser As User = Nothing)
        MyBase.New()

        m_OnSiteCompanionConnectivity = onSiteCompanionConnectivity
        m_OnSiteServiceConnectivity = onSiteServiceConnectivity
        m_DocumentMetaDataCachingServiceProcessorCode = documentMetaDataCachingServiceProcessorCode
        m_DocumentMetaDataCachingOnSiteCode = documentMetaDataCachingOnSiteCode
        m_RunOnceOverrideUser = runOnceOverrideUser
        m_Mediator = mediator

    End Sub

    Public Function PerformIteration() As IterationLog Implements iProcessorIterator.PerformIteration

        ' Both connections are disposed when the iteration returns or throws; they are opened
        ' before any transaction is begun on them.
        Using serviceSqlConn = m_OnSiteServiceConnectivity.GetSqlConnection, onSiteSqlConn = m_OnSiteCompanionConnectivity.GetSqlConnection

            serviceSqlConn.Open()
            onSiteSqlConn.Open()

            OnSiteServiceBusinessEntityBase.Options()

            Return PerformIterations(serviceSqlConn, onSiteSqlConn)

        End Using

    End Function

    ''' <summary>
    ''' Builds the log for one iteration around the inner step; an exception from that step is
    ''' logged as an erroneous event instead of propagating.
    ''' </summary>
    Private Function PerformIterations(serviceSqlConn As SqlConnection, onSiteSqlConn As SqlConnection, Optional runOnceUser As String = Nothing) As DocumentMetaDataCachingIterationLog

        Dim iterationLog As New DocumentMetaDataCachingIterationLog
        iterationLog.StartIteration()

        Dim generalEvent As IterationLogEvent

        Try
            generalEvent = PerformIteration(iterationLog, serviceSqlConn, onSiteSqlConn)
        Catch ex As Exception
            generalEvent = iterationLog.LogException("Updating Document metadata", ex)
            LogFile.EnterException("DocumentMetaDataCachingProcessIterator.PerformIterations", ex, "Unhanded exception encountered while processing Document metadata update")
        End Try

        ' Nothing means the schedule was not due, so no event is added to the log.
        If generalEvent IsNot Nothing Then
            iterationLog.ScheduledDocumentMetaDataCachingTaskLog.Add(generalEvent)
        End If

        iterationLog.FinishIteration()

        If m_RunOnceOverrideUser IsNot Nothing Then
            iterationLog.Description = "Iteration completed, manually run by " & m_RunOnceOverrideUser.FullName & " from OnSite Companion"
        Else
            ' For scheduled runs the processor code is looked up and reloaded from the service
            ' database before being passed to GenerateDescription.
            Dim processorIdCode As OnSiteServiceCode = OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching)
            processorIdCode.ReloadFromDatabase(serviceSqlConn)
            iterationLog.Description = iterationLog.GenerateDescription(processorIdCode)
        End If

        ' A missing event counts as a clean iteration.
        iterationLog.ErroneousIteration = If(generalEvent?.ErroneousEntry, False)

        Return iterationLog

    End Function

    ''' <summary>
    ''' Runs the update and both code saves inside a transaction on each connection, then maps the
    ''' update tuple to one log event. On an exception the Using block disposes the uncommitted
    ''' transactions, which rolls them back, and an erroneous event is returned at once.
    ''' </summary>
    Private Function PerformIteration(iterationLog As DocumentMetaDataCachingIterationLog, serviceSqlConn As SqlConnection, onSiteSqlConn As SqlConnection) As IterationLogEvent

        LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Starting Iteration")

        Dim result As IterationLogEvent
        Dim updatedMetaData As (Integer, Integer, HashSet(Of String))

        Try
            Using onSiteTrans = onSiteSqlConn.BeginTransaction, serviceTrans = serviceSqlConn.BeginTransaction
                updatedMetaData = UpdateCachedMetaDataForDocuments(onSiteSqlConn, onSiteTrans)
                m_DocumentMetaDataCachingServiceProcessorCode.SaveEntity(serviceSqlConn, serviceTrans)
                m_DocumentMetaDataCachingOnSiteCode.Save(onSiteSqlConn, onSiteTrans)

                onSiteTrans.Commit()
                serviceTrans.Commit()
            End Using
        Catch ex As Exception
            result = iterationLog.LogException("Running Scheduled Task", ex)
            Return result
        Finally
            m_DocumentMetaDataCachingServiceProcessorCode.EndSaveEntity()
            m_DocumentMetaDataCachingOnSiteCode.EndSaveEntity()
        End Try

        ' Item1 is -2 when no files could be read, another negative value (-1 from
        ' UpdateCachedMetaDataForDocuments) when the schedule was not due, and otherwise the count
        ' of updated documents.
        If updatedMetaData.Item1 = -2 Then
            result = iterationLog.GenerateLogEvent("Run DocumentMetaDataCaching", "Could not access any files, check OnSite Service User folder permissions.", True)
        ElseIf updatedMetaData.Item1 < 0 Then
            result = Nothing
        Else
            ' For (5, 12, {"dirA"}) the text reads "updated 5 Documents." and "Processed 12
            ' Document entries.", then two blank lines, the warning and each Item3 directory on
            ' its own line; an empty set leaves only the first two lines.
            Dim descriptionBuilder As New Text.StringBuilder(128)
            descriptionBuilder.AppendLine($"Ran Successfully, updated {updatedMetaData.Item1} Documents.")
            descriptionBuilder.AppendLine($"Processed {updatedMetaData.Item2} Document entries.")

            If updatedMetaData.Item3.Any() Then
                descriptionBuilder.AppendLine()
                descriptionBuilder.AppendLine()
                descriptionBuilder.AppendLine("The following directories may not be accessible, could not access any Documents inside them. Check for specific folder permission issues or a Document directory that contains only dead-end Documents.")
                descriptionBuilder.AppendLine(String.Join(Environment.NewLine, updatedMetaData.Item3))
            End If

            result = iterationLog.GenerateLogEvent("Run DocumentMetaDataCaching", descriptionBuilder.ToString(), False)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns (updated documents, processed entries, directories with no accessible documents)
    ''' from the mediator command, or (-1, 0, empty set) when neither a manual user nor the
    ''' scheduler calls for a run.
    ''' </summary>
    Public Function UpdateCachedMetaDataForDocuments(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As (Integer, Integer, HashSet(Of String))

        ' One timestamp is taken so the schedule check and both stored run times agree.
        Dim now = Date.Now

        If m_RunOnceOverrideUser IsNot Nothing Or
           MetadataSimpleScheduler.ShouldRunNow(now, Me.LastRunTime,
                                                m_DocumentMetaDataCachingServiceProcessorCode.Integer1,
                                                m_DocumentMetaDataCachingServiceProcessorCode.Integer2,
                                                m_DocumentMetaDataCachingServiceProcessorCode.Integer3) Then
            Dim updated As Integer = 0

            ' The async mediator call runs on a thread-pool task and is blocked on with Result, so
            ' this method stays synchronous; a failure surfaces as an AggregateException, which
            ' PerformIteration catches.
            Dim updateResult = Task.Run(Async Function()
                                            Return Await m_Mediator.Send(New UpdateAllDocumentMetaDataCommand())
                                        End Function).Result
            updated = updateResult.Item1
            ' A -2 result leaves both run dates untouched, so LastRunTime still holds the previous
            ' successful run.
            If updated <> -2 Then
                m_DocumentMetaDataCachingServiceProcessorCode.AuditDate1 = now
                ' AuditDate1 keeps local time for the scheduler, while Date1 stores the same
                ' instant in UTC.
                m_DocumentMetaDataCachingOnSiteCode.Date1 = now.ToUniversalTime()

                LogFile.EnterTrace("ScheduledTask.UpdateCachedMetaDataForDocuments", $"Cached Metadata updated for {updated} Documents.")
            Else
                LogFile.EnterTrace("ScheduledTask.UpdateCachedMetaDataForDocuments", $"Cached Metadata failed to load any Documents.")
            End If

            Return updateResult
        Else
            ' Not going to update anything
            Return (-1, 0, New HashSet(Of String))
        End If

    End Function


End Class
