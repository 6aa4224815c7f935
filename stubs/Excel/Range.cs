// Stand-in for Excel's Range over a ClosedXML range: the value (through the default indexer Item(row, column) of
// Cells), merging, borders, number format, alignment, comment, fill and font.
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Range
    {
        private readonly IXLWorksheet _sheet;
        internal IXLRange XLRange { get; }

        internal Range(IXLRange range, IXLWorksheet sheet) { XLRange = range; _sheet = sheet; }

        /// <summary>Item(row, column): the cell relative to the range; setting it writes the cell's value.</summary>
        public object this[int row, int column]
        {
            get
            {
                var first = XLRange.RangeAddress.FirstAddress;
                int r = first.RowNumber + row - 1, c = first.ColumnNumber + column - 1;
                return new Range(_sheet.Range(r, c, r, c), _sheet);
            }
            set
            {
                var first = XLRange.RangeAddress.FirstAddress;
                var cell = _sheet.Cell(first.RowNumber + row - 1, first.ColumnNumber + column - 1);
                cell.Value = value is Range ? ((Range)value).Value : value;
            }
        }

        public object Value
        {
            get => XLRange.FirstCell().Value;
            set => XLRange.FirstCell().Value = value;
        }

        public void Merge() => XLRange.Merge();

        public void BorderAround() => XLRange.Style.Border.OutsideBorder = XLBorderStyleValues.Thin;

        public object NumberFormat
        {
            get => XLRange.Style.NumberFormat.Format;
            set => XLRange.Style.NumberFormat.Format = value?.ToString();
        }

        /// <summary>The alignment as Excel numbers it (1 general, 2 left, 3 centre, 4 right).</summary>
        public object HorizontalAlignment
        {
            get => 1;
            set
            {
                switch (System.Convert.ToInt32(value))
                {
                    case 2: XLRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left; break;
                    case 3: XLRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center; break;
                    case 4: XLRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Right; break;
                    default: XLRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.General; break;
                }
            }
        }

        public void AddComment(object text) => XLRange.FirstCell().Comment.AddText(text?.ToString() ?? string.Empty);

        public Interior Interior => new Interior(XLRange);
        public Font Font => new Font(XLRange);

        public void AutoFit() => _sheet.Columns().AdjustToContents();
    }
}
