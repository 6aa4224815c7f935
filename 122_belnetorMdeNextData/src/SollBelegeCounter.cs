/*
 * Pairs a count with a marker string, which starts out empty rather than null.
 */
namespace belnetor.Mde.Next.Data
{
    public class SollBelegeCounter
    {
        public int Anzahl { set; get; }
        public string Kennzeichen { get; set; } = "";
    }
}
