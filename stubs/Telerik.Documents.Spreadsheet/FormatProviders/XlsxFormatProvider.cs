// Stands in for Telerik's IWorkbookFormatProvider and XlsxFormatProvider (RadSpreadProcessing): xlsx in and out through ClosedXML.
using System.IO;
using ClosedXML.Excel;
using Telerik.Windows.Documents.Spreadsheet.Model;

namespace Telerik.Windows.Documents.Spreadsheet.FormatProviders
{
    /// <summary>
    /// Only Import and Export here; Telerik's interface also has Name, SupportedExtensions,
    /// CanImport and CanExport.
    /// </summary>
    public interface IWorkbookFormatProvider
    {
        Workbook Import(Stream input);
        void Export(Workbook workbook, Stream output);
    }
}

namespace Telerik.Windows.Documents.Spreadsheet.FormatProviders.OpenXml.Xlsx
{
    public class XlsxFormatProvider : IWorkbookFormatProvider
    {
        public Workbook Import(Stream input) => new Workbook(new XLWorkbook(input));

        public void Export(Workbook workbook, Stream output) => workbook.Book.SaveAs(output);
    }
}
