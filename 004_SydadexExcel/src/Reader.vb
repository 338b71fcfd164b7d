' Reads an .xlsx workbook from a stored file path and returns sheet names, checks whether a sheet
' exists, or returns one sheet's cells as text in a DataTable. The constructor only keeps the
' path. Each public method opens the file read-only, imports the whole workbook, and closes it
' again, so no workbook state is kept between calls.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Telerik.Windows.Documents.Spreadsheet.FormatProviders.OpenXml.Xlsx
Imports Telerik.Windows.Documents.Spreadsheet.Model
Imports Telerik.Windows.Documents.Spreadsheet.FormatProviders
Imports Telerik.Windows.Documents.Spreadsheet.Formatting.FormatStrings

Public Class Reader
    Private ReadOnly _strFullFileName As String

    Public Function SheetExist(SheetName As String) As Boolean
        Dim Result As Boolean = False
        ' The file is imported again on every call, so a change on disk between calls is seen by
        ' the next call.
        Using fs = New FileStream(_strFullFileName, FileMode.Open, FileAccess.Read)
            Using workbook = (New XlsxFormatProvider().Import(fs))
                ' IndexOf returns -1 when no sheet has this name, which gives False.
                Result = workbook.Sheets.IndexOf(SheetName) <> -1
            End Using
        End Using
        Return Result
    End Function

    Public Function GetSheetsName() As Collection(Of String)
        Dim Result As New Collection(Of String)
        Using fs = New FileStream(_strFullFileName, FileMode.Open, FileAccess.Read)
            Using workbook = (New XlsxFormatProvider().Import(fs))
                For wsIndex As Integer = 0 To workbook.Sheets.Count - 1
                    ' Names are added in the workbook's sheet order.
                    Result.Add(CType(workbook.Sheets(wsIndex), Worksheet).Name)
                Next
            End Using
        End Using
        Return Result
    End Function

    Public Function Read(SheetName As String) As DataTable
        ' Stays Nothing when no sheet matches SheetName, so callers get Nothing rather than an
        ' empty table.
        Dim result As DataTable = Nothing
        Using fs = New FileStream(_strFullFileName, FileMode.Open, FileAccess.Read)
            Using workbook = (New XlsxFormatProvider().Import(fs))
                For wsIndex As Integer = 0 To workbook.Sheets.Count - 1
                    Using ws As Worksheet = CType(workbook.Sheets(wsIndex), Worksheet)
                        If ws.Name = SheetName Then
                            result = New DataTable(SheetName)
                            For columnIndex As Integer = 0 To ws.UsedCellRange.ColumnCount - 1
                                ' Columns are named by position and hold only strings. For
                                ' example, a used range three columns wide gives F1, F2 and F3,
                                ' each defaulting to an empty string.
                                result.Columns.Add(New DataColumn(String.Format("F{0}", columnIndex + 1), GetType(String)) With {
                                               .DefaultValue = String.Empty
                                               })
                            Next
                            Dim row As DataRow
                            Dim cvalue As ICellValue
                            Dim fr As CellValueFormatResult
                            ' Rows and columns are read from index 0 up to the used range's row
                            ' and column counts.
                            For rowIndec As Integer = 0 To ws.UsedCellRange.RowCount - 1
                                row = result.NewRow
                                For columnIndex As Integer = 0 To ws.UsedCellRange.ColumnCount - 1
                                    With ws.Cells(rowIndec, columnIndex)
                                        cvalue = .GetValue.Value
                                        ' The cell's format is applied to its value, so the row
                                        ' stores the formatted text rather than the raw value.
                                        fr = .GetFormat.Value.GetFormatResult(cvalue)
                                        row(columnIndex) = fr.InfosText
                                    End With
                                Next
                                result.Rows.Add(row)
                            Next
                        End If
                    End Using
                Next
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Only stores the path; the file is not opened until a method is called.
    ''' </summary>
    Public Sub New(FullFileName As String)
        _strFullFileName = FullFileName
    End Sub
End Class
