' Manages the schema of the service's SQL Server database as a chain of eight upgrade scripts,
' exposed through one lazily created instance. The current version is read from row KeyID 1 of
' VersionInformation, and 0 is reported when that table does not yet exist. Script 01 creates that
' table, and SetDatabaseVersion writes the running script's own number into it. A shared script
' base sends all version and concurrency-semaphore reads and writes to that row, and holds the
' semaphore in memory until the table exists. SqlScripts lists the scripts in version order 1 to
' 8, and each later script relies on tables and rows that earlier ones create.
Imports FenvoRix.Foundation

Public Class OnSiteServiceDatabaseSchemaManagement
  Inherits DatabaseSchemaManagement

#Region "     Object Members               "
  ''' <summary>
  ''' Key of the single VersionInformation row that holds the schema version and semaphore; the seed
  ''' row is inserted with this key and every read and update of the table filters on it.
  ''' </summary>
  Private Const VERSION_INFORMATION_KEY As Integer = 1
  ''' <summary>
  ''' Private, so callers reach the object only through Instance.
  ''' </summary>
  Private Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Reads inside the caller's transaction. The CTE yields a row only when OBJECT_ID finds a user
  ''' table ('U') of that name, so on a brand-new database the query on VersionInformation is never
  ''' attempted and the result is 0, which is below every script version here.
  ''' </summary>
  Protected Overrides ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlClient.SqlTransaction) As Integer
    Get
      Dim version As Integer

      If Exists("WITH cte_ID AS (SELECT OBJECT_ID(N'[dbo].[VersionInformation]', N'U') AS ID) SELECT NULL FROM cte_ID WHERE ID IS NOT NULL", sqlTransaction) Then
        version = [Select](Of Integer)("DatabaseVersion", "FROM [dbo].[VersionInformation] WHERE KeyID = " + VERSION_INFORMATION_KEY.ToString, sqlTransaction)
      Else
        version = 0 ' use 0 to indicate no version table exists
      End If
      Return version
    End Get
  End Property
  ''' <summary>
  ''' Builds fresh script objects on each read, in version order 1 to 8, so per-script state such as
  ''' a held semaphore starts empty every time the list is fetched.
  ''' </summary>
  Public Overrides ReadOnly Property SqlScripts() As List(Of CsSqlScriptBase)
    Get
      Return New List(Of CsSqlScriptBase) From {New SqlScript01, New SqlScript02, New SqlScript03, New SqlScript04, New SqlScript05, New SqlScript06, New SqlScript07, New SqlScript08}
    End Get
  End Property
  ''' <summary>
  ''' Returns False whatever connection or online flag is passed.
  ''' </summary>
  Public Overrides Function IsAuthenticationRequired(sqlConnection As SqlClient.SqlConnection, isOnlineDatabase As Boolean) As Boolean
    Return False
  End Function
  ''' <summary>
  ''' Lazily creates the instance on the first call and returns that same object on every later
  ''' call.
  ''' </summary>
  Public Shared Function Instance() As OnSiteServiceDatabaseSchemaManagement
    If _Instance Is Nothing Then
      _Instance = New OnSiteServiceDatabaseSchemaManagement
    End If
    Return _Instance
  End Function
  ''' <summary>
  ''' Backing field for Instance; it stays Nothing until the first call.
  ''' </summary>
  Private Shared _Instance As OnSiteServiceDatabaseSchemaManagement
#End Region

#Region "     OnSiteService Sql Script     "
  ''' <summary>
  ''' Base for all eight scripts: it sets the default schema to dbo and keeps the schema version and
  ''' concurrency semaphore in the VersionInformation row, which script 01 creates.
  ''' </summary>
  Private MustInherit Class OnSiteServiceSqlScript
    Inherits CsSqlScriptV2
    Protected Overrides ReadOnly Property DefaultSchema() As String
      Get
        Return "dbo"
      End Get
    End Property
    ''' <summary>
    ''' Holds the semaphore while VersionInformation does not exist yet, as on the first run of
    ''' script 01; the value belongs to this one script object.
    ''' </summary>
    Private m_Semaphore As Guid? = Nothing
    ''' <summary>
    ''' If(semaphoreID, CObj(Nothing)) turns an empty Guid? into Nothing, so the column is set to
    ''' NULL when no semaphore is given. When the table is missing the value is kept in memory
    ''' instead, and passing Nothing then clears the held value.
    ''' </summary>
    Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
      Dim semaphore = If(semaphoreID, CObj(Nothing))
      Dim cur_table = ReferenceTable("VersionInformation")

      If cur_table.Exists Then
        cur_table.UpdateRecords("t").Set("ConcurrencySemaphore", semaphore).Where("KeyID", Op.Equals, VERSION_INFORMATION_KEY).Commit("Database Version Semaphore")
      Else
        m_Semaphore = semaphoreID
      End If
    End Sub
    ''' <summary>
    ''' A held in-memory value takes precedence over the table, so while m_Semaphore is set the
    ''' database column is not read. With neither a held value nor a table, the result is Nothing.
    ''' </summary>
    Protected Overrides Function GetDatabaseSemaphore() As Guid?
      Dim result As Guid?
      Dim cur_table As SqlTable

      If m_Semaphore IsNot Nothing Then
        result = m_Semaphore
      Else
        cur_table = ReferenceTable("VersionInformation")
        If cur_table.Exists Then
          result = [Select](Of Guid?)("ConcurrencySemaphore", "FROM " + cur_table.SchemaTableWithBrackets + " WHERE KeyID = " + VERSION_INFORMATION_KEY.ToString)
        Else
          result = Nothing
        End If
        cur_table = Nothing
      End If
      Return result
    End Function
    ''' <summary>
    ''' Unlike ActualDatabaseSchemaVersion, this read runs without an explicit transaction; a
    ''' missing VersionInformation table again reads as 0.
    ''' </summary>
    Protected Overrides Function GetDatabaseVersion() As Integer
      Dim result As Integer
      Dim cur_table As SqlTable

      cur_table = ReferenceTable("VersionInformation")
      If cur_table.Exists Then
        result = [Select](Of Integer)("DatabaseVersion", "FROM " + cur_table.SchemaTableWithBrackets + " WHERE KeyID = " + VERSION_INFORMATION_KEY.ToString)
      Else
        result = 0
      End If
      cur_table = Nothing
      Return result
    End Function
    ''' <summary>
    ''' Writes this script's own SqlScriptVersion into row KeyID 1, for example 3 after SqlScript03.
    ''' There is no existence check here, so it relies on VersionInformation having been created by
    ''' script 01.
    ''' </summary>
    Protected Overrides Sub SetDatabaseVersion()
      ReferenceTable("VersionInformation").UpdateRecords("t").Set("DatabaseVersion", Me.SqlScriptVersion).Where("KeyID", Op.Equals, VERSION_INFORMATION_KEY.ToString).Commit("Database Version")
    End Sub
    Protected Sub New()
      MyBase.New()
    End Sub
  End Class
