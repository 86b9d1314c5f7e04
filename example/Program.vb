' The host's part, once: upgrade the service database, load this instance's processor states,
' and run one iteration of each enabled processor, storing its log and its state.
Imports System.Configuration
Imports FenvoRix.Foundation
Imports FenvoRix.OnSite.Application.Documents.Commands.UpdateAllDocumentMetaData
Imports FenvoRix.OnSiteBusinessEntities
Imports FenvoRix.OnSiteService.BusinessEntities
Imports MediatR
Imports Microsoft.Extensions.DependencyInjection

''' <summary>
''' Main points CsServiceIterationProcessor at the service connectivity and prepares the companion
''' schema. It then upgrades the service database and loads the processor states for this instance.
''' For each state, CreateIterator maps the state's ID to an iterator built from the service options
''' and the app settings, and states with no iterator are skipped. Each run's log is saved, the
''' run's times are written onto the state, and the state is saved and then accepted. Print then
''' lists the log's events. An exception from any step leaves Main, so 0 is returned only when every
''' state has been handled.
''' </summary>
Module Program
    Function Main() As Integer
        Dim service = OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService
        Dim companion = OnSiteBusinessEntityBase.Connectivity.Companion
        ' The lambda defers the call, so each use asks the service connectivity for a connection
        ' at that moment; it is assigned before any iterator is created below.
        CsServiceIterationProcessor.GetSqlConnectionFunction = Function() service.GetSqlConnection()

        Using connection = companion.GetSqlConnection()
            connection.Open()
            ' The companion database is a stand-in here: give it its tables on first use.
            OnSiteBusinessEntityBase.CreateCompanionSchema(connection)
        End Using

        Dim states As List(Of InstanceServiceIterationProcessorState)
        Using connection = service.GetSqlConnection()
            connection.Open()
            ' The upgrade runs first on this open connection, ahead of the version check and the
            ' state load that use the same connection.
            Console.WriteLine($"Upgrade scripts run: {OnSiteServiceDatabaseSchemaManagement.Instance().UpgradeDatabase(connection)}")
            Console.WriteLine($"Database version: {OnSiteServiceBusinessEntityBase.Connectivity.DoOnSiteServiceDatabaseAndProgramVersionMatch()}")
            ' ToList evaluates the InstanceCode and Enabled filter while the connection is still
            ' open, because the loop below runs after it is disposed.
            states = InstanceServiceIterationProcessorState.Load(connection).Where(Function(s) s.DoesInstanceCodeMatch(ConfigurationManager.AppSettings("InstanceCode")) AndAlso s.Enabled).ToList()
        End Using

        For Each state In states
            ' An ID that has no case in CreateIterator gives Nothing, so that state gets no timing
            ' fields and no save.
            Dim iterator = CreateIterator(CType(state.ID, OnSiteServiceProcessorIdEnum), service, companion)
            If iterator Is Nothing Then Continue For
            Dim started = Date.UtcNow
            Dim log = iterator.PerformIteration()
            ' The log is saved before the state is touched; if Save throws, this state is not
            ' saved and the loop ends.
            log.Save()
            state.LastStartedUTC = started
            state.LastCompletedUTC = Date.UtcNow
            ' Value is safe here because the line above has just set it. CInt rounds to the
            ' nearest whole second: started 10:00:00.0 and completed 10:01:30.6 gives 90.6 s,
            ' stored as 91.
            state.LastDuration = CInt((state.LastCompletedUTC.Value - started).TotalSeconds)
            state.UpdateHostMachineNameIfSupported()
            ' Each state is saved on its own connection. EndSaveEntity runs after the Using block,
            ' so it is reached only when SaveEntity returned without throwing.
            Using connection = service.GetSqlConnection()
                connection.Open()
                state.SaveEntity(connection)
            End Using
            state.EndSaveEntity()
            Print(state.Name, log)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Gives Nothing for any processor not listed; Main treats that as a skip.
    ''' </summary>
    Private Function CreateIterator(processor As OnSiteServiceProcessorIdEnum, service As ConnectivitySqlConnection, companion As ConnectivitySqlConnection) As iProcessorIterator
        Dim options = OnSiteServiceBusinessEntityBase.Options()
        Select Case processor
            Case OnSiteServiceProcessorIdEnum.ReportEmailerProcessor
                ' The host and port from the options are overwritten from the SmtpHost and
                ' SmtpPort app settings. Integer.Parse throws if SmtpPort is missing or is not a
                ' number.
                Dim smtp = options.SmtpDetails
                smtp.Host = ConfigurationManager.AppSettings("SmtpHost")
                smtp.PortNumber = Integer.Parse(ConfigurationManager.AppSettings("SmtpPort"))
                Return New ReportEmailerProcessIterator(service, companion, smtp, options.FromEmailAddress, options.FromName)
            Case OnSiteServiceProcessorIdEnum.ServiceProviderOverrideProcessor
                ' Returning inside Using still disposes the connection, but only after the
                ' schedule load and the iterator's construction have finished with it.
                Using connection = service.GetSqlConnection()
                    connection.Open()
                    Return New ServiceProviderOverrideProcessIterator(service, companion, Schedule.Load(ServiceProviderOverrideProcessIterator.SERVICE_PROVIDER_OVERRIDE_SERVICE_SCHEDULE_ID, connection),
                                                                      OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.ServiceProviderOverride))
                End Using
            Case OnSiteServiceProcessorIdEnum.DocumentMetaDataCachingProcessor
                Dim companionCode As Code
                Using connection = companion.GetSqlConnection()
                    connection.Open()
                    ' When Code.Load finds nothing for domain 0, a new Code is used that has the
                    ' same numbers and a fixed name; it is not saved here.
                    companionCode = If(Code.Load(0, OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching, connection),
                                       New Code With {.DomainNumber = 0, .CodeNumber = OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching, .Name = "Document Metadata Caching"})
                End Using
                ' A new service collection is built on each call. It registers MediatR handlers
                ' from the assembly that holds UpdateAllDocumentMetaDataCommand, and
                ' GetRequiredService throws if no IMediator comes out of it.
                Dim mediatorServices As New ServiceCollection()
                mediatorServices.AddMediatR(Sub(c) c.RegisterServicesFromAssembly(GetType(UpdateAllDocumentMetaDataCommand).Assembly))
                Return New DocumentMetaDataCachingProcessIterator(service, companion, OnSiteServiceBusinessEntityBase.OnSiteServiceBusinessEntityBaseOptions.GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.DocumentMetaDataCaching),
                                                                  companionCode, mediatorServices.BuildServiceProvider().GetRequiredService(Of IMediator)())
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Picks the event list by the log's runtime type. Any log that is not one of the first two
    ''' types is cast to DocumentMetaDataCachingIterationLog, and DirectCast throws
    ''' InvalidCastException if it is not one.
    ''' </summary>
    Private Sub Print(processorName As String, log As IterationLog)
        Dim events As IEnumerable(Of IterationLogEvent)
        If TypeOf log Is ReportEmailerIterationLog Then
            events = DirectCast(log, ReportEmailerIterationLog).ScheduledReportTaskLog
        ElseIf TypeOf log Is ServiceproviderOverrideIterationLog Then
            events = DirectCast(log, ServiceproviderOverrideIterationLog).ScheduledServiceProviderOverrideTaskLog
        Else
            events = DirectCast(log, DocumentMetaDataCachingIterationLog).ScheduledDocumentMetaDataCachingTaskLog
        End If
        Console.WriteLine($"== {processorName}: {log.Description}")
        For Each logEvent In events
            ' Erroneous entries get an ERROR prefix, for example "   ERROR alias / action:
            ' description".
            Console.WriteLine($"   {If(logEvent.ErroneousEntry, "ERROR ", "")}{logEvent.ObjectAlias} / {logEvent.Action}: {logEvent.Description}")
        Next
    End Sub
End Module
