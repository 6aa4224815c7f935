// Stand-in for Excel's Interior of a range: its fill colour, an OLE colour number (red + green * 256 + blue * 65536).
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Interior
    {
        private readonly IXLRange _range;
        internal Interior(IXLRange range) { _range = range; }

        public object Color
        {
            get => Font.ToOle(_range.Style.Fill.BackgroundColor);
            set => _range.Style.Fill.BackgroundColor = Font.FromOle(System.Convert.ToInt32(value));
        }
    }
}
