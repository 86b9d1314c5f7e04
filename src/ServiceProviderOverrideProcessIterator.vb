' Clears expired statutory requirement overrides on service providers as a scheduled iteration.
' PerformIteration opens the service and companion connections, and PerformIterations wraps the
' run in a ServiceproviderOverrideIterationLog. The private PerformIteration runs the update and
' saves the processor code under one transaction per connection.
' UnflagExpiredStatutoryRequirementOverrides checks the Schedule against the last run time held in
' the code's AuditDate1, executes the update and records the run time. It returns -1 when nothing
' was due, which leaves the log without events.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities
Imports System.Data.SqlClient
Imports System.Text

Public NotInheritable Class ServiceProviderOverrideProcessIterator
    Implements iProcessorIterator

    Public Shared ReadOnly SERVICE_PROVIDER_OVERRIDE_SERVICE_SCHEDULE_ID As Guid = New Guid("2B113391-5DC6-4E54-846C-07F2FB62CF36")

    Private m_OnSiteCompanionConnectivity As ConnectivitySqlConnection
    Private m_OnSiteServiceConnectivity As ConnectivitySqlConnection
    Private m_Schedule As Schedule
    ''' <summary>
    ''' AuditDate1 on this code is the last run time given to m_Schedule; the code is saved to the
    ''' service database on each iteration that reaches the save.
    ''' </summary>
    Private m_ServiceProviderOverrideProcessorCode As OnSiteServiceCode
    ''' <summary>
    ''' When set, the schedule no longer gates the run and the description names this user.
    ''' </summary>
    Private m_RunOnceOverrideUser As User

    Private ReadOnly Property LastRunTime() As Date?
        Get
            ' GetValueOrDefault turns an unset date into the default Date value, so the schedule
            ' never sees Nothing.
            Return Me.m_ServiceProviderOverrideProcessorCode.AuditDate1.GetValueOrDefault()
        End Get
    End Property

    Public Sub New(onSiteServiceConnectivity As ConnectivitySqlConnection, onSiteCompanionConnectivity As ConnectivitySqlConnection, schedule As Schedule, serviceProviderOverrideProcessorCode As OnSiteServiceCode, Optional runOnceOverrideUser As User = Nothing)
        MyBase.New()

        m_OnSiteCompanionConnectivity = onSiteCompanionConnectivity
        m_OnSiteServiceConnectivity = onSiteServiceConnectivity
        m_ServiceProviderOverrideProcessorCode = serviceProviderOverrideProcessorCode
        m_Schedule = schedule
        m_RunOnceOverrideUser = runOnceOverrideUser

    End Sub

    Public Function PerformIteration() As IterationLog Implements iProcessorIterator.PerformIteration

        Using serviceSqlConn = m_OnSiteServiceConnectivity.GetSqlConnection, onSiteSqlConn = m_OnSiteCompanionConnectivity.GetSqlConnection

            serviceSqlConn.Open()
            onSiteSqlConn.Open()

            OnSiteServiceBusinessEntityBase.Options()

            Return PerformIterations(serviceSqlConn, onSiteSqlConn)

        End Using

    End Function

    ''' <summary>
    ''' Collects the single inner event and treats an escaping exception as an erroneous event; the
    ''' iteration is marked erroneous only if that event is flagged.
    ''' </summary>
    Private Function PerformIterations(serviceSqlConn As SqlConnection, onSiteSqlConn As SqlConnection, Optional runOnceUser As String = Nothing) As ServiceproviderOverrideIterationLog

        Dim iterationLog As New ServiceproviderOverrideIterationLog
        iterationLog.StartIteration()

        ' At most one event is ever added, so this list serves only the ErroneousIteration check.
        Dim errorEvents As New List(Of IterationLogEvent)
        Dim generalEvent As IterationLogEvent

        Try
            generalEvent = PerformIteration(iterationLog, serviceSqlConn, onSiteSqlConn)
        Catch ex As Exception
            generalEvent = iterationLog.LogException("Expiring Staturtory Requirements Override", ex)
            LogFile.EnterException("ServiceProviderOverrideProcessIterator.PerformIterations", ex, "Unhanded exception encountered while processing Statutory Requirements Override Expiration")
        End Try

        If generalEvent IsNot Nothing Then
            iterationLog.ScheduledServiceProviderOverrideTaskLog.Add(generalEvent)
            errorEvents.Add(generalEvent)
        End If

        iterationLog.FinishIteration()

        If m_RunOnceOverrideUser IsNot Nothing Then
            iterationLog.Description = "Iteration completed, manually run by " & m_RunOnceOverrideUser.FullName & " from OnSite Companion"
        Else
            iterationLog.Description = iterationLog.GenerateDescription()
        End If

        iterationLog.ErroneousIteration = errorEvents.Any(Function(y) y.ErroneousEntry)

        Return iterationLog

    End Function

    ''' <summary>
    ''' Companion and service transactions wrap the update and the code save. An exception before
    ''' the commits rolls both back as the Using block disposes them, and it is returned as an
    ''' erroneous event.
    ''' </summary>
    Private Function PerformIteration(iterationLog As ServiceproviderOverrideIterationLog, serviceSqlConn As SqlConnection, onSiteSqlConn As SqlConnection) As IterationLogEvent

        LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Starting Iteration")
        Dim result As IterationLogEvent
        Dim refreshCount As Integer = 0

        Try
            Using onSiteTrans = onSiteSqlConn.BeginTransaction, serviceTrans = serviceSqlConn.BeginTransaction
                refreshCount = UnflagExpiredStatutoryRequirementOverrides(onSiteSqlConn, onSiteTrans)
                m_ServiceProviderOverrideProcessorCode.SaveEntity(serviceSqlConn, serviceTrans)
                onSiteTrans.Commit()
                serviceTrans.Commit()
            End Using
            ' Runs only after both commits succeed; a thrown exception skips it.
            m_ServiceProviderOverrideProcessorCode.EndSaveEntity()
        Catch ex As Exception
            result = iterationLog.LogException("Running Scheduled Task", ex)
            Return result
        End Try

        ' -1 means the schedule was not due; no event is produced, so GenerateDescription reports
        ' that nothing was scheduled.
        If refreshCount < 0 Then
            result = Nothing
        Else
            result = iterationLog.GenerateLogEvent("Run ServiceProviderOverride", "Ran Successfully, updated " & refreshCount & " Service Providers.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns the number of rows changed, or -1 when neither a manual user nor the schedule calls
    ''' for a run.
    ''' </summary>
    Public Function UnflagExpiredStatutoryRequirementOverrides(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Int32

        Dim now = Date.Now()

        If m_RunOnceOverrideUser IsNot Nothing Or m_Schedule.ShouldRun(now, Me.LastRunTime) Then
            Dim updated As Integer = 0

            ' Fills a template with the table name and the column names from the ServiceProvider
            ' descriptors, giving UPDATE ServiceProvider SET flagColumn = 'FALSE' WHERE flagColumn
            ' = 'TRUE' AND dateColumn < @CurrentDate.
            Dim updateStatementBuilder As New StringBuilder(128)
            updateStatementBuilder.AppendLine("UPDATE <Table> ")
            updateStatementBuilder.AppendLine("SET <ValueColumn> = 'FALSE' ")
            ' An override flagged TRUE until yesterday is cleared, while one running until
            ' tomorrow, or one ending exactly at now, is left because the comparison is strict.
            updateStatementBuilder.Append("WHERE <ValueColumn> = 'TRUE' AND <DateColumn> < <DateNow>")
            updateStatementBuilder.Replace("<Table>", "ServiceProvider")
            updateStatementBuilder.Replace("<ValueColumn>", ServiceProvider.OverrideRequirementsDescriptor.DatabaseColumnName)
            updateStatementBuilder.Replace("<DateColumn>", ServiceProvider.OverrideRequirementsUntilDateDescriptor.DatabaseColumnName)
            updateStatementBuilder.Replace("<DateNow>", "@CurrentDate ")

            Using updateCommand As New SqlCommand(updateStatementBuilder.ToString(), sqlConn, sqlTrans)
                updateCommand.Parameters.Add(
                    New SqlParameter("@CurrentDate", SqlDbType.DateTime)).Value = now

                updated += updateCommand.ExecuteNonQuery()
            End Using

            ' Set in memory only; it reaches the database when PerformIteration saves the code in
            ' the service transaction.
            m_ServiceProviderOverrideProcessorCode.AuditDate1 = now

            LogFile.EnterTrace("ScheduledTask.UnflagExpiredStatutoryRequirementOverrides", updated & " Statutory Requirements Overrides Expired.")

            Return updated
        Else
            Return -1
        End If

    End Function

End Class
