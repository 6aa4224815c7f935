// Stand-in for the Renlarex host's names of the company tables (Renlarex.OfficeLine.Engine.Data.MandantenTable): the
// table name as text; only the names the code passes (074: the MDE document types).
namespace Renlarex.OfficeLine.Engine.Data
{
    public static class MandantenTable
    {
        public const string abaMdeBelegarten = "abaMdeBelegarten";
    }
}
