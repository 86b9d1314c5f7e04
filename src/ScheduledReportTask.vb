' Persists and runs report tasks that fire on a recurring schedule, adding a last-run time and an
' owned Schedule entity to the shared ReportTask behaviour. Load reads the task rows first,
' keeping each entity in its loading state, then attaches executive reports, schedules, user
' recipients and stored search filters, and only then ends loading on every task. The Schedule is
' reached through a late-loading property and is carried along through saving, cancelling, ending
' the save, ending the load and validation, so changes or errors in it count as changes or errors
' in the task. TryRunScheduledReportTask asks the schedule whether the task is due, runs it and
' records the run time.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities
Imports System.Data
Imports System.Linq.Expressions
Imports System.Collections.ObjectModel

''' <summary>
''' A task which is scheduled for a certain time in terms of one day a week,
''' one day a month, every 3 months, 6 months, a year, etc.
''' </summary>
Public Class ScheduledReportTask
    Inherits ReportTask

#Region "Constants"
    ''' <summary>
    ''' The name of the table to which the ScheduledReportTask is saved, and loaded from the database.
    ''' </summary>
    Public Const SCHEDULED_REPORT_EMAILER_TASK_DATABASE_TABLE_NAME As String _
        = "ReportEmailerTask"

    ''' <summary>
    ''' Link table joining tasks to executive reports, keyed by the ReportEmailID and
    ''' ExecutiveReportID column descriptors below.
    ''' </summary>
    Public Const EXECUTIVE_REPORT_REFERENCE_DATABASE_TABLE As String _
        = "ReportEmailerTaskExecutiveReportReference"

    ''' <summary>
    ''' Link table joining tasks to recipient users; BulkChangeRecipientOnSiteUser rewrites user IDs
    ''' in this table.
    ''' </summary>
    Public Const USER_REFERENCE_DATABASE_TABLE As String _
        = "ReportEmailerTaskUserReference"

    ''' <summary>
    ''' Link table joining tasks to stored search filters owned by users.
    ''' </summary>
    Public Const STORED_SEARCH_FILTER_DATABASE_TABLE As String _
    = "ReportEmailerTaskStoredSearchFilter"
#End Region 'Constants

#Region " Property Descriptors "

    ''' <summary>
    ''' Descriptor built from the property expression; it is passed to OnPropertyChanged and to the
    ''' load and save builders so all three agree on the LastRunTimeUTC column.
    ''' </summary>
    Public Shared ReadOnly LastRunTimeDescriptor As BusinessEntityPropertyDescriptor _
        = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ScheduledReportTask, Date?) _
            (Function(x) x.LastRunTime)

    ''' <summary>
    ''' Descriptor for the ScheduleID column; it is also the key used for the late-load helper, for
    ''' errors raised in ValidateSchedule and for change notifications.
    ''' </summary>
    Public Shared ReadOnly ScheduleDescriptor As BusinessEntityPropertyDescriptor _
        = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ScheduledReportTask, Schedule) _
            (Function(x) x.Schedule)

    ''' <summary>
    ''' The three link tables each name their task column ReportEmailID, so each table gets its own
    ''' descriptor with that same column name.
    ''' </summary>
    Public Shared ReadOnly ExecutiveReportReferenceReportEmailIDNameColumn As New BusinessEntityPropertyDescriptor("ReportEmailID", SqlDbType.UniqueIdentifier)

    Public Shared ReadOnly ExecutiveReportReferenceReportExecutiveReportIDColumn As New BusinessEntityPropertyDescriptor("ExecutiveReportID", SqlDbType.UniqueIdentifier)

    Public Shared ReadOnly UserReferenceReportEmailIDColumn As New BusinessEntityPropertyDescriptor("ReportEmailID", SqlDbType.UniqueIdentifier)

    Public Shared ReadOnly UserReferenceReportUserIDColumn As New BusinessEntityPropertyDescriptor("UserID", SqlDbType.UniqueIdentifier)

    Public Shared ReadOnly StoredSearchFilterReferenceEmailIDColumn As New BusinessEntityPropertyDescriptor("ReportEmailID", SqlDbType.UniqueIdentifier)

    Public Shared ReadOnly StoredSearchFilterReferenceStoredSearchFilterIDColumn As New BusinessEntityPropertyDescriptor("StoredSearchFilterID", SqlDbType.UniqueIdentifier)
