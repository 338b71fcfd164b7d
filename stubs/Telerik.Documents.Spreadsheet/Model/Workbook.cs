// Stands in for Telerik's Workbook, SheetCollection, Sheet and Worksheet (RadSpreadProcessing) over a ClosedXML workbook.
using System;
using ClosedXML.Excel;

namespace Telerik.Windows.Documents.Spreadsheet.Model
{
    public enum SheetType { Worksheet }

    public class Workbook : IDisposable
    {
        internal readonly XLWorkbook Book;

        public Workbook() : this(new XLWorkbook()) { }

        internal Workbook(XLWorkbook book) { Book = book; Sheets = new SheetCollection(book); }

        public SheetCollection Sheets { get; }

        public void Dispose() => Book.Dispose();
    }

    public class SheetCollection
    {
        private readonly XLWorkbook _book;

        internal SheetCollection(XLWorkbook book) { _book = book; }

        public int Count => _book.Worksheets.Count;

        public Sheet this[int index] => new Worksheet(_book.Worksheet(index + 1));

        // -1 when no sheet has that name (compared exactly, as Telerik does).
        public int IndexOf(string sheetName)
        {
            for (int i = 0; i < Count; i++)
                if (_book.Worksheet(i + 1).Name == sheetName) return i;
            return -1;
        }

        public Sheet Add(SheetType type) => new Worksheet(_book.AddWorksheet());
    }

    public abstract class Sheet : IDisposable
    {
        public abstract string Name { get; set; }

        public void Dispose() { }
    }

    public class Worksheet : Sheet
    {
        private readonly IXLWorksheet _ws;

        internal Worksheet(IXLWorksheet ws) { _ws = ws; }

        public override string Name { get => _ws.Name; set => _ws.Name = value; }

        // From A1 to the last used row and column; an empty sheet gives A1 alone.
        public CellRange UsedCellRange =>
            new CellRange(_ws.LastRowUsed()?.RowNumber() ?? 1, _ws.LastColumnUsed()?.ColumnNumber() ?? 1);

        public Cells Cells => new Cells(_ws);

        public Columns Columns => new Columns(_ws);
    }

    public class CellRange
    {
        internal CellRange(int rowCount, int columnCount) { RowCount = rowCount; ColumnCount = columnCount; }

        public int RowCount { get; }

        public int ColumnCount { get; }
    }
}
