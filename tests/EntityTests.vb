Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities

''' <summary>
''' Exercises option codes, instances, processor states and iteration logs against the service
''' database, restoring what each test changes. Option values are cached until
''' InvalidatePersistedData is called, so tests update the Code table and then invalidate before
''' reading. One test loads the options in a fresh application domain whose config file is empty,
''' through a MarshalByRefObject probe, to check the dummy codes used when no service connection is
''' configured. Saves go through SaveEntity followed by EndSaveEntity, and reloads are checked to
''' refresh the same object.
''' </summary>
Public Class OptionCodeTests
    Inherits DatabaseTests

    Private Shared Function Options() As OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions
        Return OnSiteServiceBusinessEntityBase.Options()
    End Function

    <Fact>
    Public Sub EmailAndLoggingOptionsAreReadFromTheirCodes()
        Using connection = Open(ServiceConnectionString)
            ' Integer1 is set to NULL so the port check below shows a missing port falling back to
            ' 25.
            Execute(connection, "UPDATE Code SET String1 = 'mail.example.com', String2 = 'service@example.com', String3 = 'OnSite Service', Integer1 = NULL WHERE DomainNumber = 0 AND CodeNumber = 2")
            ' Invalidation comes first because options read before this UPDATE stay cached.
            Options().InvalidatePersistedData()
            Assert.Equal("mail.example.com", Options().SmtpDetails.Host)
            Assert.Equal(25, Options().SmtpDetails.PortNumber.Value)
            Assert.Equal("service@example.com", Options().FromEmailAddress)
            Assert.Equal("OnSite Service", Options().FromName)
            Assert.False(Options().ShouldWriteTraceEntries)

            Execute(connection, "UPDATE Code SET Integer1 = 2525, Boolean1 = 'TRUE' WHERE DomainNumber = 0 AND CodeNumber IN (0, 2)")
            ' Still 25: the update is not seen until the cache is invalidated.
            Assert.Equal(25, Options().SmtpDetails.PortNumber.Value)
            Options().InvalidatePersistedData()
            Assert.Equal(2525, Options().SmtpDetails.PortNumber.Value)
            Assert.True(Options().ShouldWriteTraceEntries)
            ' Restores the defaults and drops the cached values so later tests read the original
            ' options.
            Execute(connection, "UPDATE Code SET Integer1 = 25, Boolean1 = 'FALSE' WHERE DomainNumber = 0 AND CodeNumber IN (0, 2)")
            Options().InvalidatePersistedData()
        End Using
    End Sub

    <Fact>
    Public Sub ReloadRefreshesTheCodeInPlaceAndAChangedCodeSaves()
        ' The code is fetched without a connection; ReloadFromDatabase then refreshes this same
        ' object.
        Dim code = OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching)
        Using connection = Open(ServiceConnectionString)
            Execute(connection, "UPDATE Code SET Integer1 = 7 WHERE DomainNumber = 0 AND CodeNumber = 4")
            code.ReloadFromDatabase()
            Assert.Equal(7, code.Integer1.Value)

            ' A local time; the column below holds its UTC form, and a reload is expected to give
            ' the local time back.
            Dim ranAt = New Date(2026, 3, 4, 5, 6, 7, DateTimeKind.Local)
            code.AuditDate1 = ranAt
            code.Integer1 = 1
            Assert.True(code.ShouldSaveEntity)
            code.SaveEntity(connection)
            code.EndSaveEntity()
            Assert.False(code.ShouldSaveEntity)
            Assert.Equal(ranAt.ToUniversalTime(), Scalar(connection, "SELECT AuditDate1UTC FROM Code WHERE DomainNumber = 0 AND CodeNumber = 4"))
            ' Clearing the date first shows that the value asserted next came from the database.
            code.AuditDate1 = Nothing
            code.ReloadFromDatabase(connection)
            Assert.Equal(ranAt, code.AuditDate1.Value)
            Assert.Equal(1, code.Integer1.Value)
        End Using
    End Sub

    <Fact>
    Public Sub EmailOptionPropertiesAreEnsuredOnceWithTheirDefaults()
        Using connection = Open(ServiceConnectionString)
            OnSiteServiceBusinessEntityBase.EmailOptions.EnsureEmailOptionsExist(connection)
            OnSiteServiceBusinessEntityBase.EmailOptions.EnsureEmailOptionsExist(connection)
            ' Two calls leave two properties, so a second ensure adds no duplicates.
            Assert.Equal(2, Scalar(connection, "SELECT COUNT(*) FROM CodeProperty WHERE DomainNumber = 0 AND CodeNumber = 2"))
        End Using
        Dim code = OnSiteServiceBusinessEntityBase.EmailOptions.GetCode(Nothing)
        Assert.Equal("Email Options", code.Name)
        Assert.Equal("", code.Properties(Code.PropertyNames.Text1))
        Assert.Equal("3", code.Properties(Code.PropertyNames.Text2))
    End Sub
End Class

''' <summary>Reads the email options in an application domain whose config names no service connection.</summary>
Public Class OfflineOptionsProbe
    Inherits MarshalByRefObject

    Public Function DescribeEmailOptions() As String
        Dim options = OnSiteServiceBusinessEntityBase.Options()
        Dim code = options.EmailOptionsCode
        ' Fields: domain number, code number, whether the SMTP host is Nothing, the port, and
        ' whether a second read of EmailOptionsCode gives the same object.
        Return $"{code.DomainNumber},{code.CodeNumber},{options.SmtpDetails.Host Is Nothing},{options.SmtpDetails.PortNumber},{code Is options.EmailOptionsCode}"
    End Function
