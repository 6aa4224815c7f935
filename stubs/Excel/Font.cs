// Stand-in for Excel's Font of a range: bold and colour (an OLE colour number, 0 black).
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Font
    {
        private readonly IXLRange _range;
        internal Font(IXLRange range) { _range = range; }

        public object Bold
        {
            get => _range.Style.Font.Bold;
            set => _range.Style.Font.Bold = System.Convert.ToBoolean(value);
        }

        public object Color
        {
            get => ToOle(_range.Style.Font.FontColor);
            set => _range.Style.Font.FontColor = FromOle(System.Convert.ToInt32(value));
        }

        internal static XLColor FromOle(int ole) => XLColor.FromArgb(ole & 0xFF, (ole >> 8) & 0xFF, (ole >> 16) & 0xFF);

        internal static int ToOle(XLColor color)
        {
            // A theme or indexed colour reads as 0, black, in this stub, whereas Excel returns the
            // colour's real RGB number.
            if (color == null || color.ColorType != XLColorType.Color) return 0;
            var c = color.Color;
            return c.R + c.G * 256 + c.B * 65536;
        }
    }
}
