// Keys of the company properties of the PPS extension that GesamtFmConfig reads (no folder of the first commit
// names their numbers; they take free numbers of the extension's key range 2502078xx).
namespace belnetor.Sage100.Integration.Pps
{
    public static class twpParameterType
    {
        public const int abaPpsGesamtFmBucht = 250207804;
        public const int abaPPSZugangBucht = 250207805;
    }
}
