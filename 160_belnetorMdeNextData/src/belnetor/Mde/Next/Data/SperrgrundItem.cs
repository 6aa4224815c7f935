/*
 * Pairs an integer Sperrgrund code with its Bezeichnung text.
 */
namespace belnetor.Mde.Next.Data
{
    public class SperrgrundItem
    {
        public int Sperrgrund { get; set; }

        public string Bezeichnung { get; set; }
    }
}