#End Region

#Region "     Sql Script 01                "
  ''' <summary>
  ''' First script: builds the base schema and the seed rows on an empty database.
  ''' </summary>
  Private NotInheritable Class SqlScript01
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 1
      End Get
    End Property
    ''' <summary>
    ''' Order matters. VersionInformation comes first so the version and semaphore have somewhere to
    ''' live. Domain and Code come before any code rows, and AddSupportForGlobalLoggingProcessor
    ''' inserts domain 0 before codes 1 and 2 reference it. ProcessorState exists before rows 1 to 4
    ''' go in. ReportEmailerTask is created before CreateScheduleTable_OSC_3927 adds its ScheduleID
    ''' column.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      CreateAndPopulateVersionInformationTable()
      CreateCodesAndDomainsTable()
      CreateProcessorStateTable()
      AddSupportForGlobalLoggingProcessor()
      IncludeEmailOptions_OSC_3927()
      CreateScheduledReportEmailTable_OSC_3927()
      CreateScheduleTable_OSC_3927()
      CreateReportEmailProcessor_OSC_3927()
      CreateLogFileEmailerProcessorStateAndCode_OSC_5197()
      CreateReportEmailInterationLog_OSC_3927()
      CreateIterationLogRetentionProcessor_OSC_5096()
    End Sub
    ''' <summary>
    ''' Creates an iteration log table and its event table; each event row points at its iteration
    ''' through IterationLogID, so the parent table is created first. Both keys start here as int
    ''' identities, and SqlScript05 widens them to bigint.
    ''' </summary>
    Private Sub CreateReportEmailInterationLog_OSC_3927()
      With DefineTable("ReportEmailerIterationLog")
        .DefineIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineDateTimeColumn("IterationStartUTC")
        .DefineDateTimeColumn("IterationEndUTC")
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousIteration")
        .CreateTable()
      End With
      With DefineTable("ReportEmailerIterationLogEvent")
        .DefineIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineIntColumn("IterationLogID").SetForeignKey(ReferenceTableColumn("ReportEmailerIterationLog", "ID"))
        .DefineIntColumn("EventType")
        .DefineNVarCharColumn("ObjectAlias", 500)
        .DefineNVarCharColumn("Action", 50)
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousEntry")
        .CreateTable()
      End With
    End Sub
    ''' <summary>
    ''' Seeds processor row 3; SqlScript02 later renames it and SqlScript07 moves it into
    ''' InstanceProcessorState.
    ''' </summary>
    Private Sub CreateReportEmailProcessor_OSC_3927()
      With ReferenceTable("ProcessorState")
        .InsertRecord.
          Set("ID", 3, True).
          Set("Name", "Report Emailer Processor").
          Commit("Report Emailer Processor")
      End With
    End Sub
    ''' <summary>
    ''' Schedule and ScheduleEvent both use GUID keys that default to NEWID(). ReportEmailerTask
    ''' already exists at this point, so its ScheduleID column is added first and only then given a
    ''' foreign key to Schedule; AddForeignKeys has to follow AddColumns because the constraint
    ''' needs the column.
    ''' </summary>
    Private Sub CreateScheduleTable_OSC_3927()
      With DefineTable("Schedule")
        .DefineUniqueIdentifierColumn("ScheduleID").SetDefaultConstraintValue("NEWID()").SetPrimaryKey()
        .DefineNVarCharColumn("Name", 255)
        .CreateTable()
      End With
      With DefineTable("ScheduleEvent")
        .DefineUniqueIdentifierColumn("ScheduleEventID").SetDefaultConstraintValue("NEWID()").SetPrimaryKey()
        .DefineUniqueIdentifierColumn("ScheduleID").SetForeignKey(ReferenceTableColumn("Schedule", "ScheduleID"))
        .DefineNVarCharColumn("Name", 255)
        .DefineDateTimeColumn("StartPointUTC")
        .DefineIntColumn("Duration")
        .DefineIntColumn("DurationType")
        .DefineIntColumn("WeeklyRepeatDays")
        .DefineIntColumn("MonthlyRepeatType")
        .DefineIntColumn("RepeatUnitCount")
        .CreateTable()
      End With

      With ReferenceTable("ReportEmailerTask")
        .DefineUniqueIdentifierColumn("ScheduleID")
        .AddColumns()
        .GetColumn("ScheduleID").SetForeignKey(ReferenceTableColumn("Schedule", "ScheduleID"))
        .AddForeignKeys()
      End With
    End Sub
    ''' <summary>
    ''' Creates ReportEmailerTask and then extends it with FileOutputPath through AddColumns. It
    ''' also adds two link tables whose two-column primary keys pair a task with an executive report
    ''' or with a user, so each pair can appear only once.
    ''' </summary>
    Private Sub CreateScheduledReportEmailTable_OSC_3927()
      With DefineTable("ReportEmailerTask")
        .DefineUniqueIdentifierColumn("ReportEmailID").SetPrimaryKey().SetDefaultConstraintValue("NEWID()")
        .DefineNVarCharColumn("RecipientEmails", 250).SetNullable(True)
        .DefineNVarCharColumn("Name", 255).SetNullable(True)
        .DefineBitColumn("Active")
        .DefineDateTimeColumn("LastRunTimeUTC").SetNullable(True)
        .CreateTable()
      End With

      With ReferenceTable("ReportEmailerTask")
        .DefineNVarCharColumn("FileOutputPath", 255).SetNullable(True)
        .AddColumns()
      End With

      With DefineTable("ReportEmailerTaskExecutiveReportReference")
        .DefineUniqueIdentifierColumn("ReportEmailID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ReportEmailerTask", "ReportEmailID"))
        .DefineUniqueIdentifierColumn("ExecutiveReportID").SetPrimaryKey()
        .CreateTable()
      End With
      With DefineTable("ReportEmailerTaskUserReference")
        .DefineUniqueIdentifierColumn("ReportEmailID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ReportEmailerTask", "ReportEmailID"))
        .DefineUniqueIdentifierColumn("UserID").SetPrimaryKey()
        .CreateTable()
      End With
    End Sub
    ''' <summary>
    ''' Adds code (domain 0, code 2) for mail settings. Its description maps String1 to String5,
    ''' Boolean1 and Integer1 to the mail fields, and the starting values are SSL off and port 25.
    ''' SqlScript02 later rewrites its Name and Description.
    ''' </summary>
    Private Sub IncludeEmailOptions_OSC_3927()
      With ReferenceTable("Code")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("CodeNumber", 2, True).
          Set("Name", "'Email Options'").
          Set("Description", "'String 1 contains the ""Host"", String 2 contains the ""From Email Address"", String 3 contains the ""From Name"", String 4 contains the ""User"", String 5 contains the ""Password"", Boolean 1 contains the ""Enable SSL"", Integer 1 contains the ""Port""'").
          Set("Boolean1", 0).
          Set("Integer1", 25).
          Commit("Email Options Code")
      End With
    End Sub
    ''' <summary>
    ''' Processor rows default to enabled, a polling interval of 60 and status 0. As a result,
    ''' inserts elsewhere only need to give ID and Name, plus PollingInterval when it differs.
    ''' </summary>
    Private Sub CreateProcessorStateTable()
      With DefineTable("ProcessorState")
        .DefineIntColumn("ID").SetPrimaryKey()
        .DefineNVarCharColumn("Name", 50)
        .DefineBitColumn("Enabled").SetDefaultConstraintValue("1")
        .DefineIntColumn("PollingInterval").SetDefaultConstraintValue("60")
        .DefineIntColumn("Status").SetDefaultConstraintValue("0")
        .DefineDateTimeColumn("LastStartedUTC").SetNullable(True)
        .DefineDateTimeColumn("LastCompletedUTC").SetNullable(True)
        .DefineIntColumn("LastDuration").SetNullable(True)
        .DefineIntColumn("StartDelay").SetDefaultConstraintValue("0")
        .DefineIntColumn("LogFileThreadState").SetDefaultConstraintValue("0")
        .CreateTable()
      End With
    End Sub
    ''' <summary>
    ''' Domain 0 has to be inserted before code (0, 0) because Code.DomainNumber is a foreign key to
    ''' Domain. Trace and warning logging both start on, and SqlScript03 turns them off again.
    ''' </summary>
    Private Sub AddSupportForGlobalLoggingProcessor()
      With ReferenceTable("Domain")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("Name", "General").
          Set("Description", "Ungrouped options in the OnSite Service.").
          Commit("General Domain")
      End With
      With ReferenceTable("Code")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("CodeNumber", 0, True).
          Set("Name", "Global Logging Trace/Warnings").
          Set("Description", "Boolean1 is for logging of Trace Records, Boolean2 is for logging of Warnings.").
          Set("Boolean1", True).
          Set("Boolean2", True).
          Commit("Logging Trace/Warnings Code")
      End With
      With ReferenceTable("ProcessorState")
        .InsertRecord.
          Set("ID", 1, True).
          Set("Name", "Log File Trace Warning Updater").
          Commit("Log File Trace Warning Updater")
      End With
    End Sub
    ''' <summary>
    ''' VersionInformation is seeded only when it is empty, with DatabaseVersion 0, so a rerun keeps
    ''' an existing version. Each pass counts one possible change, but it counts an actual change
    ''' only when the row was inserted.
    ''' </summary>
    Private Sub CreateAndPopulateVersionInformationTable()
      With DefineTable("VersionInformation")
        .DefineIntColumn("KeyID").SetPrimaryKey()
        .DefineIntColumn("DatabaseVersion")
        .DefineUniqueIdentifierColumn("ConcurrencySemaphore").SetNullable(True)
        .CreateTable()
      End With
      If SelectCount("VersionInformation") = 0 Then
        OnPrint("Populate the VersionInformation Table with default data.")
        With ReferenceTable("VersionInformation")
          .InsertRecord.
            Set("KeyID", VERSION_INFORMATION_KEY, True).
            Set("DatabaseVersion", 0).
            Commit("Version Information")
        End With
        IncrementActualChanges()
      Else
        OnPrint("SKIPPING: Populate the VersionInformation Table with default data. Reason: Data Already Exists.")
      End If
      IncrementPossibleChanges()
    End Sub
    ''' <summary>
    ''' Code has a two-column primary key, DomainNumber plus CodeNumber, so a code number is unique
    ''' only within its domain. The second DefineTable on Code adds the three audit date columns
    ''' through AddColumns rather than CreateTable.
    ''' </summary>
    Private Sub CreateCodesAndDomainsTable()
      With DefineTable("Domain")
        .DefineIntColumn("DomainNumber").SetPrimaryKey()
        .DefineNVarCharColumn("Name", 50)
        .DefineNVarCharColumn("Description", 500)
        .DefineBitColumn("Active").SetDefaultConstraintValue("1")
        .CreateTable()
      End With
      With DefineTable("Code")
        .DefineIntColumn("DomainNumber").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Domain", "DomainNumber"))
        .DefineIntColumn("CodeNumber").SetPrimaryKey()
        .DefineNVarCharColumn("Name", 100)
        .DefineNVarCharColumn("Description", -1).SetNullable(True)
        .DefineBitColumn("Active").SetDefaultConstraintValue("1")
        .DefineNVarCharColumn("String1", -1).SetNullable(True)
        ' SQL Server requires sparse columns to be nullable, which is why each SetSparse comes
        ' after SetNullable(True).
        .DefineNVarCharColumn("String2", -1).SetNullable(True).SetSparse(True)
        .DefineNVarCharColumn("String3", -1).SetNullable(True).SetSparse(True)
        .DefineNVarCharColumn("String4", -1).SetNullable(True).SetSparse(True)
        .DefineNVarCharColumn("String5", -1).SetNullable(True).SetSparse(True)
        .DefineIntColumn("Integer1").SetNullable(True)
        .DefineIntColumn("Integer2").SetNullable(True).SetSparse(True)
        .DefineIntColumn("Integer3").SetNullable(True).SetSparse(True)
        .DefineBitColumn("Boolean1").SetNullable(True)
        .DefineBitColumn("Boolean2").SetNullable(True)
        .DefineBitColumn("Boolean3").SetNullable(True)
        .CreateTable()
      End With
      With DefineTable("Code")
        .DefineDateTimeColumn("AuditDate1UTC").SetNullable(True).SetSparse(True)
        .DefineDateTimeColumn("AuditDate2UTC").SetNullable(True).SetSparse(True)
        .DefineDateTimeColumn("AuditDate3UTC").SetNullable(True).SetSparse(True)
        .AddColumns()
      End With
    End Sub
    ''' <summary>
    ''' Adds processor row 2 and code (0, 1). The code's Boolean1 flag starts at 0, and by its
    ''' description String1 and AuditDate1UTC hold who asked for a log file and when. SqlScript07
    ''' deletes this code once that data moves to the Instance table.
    ''' </summary>
    Private Sub CreateLogFileEmailerProcessorStateAndCode_OSC_5197()
      With ReferenceTable("ProcessorState")
        .InsertRecord.
          Set("ID", 2, False).
          Set("Name", "Log File Emailer", True).
          Commit("Log File Emailer")
      End With
      With ReferenceTable("Code")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("CodeNumber", 1, True).
          Set("Name", "'Log File Emailer Data'").
          Set("Description", "Boolean1 contains the flag indicating if the log file should be emailed to support, String1 contains the username of the person who made the request, AuditDate1UTC contains the time when the request was made").
          Set("Boolean1", 0).
          Commit("Log File Emailer")
      End With
    End Sub
    ''' <summary>
    ''' Seeds processor row 4, which SqlScript07 moves into InstanceProcessorState together with
    ''' rows 3, 5 and 6.
    ''' </summary>
    Private Sub CreateIterationLogRetentionProcessor_OSC_5096()
      With ReferenceTable("ProcessorState")
        .InsertRecord.
          Set("ID", 4, True).
          Set("Name", "Iteration Log Retention").
          Commit("Iteration Log Retention Processor")
      End With
    End Sub
  End Class
#End Region

#Region "     Sql Script 02                "
  ''' <summary>
  ''' Second script: changes the names and descriptions of existing rows, and guards each table with
  ''' Exists so that a missing table is skipped.
  ''' </summary>
  Private NotInheritable Class SqlScript02
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 2
      End Get
    End Property
    Protected Overrides Sub ExecuteSQLScriptStub()
      ResetControlStates()
      NormaliseProcessorStateAndCodeNamesAndDescriptions_OSC_5319()
    End Sub
    ''' <summary>
    ''' Row IDs are fixed: processor 3 is the report emailer, and codes (0, 1) and (0, 2) are the
    ''' log file emailer and the mail options. Each code update matches on both DomainNumber and
    ''' CodeNumber because of the composite key.
    ''' </summary>
    Private Sub NormaliseProcessorStateAndCodeNamesAndDescriptions_OSC_5319()
      With ReferenceTable("ProcessorState")
        If .Exists Then
          .UpdateRecords("t").
            Set("Name", "Report Emailer").
            Where("ID", Op.Equals, 3).
            Commit("Report Emailer Processor")
        End If
      End With
      With ReferenceTable("Code")
        If .Exists Then
          .UpdateRecords("t").
            Set("Name", "Log File Emailer Data").
            Where("DomainNumber", Op.Equals, 0).
            Where("CodeNumber", Op.Equals, 1).
            Commit("Log File Emailer Code Entry")
          .UpdateRecords("t").
            Set("Name", "Email Options").
            Set("Description", "String 1 contains the ""Host"", String 2 contains the ""From Email Address"", String 3 contains the ""From Name"", String 4 contains the ""User"", String 5 contains the ""Password"", Boolean 1 contains the ""Enable SSL"", Integer 1 contains the ""Port""").
            Where("DomainNumber", Op.Equals, 0).
            Where("CodeNumber", Op.Equals, 2).
            Commit("Email Options Code Entry")
        End If
      End With
    End Sub
    Private Sub ResetControlStates()
    End Sub
  End Class
