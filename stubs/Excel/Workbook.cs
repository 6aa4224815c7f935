// Stand-in for Excel's Workbook over a ClosedXML workbook; a new one has one sheet, the active sheet.
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbook
    {
        private readonly XLWorkbook _book;

        internal Workbook(XLWorkbook book)
        {
            _book = book;
            if (_book.Worksheets.Count == 0) _book.Worksheets.Add("Tabelle1");
            ActiveSheet = new Worksheet(_book.Worksheet(1));
        }

        public object ActiveSheet { get; }

        public void SaveAs(object filename) => _book.SaveAs(filename.ToString());
    }
}
