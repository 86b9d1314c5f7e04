' Stand-in for FenvoRix.OnSiteBusinessEntities (the OnSite Companion entities, not to be had
' here): workflows, executive workflow reports with their columns, rows and grouping, read from
' the companion database. Called members only, written from the OnSite Service report
' generators' calls.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports FenvoRix.Foundation.DataGridViewRowsExporterEPPlus

''' <summary>A job, job variation or contact workflow of the companion database.</summary>
Public Class Workflow
    Public Enum LoadTypeEnum
        Fast
        Full
    End Enum

    Public Property WorkflowID As Guid
    Public Property Name As String
    Public Property Description As String
    Public Property ContractNo As String
    Public Property Address As String
    Public Property StartDate As Date?

    Friend Shared Function LoadOfType(Of T As {Workflow, New})(workflowType As Integer, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of T)
        Return OnSiteBusinessEntityBase.Query("SELECT [WorkflowID], [Name], [Description], [ContractNo], [Address], [StartDate] FROM [dbo].[Workflow] WHERE [WorkflowType] = @p0 ORDER BY [Name]",
                                              Function(r) New T With {.WorkflowID = r.GetGuid(0), .Name = r.GetString(1), .Description = TryCast(r(2), String), .ContractNo = TryCast(r(3), String),
                                                                      .Address = TryCast(r(4), String), .StartDate = If(r.IsDBNull(5), Nothing, CType(r.GetDateTime(5), Date?))},
                                              sqlConn, sqlTrans, New Object() {workflowType})
    End Function
End Class

Public Class Job
    Inherits Workflow

    Public Shared Function Load(jobLoadOptions As Object, loadType As LoadTypeEnum, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of Job)
        Return LoadOfType(Of Job)(1, sqlConn, sqlTrans)
    End Function
End Class

''' <summary>Keeps the rows whose property shows the value given.</summary>
Public Class ExecutiveReportColumnFilter
    Public Property PropertyName As String
    Public Property Value As String

    Public Function Matches(workflow As Workflow) As Boolean
        Dim shown = TypeDescriptor.GetProperties(workflow).Find(PropertyName, True)?.GetValue(workflow)
        Return String.Equals(Convert.ToString(shown), Value, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>A column of an executive report: the workflow property it shows, its filter and format.</summary>
Public Class ExecutiveReportColumn
    Public Property ReportID As Guid
    Public Property ColumnIndex As Integer
    Public Property PropertyName As String
    Public Property Header As String
    Public Property DefaultSort As ListSortDirection?
    Public Property Filters As List(Of ExecutiveReportColumnFilter)
    Public Property Format As String

    Private Function ReadColumn(column As String, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As String
        Return TryCast(SqlHelper.Scalar($"SELECT [{column}] FROM [dbo].[ExecutiveReportColumn] WHERE [ReportID] = @p0 AND [ColumnIndex] = @p1", sqlConn, sqlTrans, New Object() {ReportID, ColumnIndex}), String)
    End Function

    Public Sub EnsureColumnFiltersAreLateLoaded(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        If Filters IsNot Nothing Then Return
        Dim value = ReadColumn("FilterValue", sqlConn, sqlTrans)
        Filters = If(value Is Nothing, New List(Of ExecutiveReportColumnFilter), New List(Of ExecutiveReportColumnFilter) From {New ExecutiveReportColumnFilter With {.PropertyName = PropertyName, .Value = value}})
    End Sub

    Public Sub EnsureColumnFormattersAreLateLoaded(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        If Format Is Nothing Then Format = If(ReadColumn("Format", sqlConn, sqlTrans), "")
    End Sub
End Class

Public Class ExecutiveReport
    Public Enum ReportTypeEnum
        ContactWorkflow
        Job
        JobVariation
    End Enum

    Public Property ReportID As Guid
    Public Property Name As String
    Public Property ReportType As ReportTypeEnum

    ''' <summary>Every executive report of the companion database; all are workflow reports here.</summary>
    Public Shared Function Load() As List(Of ExecutiveReport)
        Return OnSiteBusinessEntityBase.Query(Of ExecutiveReport)("SELECT [ReportID], [Name], [ReportType] FROM [dbo].[ExecutiveReport]",
                                                                  Function(r) New ExecutiveWorkflowReport With {.ReportID = r.GetGuid(0), .Name = r.GetString(1), .ReportType = CType(r.GetInt32(2), ReportTypeEnum)})
    End Function
End Class

Public Class ExecutiveWorkflowReport
    Inherits ExecutiveReport

    Private m_Columns As List(Of ExecutiveReportColumn)

    ''' <summary>The report's columns in order, read on first use.</summary>
    Public ReadOnly Property Columns As List(Of ExecutiveReportColumn)
        Get
            If m_Columns Is Nothing Then
                m_Columns = OnSiteBusinessEntityBase.Query("SELECT [ColumnIndex], [PropertyName], [Header], [DefaultSort] FROM [dbo].[ExecutiveReportColumn] WHERE [ReportID] = @p0 ORDER BY [ColumnIndex]",
                                                           Function(r) New ExecutiveReportColumn With {.ReportID = ReportID, .ColumnIndex = r.GetInt32(0), .PropertyName = r.GetString(1), .Header = r.GetString(2),
                                                                                                      .DefaultSort = If(r.IsDBNull(3), Nothing, CType(r.GetInt32(3), ListSortDirection?))},
                                                           values:=New Object() {ReportID})
            End If
            Return m_Columns
        End Get
    End Property

    Public Function GetContactWorkflowReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?) As IEnumerable(Of Workflow)
        Return Workflow.LoadOfType(Of Workflow)(0, sqlConn, sqlTrans)
    End Function

    Public Function GetJobReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?, status As Object, owner As Object) As IEnumerable(Of Workflow)
        Return Workflow.LoadOfType(Of Job)(1, sqlConn, sqlTrans)
    End Function

    Public Function GetJobVariationReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?, status As Object) As IEnumerable(Of Workflow)
        Return Workflow.LoadOfType(Of Workflow)(2, sqlConn, sqlTrans)
    End Function
End Class

Public Class ExecutiveReportColumnWrapper
    Public Sub New(column As ExecutiveReportColumn)
        Me.Column = column
    End Sub

    Public ReadOnly Property Column As ExecutiveReportColumn

    Public ReadOnly Property ColumnFilters As IEnumerable(Of ExecutiveReportColumnFilter)
        Get
            Return If(Column.Filters, New List(Of ExecutiveReportColumnFilter))
        End Get
    End Property

    Public ReadOnly Property ColumnDefaultSort As ListSortDirection?
        Get
            Return Column.DefaultSort
        End Get
    End Property

    Public ReadOnly Property GetPropertyDescriptor As BusinessEntityPropertyDescriptor
        Get
            Return New BusinessEntityPropertyDescriptor With {.Name = Column.PropertyName, .Type = PropertyType}
        End Get
    End Property

    Private ReadOnly Property PropertyType As Type
        Get
            Return If(GetType(Job).GetProperty(Column.PropertyName)?.PropertyType, GetType(String))
        End Get
    End Property

    Friend ReadOnly Property Formatting As ExcelColumnFormattingEPPlus
        Get
            Return New ExcelColumnFormattingEPPlus(If(String.IsNullOrEmpty(Column.Format), Nothing, Column.Format), PropertyType)
        End Get
    End Property

    Public Function ConvertToExcelColumn_Epp() As ExcelColumnEPPlus
        Return New DataPropertyNameExcelColumnEPPlus(Column.Header, PropertyType, New ExcelColumnFormattingEPPlus(Nothing, GetType(String)), Formatting, Column.ColumnIndex, Column.PropertyName)
    End Function
End Class

''' <summary>One row of a workflow report: a workflow and its place in the report.</summary>
Public Class WorkflowReportRow
    Public Shared ReadOnly ColumnDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowReportRow, String)(Function(r) r.ColumnDescription)

    Private ReadOnly m_Columns As List(Of ExecutiveReportColumnWrapper)

    Friend Sub New(workflow As Workflow, columns As List(Of ExecutiveReportColumnWrapper))
        Me.Workflow = workflow
        m_Columns = columns
    End Sub

    Public ReadOnly Property Workflow As Workflow
    Friend Property RowIndex As Integer

    Public ReadOnly Property ColumnDescription As String
        Get
            Return Workflow.Description
        End Get
    End Property

    Public Function GetExcelCells_Epp() As IEnumerable(Of ExcelCellEPPlus(Of Object))
        Dim rowFormatting As New ExcelRowFormattingEPPlus(False, False, Drawing.Color.Black, Drawing.Color.White)
        Return m_Columns.Select(Function(c) New ExcelCellEPPlus(Of Object)(Workflow, c.Formatting, rowFormatting, RowIndex, c.Column.ColumnIndex)).ToList()
    End Function
End Class

''' <summary>The rows of a workflow report: the workflows that pass every column filter.</summary>
Public Class ExecutiveWorkflowReportRowsGrouping
    Inherits List(Of WorkflowReportRow)

    Public Sub New(workflows As List(Of Workflow), filters As IEnumerable(Of ExecutiveReportColumnFilter), columns As List(Of ExecutiveReportColumnWrapper), grouping As Object)
        AddRange(workflows.Where(Function(w) filters.All(Function(f) f.Matches(w))).Select(Function(w) New WorkflowReportRow(w, columns)))
        Renumber()
    End Sub

    Private Sub Renumber()
        For i = 0 To Count - 1
            Item(i).RowIndex = i
        Next
    End Sub

    ''' <summary>True when any row has a description to show.</summary>
    Public Function ShouldDescriptionColumnBeVisible() As Boolean
        Return Me.Any(Function(r) Not String.IsNullOrEmpty(r.ColumnDescription))
    End Function

    Public Sub ApplySort(descriptor As BusinessEntityPropertyDescriptor, direction As ListSortDirection)
        Dim sorted = Me.OrderBy(Of Object)(Function(r) TypeDescriptor.GetProperties(r.Workflow).Find(descriptor.Name, True)?.GetValue(r.Workflow), Comparer(Of Object).Default).ToList()
        If direction = ListSortDirection.Descending Then sorted.Reverse()
        Clear()
        AddRange(sorted)
        Renumber()
    End Sub
End Class
