// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.PrintEngine.WawiPrintService: the Wawi print service of the
// print dialog (only made by the callers here).
namespace Renlarex.OfficeLine.Wawi.PrintEngine
{
    public class WawiPrintService
    {
    }
}
