/*
 * Maps one row of lead days for a client, postal code and shipping type.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Vorlauftage
{
    public class Vorlauftag
    {
        public short Mandant { get; set; }
        public string Plz { get; set; }
        public string Versand { get; set; }
        public short? Vorlauftage { get; set; }
    }
}
