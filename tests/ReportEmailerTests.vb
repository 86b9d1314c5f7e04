Imports System.Configuration
Imports System.IO
Imports FenvoRix.OnSiteBusinessEntities
Imports OfficeOpenXml

''' <summary>
''' Runs ReportEmailerProcessIterator against databases seeded by the constructor. Each test then
''' checks the message the SMTP server stored, its workbook attachments, the stored run time and the
''' temporary files.
''' </summary>
Public Class ReportEmailerTests
    Inherits DatabaseTests

    ''' <summary>
    ''' These entities are inserted as rows by the constructor and attached to tasks by SaveTask, so
    ''' their IDs must match the rows.
    ''' </summary>
    Private ReadOnly m_Ann As New User With {.UserID = Guid.NewGuid(), .FullName = "Ann Archer", .WorkEmail = "ann@example.com"}
    Private ReadOnly m_Jobs As New ExecutiveWorkflowReport With {.ReportID = Guid.NewGuid(), .Name = "Open Jobs", .ReportType = ExecutiveReport.ReportTypeEnum.Job}
    Private ReadOnly m_Variations As New ExecutiveWorkflowReport With {.ReportID = Guid.NewGuid(), .Name = "Variations", .ReportType = ExecutiveReport.ReportTypeEnum.JobVariation}
    Private ReadOnly m_Inspections As New StoredSearchFilter With {.StoredSearchFilterID = Guid.NewGuid(), .Name = "My Inspections", .Identifier = StoredSearchFilter.ActivitySearchUserIdentifier}

    ''' <summary>
    ''' Each test starts from emptied companion tables and report tasks, so the counts and rows
    ''' asserted below come only from this seed.
    ''' </summary>
    Public Sub New()
        Dim firstJob = Guid.NewGuid()
        Using companion = Open(CompanionConnectionString)
            For Each tableName In {"[User]", "ExecutiveReport", "ExecutiveReportColumn", "StoredSearchFilter", "Workflow", "Contact", "Activity"}
                Execute(companion, $"DELETE FROM {tableName}")
            Next
            Execute(companion, "INSERT INTO [User] (UserID, FullName, WorkEmail) VALUES (@p0, @p1, @p2)", m_Ann.UserID, m_Ann.FullName, m_Ann.WorkEmail)
            For Each report In {m_Jobs, m_Variations}
                Execute(companion, "INSERT INTO ExecutiveReport (ReportID, Name, ReportType) VALUES (@p0, @p1, @p2)", report.ReportID, report.Name, CInt(report.ReportType))
                ' Each report gets three columns. StartDate carries DefaultSort 0, and the job
                ' rows are expected in start order, so J-2 (February) comes before J-1 (March).
                Execute(companion, "INSERT INTO ExecutiveReportColumn (ReportID, ColumnIndex, PropertyName, Header) VALUES (@p0, 0, 'ContractNo', 'Contract')", report.ReportID)
                Execute(companion, "INSERT INTO ExecutiveReportColumn (ReportID, ColumnIndex, PropertyName, Header) VALUES (@p0, 1, 'Name', 'Job')", report.ReportID)
                Execute(companion, "INSERT INTO ExecutiveReportColumn (ReportID, ColumnIndex, PropertyName, Header, DefaultSort, Format) VALUES (@p0, 2, 'StartDate', 'Start', 0, 'd')", report.ReportID)
            Next
            ' firstJob owns both activities. Only this job has a Description and Address, and both
            ' appear in the expected cells.
            Execute(companion, "INSERT INTO Workflow (WorkflowID, WorkflowType, ContractNo, Name, Description, Address, StartDate) VALUES (@p0, 1, 'J-1', 'Library roof', 'Replace the roof', '1 Main St', '2026-03-01')", firstJob)
            Execute(companion, "INSERT INTO Workflow (WorkflowID, WorkflowType, ContractNo, Name, StartDate) VALUES (@p0, 1, 'J-2', 'School hall', '2026-02-01')", Guid.NewGuid())
            ' The filter's values select inspections on jobs. The activity workbook is expected to
            ' hold a header plus one row.
            Execute(companion, "INSERT INTO StoredSearchFilter (StoredSearchFilterID, OwnerUserID, Name, Identifier, FilterValues) VALUES (@p0, @p1, @p2, @p3, 'Include=Jobs;ActivityType=Inspection')",
                    m_Inspections.StoredSearchFilterID, m_Ann.UserID, m_Inspections.Name, m_Inspections.Identifier)
            Execute(companion, "INSERT INTO Activity (ActivityID, OwnerID, ActivityType, Description, BookedStart) VALUES (@p0, @p1, 'Inspection', 'Roof inspection', '2026-03-02')", Guid.NewGuid(), firstJob)
            ' This Delivery activity is not expected in the output, which leaves only the
            ' inspection row.
            Execute(companion, "INSERT INTO Activity (ActivityID, OwnerID, ActivityType, Description) VALUES (@p0, @p1, 'Delivery', 'Tiles')", Guid.NewGuid(), firstJob)
        End Using
        Using service = Open(ServiceConnectionString)
            DeleteReportTasks(service)
            ' Points code 0/2 at the SMTP host and port from the app settings and sets the sender
            ' address and name used by RunIteration.
            Execute(service, "UPDATE Code SET String1 = @p0, String2 = 'service@example.com', String3 = 'OnSite Service', Integer1 = @p1, Boolean1 = 'FALSE' WHERE DomainNumber = 0 AND CodeNumber = 2",
                    ConfigurationManager.AppSettings("SmtpHost"), CInt(ConfigurationManager.AppSettings("SmtpPort")))
        End Using
        OnSiteServiceBusinessEntityBase.Options().InvalidatePersistedData()
        ' Files left by an earlier run would clash with reports of the same name made in the same second.
        Dim temporary = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportEmailer")
        If Directory.Exists(temporary) Then Array.ForEach(Directory.GetFiles(temporary), AddressOf File.Delete)
    End Sub

    ''' <summary>A task whose daily event began five minutes ago and that last ran at the time given.</summary>
    Private Function SaveTask(lastRunTime As Date, Optional fileOutputPath As String = Nothing, Optional reports As ExecutiveWorkflowReport() = Nothing,
                              Optional recipientEmails As String = "boss@example.com", Optional active As Boolean = True) As ScheduledReportTask
        Dim now = Date.Now
        ' LastRunTime decides whether the task is due. The tests use a day ago for due and now for
        ' not due.
        Dim task As New ScheduledReportTask With {.Name = "Weekly jobs", .RecipientEmails = recipientEmails, .LastRunTime = lastRunTime, .FileOutputPath = fileOutputPath, .Active = active}
        task.Schedule.Name = "Daily"
        ' The start is truncated to the minute and moved five minutes back, so the event has
        ' already begun. At 10:17:42 it starts at 10:12:00.
        task.Schedule.Events.Add(New ScheduleEvent(task.Schedule) With {.Name = "Morning", .StartPoint = New Date(now.Year, now.Month, now.Day, now.Hour, now.Minute, 0).AddMinutes(-5)})
        task.RecipientOnSiteUsers.Add(m_Ann)
        ' With no reports given, only the jobs report is attached to the task.
        For Each report In If(reports, {m_Jobs})
            task.ExecutiveReports.Add(report)
        Next
        task.StoredSearchFilters.Add(m_Inspections)
        Using service = Open(ServiceConnectionString)
            ' The entity is saved on an open connection, and EndSaveEntity is called once that
            ' connection is closed.
            task.SaveEntity(service)
        End Using
        task.EndSaveEntity()
        Return task
    End Function

    Private Shared Function RunIteration(Optional smtp As OssSmtpEmail.OssSmtpDetails = Nothing) As ReportEmailerIterationLog
        Dim options = OnSiteServiceBusinessEntityBase.Options()
        ' A passed SMTP override replaces the configured details. The result is cast because
        ' PerformIteration returns the base log type.
        Return DirectCast(New ReportEmailerProcessIterator(OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService, OnSiteBusinessEntityBase.Connectivity.Companion,
                                                           If(smtp, options.SmtpDetails), options.FromEmailAddress, options.FromName).PerformIteration(), ReportEmailerIterationLog)
    End Function

    Private Shared Function StoredLastRunTime() As Object
        Using service = Open(ServiceConnectionString)
            Return Scalar(service, "SELECT LastRunTimeUTC FROM ReportEmailerTask")
        End Using
    End Function

    Private Shared Function Cells(workbook As Byte()) As List(Of String)
        Using package As New ExcelPackage(New MemoryStream(workbook))
            Dim sheet = package.Workbook.Worksheets.First()
            ' Turns each used row into one string of cell display texts joined by "|". For
            ' example, "J-1|Library roof|2026-03-01|Replace the roof".
            Return Enumerable.Range(1, sheet.Dimension.End.Row).Select(Function(r) String.Join("|", Enumerable.Range(1, sheet.Dimension.End.Column).Select(Function(c) sheet.Cells(r, c).Text))).ToList()
        End Using
    End Function

    <Fact>
    Public Sub DueTaskEmailsItsReportsAndStoresItsRunTime()
        SaveTask(Date.Now.AddDays(-1))
        Dim log = RunIteration()

        Assert.Equal("Iteration completed running through 1 item(s). 0 of which had issues.", log.Description)
        Assert.False(log.ErroneousIteration)
        Dim message = StoredMessage.ReadNewest()
        Assert.Equal("Weekly jobs", message.Headers("Subject"))
        Assert.Contains("ann@example.com", message.Headers("X-RcptTo"))
        Assert.Contains("boss@example.com", message.Headers("X-RcptTo"))
        Assert.Contains("Attached: Open Jobs", message.Body)
        Dim jobs = Cells(message.Attachments.Single(Function(a) a.Key.StartsWith("Open Jobs - ")).Value)
        ' The generated header also has a fourth "Column Description" cell. J-2 has no
        ' description, so its row ends with an empty cell.
        Assert.Equal({"Contract|Job|Start|Column Description", "J-2|School hall|2026-02-01|", "J-1|Library roof|2026-03-01|Replace the roof"}, jobs)
        Dim activities = Cells(message.Attachments.Single(Function(a) a.Key.StartsWith("My Inspections - ")).Value)
        Assert.Equal(2, activities.Count)
        ' StartsWith is used because the inspection row has more cells after the booked date.
        Assert.StartsWith("J-1|Library roof|1 Main St|Roof inspection|2026-03-02", activities(1))

        Dim lastRun = CDate(StoredLastRunTime())
        ' The run time is stored as UTC. It is marked as UTC and converted to local time to check
        ' that it falls within the last minute.
        Assert.InRange(Date.SpecifyKind(lastRun, DateTimeKind.Utc).ToLocalTime(), Date.Now.AddMinutes(-1), Date.Now)
        ' With no output path set, the generated workbooks must not be left in the temporary
        ' folder after sending.
        Assert.Empty(Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportEmailer")))
    End Sub

    <Fact>
    Public Sub ActivityReportExportsWhileTheCallersConnectionHasATransactionOpen()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Using companion = Open(CompanionConnectionString), transaction = companion.BeginTransaction()
            ' The export must succeed using the caller's connection while that connection has a
            ' transaction open. The folder is a fresh temporary path that is deleted afterwards.
            Assert.True(New ActivityReportExcelGenerator(m_Inspections).GenerateExcelDocument(companion, transaction, folder).IsGenerated)
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TaskNotDueIsSkipped()
        ' A last run of now is later than the event start five minutes ago, so the task is not due
        ' and no message is sent.
        SaveTask(Date.Now)
        Dim before = StoredMessage.Count()
        Assert.Equal("Iteration completed running through 0 item(s). 0 of which had issues.", RunIteration().Description)
        Assert.Equal(before, StoredMessage.Count())
    End Sub

    <Fact>
    Public Sub InactiveTaskDoesNotRun()
        SaveTask(Date.Now.AddDays(-1), active:=False)
        Assert.Equal("Iteration completed running through 0 item(s). 0 of which had issues.", RunIteration().Description)
    End Sub

    <Fact>
    Public Sub OneInvalidFreeTextAddressDropsTheFreeTextRecipientsButNotTheUsers()
        ' One bad entry drops every free-text address, so only the user's address is left as a
        ' recipient.
        SaveTask(Date.Now.AddDays(-1), recipientEmails:="boss@example.com;not an address")
        RunIteration()
        Assert.Equal("ann@example.com", StoredMessage.ReadNewest().Headers("X-RcptTo"))
    End Sub

    <Fact>
    Public Sub FilesMovedToAnExistingOutputFolderStayThereAndAreAttached()
        Dim output = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' The output folder exists before the run, so both workbooks remain there and are also
        ' attached.
        SaveTask(Date.Now.AddDays(-1), output)
        RunIteration()
        Assert.Equal(2, StoredMessage.ReadNewest().Attachments.Count)
        Assert.Equal(2, Directory.GetFiles(output, "*.xlsx").Length)
    End Sub

    <Fact>
    Public Sub ReportWithNoRowsIsListedWithoutAFile()
        SaveTask(Date.Now.AddDays(-1), reports:={m_Jobs, m_Variations})
        RunIteration()
        Dim message = StoredMessage.ReadNewest()
        Assert.Contains("Report ""Variations"" was generated successfully and had no results. No File attached.", message.Body)
        ' The two attachments are the jobs workbook and the inspections workbook. The empty report
        ' is mentioned only in the body.
        Assert.Equal(2, message.Attachments.Count)
    End Sub

    <Fact>
    Public Sub FailedSendIsAnErroneousEventAndKeepsTheLastRunTime()
        Dim lastRun = Date.Now.AddDays(-1)
        SaveTask(lastRun)
        ' These SMTP details differ from the configured ones, and the send is expected to fail.
        Dim log = RunIteration(New OssSmtpEmail.OssSmtpDetails With {.Host = "127.0.0.1", .PortNumber = 2599, .EnableSsl = False})
        Assert.Equal("Iteration completed running through 1 item(s). 1 of which had issues.", log.Description)
        Assert.True(log.ErroneousIteration)
        ' Compared to the second in UTC because the stored value comes back without a local kind.
        Assert.Equal(lastRun.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"), CDate(StoredLastRunTime()).ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub
End Class
