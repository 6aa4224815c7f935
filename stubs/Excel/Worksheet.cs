// Stand-in for Excel's Worksheet: Cells(row, column) and Range(cell1, cell2) give ranges, Columns all used columns.
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Worksheet
    {
        private readonly IXLWorksheet _sheet;
        internal Worksheet(IXLWorksheet sheet) { _sheet = sheet; }

        /// <summary>Cells(row, column): VB reads a cell's range and writes its value through the default indexer.</summary>
        public Range Cells => new Range(_sheet.Range(1, 1, 1, 1), _sheet);

        public Range Range(object cell1, object cell2)
        {
            var first = ((Range)cell1).XLRange.RangeAddress.FirstAddress;
            var last = ((Range)cell2).XLRange.RangeAddress.LastAddress;
            return new Range(_sheet.Range(first, last), _sheet);
        }

        public Range Columns => new Range(_sheet.RangeUsed() ?? _sheet.Range(1, 1, 1, 1), _sheet);
    }
}
