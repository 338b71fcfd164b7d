Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports ClosedXML.Excel
Imports Xunit

Public Class ReaderExportTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets a new file name; xUnit builds one instance per test, and Dispose deletes
    ''' the file.
    ''' </summary>
    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")

    Public Sub New()
        ' Read returns display texts, so the expected strings follow Italian formats: comma
        ' decimals, dot thousands and day first.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
    End Sub

    ' Sheet "Dati": A1 text, B1 number with thousands and 2 decimals, C1 date, A2 percent, B2 empty, C2 formula.
    ' Sheet "Note": one text cell.
    Private Function WriteWorkbook() As Reader
        Using wb As New XLWorkbook
            Dim ws = wb.AddWorksheet("Dati")
            ws.Cell(1, 1).Value = "Mele"
            ws.Cell(1, 2).Value = 1234.5
            ws.Cell(1, 2).Style.NumberFormat.Format = "#,##0.00"
            ws.Cell(1, 3).Value = New Date(2024, 3, 7)
            ws.Cell(1, 3).Style.NumberFormat.Format = "dd/mm/yyyy"
            ws.Cell(2, 1).Value = 0.125
            ' Built-in format 10 is the two-decimal percent, which shows 0.125 as 12,50%.
            ws.Cell(2, 1).Style.NumberFormat.NumberFormatId = 10
            ' B1*2 is 2469, expected as 2.469,00 in the cell's own format.
            ws.Cell(2, 3).FormulaA1 = "B1*2"
            ws.Cell(2, 3).Style.NumberFormat.Format = "#,##0.00"
            wb.AddWorksheet("Note").Cell(1, 1).Value = "x"
            wb.SaveAs(_file)
        End Using
        Return New Reader(_file)
    End Function

    <Fact>
    Public Sub GetSheetsName_ListsSheetsInWorkbookOrder()
        Assert.Equal({"Dati", "Note"}, WriteWorkbook().GetSheetsName())
    End Sub

    <Fact>
    Public Sub SheetExist_MatchesExactNameOnly()
        Dim rd = WriteWorkbook()
        Assert.True(rd.SheetExist("Note"))
        ' Only the exact sheet name matches; a trailing $ does not.
        Assert.False(rd.SheetExist("Dati$"))
        Assert.False(rd.SheetExist("Manca"))
    End Sub

    <Fact>
    Public Sub Read_GivesDisplayTextsOfTheUsedRange()
        Dim rd = WriteWorkbook(), dt As DataTable
        ' The workbook is held open read-only by another program, which lets others read it.
        Using Held As New FileStream(_file, FileMode.Open, FileAccess.Read, FileShare.Read)
            dt = rd.Read("Dati")
        End Using
        Assert.Equal("Dati", dt.TableName)
        ' Columns are named F1, F2 and so on by position, one per used column, and no header row
        ' is taken from the sheet.
        Assert.Equal({"F1", "F2", "F3"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal({"Mele", "1.234,50", "07/03/2024"}, dt.Rows(0).ItemArray)
        ' The empty B2 comes back as an empty string, not DBNull.
        Assert.Equal({"12,50%", "", "2.469,00"}, dt.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub Read_MissingSheet_GivesNothing()
        Assert.Null(WriteWorkbook().Read("Manca"))
    End Sub

    <Fact>
    Public Sub Export_WritesTitleHeadersAndChosenColumns()
        Dim dt As New DataTable
        dt.Columns.Add("Cod", GetType(String))
        dt.Columns.Add("Skip", GetType(String))
        dt.Columns.Add("Qta", GetType(Decimal))
        dt.Columns.Add("Data", GetType(Date))
        dt.Rows.Add("A1", "no", 2.5D, New Date(2024, 3, 7))
        dt.Rows.Add("B2", "no", DBNull.Value, New Date(2025, 12, 31))
        Dim ex As New Export
        ' Only the three named columns are written, in the order given, so Skip never appears.
        ex.DataTable(dt, _file, "Vendite", {"Data", "Cod", "Qta"}, {100, 300, 80}, {"Data", "Codice" & vbCrLf & "Art.", "Q.tà"})

        Dim rd As New Reader(_file)
        Dim back = rd.Read("Vendite")
        Assert.Equal(3, back.Columns.Count)
        ' The title fills A1, and the other cells of that row in the used range read as "".
        Assert.Equal({"Vendite", "", ""}, back.Rows(0).ItemArray)
        ' The CR LF in the header comes back as a bare LF.
        Assert.Equal({"Data", "Codice" & vbLf & "Art.", "Q.tà"}, back.Rows(1).ItemArray)
        Assert.Equal({"07/03/2024", "A1", "2,5"}, back.Rows(2).ItemArray)
        ' Export skips the DBNull quantity, so it reads back empty.
        Assert.Equal({"31/12/2025", "B2", ""}, back.Rows(3).ItemArray)
        Using wb As New XLWorkbook(_file)
            ' Widths of 300 and 80 pixels make the second column more than three times as wide as
            ' the third.
            Assert.True(wb.Worksheet(1).Column(2).Width > 3 * wb.Worksheet(1).Column(3).Width)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_file)
    End Sub
End Class
