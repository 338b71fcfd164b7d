// Stands in for Telerik's Cells, CellSelection, Columns, ColumnSelection, ColumnWidth, RangePropertyValue, ICellValue
// and CellValueFormat (RadSpreadProcessing); indexes are 0-based as in Telerik, ClosedXML's are 1-based.
using System;
using ClosedXML.Excel;
using Telerik.Windows.Documents.Spreadsheet.Formatting.FormatStrings;

namespace Telerik.Windows.Documents.Spreadsheet.Model
{
    public class Cells
    {
        private readonly IXLWorksheet _ws;

        internal Cells(IXLWorksheet ws) { _ws = ws; }

        public CellSelection this[int rowIndex, int columnIndex] => new CellSelection(_ws.Cell(rowIndex + 1, columnIndex + 1));
    }

    public class CellSelection
    {
        private readonly IXLCell _cell;

        internal CellSelection(IXLCell cell) { _cell = cell; }

        public RangePropertyValue<ICellValue> GetValue() => new RangePropertyValue<ICellValue>(new CellValue(_cell));

        public RangePropertyValue<CellValueFormat> GetFormat() => new RangePropertyValue<CellValueFormat>(new CellValueFormat());

        public void SetValue(string value) => _cell.Value = value;

        public void SetValue(double value) => _cell.Value = value;

        public void SetValue(DateTime value) => _cell.Value = value;

        public void SetValue(bool value) => _cell.Value = value;

        public void SetIsWrapped(bool value) => _cell.Style.Alignment.WrapText = value;
    }

    public class RangePropertyValue<T>
    {
        internal RangePropertyValue(T value) { Value = value; }

        public T Value { get; }
    }

    public interface ICellValue { }

    internal class CellValue : ICellValue
    {
        internal readonly IXLCell Cell;

        internal CellValue(IXLCell cell) { Cell = cell; }
    }

    // The number format stays on the value's cell; ClosedXML applies it (current culture),
    // except built-in format 14, which Excel shows as the culture's short date and ClosedXML as m/d/yyyy.
    public class CellValueFormat
    {
        public CellValueFormatResult GetFormatResult(ICellValue cellValue)
        {
            IXLCell cell = ((CellValue)cellValue).Cell;
            if (cell.HasFormula && cell.CachedValue.IsBlank) cell.InvalidateFormula(); // saved without a result: compute it
            return new CellValueFormatResult(cell.Style.NumberFormat.NumberFormatId == 14 && cell.Value.IsDateTime
                ? cell.Value.GetDateTime().ToString("d") : cell.GetFormattedString());
        }
    }

    public class Columns
    {
        private readonly IXLWorksheet _ws;

        internal Columns(IXLWorksheet ws) { _ws = ws; }

        public ColumnSelection this[int index] => new ColumnSelection(_ws.Column(index + 1));
    }

    public class ColumnSelection
    {
        private readonly IXLColumn _column;

        internal ColumnSelection(IXLColumn column) { _column = column; }

        // Telerik widths are pixels, Excel's are characters of the default font (7 px each, plus 5 px padding).
        public void SetWidth(ColumnWidth width) => _column.Width = Math.Max(0, (width.Value - 5) / 7);
    }

    public class ColumnWidth
    {
        public ColumnWidth(double value, bool isCustom) { Value = value; }

        public double Value { get; }
    }
}
