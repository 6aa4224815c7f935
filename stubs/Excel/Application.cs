// Stand-in for Excel's Application (COM ProgId Excel.Application): holds the open workbooks. No window is shown:
// Visible is only kept.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    [ComVisible(true)]
    public class Application
    {
        public Workbooks Workbooks { get; } = new Workbooks();
        public bool Visible { get; set; }
    }
}
