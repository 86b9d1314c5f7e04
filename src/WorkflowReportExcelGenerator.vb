' Exports an executive workflow report to Excel. The workflows are fetched according to the report
' type. They are grouped into report rows using every column's filters and the first default sort
' found, and are then turned into header columns and cells. GetExcelColumns and GetExcelCells each
' build their own grouping from the same workflow list, so both reach the same decision about
' adding a trailing description column. PreExcelExport loads the columns' filters and formatters
' on the export's connection and transaction.
Imports FenvoRix.Foundation.DataGridViewRowsExporterEPPlus
Imports OfficeOpenXml.Style
Imports System.Data.SqlClient
Imports System.Drawing
Imports FenvoRix.OnSiteBusinessEntities

Public Class WorkflowReportExcelGenerator
  Inherits ReportExcelGenerator(Of Workflow)

#Region "Constructor"

  Sub New(executiveWorkflowReport As ExecutiveWorkflowReport)
    m_ExecutiveWorkflowReport = executiveWorkflowReport
  End Sub

#End Region

  ''' <summary>
  ''' The report supplied at construction; the name, the columns and the data all come from it.
  ''' </summary>
  Private m_ExecutiveWorkflowReport As ExecutiveWorkflowReport
#Region "Properties"
  Overrides ReadOnly Property Name As String
    Get
      Return m_ExecutiveWorkflowReport.Name
    End Get
  End Property
  Private m_ExecutiveReportColumns As List(Of ExecutiveReportColumnWrapper)
  Public ReadOnly Property ExecutiveReportColumns As List(Of ExecutiveReportColumnWrapper)
    Get
      If m_ExecutiveReportColumns Is Nothing Then
        ' Wrappers are created once and cached, so columns added to the report afterwards are not
        ' picked up.
        m_ExecutiveReportColumns = m_ExecutiveWorkflowReport.Columns.Select(Function(c) New ExecutiveReportColumnWrapper(c)).ToList
      End If

      Return m_ExecutiveReportColumns
    End Get
  End Property
#End Region

  Protected Overrides Function GetExcelColumns(exportInformation As List(Of Workflow)) As List(Of ExcelColumnEPPlus)
    Dim excelColumns As List(Of ExcelColumnEPPlus) = ExecutiveReportColumns.Select(Function(er) er.ConvertToExcelColumn_Epp()).ToList
    ' A grouping is built here only to ask about description visibility. The answer must match the
    ' one in GetExcelCells, or cells would point at a column missing from the header list.
    If GenerateExecutiveWorkflowReportRowsGrouping(exportInformation).ShouldDescriptionColumnBeVisible Then
      excelColumns.Add(GenerateDescriptionColumn())
    End If

    Return excelColumns
  End Function

  Protected Overrides Function GetExcelCells(exportInformation As List(Of Workflow)) As List(Of ExcelCellEPPlus(Of Object))
    Dim executiveReportRowsGrouping As ExecutiveWorkflowReportRowsGrouping = GenerateExecutiveWorkflowReportRowsGrouping(exportInformation)
    Dim excelCells As List(Of ExcelCellEPPlus(Of Object)) = executiveReportRowsGrouping.SelectMany(Function(wr) wr.GetExcelCells_Epp()).ToList()

    If executiveReportRowsGrouping.ShouldDescriptionColumnBeVisible() Then
      ' One row format object is shared by every description cell.
      Dim rf = New ExcelRowFormattingEPPlus(False, False, Color.Black, Color.White)
      Dim descriptionColumn = GenerateDescriptionColumn()
      ' Adds one description cell per grouped row. The cell value is the row object itself, the
      ' row index is its position i in the grouping, and the column index comes from the generated
      ' description column.
      excelCells.AddRange(executiveReportRowsGrouping.Select(Function(x, i) New ExcelCellEPPlus(Of Object)(x, descriptionColumn.DefaultCellStyle, rf, i, descriptionColumn.Index)))
    End If

    Return excelCells
  End Function

  Protected Overrides Function GetExportData(onSiteSqlConn As SqlConnection, onSiteSqlTrans As SqlTransaction) As IEnumerable(Of Workflow)

    ' The report type selects the data query. Any type not listed throws NotImplementedException
    ' naming the type, so a new report type needs a case here.
    Select Case m_ExecutiveWorkflowReport.ReportType
      Case ExecutiveReport.ReportTypeEnum.ContactWorkflow
        Return m_ExecutiveWorkflowReport.GetContactWorkflowReportData(onSiteSqlConn, onSiteSqlTrans, Nothing, Nothing)
      Case ExecutiveReport.ReportTypeEnum.Job
        Return m_ExecutiveWorkflowReport.GetJobReportData(onSiteSqlConn, onSiteSqlTrans, Nothing, Nothing, Nothing, Nothing)
      Case ExecutiveReport.ReportTypeEnum.JobVariation
        Return m_ExecutiveWorkflowReport.GetJobVariationReportData(onSiteSqlConn, onSiteSqlTrans, Nothing, Nothing, Nothing)
      Case Else
        Throw New NotImplementedException($"Report Type ""{m_ExecutiveWorkflowReport.ReportType.ToString} not implemented.")
    End Select
  End Function

  Protected Overrides Sub PreExcelExport(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction)
    MyBase.PreExcelExport(sqlConn, sqlTrans)
    ' Runs after the base preparation; every report column gets its filters and formatters loaded
    ' over the given connection and transaction before rows are grouped and cells formatted.
    m_ExecutiveWorkflowReport.Columns.ToList.ForEach(Sub(c)
                                                       c.EnsureColumnFiltersAreLateLoaded(sqlConn, sqlTrans)
                                                       c.EnsureColumnFormattersAreLateLoaded(sqlConn, sqlTrans)
                                                     End Sub)
  End Sub

  Private Function GenerateDescriptionColumn() As DataPropertyNameExcelColumnEPPlus
    ' Header text and bound property both come from the row's description descriptor, with string
    ' formatting for both styles and a width argument of 100.
    Return New DataPropertyNameExcelColumnEPPlus(WorkflowReportRow.ColumnDescriptionDescriptor.FriendlyName, GetType(String), New ExcelColumnFormattingEPPlus(Nothing, GetType(String), Nothing, Nothing), New ExcelColumnFormattingEPPlus(Nothing, GetType(String), Nothing, Nothing), Integer.MinValue, WorkflowReportRow.ColumnDescriptionDescriptor.Name, 100, False)
  End Function

  Private Function GenerateExecutiveWorkflowReportRowsGrouping(exportInformation As List(Of Workflow)) As ExecutiveWorkflowReportRowsGrouping

    ' The filters of all columns are merged into one sequence and applied together to the workflow
    ' list.
    Dim executiveWorkflowReportRowsGrouping = New ExecutiveWorkflowReportRowsGrouping(exportInformation, ExecutiveReportColumns.SelectMany(Function(x) x.ColumnFilters), ExecutiveReportColumns, Nothing)
    ' Only the first column that has a default sort is applied; if none has one, the grouping
    ' keeps its built order.
    Dim defaultExecutiveReportColumn = ExecutiveReportColumns.FirstOrDefault(Function(rc) rc.ColumnDefaultSort.HasValue)
    If defaultExecutiveReportColumn IsNot Nothing Then
      executiveWorkflowReportRowsGrouping.ApplySort(defaultExecutiveReportColumn.GetPropertyDescriptor, defaultExecutiveReportColumn.ColumnDefaultSort.Value)
    End If
    Return executiveWorkflowReportRowsGrouping
  End Function

End Class
