Imports System.IO
Imports FenvoRix.OnSite.Application.Documents.Commands.UpdateAllDocumentMetaData
Imports FenvoRix.OnSiteBusinessEntities
Imports MediatR
Imports Microsoft.Extensions.DependencyInjection

''' <summary>
''' Seeds three overridden service providers and runs ServiceProviderOverrideProcessIterator. Each
''' test then checks the log, how many providers are still flagged and the run time stored in code
''' 0/3.
''' </summary>
Public Class ServiceProviderOverrideTests
    Inherits DatabaseTests

    Private ReadOnly m_Expired As Guid = Guid.NewGuid()

    Public Sub New()
        Using companion = Open(CompanionConnectionString)
            Execute(companion, "DELETE FROM ServiceProvider")
            ' Expired yesterday. This is the only provider whose override the tests expect a due
            ' run to clear.
            Execute(companion, "INSERT INTO ServiceProvider (ServiceProviderID, Name, OverrideRequirements, OverrideRequirementsUntilDate) VALUES (@p0, 'Expired', 'TRUE', @p1)", m_Expired, Date.Now.AddDays(-1))
            Execute(companion, "INSERT INTO ServiceProvider (ServiceProviderID, Name, OverrideRequirements, OverrideRequirementsUntilDate) VALUES (@p0, 'Current', 'TRUE', @p1)", Guid.NewGuid(), Date.Now.AddDays(1))
            ' This provider has no end date, so it stays flagged like the one that ends tomorrow.
            Execute(companion, "INSERT INTO ServiceProvider (ServiceProviderID, Name, OverrideRequirements) VALUES (@p0, 'Open ended', 'TRUE')", Guid.NewGuid())
        End Using
        Using service = Open(ServiceConnectionString)
            Dim schedule = OverrideSchedule(service)
            ' The event is added only when the persisted schedule has none, so repeated test runs
            ' keep a single event. The event began five minutes ago and lasts 23 hours.
            If schedule.Events.Count = 0 Then
                Dim now = Date.Now
                schedule.Events.Add(New ScheduleEvent(schedule) With {.Name = "Hourly", .StartPoint = New Date(now.Year, now.Month, now.Day, now.Hour, now.Minute, 0).AddMinutes(-5), .DurationType = ScheduleEvent.DurationTypeEnum.Hours, .Duration = 23})
                schedule.SaveEntity(service)
                schedule.EndSaveEntity()
            End If
        End Using
    End Sub

    Private Shared Function OverrideSchedule(service As SqlClient.SqlConnection) As Schedule
        Return Schedule.Load(ServiceProviderOverrideProcessIterator.SERVICE_PROVIDER_OVERRIDE_SERVICE_SCHEDULE_ID, service)
    End Function

    Private Shared Function Run(lastRun As Date?, Optional user As User = Nothing) As IterationLogResult
        Dim code = OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.ServiceProviderOverride)
        ' AuditDate1 is set only on the in-memory code passed to the iterator. It is not saved
        ' here.
        code.AuditDate1 = lastRun
        Using service = Open(ServiceConnectionString)
            ' A non-null user makes this a manual run.
            Dim iterator As New ServiceProviderOverrideProcessIterator(OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService, OnSiteBusinessEntityBase.Connectivity.Companion, OverrideSchedule(service), code, user)
            Dim log = DirectCast(iterator.PerformIteration(), ServiceproviderOverrideIterationLog)
            Using companion = Open(CompanionConnectionString)
                ' Gathers the outcome: event descriptions, the count still flagged, and the run
                ' time stored for code 0/3.
                Return New IterationLogResult With {.Log = log, .Events = log.ScheduledServiceProviderOverrideTaskLog.Select(Function(e) e.Description).ToList(),
                                                    .Flagged = CInt(Scalar(companion, "SELECT COUNT(*) FROM ServiceProvider WHERE OverrideRequirements = 'TRUE'")),
                                                    .StoredRun = Scalar(service, "SELECT AuditDate1UTC FROM Code WHERE DomainNumber = 0 AND CodeNumber = 3")}
            End Using
        End Using
    End Function

    <Fact>
    Public Sub DueRunClearsOnlyExpiredOverridesAndStoresItsRunTime()
        Dim result = Run(Date.Now.AddDays(-1))
        Assert.Equal("Iteration completed without errors.", result.Log.Description)
        ' One provider updated means only the expired override was cleared, which leaves two
        ' flagged.
        Assert.Equal({"Ran Successfully, updated 1 Service Providers."}, result.Events)
        Assert.Equal(2, result.Flagged)
        Assert.InRange(Date.SpecifyKind(CDate(result.StoredRun), DateTimeKind.Utc).ToLocalTime(), Date.Now.AddMinutes(-1), Date.Now)
    End Sub

    <Fact>
    Public Sub RunNotDueChangesNothing()
        ' A run one minute ago is after the event start five minutes ago, so nothing is due and
        ' all three stay flagged.
        Dim lastRun = Date.Now.AddMinutes(-1)
        Dim result = Run(lastRun)
        Assert.Equal("Iteration completed, update not scheduled to run at this time", result.Log.Description)
        Assert.Empty(result.Events)
        Assert.Equal(3, result.Flagged)
    End Sub

    <Fact>
    Public Sub ManualRunIgnoresTheScheduleAndNamesTheUser()
        ' A last run of now would not be due, yet naming a user still runs the update and clears
        ' the expired override.
        Dim result = Run(Date.Now, New User With {.FullName = "Ann Archer"})
        Assert.Equal("Iteration completed, manually run by Ann Archer from OnSite Companion", result.Log.Description)
        Assert.Equal(2, result.Flagged)
    End Sub
End Class

''' <summary>
''' Holds what Run read back, so each test can assert on it after the connections have closed.
''' </summary>
Public Class IterationLogResult
    Public Log As Foundation.IterationLog
    Public Events As List(Of String)
    Public Flagged As Integer
    Public StoredRun As Object
