/*
 * Plain data holder for a document id, a process id and a recipient string.
 */
namespace belnetor.Sage100.Integration.Telrirel
{
    public class BelegItem
    {
        public int BelID { get; set; }

        public int VorID { get; set; }

        public string A0Empfaenger { get; set; }
    }
}