#End Region

#Region "     Sql Script 03                "
  ''' <summary>
  ''' Third script: adds ScheduleEvent.RepeatType with a default of 0 so that existing rows get a
  ''' value, and turns trace and warning logging off.
  ''' </summary>
  Private NotInheritable Class SqlScript03
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 3
      End Get
    End Property
    Protected Overrides Sub ExecuteSQLScriptStub()
      AddScheduleTypeColumn_OSC_5391()
      TurnOffTraceAndWarningLogging_OSC_5373()
      ResetControlStates()
    End Sub
    ''' <summary>
    ''' Clears both flags on code (0, 0), reversing the True values seeded in SqlScript01; the row
    ''' is matched with a raw WHERE string rather than Op.Equals.
    ''' </summary>
    Private Sub TurnOffTraceAndWarningLogging_OSC_5373()
      With ReferenceTable("Code")
        If .Exists Then
          .UpdateRecords("t").
            Set("Boolean1", False).
            Set("Boolean2", False).
            Where("DomainNumber = 0 AND CodeNumber = 0").
            Commit("Disable Logging Trace/Warnings")
        End If
      End With
    End Sub

    Private Sub AddScheduleTypeColumn_OSC_5391()
      With ReferenceTable("ScheduleEvent")
        .DefineIntColumn("RepeatType").SetDefaultConstraintValue("0")
        .AddColumns()
      End With
    End Sub
    Private Sub ResetControlStates()
    End Sub
  End Class
