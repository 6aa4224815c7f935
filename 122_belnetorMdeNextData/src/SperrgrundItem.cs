/*
 * Pairs a block-reason number with its description.
 */
namespace belnetor.Mde.Next.Data
{
    public class SperrgrundItem
    {
        public int Sperrgrund { get; set; }
        public string Bezeichnung { get; set; }
    }
}
