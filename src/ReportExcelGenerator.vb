' Produces an Excel file from data that a subclass supplies and moves it to a named, timestamped
' path. The non-generic base lets callers treat generators of any data type alike through Name and
' GenerateExcelDocument. The generic class fixes the order: fetch data, run the pre-export hook,
' export columns and cells through the EPPlus exporter, move the file, then run the post-export
' hook. Subclasses supply the data query, the column and cell definitions and the optional hooks.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq

Public MustInherit Class ReportExcelGenerator
    Public MustOverride ReadOnly Property Name As String
    Public MustOverride Function GenerateExcelDocument(companionSqlConn As SqlConnection,
                                                       Optional companionSqlTrans As SqlTransaction = Nothing,
                                                       Optional documentDestinationDirectory As String = Nothing) _
        As ReportTask.GeneratedFile
End Class


Public MustInherit Class ReportExcelGenerator(Of TExportData)
    Inherits ReportExcelGenerator


#Region "Abstract methods"

    ''Retrieves the columns in the Excel Document to be exported
    Protected MustOverride Function GetExcelColumns(exportInformation As List(Of TExportData)) _
        As List(Of DataGridViewRowsExporterEPPlus.ExcelColumnEPPlus)

    ''Retrieves data to be exported to excel
    Protected MustOverride Function GetExcelCells(exportInformation As List(Of TExportData)) _
        As List(Of DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object))

    Protected MustOverride Function GetExportData(companionSqlConn As SqlConnection,
                                                  companionSqlTrans As SqlTransaction) As IEnumerable(Of TExportData)
#End Region 'Abstract methods

    Public NotOverridable Overrides Function GenerateExcelDocument(
        companionSqlConn As SqlConnection,
        Optional companionSqlTrans As SqlTransaction = Nothing,
        Optional documentDestinationDirectory As String = Nothing) _
        As ReportTask.GeneratedFile

        LogFile.EnterTrace("ReportExcelGenerator.GenerateExcelDocument", "Generating Executive Report" + Name)

        ' Materialised once, so the query runs a single time and the column and cell builders
        ' receive the same list.
        Dim exportInformation = GetExportData(companionSqlConn, companionSqlTrans).ToList()

        'Perform any needed pre-export tasks
        PreExcelExport(companionSqlConn, companionSqlTrans)

        Dim rawDocumentPath = DataGridViewRowsExporterEPPlus.ExportRowsToExcelEPPlus(
            GetExcelColumns(exportInformation), GetExcelCells(exportInformation), 1, 1, 72.0F, False, True)

        ' An empty path from the exporter yields a file record with no path; nothing is moved and
        ' the post-export hook is skipped.
        If String.IsNullOrEmpty(rawDocumentPath) Then Return New ReportTask.GeneratedFile(Name, Nothing)

        ' Without a destination, the file stays in the exporter's directory and is only renamed.
        Dim movedDocumentDirectory = If(String.IsNullOrEmpty(documentDestinationDirectory),
                                        Path.GetDirectoryName(rawDocumentPath),
                                        documentDestinationDirectory)
        If Not Directory.Exists(movedDocumentDirectory) Then Directory.CreateDirectory(movedDocumentDirectory)
        Dim generatedFile As New ReportTask.GeneratedFile(Name, GenerateFilePath(rawDocumentPath, movedDocumentDirectory))

        ' File.Move throws when a file with that name already exists, as with two runs of the same
        ' report within one second.
        File.Move(rawDocumentPath, generatedFile.SourcePath)

        PostSuccessfulExcelExport(companionSqlConn, companionSqlTrans)

        Return generatedFile
    End Function

    ''' <summary>
    ''' Builds "&lt;name&gt; - &lt;yyyy-MM-dd HHmmss&gt;&lt;extension&gt;" inside the given
    ''' directory, with both the name and the timestamp passed through GetSafeFileName.
    ''' </summary>
    Public Function GenerateFilePath(originalFilePath As String, sourceDirectory As String) As String
        ' Remove file invalid characters
        Dim safeReportName = Name.GetSafeFileName(Nothing)
        Dim safeDateString = DateTime.Now.ToString("yyyy-MM-dd HHmmss").GetSafeFileName(Nothing)

        Dim originalFilePathExtension As String = Path.GetExtension(originalFilePath)
        Dim fileName As String = safeReportName + " - " + safeDateString + originalFilePathExtension

        Dim filePath = Path.Combine(sourceDirectory, fileName)

        'If the file name is beyond the maximum allowable file path, truncate the file name
        If fileName.Length > 260 Then
            ' For a 300-character file name, lengthAdjustment is -40, so the report name is
            ' shortened to its length minus 40 while the timestamp and extension stay whole; only
            ' the file name, not the directory, is measured against 260.
            Dim lengthAdjustment As Integer = 260 - fileName.Length
            Dim reportNameElipsisAdjusted As String = $"{safeReportName.LeftWithElispis(safeReportName.Length + lengthAdjustment)} - {safeDateString}{originalFilePathExtension}"
            filePath = Path.Combine(sourceDirectory, reportNameElipsisAdjusted)
        End If
        Return filePath
    End Function

    'Function optionally performs any needed pre-export tasks
    Protected Overridable Sub PreExcelExport(companionSqlConn As SqlConnection, companionSqlTrans As SqlTransaction)
    End Sub

    'Function optionally performs any needed post-export tasks
    Protected Overridable Sub PostSuccessfulExcelExport(companionSqlConn As SqlConnection, companionSqlTrans As SqlTransaction)
    End Sub

End Class
