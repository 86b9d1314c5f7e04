Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities

''' <summary>
''' Each test gets a fresh instance, so the constructor resets the companion tables to two users,
''' one executive report and one stored search owned by Ann. It also empties the report tasks in the
''' service database, so `LoadTasks(...).Single()` sees only what the running test saved.
''' </summary>
Public Class ScheduledReportTaskTests
    Inherits DatabaseTests

    ''' <summary>
    ''' New GUIDs are drawn per instance, so every test links to IDs that exist only in the
    ''' companion rows the constructor inserts for that test.
    ''' </summary>
    Private ReadOnly m_Ann As New User With {.UserID = Guid.NewGuid(), .FullName = "Ann Archer", .WorkEmail = "ann@example.com"}
    Private ReadOnly m_Bob As New User With {.UserID = Guid.NewGuid(), .FullName = "Bob Baker", .WorkEmail = "bob@example.com"}
    Private ReadOnly m_Report As New ExecutiveWorkflowReport With {.ReportID = Guid.NewGuid(), .Name = "Open Jobs", .ReportType = ExecutiveReport.ReportTypeEnum.Job}
    Private ReadOnly m_Search As New StoredSearchFilter With {.StoredSearchFilterID = Guid.NewGuid(), .Name = "My Activities", .Identifier = StoredSearchFilter.ActivitySearchUserIdentifier}

    Public Sub New()
        Using companion = Open(CompanionConnectionString)
            ' The tables are emptied before the inserts so that the rows left by an earlier test
            ' can't collide with or add to this test's rows.
            For Each table In {"[User]", "ExecutiveReport", "StoredSearchFilter"}
                Execute(companion, $"DELETE FROM {table}")
            Next
            For Each user In {m_Ann, m_Bob}
                Execute(companion, "INSERT INTO [User] (UserID, FullName, WorkEmail) VALUES (@p0, @p1, @p2)", user.UserID, user.FullName, user.WorkEmail)
            Next
            Execute(companion, "INSERT INTO ExecutiveReport (ReportID, Name, ReportType) VALUES (@p0, @p1, 1)", m_Report.ReportID, m_Report.Name)
            Execute(companion, "INSERT INTO StoredSearchFilter (StoredSearchFilterID, OwnerUserID, Name, Identifier) VALUES (@p0, @p1, @p2, @p3)", m_Search.StoredSearchFilterID, m_Ann.UserID, m_Search.Name, m_Search.Identifier)
        End Using
        Using service = Open(ServiceConnectionString)
            DeleteReportTasks(service)
        End Using
    End Sub

    ''' <summary>
    ''' `EndSaveEntity` runs only after `Commit`. If `SaveEntity` throws, disposing the uncommitted
    ''' transaction rolls it back and the entity is left unfinished, which the `ShouldSaveEntity`
    ''' checks in the first test depend on.
    ''' </summary>
    Private Shared Sub Save(task As ScheduledReportTask, service As SqlConnection)
        Using transaction = service.BeginTransaction()
            task.SaveEntity(service, transaction)
            transaction.Commit()
        End Using
        task.EndSaveEntity()
    End Sub

    ''' <summary>
    ''' `Load` needs both connections; the companion one is opened per call and closed only after
    ''' `Load` has returned its list.
    ''' </summary>
    Private Shared Function LoadTasks(service As SqlConnection) As List(Of ScheduledReportTask)
        Using companion = Open(CompanionConnectionString)
            Return ScheduledReportTask.Load(service, companion)
        End Using
    End Function

    ''' <summary>
    ''' Builds an unsaved task with one weekly event and a fixed `LastRunTime`; the `ParamArray` may
    ''' be empty, as in `SchedulesLoadByIDAndByType`.
    ''' </summary>
    Private Function NewTask(ParamArray users As User()) As ScheduledReportTask
        Dim task As New ScheduledReportTask With {.Name = "Weekly jobs", .RecipientEmails = "boss@example.com", .LastRunTime = New Date(2026, 2, 3, 4, 5, 6)}
        task.Schedule.Name = "Mondays"
        task.Schedule.Events.Add(New ScheduleEvent(task.Schedule) With {.Name = "Morning", .StartPoint = New Date(2026, 1, 5, 9, 0, 0), .RepeatType = ScheduleEvent.RepeatTypeEnum.Weeks})
        For Each user In users
            task.RecipientOnSiteUsers.Add(user)
        Next
        Return task
    End Function

    <Fact>
    Public Sub TaskSavesWithScheduleAndLinksLoadsBackChangesAndDeletes()
        Using service = Open(ServiceConnectionString)
            Dim task = NewTask(m_Ann)
            task.ExecutiveReports.Add(m_Report)
            task.StoredSearchFilters.Add(m_Search)
            Save(task, service)

            Dim loaded = LoadTasks(service).Single()
            Assert.Equal(task.ReportEmailID, loaded.ReportEmailID)
            Assert.Equal("Weekly jobs", loaded.Name)
            Assert.Equal(New Date(2026, 2, 3, 4, 5, 6), loaded.LastRunTime.Value)
            Assert.Equal("Mondays", loaded.Schedule.Name)
            Assert.Equal(task.Schedule.Description, loaded.Schedule.Description)
            Assert.Equal({m_Ann.UserID}, loaded.RecipientOnSiteUsers.Select(Function(u) u.UserID))
            Assert.Equal({m_Report.ReportID}, loaded.ExecutiveReports.Select(Function(r) r.ReportID))
            Assert.Equal({m_Search.StoredSearchFilterID}, loaded.StoredSearchFilters.Select(Function(s) s.StoredSearchFilterID))
            ' A freshly loaded task reports nothing to save; the edits below must flip
            ' `ShouldSaveEntity` to true before the second save.
            Assert.False(loaded.ShouldSaveEntity)

            loaded.Name = "Weekly open jobs"
            loaded.Schedule.Name = "Tuesdays"
            loaded.RecipientOnSiteUsers.Remove(loaded.RecipientOnSiteUsers.Single())
            ' The replacement recipient comes from `User.AllUsers` rather than from the `m_Bob`
            ' field, so the link is made to a user object produced by the library itself.
            loaded.RecipientOnSiteUsers.Add(LoadUsers().Single(Function(u) u.UserID = m_Bob.UserID))
            Assert.True(loaded.ShouldSaveEntity)
            Save(loaded, service)

            Dim changed = LoadTasks(service).Single()
            Assert.Equal("Weekly open jobs", changed.Name)
            Assert.Equal("Tuesdays", changed.Schedule.Name)
            Assert.Equal({m_Bob.UserID}, changed.RecipientOnSiteUsers.Select(Function(u) u.UserID))

            ' Adding and then removing the task is what marks it for `SaveDeletedEntities`. The
            ' checks that follow expect the task row and its three link tables to be empty, and
            ' its schedule and events gone.
            Dim tasks As New BusinessEntityCollection(Of ScheduledReportTask)
            tasks.Add(changed)
            tasks.Remove(changed)
            Using transaction = service.BeginTransaction()
                BusinessEntityBaseWithSavePattern.SaveDeletedEntities(tasks, service, transaction)
                transaction.Commit()
            End Using
            For Each table In {"ReportEmailerTask", "ReportEmailerTaskUserReference", "ReportEmailerTaskExecutiveReportReference", "ReportEmailerTaskStoredSearchFilter"}
                Assert.Equal(0, Scalar(service, $"SELECT COUNT(*) FROM {table}"))
            Next
            ' The ID is taken from the first saved task; the zero counts also cover the reloaded
            ' copy, whose schedule was saved and deleted in its place.
            Assert.Equal(0, Scalar(service, "SELECT COUNT(*) FROM Schedule WHERE ScheduleID = @p0", task.Schedule.ScheduleID))
            Assert.Equal(0, Scalar(service, "SELECT COUNT(*) FROM ScheduleEvent WHERE ScheduleID = @p0", task.Schedule.ScheduleID))
        End Using
    End Sub

    <Fact>
    Public Sub LinkToAMissingUserIsDeletedOnTheNextSave()
        Using service = Open(ServiceConnectionString)
            Dim task = NewTask(m_Ann)
            Save(task, service)
            Execute(service, "INSERT INTO ReportEmailerTaskUserReference (ReportEmailID, UserID) VALUES (@p0, @p1)", task.ReportEmailID, Guid.NewGuid())

            Dim loaded = LoadTasks(service).Single()
            Assert.Equal({m_Ann.UserID}, loaded.RecipientOnSiteUsers.Select(Function(u) u.UserID))
            ' Uses the `SaveEntity` overload without a transaction, so the write happens directly
            ' on the connection.
            loaded.SaveEntity(service)
            loaded.EndSaveEntity()
            Assert.Equal(1, Scalar(service, "SELECT COUNT(*) FROM ReportEmailerTaskUserReference"))
        End Using
    End Sub

    <Fact>
    Public Sub BulkChangeOfRecipientLeavesOneLinkWhereBothUsersWereLinked()
        Using service = Open(ServiceConnectionString)
            Dim both = NewTask(m_Ann, m_Bob)
            Dim annOnly = NewTask(m_Ann)
            Save(both, service)
            Save(annOnly, service)

            Assert.Equal(1, ScheduledReportTask.BulkChangeRecipientOnSiteUser(m_Ann, m_Bob, service))
            Dim tasks = LoadTasks(service)
            Assert.Equal({m_Bob.UserID}, tasks.Single(Function(t) t.ReportEmailID = both.ReportEmailID).RecipientOnSiteUsers.Select(Function(u) u.UserID))
            Assert.Equal({m_Bob.UserID}, tasks.Single(Function(t) t.ReportEmailID = annOnly.ReportEmailID).RecipientOnSiteUsers.Select(Function(u) u.UserID))
        End Using
    End Sub

    ''' <summary>A kind of report task whose user link table names its columns otherwise.</summary>
    Private Class MemberLinkTask
        Inherits ScheduledReportTask

        ''' <summary>
        ''' Passes the table `MemberLink` and its columns `MemberID` and `TaskID` to
        ''' `ReportTask.BulkChangeRecipientOnSiteUser` instead of the report-task link table.
        ''' </summary>
        Public Shared Function ChangeMember(oldUser As User, newUser As User, service As SqlConnection) As Integer
            Return ReportTask.BulkChangeRecipientOnSiteUser(oldUser, newUser, "MemberLink", "MemberID", "TaskID", service)
        End Function
    End Class

    <Fact>
    Public Sub BulkChangeOfRecipientUsesTheLinkTablesOwnColumnNames()
        Using service = Open(ServiceConnectionString)
            ' The table lives in the service database and the constructor does not clear it, so it
            ' is dropped and remade on every run.
            Execute(service, "DROP TABLE IF EXISTS MemberLink")
            Execute(service, "CREATE TABLE MemberLink (TaskID uniqueidentifier NOT NULL, MemberID uniqueidentifier NOT NULL)")
            ' `@p0` is bound twice, so the first task has rows for Ann and Bob and a second task
            ' has Ann alone. After the change the expected result is 1, with two Bob rows and two
            ' rows in total, so the duplicate is collapsed.
            Execute(service, "INSERT INTO MemberLink (TaskID, MemberID) VALUES (@p0, @p1), (@p0, @p2), (@p3, @p1)", Guid.NewGuid(), m_Ann.UserID, m_Bob.UserID, Guid.NewGuid())

            Assert.Equal(1, MemberLinkTask.ChangeMember(m_Ann, m_Bob, service))
            Assert.Equal(2, Scalar(service, "SELECT COUNT(*) FROM MemberLink WHERE MemberID = @p0", m_Bob.UserID))
            Assert.Equal(2, Scalar(service, "SELECT COUNT(*) FROM MemberLink"))
        End Using
    End Sub

    <Fact>
    Public Sub SchedulesLoadByIDAndByType()
        Using service = Open(ServiceConnectionString)
            Save(NewTask(), service)
            ' One schedule is looked up by a known ID, which the test expects to exist with this
            ' name after the database upgrade. The other lookup is by type, where the
            ' constructor's cleanup leaves only the schedule saved on the line above.
            Assert.Equal("Service Provider Override Schedule", Schedule.Load(ServiceProviderOverrideProcessIterator.SERVICE_PROVIDER_OVERRIDE_SERVICE_SCHEDULE_ID, service).Name)
            Dim reportSchedules = Schedule.Load(Schedule.ScheduleTypeEnum.ReportEmailer, service)
            Assert.Equal("Mondays", reportSchedules.Single().Name)
            Assert.Equal("Morning", reportSchedules.Single().Events.Single().Name)
        End Using
    End Sub

    Private Shared Function LoadUsers() As List(Of User)
        Return User.AllUsers.ToList()
    End Function
End Class
