using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Print
{
    /// <summary>
    /// GARRITIX context that hands the pallet print manager to print-prepare handlers.
    /// </summary>
    public class GARRITIXContextPalettenManagerPrintPrepare : GarritixContextEngine
    {
        public PalettenPrintManager PalettenPrintManager { get; private set; }

        public GARRITIXContextPalettenManagerPrintPrepare(PalettenPrintManager mgr)
        {
            this.PalettenPrintManager = mgr;
        }
    }
}