#End Region

#Region "     Sql Script 04                "
  ''' <summary>
  ''' Fourth script: adds a link table whose composite key pairs a report email task with a stored
  ''' search filter, each pair only once; its foreign key needs the ReportEmailerTask table from
  ''' SqlScript01.
  ''' </summary>
  Private NotInheritable Class SqlScript04
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 4
      End Get
    End Property
    Protected Overrides Sub ExecuteSQLScriptStub()

      AddSupportForActivityStoredSearches()
      ResetControlStates()
    End Sub
    Private Sub AddSupportForActivityStoredSearches()
      With DefineTable("ReportEmailerTaskStoredSearchFilter")
        .DefineUniqueIdentifierColumn("ReportEmailID").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("ReportEmailerTask", "ReportEmailID"))
        .DefineUniqueIdentifierColumn("StoredSearchFilterID").SetPrimaryKey()
        .CreateTable()
      End With
    End Sub
    Private Sub ResetControlStates()
    End Sub
  End Class
#End Region

#Region "     Sql Script 05                "
  ''' <summary>
  ''' Fifth script: widens the report emailer iteration log keys from int to bigint.
  ''' </summary>
  Private NotInheritable Class SqlScript05
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 5
      End Get
    End Property
    Protected Overrides Sub ExecuteSQLScriptStub()
      AlterIterationLogIdToBigInt_OSCA_3469()
      ResetControlStates()
    End Sub
    ''' <summary>
    ''' SQL Server will not change a column's type while a key constraint covers it. The foreign key
    ''' is therefore dropped first, since it depends on the parent primary key, and then both
    ''' primary keys. The constraint names are fixed strings and must match the names in the
    ''' database, or the drop fails. IterationLogID is widened too, so that its type matches the ID
    ''' it references.
    ''' </summary>
    Private Sub AlterIterationLogIdToBigInt_OSCA_3469()
      'Drop Constraints
      Dim TSQL As New System.Text.StringBuilder(128)
      TSQL.AppendLine("ALTER TABLE ReportEmailerIterationLogEvent DROP FK_ReportEmailerIterationLogEvent_ReportEmailerIterationLog")
      TSQL.AppendLine("ALTER TABLE ReportEmailerIterationLogEvent DROP PK_ReportEmailerIterationLogEvent")
      TSQL.AppendLine("ALTER TABLE ReportEmailerIterationLog DROP PK_ReportEmailerIterationLog")
      Dim cmd As New SqlCustomCommand(Me)
      cmd.ExecuteCommand(TSQL.ToString)

      'Alter Table to amend columns and re-instate PKs etc
      With ReferenceTable("ReportEmailerIterationLog")
        ' The first definition carries no key, so AlterColumns only changes the type. The column
        ' is then redefined with SetPrimaryKey to obtain the key's SQL text for the ALTER TABLE
        ' ADD below.
        .DefineBigIntColumn("ID")
        .AlterColumns()
        .DefineBigIntColumn("ID").SetPrimaryKey()
        Dim Defn = .PrimaryKey.GetSqlDefinition()
        Dim cmd1 As New SqlCustomCommand(Me)
        cmd1.ExecuteCommand($"ALTER TABLE ReportEmailerIterationLog ADD {Defn}")
      End With
      With ReferenceTable("ReportEmailerIterationLogEvent")
        .DefineBigIntColumn("ID")
        .DefineBigIntColumn("IterationLogID")
        .AlterColumns()
        ' Redefined with key flags after the alter, so PrimaryKey yields the constraint text and
        ' AddForeignKeys can rebuild the link to ReportEmailerIterationLog.ID once that parent key
        ' is back.
        .DefineBigIntColumn("ID").SetPrimaryKey()
        .DefineBigIntColumn("IterationLogID").SetForeignKey(ReferenceTableColumn("ReportEmailerIterationLog", "ID"))
        Dim Defn = .PrimaryKey.GetSqlDefinition()
        Dim cmd1 As New SqlCustomCommand(Me)
        cmd1.ExecuteCommand($"ALTER TABLE ReportEmailerIterationLogEvent ADD {Defn}")
        .AddForeignKeys()
      End With
    End Sub

    Private Sub ResetControlStates()
    End Sub

    ''' <summary>
    ''' Creates an index only when sysindexes holds no index of that name for the table. It counts a
    ''' possible change every time and an actual change only when the index is created. Without a
    ''' given name, the name is built as IX_ plus the table and column names; table Schedule with
    ''' columns Name and ScheduleType gives IX_Schedule_Name_ScheduleType. Every key column is
    ''' ascending.
    ''' </summary>
    Private Sub CreateIndex(table As CsSqlScriptV2.SqlTable, indexColumns() As CsSqlScriptV2.SqlColumn, Optional indexName As String = Nothing, Optional clustered As Boolean = False, Optional includedColumns() As CsSqlScriptV2.SqlColumn = Nothing)
      Dim index_name = indexName

      Dim column_names = indexColumns.Select(Function(x) x.ColumnName).ToList
      If String.IsNullOrEmpty(index_name) Then
        index_name = "IX_" & table.TableName & "_" & String.Join("_", column_names)
      End If
      If Not Exists($"SELECT NULL FROM sysindexes WHERE id = OBJECT_ID(N'[{table.TableName}]') AND name = N'{index_name}'") Then
        Dim print As String
        If clustered Then
          print = $"Creating clustered index '{index_name}' on the '{table.TableName}' table with the following columns '{String.Join("', '", column_names)}'."
        Else
          print = $"Creating non clustered index '{index_name}' on the '{table.TableName}' table with the following columns '{String.Join("', '", column_names)}'."
        End If

        Dim CommandExecutor As New CsSqlScriptV2.SqlCustomCommand(Me)
        Dim sql_text As New System.Text.StringBuilder
        sql_text.AppendLine($"CREATE {If(clustered, "CLUSTERED", "NONCLUSTERED")} INDEX [{index_name}] ON {table.TableName}")
        sql_text.AppendLine("(")
        sql_text.AppendLine(String.Join("," + vbCrLf, column_names.Select(Function(c) vbTab + "[" + c + "] ASC")))
        sql_text.AppendLine(") ON [PRIMARY]")
        If includedColumns IsNot Nothing AndAlso includedColumns.Any = True Then
          sql_text.AppendLine("INCLUDE (").Append(String.Join(",", includedColumns.Select(Function(x) x.ColumnName))).Append(")")
        End If
        CommandExecutor.ExecuteCommand(sql_text.ToString)
        CommandExecutor = Nothing

        ' The message is printed only after the command has run, so a command that throws prints
        ' nothing.
        OnPrint(print)
        IncrementActualChanges()
      Else
        OnPrint($"SKIPPING: Creating index '{index_name}' on the '{table.TableName}' table. Reason: Already Exists.")
      End If
      IncrementPossibleChanges()
    End Sub

  End Class
