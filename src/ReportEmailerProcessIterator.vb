' Runs one pass of the scheduled-report emailer: it opens the service and companion connections,
' reloads email options, then processes every active scheduled report task. Each task is run to
' produce an email, which is then sent over SMTP. The task is saved in a service transaction and
' its temporary attachments are deleted. A failure at any step becomes a log event instead of
' aborting the pass. The collected events go into a ReportEmailerIterationLog, which is marked
' erroneous if any event is.
Imports System.Data.SqlClient
Imports System.IO


Public NotInheritable Class ReportEmailerProcessIterator
    Implements iProcessorIterator

    ''' <summary>
    ''' Source of the companion connection that report tasks read their data from.
    ''' </summary>
    Private m_OnSiteCompanionConnectivity As Foundation.ConnectivitySqlConnection
    Private m_OnSiteServiceConnectivity As Foundation.ConnectivitySqlConnection
    Private m_SmtpInformation As OssSmtpEmail.OssSmtpDetails

    Private m_FromEmailAddress As String
    Private m_FromName As String

    Public Sub New(onSiteServiceConnectivity As Foundation.ConnectivitySqlConnection, onSiteCompanionConnectivity As Foundation.ConnectivitySqlConnection, smtpInformation As OssSmtpEmail.OssSmtpDetails, fromEmailAddress As String, Optional fromName As String = Nothing)
        m_OnSiteCompanionConnectivity = onSiteCompanionConnectivity
        m_OnSiteServiceConnectivity = onSiteServiceConnectivity
        m_SmtpInformation = smtpInformation
        m_FromEmailAddress = fromEmailAddress
        m_FromName = fromName
    End Sub

    Public Function PerformIteration() As Foundation.IterationLog Implements iProcessorIterator.PerformIteration
        ' Both connections stay open for all tasks of the pass and close when the Using block
        ' ends.
        Using serviceSqlConn = m_OnSiteServiceConnectivity.GetSqlConnection(), onSiteSqlConn = m_OnSiteCompanionConnectivity.GetSqlConnection()

            serviceSqlConn.Open()
            onSiteSqlConn.Open()

            ' Options are reloaded before any task runs, so changes saved since the previous pass
            ' take effect.
            OnSiteServiceBusinessEntityBase.Options.EmailOptionsCode.ReloadFromDatabase(serviceSqlConn)

            Return PerformIterations(serviceSqlConn, onSiteSqlConn, m_SmtpInformation, m_FromEmailAddress, m_FromName)
        End Using
    End Function


    Private Function PerformIterations(serviceSqlConn As SqlClient.SqlConnection, onSiteSqlConn As SqlClient.SqlConnection, smtpInformation As OssSmtpEmail.OssSmtpDetails, fromEmailAddress As String, Optional ByVal fromName As String = Nothing) As ReportEmailerIterationLog

        Dim iterationLog = New ReportEmailerIterationLog
        iterationLog.StartIteration()

        Dim iterationLogEvents = New List(Of Foundation.IterationLogEvent)
        ' Task loading needs both connections; inactive tasks are filtered out and leave no event.
        For Each reportTask In ScheduledReportTask.Load(serviceSqlConn, onSiteSqlConn).Where(Function(s) s.Active)
            Dim newLogEvent As Foundation.IterationLogEvent

            Try
                ' The temporary directory is resolved, and created if missing, for each task.
                newLogEvent = PerformIteration(iterationLog, reportTask, serviceSqlConn, onSiteSqlConn, smtpInformation, fromEmailAddress, fromName, GetReportEmailerTemporaryDirectory().FullName)

            Catch ex As Exception
                ' Catches anything escaping the inner step handlers, such as a failing attachment
                ' clean-up inside a catch block. It logs to both the iteration log and the log
                ' file, then moves on to the next task.
                newLogEvent = iterationLog.LogException(reportTask, "Processing the Report", ex)

                Foundation.LogFile.EnterException("ReportEmailerProcessIterator.PerformIterations", ex, "Unhanded exception encountered while processing Report Task """ & reportTask.Name & """")
            End Try

            ' Nothing comes back when a task produced no email, so such tasks add no event.
            If newLogEvent IsNot Nothing Then iterationLogEvents.Add(newLogEvent)
        Next

        iterationLog.ScheduledReportTaskLog.AddRange(iterationLogEvents)

        iterationLog.FinishIteration()
        iterationLog.Description = iterationLog.GenerateDescription
        ' With no events at all, Any is False and the pass is not erroneous.
        iterationLog.ErroneousIteration = iterationLogEvents.Any(Function(x) x.ErroneousEntry)

        Return iterationLog
    End Function

    Private Function PerformIteration(iterationLog As ReportEmailerIterationLog, _
                                      reportTask As ScheduledReportTask, _
                                      serviceSqlConn As SqlClient.SqlConnection, _
                                      onSiteSqlConn As SqlClient.SqlConnection, _
                                      smtpInformation As OssSmtpEmail.OssSmtpDetails, _
                                      fromEmailAddress As String, _
                                      Optional ByVal fromName As String = Nothing, _
                                      Optional ByVal temporaryFileFolderPath As String = Nothing _
                                     ) As Foundation.IterationLogEvent


        Dim generatedEmail As OssSmtpEmail = Nothing

        Foundation.LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Starting Iteration on " & reportTask.Name)

        Try
            generatedEmail = reportTask.TryRunScheduledReportTask(onSiteSqlConn, Nothing, temporaryFileFolderPath)

        Catch ex As Exception
            Return iterationLog.LogException(reportTask, "Running Scheduled Report Task", ex)
        End Try

        ' No email means nothing to send, and the task is deliberately not saved.
        If generatedEmail Is Nothing Then
            Return Nothing
        End If

        Foundation.LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Trying to send Email to Recipients")
        Try
            generatedEmail.SendSmtpEmail(smtpInformation, fromEmailAddress, fromName)

        Catch ex As Exception
            ' Attachments are removed before logging, because the success-path clean-up below is
            ' never reached after a return.
            generatedEmail.CleanUpTemporaryAttachments()
            Return iterationLog.LogException(reportTask, "Sending Smtp Email", ex)
        End Try


        Try
            Foundation.LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Saving Report Task to Database.")
            ' The task is saved only after a successful send. If SaveEntity or Commit throws,
            ' disposing the uncommitted transaction rolls it back.
            Using serviceSqlTrans = serviceSqlConn.BeginTransaction
                reportTask.SaveEntity(serviceSqlConn, serviceSqlTrans)
                serviceSqlTrans.Commit()
            End Using

            ' EndSaveEntity runs only after the commit; the catch pairs the failure path with
            ' CancelSaveEntity.
            reportTask.EndSaveEntity()

        Catch ex As Exception
            reportTask.CancelSaveEntity()
            generatedEmail.CleanUpTemporaryAttachments()
            Return iterationLog.LogException(reportTask, "Saving the Report Task", ex)
        End Try

        ' The temporary attachments are removed here once sending and saving both succeeded, and
        ' above when either failed.
        Try
            Foundation.LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Cleaning up the generated temporary attachments.")
            generatedEmail.CleanUpTemporaryAttachments()

        Catch ex As Exception
            ' A clean-up failure is logged as its own event even though sending and saving already
            ' succeeded.
            Return iterationLog.LogException(reportTask, "Cleaning up Temproary Attachments", ex)
        End Try

        Foundation.LogFile.EnterTrace("ReportEmailerIterationLog.PerformIteration", "Generation for Report Task" & reportTask.Name & " complete.")
        Return iterationLog.GenerateLogEvent(reportTask, "Run Report Task", "Ran to completion.")
    End Function

    Private Function GetReportEmailerTemporaryDirectory() As DirectoryInfo
        ' Temporary report files go to a ReportEmailer folder under the application directory.
        Return Foundation.CsDirectory.EnsureDirectoryExists(Path.Combine(Foundation.CsDirectory.GetApplicationDirectory.FullName, "ReportEmailer"))
    End Function

End Class