End Class

Public Class DocumentMetaDataCachingTests
    Inherits DatabaseTests

    ''' <summary>
    ''' This folder is created so files can be written to it. m_Missing is never created, so
    ''' documents under it cannot be read.
    ''' </summary>
    Private ReadOnly m_Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly m_Missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        Using companion = Open(CompanionConnectionString)
            ' Clears documents and companion codes, so code 0/4 is rebuilt by Run and only
            ' documents added by the test are processed.
            Execute(companion, "DELETE FROM Document")
            Execute(companion, "DELETE FROM Code")
        End Using
    End Sub

    Private Sub AddDocument(path As String, Optional content As String = Nothing)
        ' With no content, the row points at a file that is never written.
        If content IsNot Nothing Then File.WriteAllText(path, content)
        Using companion = Open(CompanionConnectionString)
            Execute(companion, "INSERT INTO Document (DocumentID, FilePath) VALUES (@p0, @p1)", Guid.NewGuid(), path)
        End Using
    End Sub

    ''' <summary>
    ''' everyHours goes into Integer1, and the quiet-time start and end hours go into Integer2 and
    ''' Integer3. The code is saved before the iterator runs.
    ''' </summary>
    Private Shared Function Run(lastRun As Date?, everyHours As Integer, quietStart As Integer, quietEnd As Integer) As DocumentMetaDataCachingIterationLog
        Dim code = OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching)
        code.AuditDate1 = lastRun
        code.Integer1 = everyHours
        code.Integer2 = quietStart
        code.Integer3 = quietEnd
        Using service = Open(ServiceConnectionString)
            code.SaveEntity(service)
            code.EndSaveEntity()
        End Using
        Dim services As New ServiceCollection()
        ' Registers the MediatR handlers from the assembly of UpdateAllDocumentMetaDataCommand so
        ' the iterator's mediator can dispatch the command.
        services.AddMediatR(Sub(c) c.RegisterServicesFromAssembly(GetType(UpdateAllDocumentMetaDataCommand).Assembly))
        Dim companionCode As OnSiteBusinessEntities.Code
        Using companion = Open(CompanionConnectionString)
            ' Uses companion code 0/4 if it exists; otherwise a new one is built.
            companionCode = If(OnSiteBusinessEntities.Code.Load(0, 4, companion), New OnSiteBusinessEntities.Code With {.DomainNumber = 0, .CodeNumber = 4, .Name = "Document Metadata Caching"})
        End Using
        Dim iterator As New DocumentMetaDataCachingProcessIterator(OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService, OnSiteBusinessEntityBase.Connectivity.Companion, code, companionCode,
                                                                   services.BuildServiceProvider().GetRequiredService(Of IMediator)())
        Return DirectCast(iterator.PerformIteration(), DocumentMetaDataCachingIterationLog)
    End Function

    <Fact>
    Public Sub DueRunCachesTheMetadataOfReadableDocumentsAndListsUnreadableDirectories()
        AddDocument(Path.Combine(m_Folder, "a.txt"), "first")
        AddDocument(Path.Combine(m_Folder, "b.txt"), "second!")
        AddDocument(Path.Combine(m_Missing, "gone.txt"))
        ' The last run was two hours ago with a one-hour interval, so the run is due. The test
        ' expects a quiet window of 0 to 0 not to block it.
        Dim log = Run(Date.Now.AddHours(-2), 1, 0, 0)

        Assert.Equal("Iteration completed without errors.", log.Description)
        Dim description = log.ScheduledDocumentMetaDataCachingTaskLog.Single().Description
        ' Three rows were processed, but only the two readable files were updated. The unreadable
        ' directory is listed and the readable folder is not.
        Assert.StartsWith("Ran Successfully, updated 2 Documents." & Environment.NewLine & "Processed 3 Document entries.", description)
        Assert.Contains(m_Missing, description)
        Assert.DoesNotContain(m_Folder, description)
        Using companion = Open(CompanionConnectionString)
            ' "second!" is seven characters of ASCII text, so the file is 7 bytes.
            Assert.Equal(7L, Scalar(companion, "SELECT FileSize FROM Document WHERE FilePath LIKE '%b.txt'"))
            Assert.InRange(CDate(Scalar(companion, "SELECT Date1 FROM Code WHERE DomainNumber = 0 AND CodeNumber = 4")), Date.UtcNow.AddMinutes(-1), Date.UtcNow)
        End Using
        Using service = Open(ServiceConnectionString)
            Assert.InRange(Date.SpecifyKind(CDate(Scalar(service, "SELECT AuditDate1UTC FROM Code WHERE DomainNumber = 0 AND CodeNumber = 4")), DateTimeKind.Utc).ToLocalTime(), Date.Now.AddMinutes(-1), Date.Now)
        End Using
    End Sub

    <Fact>
    Public Sub RunIsSkippedInQuietTimeAndWhenItRanTooRecently()
        AddDocument(Path.Combine(m_Folder, "a.txt"), "first")
        Dim hour = Date.Now.Hour
        ' A null last run with the quiet window set to the current hour gives only the quiet-time
        ' reason. The second call, last run now with a five-hour interval, gives only "ran too
        ' recently".
        Assert.Equal("Iteration completed, update not scheduled to run at this time" & Environment.NewLine & "  - Currently in Quiet Time", Run(Nothing, 1, hour, (hour + 1) Mod 24).Description)
        Assert.Equal("Iteration completed, update not scheduled to run at this time" & Environment.NewLine & "  - Ran too recently", Run(Date.Now, 5, 0, 0).Description)
        Using companion = Open(CompanionConnectionString)
            ' Neither skipped run wrote the size of the single document.
            Assert.Equal(DBNull.Value, Scalar(companion, "SELECT FileSize FROM Document"))
        End Using
    End Sub

    <Fact>
    Public Sub NoReadableFileIsAnErrorAndStoresNoRunTime()
        AddDocument(Path.Combine(m_Missing, "gone.txt"))
        Dim lastRun = Date.Now.AddHours(-2)
        ' The only document is unreadable, so the run is erroneous and the stored run time stays
        ' at lastRun to the second.
        Dim log = Run(lastRun, 1, 0, 0)
        Assert.True(log.ErroneousIteration)
        Assert.Equal("Could not access any files, check OnSite Service User folder permissions.", log.ScheduledDocumentMetaDataCachingTaskLog.Single().Description)
        Using service = Open(ServiceConnectionString)
            Assert.Equal(lastRun.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"), CDate(Scalar(service, "SELECT AuditDate1UTC FROM Code WHERE DomainNumber = 0 AND CodeNumber = 4")).ToString("yyyy-MM-dd HH:mm:ss"))
        End Using
    End Sub
End Class
