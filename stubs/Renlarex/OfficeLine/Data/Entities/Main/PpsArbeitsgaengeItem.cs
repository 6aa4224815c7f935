// Stand-in for the Renlarex host: PpsArbeitsgaengeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of
// ELBELORPpsArbeitsgaenge (operation), read by MainEntities.PpsArbeitsgaenge.GetItem(Arbeitsgangnummer, Mandant).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsArbeitsgaengeItem
    {
        public string Arbeitsgangnummer { get; set; }
        public short Mandant { get; set; }
        public string Arbeitsplatznummer { get; set; }
        public short DefaultRessourceTypValue { get; set; }
        public string DefaultRessourceNummerValue { get; set; }
    }
}
