Imports System.IO
Imports Telerik.Windows.Documents.Spreadsheet.FormatProviders.OpenXml.Xlsx
Imports Telerik.Windows.Documents.Spreadsheet.Model

''' <summary>
''' Writes a DataTable to a new xlsx file, on a sheet named after the title: the title in the first row,
''' the headers in the second, then one row per record with the columns ColDataNames names, in that order.
''' ColWidths (pixels) and ColHeaders run parallel to ColDataNames.
''' </summary>
Public Class Export
    Public Sub DataTable(dt As DataTable, FullFileName As String, Title As String, ColDataNames() As String, ColWidths() As Short, ColHeaders() As String)
        Using workbook As New Workbook
            Dim ws As Worksheet = CType(workbook.Sheets.Add(SheetType.Worksheet), Worksheet)
            ws.Name = Title
            ws.Cells(0, 0).SetValue(Title)
            For columnIndex As Integer = 0 To ColDataNames.Length - 1
                ws.Columns(columnIndex).SetWidth(New ColumnWidth(ColWidths(columnIndex), True))
                ' Headers may hold line breaks, which show only in wrapped cells.
                ws.Cells(1, columnIndex).SetValue(ColHeaders(columnIndex))
                ws.Cells(1, columnIndex).SetIsWrapped(True)
                For rowIndex As Integer = 0 To dt.Rows.Count - 1
                    Dim value As Object = dt.Rows(rowIndex)(ColDataNames(columnIndex))
                    ' Late bound: numbers, dates, booleans and texts each go to their own SetValue.
                    If Not IsDBNull(value) Then ws.Cells(rowIndex + 2, columnIndex).SetValue(value)
                Next
            Next
            Using fs = New FileStream(FullFileName, FileMode.Create)
                Call New XlsxFormatProvider().Export(workbook, fs)
            End Using
        End Using
    End Sub
End Class
