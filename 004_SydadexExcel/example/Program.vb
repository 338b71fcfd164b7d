Imports System.IO

' Prints the sheets of the xlsx named on the command line and the rows of the first one.
' Without an argument it first writes a small one with Export.
Module Program
    Sub Main(args As String())
        Dim file As String
        If args.Length > 0 Then
            file = args(0)
        Else
            file = Path.Combine(Path.GetTempPath(), "SydadexExcelExample.xlsx")
            Dim dt As New DataTable
            dt.Columns.Add("Cod", GetType(String))
            dt.Columns.Add("Descr", GetType(String))
            dt.Columns.Add("Prezzo", GetType(Decimal))
            dt.Columns.Add("Data", GetType(Date))
            dt.Rows.Add("001", "Mele", 1.99D, New Date(2024, 3, 7))
            dt.Rows.Add("002", "Pane", 3.5D, New Date(2024, 3, 8))
            Call New Export().DataTable(dt, file, "Listino", {"Cod", "Descr", "Prezzo", "Data"}, {60, 200, 80, 100}, {"Codice", "Descrizione", "Prezzo", "Data"})
            Console.WriteLine("Written " & file)
        End If
        Dim rd As New Reader(file)
        Dim sheets = rd.GetSheetsName()
        Console.WriteLine("Sheets: " & String.Join(", ", sheets))
        For Each row As DataRow In rd.Read(sheets(0)).Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Module
