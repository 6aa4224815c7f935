// Stand-in for Excel's Workbooks: Add makes a new workbook with one sheet, Open reads an .xlsx file.
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public class Workbooks
    {
        private readonly List<Workbook> _books = new List<Workbook>();

        public Workbook Add(object template = null)
        {
            var wb = new Workbook(new ClosedXML.Excel.XLWorkbook());
            _books.Add(wb);
            return wb;
        }

        public Workbook Open(string filename)
        {
            var wb = new Workbook(new ClosedXML.Excel.XLWorkbook(filename));
            _books.Add(wb);
            return wb;
        }

        public int Count => _books.Count;
    }
}