#End Region

#Region "     Sql Script 06                "
  ''' <summary>
  ''' Sixth script: adds the service provider override processor, its iteration log tables, its code
  ''' and its schedule, and adds Schedule.ScheduleType.
  ''' </summary>
  Private NotInheritable Class SqlScript06
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 6
      End Get
    End Property
    ''' <summary>
    ''' AddScheduleTypeColumnToScheduleTable_OSCA_5178 has to run before the override schedule is
    ''' inserted, because that insert sets ScheduleType.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      CreateServiceProviderOverrideProcessor_OSCA_5176()
      CreateServiceProviderServiceInterationLog_OSC_5177()
      AddScheduleTypeColumnToScheduleTable_OSCA_5178()
      CreateServiceProviderOverrideCode_OSCA_5180()
      CreateServiceProviderOverrideServiceSchedule_OSCA_5234()
      ResetControlStates()
    End Sub
    ''' <summary>
    ''' Processor 5 is given a polling interval of 1800 instead of the default of 60.
    ''' </summary>
    Private Sub CreateServiceProviderOverrideProcessor_OSCA_5176()
      With ReferenceTable("ProcessorState")
        .InsertRecord.
          Set("ID", 5, True).
          Set("Name", "Service Provider Override").
          Set("PollingInterval", "1800").
          Commit("Service Provider Override Processor")
      End With
    End Sub

    ''' <summary>
    ''' Same layout as the report emailer log tables, but with bigint keys from the start, matching
    ''' what SqlScript05 converted those tables to.
    ''' </summary>
    Private Sub CreateServiceProviderServiceInterationLog_OSC_5177()
      With DefineTable("ServiceProviderOverrideIterationLog")
        .DefineBigIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineDateTimeColumn("IterationStartUTC")
        .DefineDateTimeColumn("IterationEndUTC")
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousIteration")
        .CreateTable()
      End With
      With DefineTable("ServiceProviderOverrideIterationLogEvent")
        .DefineBigIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineBigIntColumn("IterationLogID").SetForeignKey(ReferenceTableColumn("ServiceProviderOverrideIterationLog", "ID"))
        .DefineIntColumn("EventType")
        .DefineNVarCharColumn("ObjectAlias", 500)
        .DefineNVarCharColumn("Action", 50)
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousEntry")
        .CreateTable()
      End With
    End Sub

    ''' <summary>
    ''' The column is added as nullable so that existing rows are allowed. Only when AddColumns
    ''' reports a new column does the code fill every NULL with 1, the report emailer type according
    ''' to the commit text, and then make the column NOT NULL. On a rerun the column already exists,
    ''' so the backfill and the alter are skipped.
    ''' </summary>
    Private Sub AddScheduleTypeColumnToScheduleTable_OSCA_5178()
      With ReferenceTable("Schedule")
        .DefineIntColumn("ScheduleType").SetNullable(True)
        If .AddColumns.Any Then
          .UpdateRecords("t").Set("ScheduleType", 1).Where("ScheduleType", NullOp.IsNull).Commit("Setting Null ScheduleTypes to ReportEmailerType")
          .DefineIntColumn("ScheduleType").SetNullable(False)
          .AlterColumns()
        End If
      End With
    End Sub

    ''' <summary>
    ''' Only Name and Description are set on code (0, 3); its description assigns AuditDate1UTC to
    ''' the last run of the override processor.
    ''' </summary>
    Private Sub CreateServiceProviderOverrideCode_OSCA_5180()
      With ReferenceTable("Code")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("CodeNumber", 3, True).
          Set("Name", "Service Provider Override Data").
          Set("Description", "AuditDate1UTC contains the Last time the Processor ran to clear the OverrideRequirements flag for Service Providers whose Until Dates have passed").
          Commit("Service Provider Override")
      End With
    End Sub
    ''' <summary>
    ''' Inserts a schedule with a fixed GUID key rather than the NEWID() default, and with
    ''' ScheduleType 0, distinct from the 1 given to rows that existed before.
    ''' </summary>
    Private Sub CreateServiceProviderOverrideServiceSchedule_OSCA_5234()
      With ReferenceTable("Schedule")
        .InsertRecord.
          Set("ScheduleID", "2B113391-5DC6-4E54-846C-07F2FB62CF36", True).
          Set("Name", "Service Provider Override Schedule").
          Set("ScheduleType", 0).
          Commit("Service Provider Override Service Schedule")
      End With
    End Sub
    Private Sub ResetControlStates()
    End Sub
  End Class
