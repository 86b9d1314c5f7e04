' Represents a saved report task. It holds a name, an active flag, free-text recipient addresses
' and an optional output folder. It also holds three many-to-many links, to users, executive
' workflow reports and stored search filters, each kept in a reference table whose table and
' column names a subclass supplies. Loading has two stages: GetLoadBuilder reads the task rows
' into fields, then one reference load builder per link kind attaches linked entities to those
' already-loaded tasks and records any ID it cannot match in a failed list for that kind. Saving
' writes the task row, then SaveDependencies inserts and deletes reference rows from the
' collections' buckets and deletes the failed IDs, which EndSaveEntityInternal then clears.
' RunReportTask turns every linked report and filter into an Excel generator, produces the files,
' moves them to the output folder or leaves them where they are, and returns an unsent email that
' lists what was produced.
Imports System.Net.Mail
Imports System.IO
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities
Imports FenvoRix.OnSiteServices.BusinessEntities
Imports FenvoRix.OnSiteBusinessEntities.CreateOnSiteSqlLoadBuilder
Imports FenvoRix.OnSiteBusinessEntities.DataLoadingExtensionMethods
Imports FenvoRix.OnSiteBusinessEntities.OnSiteExtensionMethods
Imports System.Text
Imports EPPlus = OfficeOpenXml

