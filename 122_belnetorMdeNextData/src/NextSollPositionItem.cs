/*
 * Carries a suggested next target position: the article, storage place, short label, and the
 * machine, document and line identifiers.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;

using Newtonsoft.Json;


namespace belnetor.Mde.Next.Data
{
    public class NextSollPositionItem
    {
        public string Artikelnummer { get; set; }
        public int? LagerplatzID { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string MachineID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
    }
}
