// Stands in for Telerik's CellValueFormatResult (RadSpreadProcessing): the text a format gives a cell value.
namespace Telerik.Windows.Documents.Spreadsheet.Formatting.FormatStrings
{
    public class CellValueFormatResult
    {
        internal CellValueFormatResult(string infosText) { InfosText = infosText; }

        public string InfosText { get; }
    }
}
