' Stand-in for FenvoRix.OnSiteBusinessEntities (the OnSite Companion entities, not to be had
' here): workflows, executive workflow reports with their columns, rows and grouping. Called
' members only, written from the OnSite Service report generators' calls.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports FenvoRix.Foundation.DataGridViewRowsExporterEPPlus

''' <summary>A job or contact workflow of the companion database.</summary>
Public Class Workflow
    Public Enum LoadTypeEnum
        Fast
        Full
    End Enum

    Public Property WorkflowID As Guid
    Public Property Name As String
    Public Property Description As String
End Class

Public Class Job
    Inherits Workflow

    Public Property ContractNo As String

    Public Shared Function Load(jobLoadOptions As Object, loadType As LoadTypeEnum, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of Job)
        Throw New NotImplementedException("Jobs: see the issue 'Report emailer'.")
    End Function
End Class

''' <summary>A column of an executive report: the workflow property it shows.</summary>
Public Class ExecutiveReportColumn
    Public Property PropertyName As String
    Public Property Header As String
    Public Property DefaultSort As ListSortDirection?
    Public Property Filters As List(Of ExecutiveReportColumnFilter)

    Public Sub EnsureColumnFiltersAreLateLoaded(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        Throw New NotImplementedException("Report columns: see the issue 'Report emailer'.")
    End Sub

    Public Sub EnsureColumnFormattersAreLateLoaded(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        Throw New NotImplementedException("Report columns: see the issue 'Report emailer'.")
    End Sub
End Class

''' <summary>Keeps the rows whose property holds the value given.</summary>
Public Class ExecutiveReportColumnFilter
    Public Property PropertyName As String
    Public Property Value As String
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

    Public ReadOnly Property Columns As New List(Of ExecutiveReportColumn)

    Public Function GetContactWorkflowReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?) As IEnumerable(Of Workflow)
        Throw New NotImplementedException("Report data: see the issue 'Report emailer'.")
    End Function

    Public Function GetJobReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?, status As Object, owner As Object) As IEnumerable(Of Workflow)
        Throw New NotImplementedException("Report data: see the issue 'Report emailer'.")
    End Function

    Public Function GetJobVariationReportData(sqlConn As SqlConnection, sqlTrans As SqlTransaction, fromDate As Date?, toDate As Date?, status As Object) As IEnumerable(Of Workflow)
        Throw New NotImplementedException("Report data: see the issue 'Report emailer'.")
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
            Return New BusinessEntityPropertyDescriptor With {.Name = Column.PropertyName}
        End Get
    End Property

    Public Function ConvertToExcelColumn_Epp() As ExcelColumnEPPlus
        Throw New NotImplementedException("Report columns: see the issue 'Report emailer'.")
    End Function
End Class

''' <summary>One row of a workflow report.</summary>
Public Class WorkflowReportRow
    Public Shared ReadOnly ColumnDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowReportRow, String)(Function(r) r.ColumnDescription)

    Public Property ColumnDescription As String

    Public Function GetExcelCells_Epp() As IEnumerable(Of ExcelCellEPPlus(Of Object))
        Throw New NotImplementedException("Report rows: see the issue 'Report emailer'.")
    End Function
End Class

''' <summary>The rows of a workflow report, filtered by its column filters.</summary>
Public Class ExecutiveWorkflowReportRowsGrouping
    Inherits List(Of WorkflowReportRow)

    Public Sub New(workflows As List(Of Workflow), filters As IEnumerable(Of ExecutiveReportColumnFilter), columns As List(Of ExecutiveReportColumnWrapper), grouping As Object)
        Throw New NotImplementedException("Report rows: see the issue 'Report emailer'.")
    End Sub

    Public Function ShouldDescriptionColumnBeVisible() As Boolean
        Throw New NotImplementedException("Report rows: see the issue 'Report emailer'.")
    End Function

    Public Sub ApplySort(descriptor As BusinessEntityPropertyDescriptor, direction As ListSortDirection)
        Throw New NotImplementedException("Report rows: see the issue 'Report emailer'.")
    End Sub
End Class