''' <summary>
''' Abstract entity: a subclass supplies the nine reference table and column names. Because the
''' subclass is the type argument of the load builders, it needs a public parameterless constructor.
''' </summary>
Public MustInherit Class ReportTask
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' These shared descriptors are the keys used for validation errors, change notifications, load
    ''' columns and save columns for each property. Shadows hides any members of the same name in
    ''' the base type.
    ''' </summary>
    Public Shared Shadows ReadOnly ReportEmailIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, Guid)(Function(a) a.ReportEmailID)
    Public Shared Shadows ReadOnly RecipientEmailsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, String)(Function(x) x.RecipientEmails)
    Public Shared Shadows ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, String)(Function(x) x.Name)
    Public Shared Shadows ReadOnly FileOutputPathDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, String)(Function(x) x.FileOutputPath)
    Public Shared Shadows ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, Boolean)(Function(x) x.Active)
    Public Shared Shadows ReadOnly RecipientOnSiteUsersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, BusinessEntityReferenceCollection(Of User))(Function(x) x.RecipientOnSiteUsers)
    Public Shared Shadows ReadOnly ExcutiveReportsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport))(Function(x) x.ExecutiveReports)
    Public Shared Shadows ReadOnly ActivitySearchesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ReportTask, BusinessEntityReferenceCollection(Of StoredSearchFilter))(Function(x) x.StoredSearchFilters)

    ''' <summary>
    ''' Protected, so only subclasses can create instances, either directly or through the New
    ''' TReportEmail factory in GetLoadBuilder.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' These names are spliced into SQL text in SaveDeletedAllReferences and passed to
    ''' DataHelperModule; they are not sent as parameters, so each must be the exact table or column
    ''' identifier.
    ''' </summary>
    Public MustOverride ReadOnly Property ExecutiveReportReferenceTable As String
    Public MustOverride ReadOnly Property ExecutiveReportReferenceTableExecutiveReportDatabaseColumnName As String
    Public MustOverride ReadOnly Property ExecutiveReportReferenceTableReportEmailDatabaseColumnName As String
    Public MustOverride ReadOnly Property UserReferenceTable As String
    Public MustOverride ReadOnly Property UserReferenceTableUserDatabaseColumnName As String
    Public MustOverride ReadOnly Property UserReferenceTableReportEmailDatabaseColumnName As String
    Public MustOverride ReadOnly Property StoredSearchFilterReferenceTable As String
    Public MustOverride ReadOnly Property StoredSearchFilterReferenceTableStoredSearchDatabaseColumnName As String
    Public MustOverride ReadOnly Property StoredSearchFilterReferenceTableEmailDatabaseColumnName As String

    ''' <summary>
    ''' Builds a single-element Guid key from ReportEmailID. For a new entity that read produces a
    ''' fresh Guid, so the key and the property agree from then on.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)
        dataKey.Element1 = dataKey.GetNewElement(ReportEmailIDDescriptor, ReportEmailID)
        Return dataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ReportEmailID As Guid
        Get
            ' The ID is resolved lazily and cached. A loaded entity takes Element1 of its data
            ' key; an unkeyed one gets Guid.NewGuid. After the first read the value never changes
            ' for this instance, even if a key is set later.
            If m_ReportEmailID Is Nothing Then m_ReportEmailID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            Return m_ReportEmailID.Value
        End Get
    End Property
    Private m_ReportEmailID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=250)>
    Public Property RecipientEmails As String
        Get
            Return m_RecipientEmails
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, m_RecipientEmails) Then
                m_RecipientEmails = value
                ' The list is checked with ';' as the separator, on the stored value, only when it
                ' changed and before listeners are notified.
                ValidateMultipleEmailProperty(RecipientEmailsDescriptor, m_RecipientEmails, ";"c)
                OnPropertyChanged(RecipientEmailsDescriptor)
            End If
        End Set
    End Property
    Private m_RecipientEmails As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=255)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(m_Name, value) Then
                m_Name = value
                ' The value is read back through the getter, so it is the trimmed value just
                ' stored.
                ValidateStringProperty(NameDescriptor, Name)

                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property
    Private m_Name As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=255)>
    Public Property FileOutputPath As String
        Get
            Return m_FileOutputPath
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, m_FileOutputPath) Then
                m_FileOutputPath = value
                ' False skips the directory-exists check while the value is being edited. Only
                ' Validate passes True, so a folder that does not exist yet is accepted here.
                ValidateFileOutputPath(False)
                OnPropertyChanged(FileOutputPathDescriptor)
            End If
        End Set
    End Property
    Private m_FileOutputPath As String

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        Get
            Return m_Active
        End Get
        Set(value As Boolean)
            If Not m_Active = value Then
                m_Active = value
                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' New tasks start active; GetLoadBuilder overwrites the field with the stored value.
    ''' </summary>
    Private m_Active As Boolean = True

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property RecipientOnSiteUsers As BusinessEntityReferenceCollection(Of User)
        Get
            Return m_Users
        End Get
    End Property
    ''' <summary>
    ''' The failed list holds user IDs found in the reference table that had no match in the user
    ''' list given to GetUserReferenceLoadBuilder. SaveDependencies deletes those rows.
    ''' </summary>
    Private m_Users As New BusinessEntityReferenceCollection(Of User)
    Private m_FailedLinkedUsers As New List(Of Guid)

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ExecutiveReports As BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport)
        Get
            Return m_ExecutiveReports
        End Get
    End Property
    Private m_ExecutiveReports As New BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport)
    ''' <summary>
    ''' Report IDs from reference rows that had no matching loaded report; each is deleted from the
    ''' reference table on the next save.
    ''' </summary>
    Private m_FailedLinkedExecutiveReports As New List(Of Guid)

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StoredSearchFilters As BusinessEntityReferenceCollection(Of StoredSearchFilter)
        Get
            Return m_StoredSearchFilters
        End Get
    End Property
    Private m_StoredSearchFilters As New BusinessEntityReferenceCollection(Of StoredSearchFilter)
    ''' <summary>
    ''' Stored search filter IDs from reference rows that had no matching loaded filter; each is
    ''' deleted from the reference table on the next save.
    ''' </summary>
    Private m_FailedStoredSearchFilters As New List(Of Guid)

    ''' <summary>
    ''' Pairs a report's description with the path of the file produced for it. An empty or missing
    ''' path means no file was produced, so IsGenerated is False and the move and delete methods do
    ''' nothing.
    ''' </summary>
    Public Class GeneratedFile
        Public Sub New(description As String, sourcePath As String)
            m_Description = description
            m_SourcePath = sourcePath
        End Sub

        ReadOnly Property Description As String
            Get
                Return m_Description
            End Get
        End Property
        Private m_Description As String

        ReadOnly Property SourcePath As String
            Get
                Return m_SourcePath
            End Get
        End Property
        Private m_SourcePath As String

        Public ReadOnly Property IsGenerated As Boolean
            Get
                ' Checks the disk on every call, so the result becomes False after
                ' DeleteSourceFile or if the file is removed by other means.
                Return Not String.IsNullOrEmpty(SourcePath) AndAlso File.Exists(SourcePath)
            End Get
        End Property

        ''' <summary>
        ''' Keeps the file name, changes the folder and updates m_SourcePath, so later reads of
        ''' SourcePath point at the new location. File.Move throws if a file of that name already
        ''' exists in the destination.
        ''' </summary>
        Public Sub MoveSourceFile(destinationFolder As String)
            If Not IsGenerated Then Return
            EnsureDirectoryExists(destinationFolder)
            LogFile.EnterTrace("GeneratedFile.DeleteSourceFile", "Moving Source File """ & Description & """ from " & m_SourcePath & " to " & destinationFolder)
            ' Example: a SourcePath of C:\tmp\Sales.xlsx and a destinationFolder of D:\out give
            ' D:\out\Sales.xlsx.
            Dim destinationPath = IO.Path.Combine(destinationFolder, IO.Path.GetFileName(SourcePath))
            File.Move(SourcePath, destinationPath)
            m_SourcePath = destinationPath
        End Sub

        ''' <summary>
        ''' m_SourcePath is left unchanged, but IsGenerated becomes False because the file no longer
        ''' exists.
        ''' </summary>
        Public Sub DeleteSourceFile()
            If Not IsGenerated Then Return
            LogFile.EnterTrace("GeneratedFile.DeleteSourceFile", "Deleting source File """ & Description & """ at " & m_SourcePath)
            File.Delete(SourcePath)
        End Sub

        ''' <summary>
        ''' Directory.CreateDirectory also creates any missing parent folders of the path.
        ''' </summary>
        Private Sub EnsureDirectoryExists(directoryPath As String)
            If Directory.Exists(directoryPath) Then Return
            LogFile.EnterTrace("GeneratedFile.EnsureDirectoryExists", "Creating Directory at """ & directoryPath & """")
            Directory.CreateDirectory(directoryPath)
        End Sub
    End Class

    ''' <summary>
    ''' Builds the email but does not send it. Returns Nothing when the task has no linked reports
    ''' or filters. The connection, transaction and temporary location are passed unchanged to every
    ''' generator.
    ''' </summary>
    Public Function RunReportTask(companionSqlConn As SqlClient.SqlConnection, Optional companionSqlTrans As SqlClient.SqlTransaction = Nothing, Optional temporaryFileLocation As String = Nothing) As OssSmtpEmail
        LogFile.EnterTrace("ReportTask.RunReportTask", "Generating Report Task " & Name)
        ' ToList makes every generator run now, in the order given by ReportsToGenerate, so all
        ' files exist before the email is built. Each generator yields one GeneratedFile, with or
        ' without a file on disk.
        Dim generatedFiles As List(Of GeneratedFile) = ReportsToGenerate.Select(Function(x) x.GenerateExcelDocument(companionSqlConn, companionSqlTrans, temporaryFileLocation)).ToList()
        ' Because there is one result per generator, this list is empty only when the task links
        ' no executive reports and no stored search filters.
        If generatedFiles.IsNullOrEmpty Then
            LogFile.EnterTrace("ReportTask.RunReportTask", "Generation of Report Task Failed. Nothing reports generated.")
            Return Nothing
        End If
        Try
            LogFile.EnterTrace("ReportTask.RunReportTask", "Generating the SMTP Email.")
            Dim emailToSend As New OssSmtpEmail
            emailToSend.Subject = Name
            ' The recipient sequence is enumerated here, so GetGeneratedEmailRecipients reads the
            ' users and RecipientEmails at this moment.
            GetGeneratedEmailRecipients.ToList.ForEach(Sub(a) emailToSend.Recipients.Add(a))
            Dim isReportAttachedToEmail As Boolean
            Dim generatedReportFilesSucceeded = generatedFiles.Where(Function(a) a.IsGenerated).ToList
            ' When the output folder is set and exists, the files are moved there and the
            ' attachment flag is False. Otherwise they stay where the generators put them and the
            ' flag is True. Example: an empty FileOutputPath, or a folder that has been deleted,
            ' leads to the True branch.
            If Not String.IsNullOrEmpty(FileOutputPath) AndAlso Directory.Exists(FileOutputPath) Then
                generatedReportFilesSucceeded.ForEach(Sub(a) a.MoveSourceFile(FileOutputPath))
                isReportAttachedToEmail = False
            Else
                isReportAttachedToEmail = True
            End If
            ' This runs after the move, so each attachment uses the updated SourcePath. Only files
            ' that exist are added.
            generatedReportFilesSucceeded.ForEach(Sub(a) emailToSend.AddAttachment(a.SourcePath, isReportAttachedToEmail))
            Dim generatedReportsFileString As New StringBuilder(256)
            ' Example: if Sales and Stock produced files and Returns did not, the body reads
            ' "Attached: Sales", "Attached: Stock", then the no-results line for Returns, one per
            ' line.
            generatedReportFilesSucceeded.Select(Function(a) a.Description).ToList.ForEach(Sub(a) generatedReportsFileString.Append("Attached: ").AppendLine(a))
            ' GeneratedFile does not override equality, so Except compares by reference and the
            ' remainder is exactly the results without a file.
            generatedFiles.Except(generatedReportFilesSucceeded).Select(Function(a) a.Description).Select(Function(ad) $"Report ""{ad}"" was generated successfully and had no results. No File attached.").ToList.ForEach(Sub(ad) generatedReportsFileString.AppendLine(ad))
            emailToSend.Body = generatedReportsFileString.ToString
            Return emailToSend

        Catch ex As Exception
            ' Deletes each existing file, including files already moved to the output folder,
            ' since their SourcePath was updated. It then rethrows with the original exception as
            ' the inner exception.
            generatedFiles.ForEach(Sub(a) a.DeleteSourceFile())
            Throw New Exception("Occured while running the Report Task.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Executive reports come first, then stored search filters. Each call builds new generator
    ''' objects, so callers must not expect the same instances twice.
    ''' </summary>
    Public Function ReportsToGenerate() As List(Of ReportExcelGenerator)
        Return ExecutiveReports.Select(Function(x) CType(New WorkflowReportExcelGenerator(x), ReportExcelGenerator)).Union(StoredSearchFilters.Select(Function(x) CType(New ActivityReportExcelGenerator(x), ReportExcelGenerator))).ToList
    End Function
    Private Function GetGeneratedEmailRecipients() As IEnumerable(Of String)
        LogFile.EnterTrace("ReportTask.GetGeneratedEmailRecipients", "Getting OnSite Email Recipients.")
        Dim recipients As IEnumerable(Of String) = RecipientOnSiteUsers.Select(Function(u) u.WorkEmail).Where(Function(u) u.IsValidEmailAddress(";"c))
        If Not String.IsNullOrEmpty(RecipientEmails) And RecipientEmails.IsValidEmailAddress(";"c) Then
            LogFile.EnterTrace("ReportTask.GetGeneratedEmailRecipients", "Generating free text Email Recipients.")
            recipients = recipients.Union(RecipientEmails.Split(";"c))
        End If
        Return recipients
    End Function

    ''' <summary>
    ''' A change to any link collection is enough to make the task save, even when no field of the
    ''' task row changed.
    ''' </summary>
    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            If MyBase.ShouldSaveEntity Then Return True
            If m_ExecutiveReports IsNot Nothing AndAlso m_ExecutiveReports.ShouldSaveEntities() Then Return True
            If m_Users IsNot Nothing AndAlso m_Users.ShouldSaveEntities() Then Return True
            If m_StoredSearchFilters IsNot Nothing AndAlso m_StoredSearchFilters.ShouldSaveEntities() Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each link collection's pending changes are cancelled along with the base entity's.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        If m_ExecutiveReports IsNot Nothing Then m_ExecutiveReports.CancelSaveEntities()
        If m_Users IsNot Nothing Then m_Users.CancelSaveEntities()
        If m_StoredSearchFilters IsNot Nothing Then m_StoredSearchFilters.CancelSaveEntities()
    End Sub

    ''' <summary>
    ''' After a successful save the collections commit their buckets. The failed lists are emptied
    ''' because SaveDependencies has already deleted their reference rows.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_ExecutiveReports IsNot Nothing Then m_ExecutiveReports.EndSaveEntities()
        If m_Users IsNot Nothing Then m_Users.EndSaveEntities()
        If m_StoredSearchFilters IsNot Nothing Then m_StoredSearchFilters.EndSaveEntities()
        If m_FailedLinkedExecutiveReports IsNot Nothing Then m_FailedLinkedExecutiveReports.Clear()
        If m_FailedLinkedUsers IsNot Nothing Then m_FailedLinkedUsers.Clear()
        If m_FailedStoredSearchFilters IsNot Nothing Then m_FailedStoredSearchFilters.Clear()
    End Sub

    ''' <summary>
    ''' Each collection receives the end-of-load call here, after the reference load builders, which
    ''' run with their own end-load step turned off, have added links through AddFromDataBase.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        If m_ExecutiveReports IsNot Nothing Then m_ExecutiveReports.EndLoadEntities()
        If m_Users IsNot Nothing Then m_Users.EndLoadEntities()
        If m_StoredSearchFilters IsNot Nothing Then m_StoredSearchFilters.EndLoadEntities()
    End Sub

    ''' <summary>
    ''' Maps task columns straight to the backing fields, so loaded values skip trimming, validation
    ''' and change notifications. The data key is built from the ReportEmailID column.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TReportEmail As {New, ReportTask})() As SqlLoadBuilderWithContext(Of TReportEmail)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of TReportEmail) = GetLoadBuilder3G(Of TReportEmail)()
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New TReportEmail, False).AddDataKeyElement(Of Guid)(ReportEmailIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        loadBuilder.AddColumn(RecipientEmailsDescriptor, Sub(e As TReportEmail, valueFromDatabase As String) e.m_RecipientEmails = valueFromDatabase)
        loadBuilder.AddColumn(NameDescriptor, Sub(e As TReportEmail, valueFromDatabase As String) e.m_Name = valueFromDatabase)
        loadBuilder.AddColumn(ActiveDescriptor, Sub(e As TReportEmail, valueFromDatabase As Boolean) e.m_Active = valueFromDatabase)
        loadBuilder.AddColumn(FileOutputPathDescriptor, Sub(e As TReportEmail, valueFromDatabase As String) e.m_FileOutputPath = valueFromDatabase)
        Return loadBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Each row of the reference table is matched to an already-loaded task through reportEmails;
    ''' the dictionary indexer throws KeyNotFoundException for a task ID that is not in that list.
    ''' Begin and end load are turned off, so the builder does not run those steps on the tasks it
    ''' returns.
    ''' </summary>
    Protected Shared Function GetExecutiveReportReferenceLoadBuilder(Of TReportEmail As {ReportTask})(executiveReports As List(Of ExecutiveWorkflowReport), reportEmails As List(Of TReportEmail), executiveReportReferenceTable As String, reportEmailReferenceColumnDescriptor As BusinessEntityPropertyDescriptor, executiveReportReferenceColumnDescriptor As BusinessEntityPropertyDescriptor) As NewOnSiteSqlLoadBuilder(Of TReportEmail)
        Dim reportEmailsFromDatabase = reportEmails.ToConcurrentDictionary(Function(re) re.ReportEmailID)
        Dim executiveReportsFromDatabase = executiveReports.ToConcurrentDictionary(Function(er) er.ReportID)
        Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of TReportEmail)() With {.SqlTable = executiveReportReferenceTable}
        loadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(
            reportEmailReferenceColumnDescriptor, Function(valueFromDatabase)
                                                      Dim re = reportEmailsFromDatabase(valueFromDatabase)
                                                      ' Sets the collection only if the field is Nothing,
                                                      ' as one atomic step, so an existing collection and
                                                      ' its links are kept.
                                                      Interlocked.CompareExchange(re.m_ExecutiveReports, New BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport)(), Nothing)
                                                      Return re
                                                  End Function)
        loadBuilder.AddColumn(executiveReportReferenceColumnDescriptor, Sub(re As TReportEmail, valueFromDatabase As Guid)
                                                                            Dim er As ExecutiveWorkflowReport = Nothing
                                                                            ' Example: a row that names a report ID missing from
                                                                            ' executiveReports adds that Guid to
                                                                            ' m_FailedLinkedExecutiveReports, and the next save
                                                                            ' deletes the row.
                                                                            If executiveReportsFromDatabase.TryGetValue(valueFromDatabase, er) Then re.m_ExecutiveReports.AddFromDataBase(er) Else re.m_FailedLinkedExecutiveReports.Add(valueFromDatabase)
                                                                        End Sub)
        loadBuilder.EndLoadEntity = False
        loadBuilder.BeginLoadEntity = False
        Return loadBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Works like GetExecutiveReportReferenceLoadBuilder, but attaches stored search filters
    ''' matched by StoredSearchFilterID.
    ''' </summary>
    Protected Shared Function GetStoredSearchFilterReferenceLoadBuilder(Of TReportEmail As {ReportTask})(storedSearchFilters As List(Of StoredSearchFilter), reportEmails As List(Of TReportEmail), storedSearchFilterReferenceTable As String, storedSearchFilterEmailReferenceColumnDescriptor As BusinessEntityPropertyDescriptor, storedSearchFilterIDColumnDescriptor As BusinessEntityPropertyDescriptor) As NewOnSiteSqlLoadBuilder(Of TReportEmail)
        Dim reportEmailsFromDatabase = reportEmails.ToConcurrentDictionary(Function(re) re.ReportEmailID)
        Dim storedSearchFiltersFromDatabase = storedSearchFilters.ToConcurrentDictionary(Function(ss) ss.StoredSearchFilterID)
        Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of TReportEmail)() With {.SqlTable = storedSearchFilterReferenceTable}
        loadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(
            storedSearchFilterEmailReferenceColumnDescriptor, Function(valueFromDatabase)
                                                                  Dim re = reportEmailsFromDatabase(valueFromDatabase)
                                                                  Interlocked.CompareExchange(re.m_ExecutiveReports, New BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport)(), Nothing)
                                                                  Return re
                                                              End Function)
        loadBuilder.AddColumn(storedSearchFilterIDColumnDescriptor, Sub(re As TReportEmail, valueFromDatabase As Guid)
                                                                        Dim ss As StoredSearchFilter = Nothing
                                                                        ' Unmatched filter IDs go to
                                                                        ' m_FailedStoredSearchFilters, and their rows are
                                                                        ' deleted on the next save.
                                                                        If storedSearchFiltersFromDatabase.TryGetValue(valueFromDatabase, ss) Then re.m_StoredSearchFilters.AddFromDataBase(ss) Else re.m_FailedStoredSearchFilters.Add(valueFromDatabase)
                                                                    End Sub)
        loadBuilder.EndLoadEntity = False
        loadBuilder.BeginLoadEntity = False
        Return loadBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Works like GetExecutiveReportReferenceLoadBuilder, but attaches users matched by UserID.
    ''' </summary>
    Protected Shared Function GetUserReferenceLoadBuilder(Of TReportEmail As {ReportTask})(users As List(Of User), reportEmails As List(Of TReportEmail), userReferenceTable As String, reportEmailReferenceColumnDescriptor As BusinessEntityPropertyDescriptor, userReferenceColumnDescriptor As BusinessEntityPropertyDescriptor) As NewOnSiteSqlLoadBuilder(Of TReportEmail)
        Dim reportEmailsFromDatabase = reportEmails.ToConcurrentDictionary(Function(re) re.ReportEmailID)
        Dim usersFromDatabase = users.ToConcurrentDictionary(Function(er) er.UserID)
        Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of TReportEmail)() With {.SqlTable = userReferenceTable}
        loadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(
            reportEmailReferenceColumnDescriptor, Function(valueFromDatabase)
                                                      Dim re = reportEmailsFromDatabase(valueFromDatabase)
                                                      Interlocked.CompareExchange(re.m_ExecutiveReports, New BusinessEntityReferenceCollection(Of ExecutiveWorkflowReport)(), Nothing)
                                                      Return re
                                                  End Function)
        loadBuilder.AddColumn(userReferenceColumnDescriptor, Sub(re As TReportEmail, valueFromDatabase As Guid)
                                                                 Dim usr As User = Nothing
                                                                 ' Unmatched user IDs go to m_FailedLinkedUsers, and
                                                                 ' their rows are deleted on the next save.
                                                                 If usersFromDatabase.TryGetValue(valueFromDatabase, usr) Then re.m_Users.AddFromDataBase(usr) Else re.m_FailedLinkedUsers.Add(valueFromDatabase)
                                                             End Sub)
        loadBuilder.EndLoadEntity = False
        loadBuilder.BeginLoadEntity = False
        Return loadBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Extends the base save statement with the task's own columns, and marks ReportEmailID as the
    ''' primary key column.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
        builder.AddColumn(ReportEmailIDDescriptor, ReportEmailID).IsPrimaryKeyColumn = True
        builder.AddColumn(RecipientEmailsDescriptor, RecipientEmails)
        builder.AddColumn(NameDescriptor, Name)
        builder.AddColumn(ActiveDescriptor, Active)
        builder.AddColumn(FileOutputPathDescriptor, FileOutputPath)
        Return builder.GetSelf()
    End Function
    Private Shared Function SaveDeletedAllReferences(ByVal referenceTable As String, ByVal owningObjectColumnName As String,
                                                     ByVal owningObjectID As Guid, ByVal sqlConn As SqlClient.SqlConnection,
                                                     Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim recordsEffected As Integer = 0

        Dim sqlStatement As New Text.StringBuilder(128)
        sqlStatement.AppendLine("DELETE FROM <ReferenceTable>")
        sqlStatement.AppendLine("WHERE <OwningObjectColumnName> = @<OwningObjectID>")
        sqlStatement.Replace("<ReferenceTable>", referenceTable)
        sqlStatement.Replace("<OwningObjectColumnName>", owningObjectColumnName)

        ' SqlParameter does not add an '@', so the template supplies it. The owner ID travels as a
        ' parameter, while the table and column names go into the text.
        Dim idParameter As New SqlClient.SqlParameter("OwningObject", owningObjectID)
        sqlStatement.Replace("<OwningObjectID>", idParameter.ParameterName)

        Using sqlCmd As New SqlClient.SqlCommand(sqlStatement.ToString, sqlConn, sqlTrans)
            sqlCmd.Parameters.Add(idParameter)
            recordsEffected += sqlCmd.ExecuteNonQuery()
        End Using
        Return recordsEffected
    End Function
    ''' <summary>
    ''' Inserts one reference row that pairs this task's ID with the report's ReportID.
    ''' </summary>
    Private Function SaveExecutiveReportReference(executiveReport As ExecutiveWorkflowReport, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveCreatedReference(ExecutiveReportReferenceTable, ExecutiveReportReferenceTableReportEmailDatabaseColumnName, Me.ReportEmailID, ExecutiveReportReferenceTableExecutiveReportDatabaseColumnName, executiveReport.ReportID, sqlConn, sqlTrans)
    End Function
    ''' <summary>
    ''' The entity overload passes the entity's ID to the Guid overload, so unmatched IDs, which
    ''' have no entity, use the same delete path.
    ''' </summary>
    Private Function SaveDeletedExecutiveReportReference(executiveReport As ExecutiveWorkflowReport, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return SaveDeletedExecutiveReportReference(executiveReport.ReportID, sqlConn, sqlTrans)
    End Function
    Private Function SaveDeletedExecutiveReportReference(executiveReportID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveDeletedReference(ExecutiveReportReferenceTable, ExecutiveReportReferenceTableReportEmailDatabaseColumnName, Me.ReportEmailID, ExecutiveReportReferenceTableExecutiveReportDatabaseColumnName, executiveReportID, sqlConn, sqlTrans)
    End Function
    ''' <summary>
    ''' Inserts one reference row that pairs this task's ID with the user's UserID.
    ''' </summary>
    Private Function SaveUserReference(user As User, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveCreatedReference(UserReferenceTable, UserReferenceTableReportEmailDatabaseColumnName, Me.ReportEmailID, UserReferenceTableUserDatabaseColumnName, user.UserID, sqlConn, sqlTrans)
    End Function
    Private Function SaveDeletedUserReference(user As User, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return SaveDeletedUserReference(user.UserID, sqlConn, sqlTrans)
    End Function
    Private Function SaveDeletedUserReference(userID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveDeletedReference(UserReferenceTable, UserReferenceTableReportEmailDatabaseColumnName, Me.ReportEmailID, UserReferenceTableUserDatabaseColumnName, userID, sqlConn, sqlTrans)
    End Function
    ''' <summary>
    ''' Inserts one reference row that pairs this task's ID with the filter's StoredSearchFilterID.
    ''' </summary>
    Private Function SaveStoredSearchFilterReference(storedSearchFilter As StoredSearchFilter, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveCreatedReference(StoredSearchFilterReferenceTable, StoredSearchFilterReferenceTableEmailDatabaseColumnName, Me.ReportEmailID, _
            StoredSearchFilterReferenceTableStoredSearchDatabaseColumnName, storedSearchFilter.StoredSearchFilterID, sqlConn, sqlTrans)
    End Function
    Private Function SaveDeletedStoredSearchFilterReference(storedSearchFilter As StoredSearchFilter, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return SaveDeletedStoredSearchFilterReference(storedSearchFilter.StoredSearchFilterID, sqlConn, sqlTrans)
    End Function
    Private Function SaveDeletedStoredSearchFilterReference(storedSearchFilterID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return DataHelperModule.SaveDeletedReference(StoredSearchFilterReferenceTable, StoredSearchFilterReferenceTableEmailDatabaseColumnName, Me.ReportEmailID, _
            StoredSearchFilterReferenceTableStoredSearchDatabaseColumnName, storedSearchFilterID, sqlConn, sqlTrans)
    End Function
    ''' <summary>
    ''' Returns the total rows affected. VB evaluates the operands left to right, so the base runs
    ''' first, then for reports, users and filters in turn: inserts, removals, then failed IDs.
    ''' Example: one new user link, one removed report and two failed filters, each touching one
    ''' row, add 4 to the base count.
    ''' </summary>
    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return MyBase.SaveDependencies(sqlConn, sqlTrans) +
               Me.m_ExecutiveReports.InsertBucket.Sum(Function(sr) SaveExecutiveReportReference(sr, sqlConn, sqlTrans)) +
               Me.m_ExecutiveReports.DeleteBucket.Sum(Function(er) SaveDeletedExecutiveReportReference(er, sqlConn, sqlTrans)) +
               Me.m_FailedLinkedExecutiveReports.Sum(Function(er) SaveDeletedExecutiveReportReference(er, sqlConn, sqlTrans)) +
               Me.m_Users.InsertBucket.Sum(Function(u) SaveUserReference(u, sqlConn, sqlTrans)) +
               Me.m_Users.DeleteBucket.Sum(Function(u) SaveDeletedUserReference(u, sqlConn, sqlTrans)) +
               Me.m_FailedLinkedUsers.Sum(Function(u) SaveDeletedUserReference(u, sqlConn, sqlTrans)) +
               Me.m_StoredSearchFilters.InsertBucket.Sum(Function(ssf) SaveStoredSearchFilterReference(ssf, sqlConn, sqlTrans)) +
               Me.m_StoredSearchFilters.DeleteBucket.Sum(Function(ssf) SaveDeletedStoredSearchFilterReference(ssf, sqlConn, sqlTrans)) +
               Me.m_FailedStoredSearchFilters.Sum(Function(ssf) SaveDeletedStoredSearchFilterReference(ssf, sqlConn, sqlTrans))
    End Function
    ''' <summary>
    ''' Left-to-right evaluation deletes all three kinds of link rows before MyBase.SaveDeleted
    ''' runs. The leading 0 has no effect on the result.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return 0 + SaveDeletedAllReferences(ExecutiveReportReferenceTable, ExecutiveReportReferenceTableReportEmailDatabaseColumnName, ReportEmailID, sqlConn, sqlTrans) +
               SaveDeletedAllReferences(UserReferenceTable, UserReferenceTableReportEmailDatabaseColumnName, ReportEmailID, sqlConn, sqlTrans) +
               SaveDeletedAllReferences(StoredSearchFilterReferenceTable, StoredSearchFilterReferenceTableEmailDatabaseColumnName, ReportEmailID, sqlConn, sqlTrans) +
               MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Moves every link from oldUser to newUser across all tasks in the given reference table. It
    ''' first deletes the old user's row in each task that links both users, so the update cannot
    ''' create a duplicate pair. Example: task A links old and new, task B links only old. A's old
    ''' row is deleted, B's row becomes new, and the method returns 1.
    ''' </summary>
    Protected Shared Function BulkChangeRecipientOnSiteUser(oldUser As User, newUser As User, userReferenceTable As String, userReferenceColumnName As String,
                                                            reportEmailReferenceColumnName As String, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        'Remove Duplicate Recipients
        Dim sqlStatement As New Text.StringBuilder(512)
        sqlStatement.AppendLine("DELETE FROM <referenceTable> WHERE <userID> = <oldUser> AND <reportEmailID> IN ")
        sqlStatement.AppendLine("(SELECT <reportEmailID> FROM <referenceTable> WHERE <userID> IN (<newUser>, <oldUser>) ")
        ' COUNT(DISTINCT ...) > 1 matches only tasks linked to both users. When oldUser and
        ' newUser are the same, nothing is deleted.
        sqlStatement.AppendLine("GROUP BY <reportEmailID> HAVING COUNT(DISTINCT <userID>) > 1);")
        sqlStatement.Replace("<referenceTable>", userReferenceTable)
        sqlStatement.Replace("<userID>", userReferenceColumnName)
        sqlStatement.Replace("<reportEmailID>", reportEmailReferenceColumnName)
        sqlStatement.Replace("<newUser>", "@NewUser")
        sqlStatement.Replace("<oldUser>", "@OldUser")

        Using sqlCmd As New SqlClient.SqlCommand(sqlStatement.ToString, sqlConn, sqlTrans)
            ' Doubles whatever timeout the command starts with; the SqlCommand default of 30
            ' seconds becomes 60.
            sqlCmd.CommandTimeout = sqlCmd.CommandTimeout * 2
            sqlCmd.Parameters.Add("@NewUser", SqlDbType.UniqueIdentifier).Value = newUser.UserID
            sqlCmd.Parameters.Add("@OldUser", SqlDbType.UniqueIdentifier).Value = oldUser.UserID
            sqlCmd.ExecuteNonQuery()
        End Using

        ' The builder is cleared and reused for the second statement; the new command adds its own
        ' parameters.
        sqlStatement.Clear()
        sqlStatement.AppendLine("UPDATE <referenceTable> SET <userID> = <newUser> WHERE <userID> = <oldUser>;")
        sqlStatement.Replace("<referenceTable>", userReferenceTable)
        sqlStatement.Replace("<userID>", userReferenceColumnName)
        sqlStatement.Replace("<newUser>", "@NewUser")
        sqlStatement.Replace("<oldUser>", "@OldUser")

        Dim totalrecordsEffected As Integer

        Using sqlCmd As New SqlClient.SqlCommand(sqlStatement.ToString, sqlConn, sqlTrans)
            sqlCmd.CommandTimeout = sqlCmd.CommandTimeout * 2
            sqlCmd.Parameters.Add("@NewUser", SqlDbType.UniqueIdentifier).Value = newUser.UserID
            sqlCmd.Parameters.Add("@OldUser", SqlDbType.UniqueIdentifier).Value = oldUser.UserID
            totalrecordsEffected = sqlCmd.ExecuteNonQuery()
        End Using
        ' Only rows changed by the UPDATE are counted; rows removed as duplicates are not.
        Return totalrecordsEffected
    End Function

    ''' <summary>
    ''' Runs the same checks as the setters, but this time FileOutputPath must also name an existing
    ''' folder.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateFileOutputPath(True)
        ValidateStringProperty(NameDescriptor, Name)
        ValidateMultipleEmailProperty(RecipientEmailsDescriptor, m_RecipientEmails, ";"c)
    End Sub
    ''' <summary>
    ''' The string rules run first. The directory check happens only when checkDirectory is True and
    ''' the string rules found no error. An empty path gets no directory check.
    ''' </summary>
    Private Sub ValidateFileOutputPath(checkDirectory As Boolean)
        ValidateStringProperty(FileOutputPathDescriptor, FileOutputPath)
        If HasError(FileOutputPathDescriptor) Or Not checkDirectory Then Exit Sub
        ' Example: D:\missing gets "File Output Path doesn't exist". If the folder exists when
        ' Validate runs, SetError receives Nothing instead.
        If Not String.IsNullOrEmpty(FileOutputPath) Then SetError(FileOutputPathDescriptor, If(Directory.Exists(FileOutputPath), Nothing, "File Output Path doesn't exist"))
    End Sub

End Class
