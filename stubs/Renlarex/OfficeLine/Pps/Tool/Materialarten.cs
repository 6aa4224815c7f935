// Stand-in for the Renlarex host: the material kinds of an order position (Materialteileart) (Renlarex.OfficeLine.Pps.Tool.Materialarten).
namespace Renlarex.OfficeLine.Pps.Tool
{
    public static class Materialarten
    {
        /// <summary>Internal exchange ("IT").</summary>
        public const string InternerTausch = "IT";
    }
}
