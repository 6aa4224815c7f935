// Stand-in for the Renlarex host's error numbers (Renlarex.OfficeLine.Shared.OfficeLineError) that OfficeLineException
// carries; only the numbers the code names (074: a PPS feedback that cannot be booked).
namespace Renlarex.OfficeLine.Shared
{
    public static class OfficeLineError
    {
        public const int vPpsRueckmeldungUserDefinedFieldsNotComplete = 25020;
    }
}