#End Region 'Descriptors of Properties

#Region " Properties "

    ''' <summary>
    ''' Stored in the LastRunTimeUTC column; the load and save builders map it with their UTC date
    ''' column methods.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastRunTimeUTC", IsNullable:=True)>
    Public Property LastRunTime As Date?
        Get
            Return m_LastRunTime
        End Get
        Set(value As Date?)
            ' A notification is raised only on a real change, so assigning the same value, or
            ' Nothing over Nothing, leaves the entity untouched.
            If Not Equals(value, m_LastRunTime) Then
                m_LastRunTime = value
                OnPropertyChanged(LastRunTimeDescriptor)
            End If
        End Set
    End Property
    Dim m_LastRunTime As Date?

    ''' <summary>
    ''' Defines the schedule on which the <see cref="ScheduledReportTask"/> is to be run.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ScheduleID")>
    Public ReadOnly Property Schedule As Schedule
        Get
            ' Reading the property loads the schedule on first use if neither Load nor an earlier
            ' read attached one.
            EnsureScheduleIsLateLoaded()

            Return m_Schedule
        End Get
    End Property

    ''' <summary>
    ''' Backing field for Schedule; members that must not trigger a late load, such as
    ''' ShouldSaveEntity and the save and load cascades, test this field instead of the property.
    ''' </summary>
    Dim m_Schedule As Schedule
    'Is set when loading / saving
    Private m_ScheduleID As Guid

#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Tries to generate and send the report task via email
    ''' if it is due to run.
    ''' </summary>
    Public Function TryRunScheduledReportTask(
            ByVal onSiteSqlConn As SqlConnection,
            Optional ByVal sqlTrans As SqlTransaction = Nothing,
            Optional temporaryFileLocation As String = Nothing
    ) As OssSmtpEmail
        ' ShouldRun decides from the current time and the previous run time; Schedule here may
        ' late-load the schedule from the database.
        If Schedule.ShouldRun(Date.Now, m_LastRunTime) Then
            ' The email built by RunReportTask is handed back to the caller; Nothing is returned
            ' only when the task is not due.
            Dim result As OssSmtpEmail
            ' Send the email.
            result = RunReportTask(onSiteSqlConn, sqlTrans, temporaryFileLocation)

            ' If the raw report was successfully returned, then updated
            ' the last completed time
            LastRunTime = Date.Now()

            ' LastRunTime was set through the property, so the change notification has already
            ' fired when the result returns.
            Return result
        Else
            ' Skipped runs are traced under this method's name and the task's Name.
            LogFile.EnterTrace("ScheduledReportTask.TryRunScheduledReportTask", "Generation of " & Name & " skipped; not scheduled to run.")

            ' Not due to be sent
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The task needs saving when its own data or its attached schedule has changes; the field is
    ''' read directly, so a schedule that was never loaded counts as unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            If MyBase.ShouldSaveEntity Then
                Return True
            End If
            If m_Schedule IsNot Nothing AndAlso m_Schedule.ShouldSaveEntity Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Cancelling, ending a save and ending a load are each passed on to the schedule when one is
    ''' attached, keeping both entities in the same state.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        If m_Schedule IsNot Nothing Then m_Schedule.CancelSaveEntity()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_Schedule IsNot Nothing Then m_Schedule.EndSaveEntity()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        ' Load calls EndLoadEntity on every task, and this passes it on to the schedule that
        ' BulkLoadSchedules attached.
        If m_Schedule IsNot Nothing Then m_Schedule.EndLoadEntity()
    End Sub

    ''' <summary>
    ''' The table-name and column-name overrides below give the shared ReportTask code this class's
    ''' main table and its three link tables.
    ''' </summary>
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SCHEDULED_REPORT_EMAILER_TASK_DATABASE_TABLE_NAME
        End Get
    End Property

    Public Overrides ReadOnly Property ExecutiveReportReferenceTable As String
        Get
            Return EXECUTIVE_REPORT_REFERENCE_DATABASE_TABLE
        End Get
    End Property

    Public Overrides ReadOnly Property ExecutiveReportReferenceTableExecutiveReportDatabaseColumnName As String
        Get
            Return ExecutiveReportReferenceReportExecutiveReportIDColumn.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property ExecutiveReportReferenceTableReportEmailDatabaseColumnName As String
        Get
            Return ExecutiveReportReferenceReportEmailIDNameColumn.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property UserReferenceTable As String
        Get
            Return USER_REFERENCE_DATABASE_TABLE
        End Get
    End Property

    Public Overrides ReadOnly Property UserReferenceTableReportEmailDatabaseColumnName As String
        Get
            Return UserReferenceReportEmailIDColumn.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property UserReferenceTableUserDatabaseColumnName As String
        Get
            Return UserReferenceReportUserIDColumn.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property StoredSearchFilterReferenceTable As String
        Get
            Return STORED_SEARCH_FILTER_DATABASE_TABLE
        End Get
    End Property

    Public Overrides ReadOnly Property StoredSearchFilterReferenceTableStoredSearchDatabaseColumnName As String
        Get
            Return StoredSearchFilterReferenceStoredSearchFilterIDColumn.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property StoredSearchFilterReferenceTableEmailDatabaseColumnName As String
        Get
            Return StoredSearchFilterReferenceEmailIDColumn.DatabaseColumnName
        End Get
    End Property

    ''' <summary>
    ''' Gets a load builder to load ScheduledReportTasks from the database.
    ''' </summary>
    ''' <returns>The LoadBuilder that will load a collection of <see cref="ScheduledReportTask"/>.</returns>
    Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of ScheduledReportTask)
        ' The base builder maps the shared ReportTask columns; this adds the main table name and
        ' the two columns specific to scheduled tasks.
        Dim resultBuilder = ReportTask.GetLoadBuilder(Of ScheduledReportTask)()
        resultBuilder.DatabaseTable = SCHEDULED_REPORT_EMAILER_TASK_DATABASE_TABLE_NAME
        ' The schedule column sets only m_ScheduleID, not the Schedule, so reading rows never
        ' loads schedules; BulkLoadSchedules or the late load fills them in later.
        resultBuilder _
            .AddUtcDateColumn(LastRunTimeDescriptor, Sub(ent, valueFromDatabase) ent.m_LastRunTime = valueFromDatabase) _
            .AddColumn(ScheduleDescriptor, Sub(ent As ScheduledReportTask, valueFromDatabase As Guid) ent.m_ScheduleID = valueFromDatabase)
        Return resultBuilder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Saving writes the base columns plus the last run time and the schedule ID.
        Dim result = MyBase.GetSaveBuilder()
        result.AddUtcDateColumn(LastRunTimeDescriptor, LastRunTime)
        ' Schedule goes through the late-loading property, so saving a task whose schedule was
        ' never read loads or creates it first.
        result.AddColumn(ScheduleDescriptor, Schedule.ScheduleID)
        Return result.GetSelf
    End Function

    Public Shared Function Load(
            serviceSqlConn As SqlConnection,
            companionSqlConn As SqlConnection,
            Optional serviceSqlTrans As SqlTransaction = Nothing,
            Optional companionSqlTrans As SqlTransaction = Nothing
    ) As List(Of ScheduledReportTask)
        ' EndLoadData is turned off so the tasks stay in their loading state while references and
        ' schedules are attached; they are ended together at the end of Load.
        Dim loadBuilder = GetLoadBuilder()
        loadBuilder.EndLoadData = False
        ' The task rows must be read first, because every later step matches against this list and
        ' BulkLoadSchedules needs each task's m_ScheduleID.
        Dim result = loadBuilder.Load(serviceSqlConn, serviceSqlTrans)

        ' Executive reports are loaded in full, narrowed to ExecutiveWorkflowReport, and the link
        ' rows tie them to the loaded tasks.
        GetExecutiveReportReferenceLoadBuilder(
            ExecutiveReport.Load().OfType(Of ExecutiveWorkflowReport).ToList(),
            result,
            EXECUTIVE_REPORT_REFERENCE_DATABASE_TABLE,
            ExecutiveReportReferenceReportEmailIDNameColumn,
            ExecutiveReportReferenceReportExecutiveReportIDColumn
        ).Load(serviceSqlConn, serviceSqlTrans)

        BulkLoadSchedules(result, serviceSqlConn, serviceSqlTrans)

        GetUserReferenceLoadBuilder(
            User.AllUsers.ToList(),
            result,
            USER_REFERENCE_DATABASE_TABLE,
            UserReferenceReportEmailIDColumn,
            UserReferenceReportUserIDColumn
            ).Load(serviceSqlConn, serviceSqlTrans)

        ' Stored search filters are read through the companion connection and transaction, while
        ' their link rows, like all the other data here, come through the service connection.
        GetStoredSearchFilterReferenceLoadBuilder(
            StoredSearchFilter.Load(User.AllUsers.ToList(),
                StoredSearchFilter.FilterOwnerTypeEnum.User,
                New StoredSearchFilterLoadOptions(),
                companionSqlConn,
                companionSqlTrans),
            result,
            STORED_SEARCH_FILTER_DATABASE_TABLE,
            StoredSearchFilterReferenceEmailIDColumn,
            StoredSearchFilterReferenceStoredSearchFilterIDColumn
        ).Load(serviceSqlConn, serviceSqlTrans)

        ' Ending the load here also ends the load of each attached schedule, through
        ' EndLoadEntityInternal.
        result.ForEach(Sub(x) x.EndLoadEntity())

        Return result
    End Function

    ''' <summary>
    ''' The returned count adds the records written for the schedule to those written by the base
    ''' class.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim antecedenceCount = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        antecedenceCount += Schedule.SaveEntity(sqlConn, sqlTrans)

        Return antecedenceCount
    End Function

    ''' <summary>
    ''' The base deletions are counted first, then the count from deleting the schedule is added.
    ''' </summary>
    Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim deletedCount = MyBase.SaveDeleted(sqlConn, sqlTrans)

        ' Delete report email's schedule
        Dim schedulesToDelete As New BusinessEntityCollection(Of Schedule)
        schedulesToDelete.Add(Schedule)
        schedulesToDelete.Remove(Schedule)
        deletedCount += BusinessEntityBaseWithSavePattern.SaveDeletedEntities(schedulesToDelete, sqlConn, sqlTrans)

        Return deletedCount
    End Function

    ''' <summary>
    ''' Changes all recipient entries in report emails to point from one user to another.
    ''' </summary>
    ''' <param name="oldUser">The old user to replace. All references to this user in report emails will be replaced by those of the new user.</param>
    ''' <param name="newUser">The new user that will replace the existing one.</param>
    ''' <param name="sqlConn">An <see cref="SqlConnection"/>.</param>
    ''' <param name="sqlTrans">An optional <see cref="SqlTransaction"/>.</param>
    ''' <returns>The number of records changed.</returns>
    ''' <remarks>
    ''' <para>This method is used when a user's email address has changed.</para>
    ''' <para>It changes all references in the UserReference table from the old user ID to the new.</para>
    ''' </remarks>
    Public Shared Function BulkChangeRecipientOnSiteUser(
        ByVal oldUser As User,
        ByVal newUser As User,
        sqlConn As SqlConnection,
        Optional sqlTrans As SqlTransaction = Nothing
    ) As Integer
        ' The shared base implementation does the update; this supplies the user link table and
        ' its two column names.
        Return ReportTask.BulkChangeRecipientOnSiteUser(oldUser, newUser,
                             USER_REFERENCE_DATABASE_TABLE,
                             UserReferenceReportUserIDColumn.DatabaseColumnName,
                             UserReferenceReportEmailIDColumn.DatabaseColumnName,
                             sqlConn, sqlTrans)
    End Function


    ''' <summary>
    ''' Both optional arguments are handed to the helper along with the OnSiteService connectivity;
    ''' the loader reads the schedule by m_ScheduleID, and the last delegate builds a new
    ''' ReportEmailer schedule.
    ''' </summary>
    Public Sub EnsureScheduleIsLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureObjectIsLateLoaded(Of Schedule)(
            Me,
            Function(sqlcon, sqlTran, token) Schedule.Load(m_ScheduleID, sqlcon, sqlTran),
            m_Schedule,
            ScheduleDescriptor,
            Connectivity.OnSiteService,
            sqlConn,
            sqlTrans,
            Nothing,
            Function() New Schedule(Schedule.ScheduleTypeEnum.ReportEmailer)
            )
    End Sub

    Private Shared Sub BulkLoadSchedules(
        scheduledReportEmails As List(Of ScheduledReportTask),
        sqlConn As SqlConnection,
        Optional sqlTrans As SqlTransaction = Nothing
    )
        ' Nothing is queried for an empty or missing list.
        If scheduledReportEmails.IsNullOrEmpty Then Return
        ' Keyed by schedule ID, so each schedule found below points straight to its owning task;
        ' ToDictionary throws if two loaded tasks share the same schedule ID.
        Dim dictionary = scheduledReportEmails.ToDictionary(Function(s) s.m_ScheduleID)

        ' Every ReportEmailer schedule is read in one query, instead of one query per task.
        Schedule.Load(Schedule.ScheduleTypeEnum.ReportEmailer, sqlConn, sqlTrans).ForEach(
            Sub(s)
                Dim reportEmail As ScheduledReportTask = Nothing
                ' For example, with tasks holding schedule IDs A and B and schedules A, B and C
                ' returned, A and B are attached and C throws, which ends the whole load.
                If dictionary.TryGetValue(s.ScheduleID, reportEmail) Then
                    reportEmail.m_Schedule = s
                Else
                    ' Tasks whose schedule is not in the results keep m_Schedule as Nothing and
                    ' fall back to the late load when Schedule is first read.
                    Throw New KeyNotFoundException("Rogue Schedule Key """ & s.ScheduleID.ToString & """ has been found.")
                End If
            End Sub
        )
    End Sub

    ''' <summary>
    ''' Every operation checked by this retriever needs the same permission.
    ''' </summary>
    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New ScheduledReportTaskPermissionRetriever
    End Function

    ''' <summary>
    ''' All seven overrides return the EditReportEmailer code, whatever the entity or the assister
    ''' passed in.
    ''' </summary>
    Private Class ScheduledReportTaskPermissionRetriever
        Inherits PermissionRetriever(Of ScheduledReportTask)

        Protected Overrides Function GetSetPermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PropertyPermissionAssister
                                                        ) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetCreatePermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PermissionAssister
                                                      ) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetDeletePermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PermissionAssister
                                                      ) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetEditPermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PermissionAssister
                                                      ) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetAddReferencePermissionId(
                businessEntity As ScheduledReportTask,
                permissionAssister As PermissionAssister
                                              ) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetRemoveFromListPermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function

        Protected Overrides Function GetAddToListPermissionId(
                    businessEntity As ScheduledReportTask,
                    permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.EditReportEmailer.ToString()
        End Function
    End Class

#End Region

#Region "Validation"

    ''' <summary>
    ''' Schedule errors count as task errors only for an attached schedule; the field check keeps
    ''' this from loading one.
    ''' </summary>
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            If MyBase.HasErrors Then
                Return True
            End If

            If m_Schedule IsNot Nothing AndAlso Schedule.HasErrors Then
                Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' The base validation runs first, then the schedule's, so both sets of errors are in place
    ''' before HasErrors is read.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateSchedule()
    End Sub

    Private Sub ValidateSchedule()
        ' The And operator evaluates both sides. When the schedule was never attached and the
        ' task is not new, validation is skipped, so a stored schedule is not loaded just to
        ' validate it.
        If m_Schedule Is Nothing And Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.IsNew Then Return
        ' Reading Schedule here may late-load it; for a new task that has none, the helper is
        ' given a factory for a new ReportEmailer schedule.
        Schedule.Validate()

        Dim scheduleValidationError As String = Nothing

        If Schedule.HasErrors Then
            scheduleValidationError = "Schedule has errors"
        End If

        ' Passing Nothing clears an earlier schedule error, so fixing the schedule and validating
        ' again removes the message.
        SetError(ScheduleDescriptor, scheduleValidationError)
        ' The notification cascades to dependent properties so that anything bound to the
        ' schedule's error state is refreshed.
        OnPropertyChanged(ScheduleDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.CascadeToDependentProperties)
    End Sub

#End Region
End Class