End Class

Public Class OfflineOptionCodeTests
    <Fact>
    Public Sub DummyCodesStandInWhileTheServiceConnectionIsNotConfigured()
        Dim config = IO.Path.GetTempFileName()
        IO.File.WriteAllText(config, "<configuration />")
        ' The new domain shares the test binaries but reads the empty config, so no connection
        ' strings are defined in it.
        Dim domain = AppDomain.CreateDomain("offline", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config})
        Try
            Dim probe = DirectCast(domain.CreateInstanceAndUnwrap(GetType(OfflineOptionsProbe).Assembly.FullName, GetType(OfflineOptionsProbe).FullName), OfflineOptionsProbe)
            ' Expected: email options code 0,2, no host, port 25, and the same cached code on both
            ' reads.
            Assert.Equal("0,2,True,25,True", probe.DescribeEmailOptions())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub
End Class

Public Class InstanceAndProcessorStateTests
    Inherits DatabaseTests

    <Fact>
    Public Sub InstancesLoadAndSave()
        Using connection = Open(ServiceConnectionString)
            Dim defaultInstance = Instance.Load(connection).Single(Function(i) i.Code = "Default Instance")
            Assert.Equal(New Guid("cce4885d-c29d-4f9a-909b-2ea2cd140987"), defaultInstance.InstanceID)
            ' Lower-case text still matches "Default Instance", so the comparison ignores case.
            Assert.True(defaultInstance.DoesInstanceCodeMatch("default instance"))

            Dim added As New Instance With {.Code = "Second", .Description = "Another host"}
            added.SaveEntity(connection)
            added.EndSaveEntity()
            added.Description = "Renamed"
            ' The second save is expected to update the saved row rather than add one, as the
            ' reload of "Renamed" below checks.
            added.SaveEntity(connection)
            added.EndSaveEntity()
            Dim reloaded = Instance.Load(connection).Single(Function(i) i.InstanceID = added.InstanceID)
            Assert.Equal("Renamed", reloaded.Description)
            Assert.Equal(DBNull.Value, Scalar(connection, "SELECT EmailLogFileRequestedOnUTC FROM Instance WHERE InstanceID = @p0", added.InstanceID))
            ' Removes the added instance so the database is left as the test found it.
            Execute(connection, "DELETE FROM Instance WHERE InstanceID = @p0", added.InstanceID)
        End Using
    End Sub

    <Fact>
    Public Sub ProcessorStatesLoadSaveTheHostNameAndReloadInPlace()
        ' Points the shared connection factory at the service database before the states below are
        ' used.
        CsServiceIterationProcessor.GetSqlConnectionFunction = Function() New SqlConnection(ServiceConnectionString)
        Using connection = Open(ServiceConnectionString)
            Dim states = InstanceServiceIterationProcessorState.Load(connection)
            Assert.Equal({3, 4, 5, 6}, states.Select(Function(s) s.ID).OrderBy(Function(i) i))
            Dim caching = states.Single(Function(s) s.ID = OnSiteServiceProcessorIdEnum.DocumentMetaDataCachingProcessor)
            Assert.True(caching.DoesInstanceCodeMatch("Default Instance"))
            Assert.Equal(300, caching.PollingInterval)

            caching.UpdateHostMachineNameIfSupported()
            caching.LastStartedUTC = New Date(2026, 1, 2, 3, 4, 5)
            caching.SaveEntity(connection)
            caching.EndSaveEntity()
            ' UpdateHostMachineNameIfSupported is expected to have put this machine's name into
            ' the saved row.
            Assert.Equal(Environment.MachineName, Scalar(connection, "SELECT HostMachineName FROM InstanceProcessorState WHERE ID = 6"))

            Execute(connection, "UPDATE InstanceProcessorState SET PollingInterval = 900 WHERE ID = 6")
            ' Reload refreshes the object in place: the new interval shows, and the start time
            ' saved above survives.
            caching.Reload()
            Assert.Equal(900, caching.PollingInterval)
            Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), caching.LastStartedUTC.Value)
            Execute(connection, "UPDATE InstanceProcessorState SET PollingInterval = 300 WHERE ID = 6")

            ' A state that was not loaded is expected to refuse saving.
            Assert.Throws(Of NotSupportedException)(Function() New InstanceServiceIterationProcessorState().SaveEntity(connection))
        End Using
    End Sub

    <Fact>
    Public Sub IterationLogIsStoredWithItsEvents()
        Dim log As New ServiceproviderOverrideIterationLog
        log.StartIteration()
        log.ScheduledServiceProviderOverrideTaskLog.Add(log.GenerateLogEvent("Run ServiceProviderOverride", "Ran Successfully, updated 2 Service Providers."))
        log.FinishIteration()
        log.Description = log.GenerateDescription()
        ' Save returns the new log ID that the queries below look up.
        Dim id = log.Save()
        Using connection = Open(ServiceConnectionString)
            Assert.Equal("Iteration completed without errors.", Scalar(connection, "SELECT Description FROM ServiceProviderOverrideIterationLog WHERE ID = @p0", id))
            ' The event was stored with type 100 and the description given to GenerateLogEvent.
            Assert.Equal("100,Ran Successfully, updated 2 Service Providers.", Scalar(connection, "SELECT CONCAT(EventType, ',', Description) FROM ServiceProviderOverrideIterationLogEvent WHERE IterationLogID = @p0", id))
        End Using
    End Sub
End Class
