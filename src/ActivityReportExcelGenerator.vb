' Builds an Excel export of the activities selected by a stored activity search filter, as a
' specialisation of the generic report generator. The constructor accepts only filters carrying
' the company or user activity search identifier. GetExportData restores the filter into a search
' state and loads jobs, clients and persons on a fresh connection. It wraps each of these in an
' activity group and flattens the groups' dynamic activities. One fixed descriptor list drives
' both the column definitions and the per-row cells, so column index i and cell index i always
' refer to the same descriptor.
Imports System.Data.SqlClient
Imports System.Drawing
Imports FenvoRix.Foundation


Public Class ActivityReportExcelGenerator
    Inherits ReportExcelGenerator(Of OnSiteBusinessEntities.CombinedDisplayActivity)

    ''' <summary>
    ''' Supplies the report name and, on every export, the saved values restored into the search
    ''' state.
    ''' </summary>
    Private m_ReferencedStoredSearchFilter As OnSiteBusinessEntities.StoredSearchFilter


    Public Overrides ReadOnly Property Name As String
        Get
            Return m_ReferencedStoredSearchFilter.Name
        End Get
    End Property


    Public Sub New(storedSearchFilter As OnSiteBusinessEntities.StoredSearchFilter)
        m_ReferencedStoredSearchFilter = storedSearchFilter

        ' Or evaluates both comparisons, and a match on either identifier is accepted; any other
        ' identifier fails here at construction rather than later during export.
        If Not (Equals(storedSearchFilter.Identifier, OnSiteBusinessEntities.StoredSearchFilter.ActivitySearchCompanyIdentifier) Or Equals(storedSearchFilter.Identifier, OnSiteBusinessEntities.StoredSearchFilter.ActivitySearchUserIdentifier)) Then
            Throw New NotSupportedException(Me.GetType.Name & " does not support Stored Search Filters with an Identifier of """ & storedSearchFilter.Identifier.ToString & """")
        End If
    End Sub

    Protected Overrides Function GetExcelColumns(exportInformation As List(Of OnSiteBusinessEntities.CombinedDisplayActivity)) As List(Of DataGridViewRowsExporterEPPlus.ExcelColumnEPPlus)
        ' Columns come only from the descriptor list, never from the exported data; column i takes
        ' descriptor i's friendly name, property name and type.
        Return GetColumnDescriptors().Select(Function(x, i) CreateExcelColumn(x.FriendlyName, x.Name, x.Type, i)).ToList
    End Function


    Protected Overrides Function GetExcelCells(exportInformation As List(Of OnSiteBusinessEntities.CombinedDisplayActivity)) As List(Of DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object))
        ' Each activity yields one cell per descriptor, tagged with its position in the list as
        ' row index, so 3 activities and 18 descriptors give 54 cells.
        Return exportInformation.SelectMany(Function(x, i) ConvertDynamicActivityToCells(x, i)).ToList
    End Function


    Protected Overrides Function GetExportData(onSiteSqlConn As SqlConnection, onSiteSqlTrans As SqlTransaction) As IEnumerable(Of OnSiteBusinessEntities.CombinedDisplayActivity)

        ' The passed connection and transaction are used only to initialise the search state; the
        ' entity loads below use their own connection.
        Dim loadOptions = GenerateLoadOptions(onSiteSqlConn, onSiteSqlTrans)

        ' Empty defaults mean a load-options section that is Nothing simply contributes no groups.
        Dim jobs = Enumerable.Empty(Of OnSiteBusinessEntities.Job)
        Dim clients = Enumerable.Empty(Of OnSiteBusinessEntities.Contact)()

        ' A separate connection from Connectivity is opened, and loads run on it with no
        ' transaction.
        Using onSiteFastSqlConn = OnSiteBusinessEntities.OnSiteBusinessEntityBase.Connectivity.GetSqlConnection

            onSiteFastSqlConn.Open()

            If loadOptions.JobLoadOptions IsNot Nothing Then jobs = OnSiteBusinessEntities.Job.Load(loadOptions.JobLoadOptions, OnSiteBusinessEntities.Workflow.LoadTypeEnum.Fast, onSiteFastSqlConn, Nothing)
            If loadOptions.ClientLoadOptions IsNot Nothing Then clients = OnSiteBusinessEntities.Client.Load(loadOptions.ClientLoadOptions, onSiteFastSqlConn, Nothing)
            ' Union merges persons into the clients, dropping duplicates by the entities'
            ' equality.
            If loadOptions.PersonLoadOptions IsNot Nothing Then clients = clients.Union(OnSiteBusinessEntities.Person.Load(Of OnSiteBusinessEntities.Person)(loadOptions.PersonLoadOptions, onSiteFastSqlConn, Nothing))
        End Using

        ' Starting from an empty sequence lets jobs and clients be unioned into one sequence of
        ' groups, each built with the full load options.
        Dim activityGroups = Enumerable.Empty(Of OnSiteBusinessEntities.CombinedDisplayActivityGroup)().Union(jobs.Select(Function(j) New OnSiteBusinessEntities.CombinedDisplayActivityGroup(j, loadOptions.GetSelf))).Union(clients.Select(Function(c) New OnSiteBusinessEntities.CombinedDisplayActivityGroup(c, loadOptions.GetSelf)))

        ' Groups with no dynamic activities are skipped. The result is a deferred LINQ query, so
        ' the groups are only asked for activities when the caller enumerates it.
        Return activityGroups.Where(Function(g) g.GetDynamicActivities.Any).SelectMany(Function(x) x.GetDynamicActivities)
    End Function

    Private Function ConvertDynamicActivityToCells(activity As OnSiteBusinessEntities.CombinedDisplayActivity, rowIndex As Integer) As IEnumerable(Of DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object))
        ' Each cell carries the whole activity plus its row and column indices; formatting follows
        ' the descriptor's type, so a Date column gets the "d" format.
        Return GetColumnDescriptors.Select(Function(cd, i) New DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object)(activity, GetDefaultColumnFormatting(cd.Type), GetDefaultRowFormatting(), rowIndex, i))
    End Function


    Private Function GenerateLoadOptions(onSiteSqlConn As SqlConnection, onSiteSqlTrans As SqlTransaction) As OnSiteBusinessEntities.ActivitySearchFilterState.ActivitySearchFilterLoadOptions
        ' A Static local in an instance method lives for this generator instance. The search state
        ' is therefore reused across calls until garbage collection clears the weak reference,
        ' after which a new one is created and initialised.
        Static searchHelperReference As New WeakReference(Of OnSiteBusinessEntities.ActivitySearchFilterState)(Nothing)

        Dim searchFilterState As OnSiteBusinessEntities.ActivitySearchFilterState = Nothing

        If Not searchHelperReference.TryGetTarget(searchFilterState) Then
            searchFilterState = New OnSiteBusinessEntities.ActivitySearchFilterState
            searchFilterState.Initialize(onSiteSqlConn, onSiteSqlTrans)
            searchHelperReference.SetTarget(searchFilterState)
        End If

        ' Restoring on every call overwrites whatever values a reused state held from an earlier
        ' export.
        searchFilterState.RestoreValues(m_ReferencedStoredSearchFilter)

        Return searchFilterState.GetActivitySearchFilterLoadOptions
    End Function

    Private Function CreateExcelColumn(friendlyName As String, propertyName As String, columnType As Type, index As Integer) As DataGridViewRowsExporterEPPlus.ExcelColumnEPPlus
        ' A descriptor without a Type cannot be formatted, so it fails here with a named argument
        ' instead of deeper in the exporter.
        If columnType Is Nothing Then
            Throw New ArgumentNullException("columnType", "Column Type is nothing. Maybe the BEPD doesn't have the ""Type"" property set?")
        End If

        ' The header is formatted as a String, while the data is formatted by the column's own
        ' type.
        Return New DataGridViewRowsExporterEPPlus.DataPropertyNameExcelColumnEPPlus(friendlyName, columnType, GetDefaultColumnFormatting(GetType(String)), GetDefaultColumnFormatting(columnType), index, propertyName)
    End Function

    Private Function GetDefaultColumnFormatting(type As Type) As DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus
        ' GetUnderlyingType returns Nothing for non-nullable types. For example, Date? unwraps to
        ' Date and gets "d", Integer stays Integer and gets no format string, and the original
        ' type is what is passed on.
        Dim underlyingDataType = Nullable.GetUnderlyingType(type)

        If underlyingDataType Is Nothing Then
            underlyingDataType = type
        End If

        Return New DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus(If(underlyingDataType Is GetType(Date), "d", Nothing), type)
    End Function


    Private Function GetDefaultRowFormatting() As DataGridViewRowsExporterEPPlus.ExcelRowFormattingEPPlus
        ' Every row gets identical formatting: both flags False, black on white.
        Return New DataGridViewRowsExporterEPPlus.ExcelRowFormattingEPPlus(False, False, Color.Black, Color.White)
    End Function

    Private Function GetColumnDescriptors() As IEnumerable(Of BusinessEntityPropertyDescriptor)

        ' The array order defines the column order and the cell indices. Both GetExcelColumns and
        ' ConvertDynamicActivityToCells read it, so edits here stay consistent between them.
        Return {OnSiteBusinessEntities.CombinedDisplayActivity.JobActivity_ContractNo, _
                OnSiteBusinessEntities.CombinedDisplayActivity.EntityNameDescriptor, _
                OnSiteBusinessEntities.CombinedDisplayActivity.SingleLineAddressDescriptor, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_Description, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_BookedStart, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_ForecastedStart, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_Start, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_ForecastedCompletion, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_BookedCompletion, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_Completion, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_ServiceProvider, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_AheadBehind, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_User, _
                OnSiteBusinessEntities.CombinedDisplayActivity.Activity_Type, _
                OnSiteBusinessEntities.CombinedDisplayActivity.DefectActivity_Detail, _
                OnSiteBusinessEntities.CombinedDisplayActivity.DefectActivity_Action, _
                OnSiteBusinessEntities.CombinedDisplayActivity.DefectActivity_Location, _
                OnSiteBusinessEntities.CombinedDisplayActivity.DefectActivity_Category}

    End Function
End Class
