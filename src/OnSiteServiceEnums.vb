''' <summary>
''' Int32 values naming service option domains, General-domain option codes and processor
''' identifiers; General combined with DocumentMetaDataCaching or EmailOptions selects an option
''' code.
''' </summary>
Public Enum OnSiteServiceDomainEnum As Int32
    General = 0
    ExecutiveReportGenerator = 1
    HicoraSync = 2
End Enum

Public Enum OnSiteServiceGeneralDomainEnum As Int32
    LoggingTraceWarnings = 0
    EmailOptions = 2
    ServiceProviderOverride = 3
    DocumentMetaDataCaching = 4
End Enum

Public Enum OnSiteServiceProcessorIdEnum As Int32
    LogFileTraceWarningUpdater = 1
    LogFileEmailer = 2
    ReportEmailerProcessor = 3
    IterationLogRetention = 4
    ServiceProviderOverrideProcessor = 5
    DocumentMetaDataCachingProcessor = 6
End Enum