#End Region

#Region "     Sql Script 07                "
  ''' <summary>
  ''' Seventh script: adds the document metadata caching processor and moves per-instance processor
  ''' state into the new Instance and InstanceProcessorState tables.
  ''' </summary>
  Private NotInheritable Class SqlScript07
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 7
      End Get
    End Property
    ''' <summary>
    ''' Order matters. The Instance table and its default row must exist before
    ''' InstanceProcessorState, whose InstanceID is a foreign key to Instance. Processor row 6 must
    ''' exist before its interval changes to 300. The schedule inserted third is removed again near
    ''' the end, so on a fresh run it is added and then deleted.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      CreateDocumentMetaDataCachingServiceInterationLog_OSC_9046()
      CreateDocumentMetaDataCachingCode_OSCA_9047()
      CreateDocumentMetaDataCachingServiceSchedule_OSCA_9047()
      CreateInstanceTable_OSCA_9057()
      CreateAndPopulateInstanceProcessorStateTable_OSCA_9060()
      AddUniqueConstraintToInstance_OSC_9312()
      AddLogFileRequestAuditingToInstanceTable_OSCA_9315()
      AddMachineNameToInstanceProcessorStateTable_OSCA_9064()
      AddDatabaseVersionCodeChanges_OSCA_9810()
      RemoveMetadataCachingSchedule_OSCA_9622()
      UpdateDocumentMetaDataCachingCode_OSCA_9971()
      ResetControlStates()
    End Sub
    ''' <summary>
    ''' Runs after row 6 is created with 1800, so its final interval is 300, the five minutes named
    ''' in the commit text. The Exists check skips the update where the table is missing.
    ''' </summary>
    Private Sub AddDatabaseVersionCodeChanges_OSCA_9810()
      With ReferenceTable("InstanceProcessorState")
        'Updating polling interval of the document metadata caching processor
        If .Exists Then
          .UpdateRecords("t").
            Set("PollingInterval", "300").
            Where("ID", Op.Equals, 6).
            Commit("Updating Document Meta Data Caching interval to 5 minutes")
        End If
      End With

    End Sub
    ''' <summary>
    ''' A third copy of the iteration log pair, with bigint keys from the start and the event table
    ''' created after its parent.
    ''' </summary>
    Private Sub CreateDocumentMetaDataCachingServiceInterationLog_OSC_9046()
      With DefineTable("DocumentMetaDataCachingIterationLog")
        .DefineBigIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineDateTimeColumn("IterationStartUTC")
        .DefineDateTimeColumn("IterationEndUTC")
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousIteration")
        .CreateTable()
      End With
      With DefineTable("DocumentMetaDataCachingIterationLogEvent")
        .DefineBigIntColumn("ID").SetPrimaryKey().SetIdentity(1, 1)
        .DefineBigIntColumn("IterationLogID").SetForeignKey(ReferenceTableColumn("DocumentMetaDataCachingIterationLog", "ID"))
        .DefineIntColumn("EventType")
        .DefineNVarCharColumn("ObjectAlias", 500)
        .DefineNVarCharColumn("Action", 50)
        .DefineNVarCharColumn("Description", -1)
        .DefineBitColumn("ErroneousEntry")
        .CreateTable()
      End With
    End Sub
    ''' <summary>
    ''' Creates code (0, 4); its description is extended later in this script, and SqlScript08 sets
    ''' its Integer fields.
    ''' </summary>
    Private Sub CreateDocumentMetaDataCachingCode_OSCA_9047()
      With ReferenceTable("Code")
        .InsertRecord.
          Set("DomainNumber", 0, True).
          Set("CodeNumber", 4, True).
          Set("Name", "Document Metadata Caching Data").
          Set("Description", "AuditDate1UTC contains the Last time the Processor ran to update the cached Metadata for Documents within Onsite Companion").
          Commit("Document Metadata Caching")
      End With
    End Sub
    Private Sub CreateDocumentMetaDataCachingServiceSchedule_OSCA_9047()
      With ReferenceTable("Schedule")
        .InsertRecord.
          Set("ScheduleID", "5848F936-41B9-406B-BE07-F7634BBBE878", True).
          Set("Name", "Document Metadata Caching Schedule").
          Set("ScheduleType", 0).
          Commit("Document Metadata Caching Service Schedule")
      End With
    End Sub

    ''' <summary>
    ''' The default instance row is inserted only when CreateTable reports that it created the
    ''' table, so a rerun adds no duplicate. Its fixed InstanceID is the same value that the
    ''' processor rows below are copied under.
    ''' </summary>
    Private Sub CreateInstanceTable_OSCA_9057()
      With DefineTable("Instance")

        .DefineUniqueIdentifierColumn("InstanceID").SetDefaultConstraintValue("NEWID()").SetPrimaryKey()
        .DefineNVarCharColumn("Code", 50)
        .DefineNVarCharColumn("Description", 250)
        .DefineBitColumn("EmailLogFile").SetDefaultConstraintValue("0")

        If .CreateTable() Then
          'Since there is little point in having an instance table not contain records, the default instance will be created here
          With .InsertRecord.Set("InstanceID", "cce4885d-c29d-4f9a-909b-2ea2cd140987", True).
          Set("Code", "Default Instance").
          Set("Description", "The Default Instance of the Service")
            .Commit("Adding Default Instance to Instance Table")
          End With
        End If
      End With
    End Sub

    ''' <summary>
    ''' Runs only when the table is first created. It copies processor rows 3 to 6 from
    ''' ProcessorState into the default instance, inserts row 6 for document metadata caching, and
    ''' then deletes rows 3 to 6 from ProcessorState. The copy has to come before the delete, or the
    ''' rows' state would be lost; rows 1 and 2 stay in ProcessorState.
    ''' </summary>
    Private Sub CreateAndPopulateInstanceProcessorStateTable_OSCA_9060()
      With DefineTable("InstanceProcessorState")
        .DefineIntColumn("ID").SetPrimaryKey()
        .DefineNVarCharColumn("Name", 50)
        .DefineBitColumn("Enabled").SetDefaultConstraintValue("1")
        .DefineIntColumn("PollingInterval").SetDefaultConstraintValue("60")
        .DefineIntColumn("Status").SetDefaultConstraintValue("0")
        .DefineDateTimeColumn("LastStartedUTC").SetNullable(True)
        .DefineDateTimeColumn("LastCompletedUTC").SetNullable(True)
        .DefineIntColumn("LastDuration").SetNullable(True)
        .DefineIntColumn("StartDelay").SetDefaultConstraintValue("0")
        .DefineIntColumn("LogFileThreadState").SetDefaultConstraintValue("0")
        .DefineUniqueIdentifierColumn("InstanceID").SetForeignKey(ReferenceTableColumn("Instance", "InstanceID"))
        If .CreateTable Then
          'Inserting the old processor records into the new default instance
          Dim TSQL As New System.Text.StringBuilder(256)
          ' The explicit column list makes each copied value land in the matching column, and it
          ' stamps every copied row with the default instance's GUID as a literal.
          TSQL.AppendLine("Insert Into InstanceProcessorState (ID, Name, Enabled, PollingInterval, Status, LastStartedUTC, LastCompletedUTC, LastDuration, StartDelay, LogFileThreadState, InstanceID)")
          TSQL.AppendLine("SELECT ID, Name, Enabled, PollingInterval, Status, LastStartedUTC, LastCompletedUTC, LastDuration, StartDelay, LogFileThreadState, 'cce4885d-c29d-4f9a-909b-2ea2cd140987'")
          TSQL.AppendLine("FROM ProcessorState")
          TSQL.AppendLine("WHERE ID in (3,4,5,6) ")
          Dim cmd As New SqlCustomCommand(Me)
          cmd.ExecuteCommand(TSQL.ToString)

          'Adding Instance for Document Metadata Caching Processor
          With ReferenceTable("InstanceProcessorState")
            .InsertRecord.
          Set("ID", 6, True).
          Set("Name", "Document Metadata Caching").
          Set("PollingInterval", "1800").
          Set("InstanceID", "cce4885d-c29d-4f9a-909b-2ea2cd140987").
          Commit("Document Metadata Caching Processor")
          End With

          'Deleting ID's 3,4,5,6 from ProcessorState as these are now conducted in the InstanceProcessorState Table
          With ReferenceTable("ProcessorState")
            .DeleteRecords().Where("ID in (3,4,5,6)").
          Commit("Deleting ID 3,4,5,6 for Form ProcessorState as these have just been copied to InstanceProcessorState")
          End With

        End If
      End With
    End Sub

    ''' <summary>
    ''' Adds a unique constraint so that no two instances share a Code. sys.objects is checked by
    ''' name first, so the constraint is added only once.
    ''' </summary>
    Private Sub AddUniqueConstraintToInstance_OSC_9312()
      If Not Exists($"SELECT NULL FROM sys.objects WHERE name = 'AK_Instance_Code'") Then


        Dim TSQL As New System.Text.StringBuilder(128)
        TSQL.AppendLine("ALTER TABLE Instance")
        TSQL.AppendLine("ADD CONSTRAINT AK_Instance_Code UNIQUE (Code);")
        Dim cmd As New SqlCustomCommand(Me)
        cmd.ExecuteCommand(TSQL.ToString)
      End If
    End Sub

    ''' <summary>
    ''' Adds the columns that record who asked for a log file and when, then deletes code (0, 1),
    ''' which held the same request data in Boolean1, String1 and AuditDate1UTC.
    ''' </summary>
    Private Sub AddLogFileRequestAuditingToInstanceTable_OSCA_9315()
      'Adding email requested columns to Instance table
      With ReferenceTable("Instance")
        .DefineNVarCharColumn("EmailLogFileRequestedBy", 50).SetNullable(True)
        .DefineDateTimeColumn("EmailLogFileRequestedOnUTC").SetNullable(True)
        .AddColumns()
      End With
      ReferenceTable("Code").DeleteRecords().
        Where("DomainNumber = 0 AND CodeNumber = 1").
        Commit("Deleting Log File Emailer Data (Domain 0, Code 1) as this has been moved to the instance table.")
    End Sub

    ''' <summary>
    ''' HostMachineName is nullable, so existing rows, including those copied above, need no value.
    ''' </summary>
    Private Sub AddMachineNameToInstanceProcessorStateTable_OSCA_9064()
      With ReferenceTable("InstanceProcessorState")
        .DefineNVarCharColumn("HostMachineName", 250).SetNullable(True)
        .AddColumns()
      End With
    End Sub

    Private Sub RemoveMetadataCachingSchedule_OSCA_9622()
      ' Delete the schedule here to prevent dependancy issues when deleting the schedule for this processor
      ReferenceTable("ScheduleEvent").DeleteRecords().
        Where("ScheduleID = '5848F936-41B9-406B-BE07-F7634BBBE878'").
        Commit("Deleting ScheduleEvent for Document Metadata Caching ")
      ' The Schedule row is deleted only after its ScheduleEvent rows, because those rows
      ' reference it through a foreign key.
      ReferenceTable("Schedule").DeleteRecords().
        Where("ScheduleID = '5848F936-41B9-406B-BE07-F7634BBBE878'").
        Commit("Deleting Schedule for Document Metadata Caching ")

    End Sub

    ''' <summary>
    ''' Extends the code (0, 4) description: Integer1 is the run interval in hours, and Integer2 and
    ''' Integer3 bound the quiet period in hours of the server's local 24-hour clock.
    ''' </summary>
    Private Sub UpdateDocumentMetaDataCachingCode_OSCA_9971()
      ReferenceTable("Code").UpdateRecords.
          Set("Description", "AuditDate1UTC contains the Last time the Processor ran to update the cached Metadata for Documents within Onsite Companion, Integer1 is how often to run in Hours, Integer2 is the start of Quiet Time in hours component of 24h server local time, Integer3 is the end of Quiet Time in hours component of 24h server local time").
        Where("DomainNumber = 0 and CodeNumber = 4").
        Commit("Updating Document Meta Data Caching Data Code Description")
    End Sub
    Private Sub ResetControlStates()
    End Sub
  End Class
#End Region

#Region "     Sql Script 08                "
  ''' <summary>
  ''' Eighth script: fills in the values of the code (0, 4) fields described in SqlScript07.
  ''' </summary>
  Private NotInheritable Class SqlScript08
    Inherits OnSiteServiceSqlScript
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 8
      End Get
    End Property
    Protected Overrides Sub ExecuteSQLScriptStub()
      UpdateDocumentMetaDataCachingCode_OSCA_10361()
      ResetControlStates()
    End Sub

    ''' <summary>
    ''' Going by the SqlScript07 description, these values mean a run every 1 hour with quiet time
    ''' from hour 20 to hour 5, a window that crosses midnight (20:00 to 05:00). The values are
    ''' passed as strings, and the row is matched with a raw WHERE string.
    ''' </summary>
    Private Sub UpdateDocumentMetaDataCachingCode_OSCA_10361()
      ReferenceTable("Code").UpdateRecords.
        Set("Integer1", "1").
          Set("Integer2", "20").
          Set("Integer3", "5").
        Where("DomainNumber = 0 and CodeNumber = 4").
        Commit("Updating Document Metadata Caching Data schedule and quiet hours")
    End Sub

    Private Sub ResetControlStates()
    End Sub
  End Class

#End Region

End Class
