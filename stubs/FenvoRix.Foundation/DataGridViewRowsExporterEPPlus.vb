' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the Excel
' exporter over EPPlus 4.5.3.3 and its column, cell and formatting types. Called members only.
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Public NotInheritable Class DataGridViewRowsExporterEPPlus
    Private Sub New()
    End Sub

    Public Class ExcelColumnFormattingEPPlus
        Public Sub New(format As String, type As Type)
            Me.Format = format
            Me.Type = type
        End Sub

        Public Sub New(format As String, type As Type, horizontalAlignment As ExcelHorizontalAlignment?, verticalAlignment As ExcelVerticalAlignment?)
            Me.New(format, type)
            Me.HorizontalAlignment = horizontalAlignment
            Me.VerticalAlignment = verticalAlignment
        End Sub

        Public ReadOnly Property Format As String
        Public ReadOnly Property Type As Type
        Public ReadOnly Property HorizontalAlignment As ExcelHorizontalAlignment?
        Public ReadOnly Property VerticalAlignment As ExcelVerticalAlignment?
    End Class

    Public Class ExcelRowFormattingEPPlus
        Public Sub New(bold As Boolean, italic As Boolean, foreColor As Color, backColor As Color)
            Me.Bold = bold
            Me.Italic = italic
            Me.ForeColor = foreColor
            Me.BackColor = backColor
        End Sub

        Public ReadOnly Property Bold As Boolean
        Public ReadOnly Property Italic As Boolean
        Public ReadOnly Property ForeColor As Color
        Public ReadOnly Property BackColor As Color
    End Class

    Public MustInherit Class ExcelColumnEPPlus
        Protected Sub New(headerText As String, columnType As Type, headerStyle As ExcelColumnFormattingEPPlus, defaultCellStyle As ExcelColumnFormattingEPPlus, index As Integer)
            Me.HeaderText = headerText
            Me.ColumnType = columnType
            Me.HeaderStyle = headerStyle
            Me.DefaultCellStyle = defaultCellStyle
            Me.Index = index
        End Sub

        Public ReadOnly Property HeaderText As String
        Public ReadOnly Property ColumnType As Type
        Public ReadOnly Property HeaderStyle As ExcelColumnFormattingEPPlus
        Public ReadOnly Property DefaultCellStyle As ExcelColumnFormattingEPPlus
        Public ReadOnly Property Index As Integer
        Public Property Width As Integer?
        Public Property WrapText As Boolean

        ''' <summary>The value that this column shows for one row's item.</summary>
        Public MustOverride Function GetValue(item As Object) As Object
    End Class

    ''' <summary>A column whose cells show one property of each row's item.</summary>
    Public Class DataPropertyNameExcelColumnEPPlus
        Inherits ExcelColumnEPPlus

        Public Sub New(headerText As String, columnType As Type, headerStyle As ExcelColumnFormattingEPPlus, defaultCellStyle As ExcelColumnFormattingEPPlus, index As Integer, dataPropertyName As String)
            MyBase.New(headerText, columnType, headerStyle, defaultCellStyle, index)
            Me.DataPropertyName = dataPropertyName
        End Sub

        Public Sub New(headerText As String, columnType As Type, headerStyle As ExcelColumnFormattingEPPlus, defaultCellStyle As ExcelColumnFormattingEPPlus, index As Integer, dataPropertyName As String, width As Integer, wrapText As Boolean)
            Me.New(headerText, columnType, headerStyle, defaultCellStyle, index, dataPropertyName)
            Me.Width = width
            Me.WrapText = wrapText
        End Sub

        Public ReadOnly Property DataPropertyName As String

        Public Overrides Function GetValue(item As Object) As Object
            If item Is Nothing Then Return Nothing
            Dim prop = ComponentModel.TypeDescriptor.GetProperties(item).Find(DataPropertyName, True)
            Return prop?.GetValue(item)
        End Function
    End Class

    Public Class ExcelCellEPPlus(Of T)
        Public Sub New(value As T, formatting As ExcelColumnFormattingEPPlus, rowFormatting As ExcelRowFormattingEPPlus, rowIndex As Integer, columnIndex As Integer)
            Me.Value = value
            Me.Formatting = formatting
            Me.RowFormatting = rowFormatting
            Me.RowIndex = rowIndex
            Me.ColumnIndex = columnIndex
        End Sub

        Public ReadOnly Property Value As T
        Public ReadOnly Property Formatting As ExcelColumnFormattingEPPlus
        Public ReadOnly Property RowFormatting As ExcelRowFormattingEPPlus
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer
    End Class

    ''' <summary>
    ''' Writes a header row from the columns, then one sheet row per cell row index, each cell
    ''' showing its column's value of the cell's item. Returns the saved .xlsx file, or Nothing
    ''' when there are no rows.
    ''' </summary>
    Public Shared Function ExportRowsToExcelEPPlus(columns As List(Of ExcelColumnEPPlus), cells As List(Of ExcelCellEPPlus(Of Object)),
                                                   firstRow As Integer, firstColumn As Integer, maximumColumnWidth As Single,
                                                   showGridLines As Boolean, autoFitColumns As Boolean) As String
        If cells Is Nothing OrElse cells.Count = 0 Then Return Nothing
        Dim sheetRows = cells.Select(Function(c) c.RowIndex).Distinct().OrderBy(Function(r) r).Select(Function(r, i) New With {r, i}).ToDictionary(Function(x) x.r, Function(x) x.i)
        Dim filePath = Path.Combine(Path.GetTempPath(), $"Export {Guid.NewGuid():N}.xlsx")
        Using package As New ExcelPackage(New FileInfo(filePath))
            Dim sheet = package.Workbook.Worksheets.Add("Report")
            sheet.View.ShowGridLines = showGridLines
            For position = 0 To columns.Count - 1
                Dim column = columns(position)
                Dim header = sheet.Cells(firstRow, firstColumn + position)
                header.Value = column.HeaderText
                header.Style.Font.Bold = True
                For Each cell In cells.Where(Function(c) c.ColumnIndex = column.Index)
                    Dim target = sheet.Cells(firstRow + 1 + sheetRows(cell.RowIndex), firstColumn + position)
                    target.Value = column.GetValue(cell.Value)
                    Dim format = If(cell.Formatting?.Format, column.DefaultCellStyle?.Format)
                    If format = "d" Then target.Style.Numberformat.Format = "yyyy-mm-dd" Else If Not String.IsNullOrEmpty(format) Then target.Style.Numberformat.Format = format
                    If cell.RowFormatting IsNot Nothing Then
                        target.Style.Font.Bold = cell.RowFormatting.Bold
                        target.Style.Font.Italic = cell.RowFormatting.Italic
                        target.Style.Font.Color.SetColor(cell.RowFormatting.ForeColor)
                    End If
                    target.Style.WrapText = column.WrapText
                Next
                If autoFitColumns Then sheet.Column(firstColumn + position).AutoFit(0, maximumColumnWidth)
                If column.Width.HasValue Then sheet.Column(firstColumn + position).Width = column.Width.Value
            Next
            package.Save()
        End Using
        Return filePath
    End Function
End Class
