// Stand-in for the Renlarex host: PpsFaBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of ELBELORPpsFaBelege
// (production order head), read by MainEntities.PpsFaBelege.GetItem(BelID, Mandant).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegeItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Variante { get; set; }
        // the same columns under the names with "Value" (ZusatztextValue read by EntityTable from the column without it)
        public string ArtikelnummerValue => Artikelnummer;
        public int AuspraegungIDValue => AuspraegungID;
        public string VarianteValue => Variante;
        public string ZusatztextValue { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        public bool IstBeendet { get; set; }
        // the order is scheduled onto capacities (101)
        public bool IstEingelastet { get; set; }
        // members the RENROZO batches (086) read: cost centre/unit, planned start, printed flag
        public string Kostenstelle { get; set; }
        public string Kostentraeger { get; set; }
        public System.DateTime? Sollstarttermin { get; set; }
        public bool IstGedruckt { get; set; }
        public string KostenstelleValue => Kostenstelle;
        public string KostentraegerValue => Kostentraeger;
        public System.DateTime SollstartterminValue => Sollstarttermin ?? System.DateTime.MinValue;
        // members the disposition history (053) reads: when the order was loaded into capacity planning, last change
        public System.DateTime? IstEinlastungTermin { get; set; }
        public System.DateTime? GeaendertAm { get; set; }
        public System.DateTime IstEinlastungTerminValue => IstEinlastungTermin ?? System.DateTime.MinValue;
        public System.DateTime GeaendertAmValue => GeaendertAm ?? System.DateTime.MinValue;
        // the order's storage place (016 takes it as the place of a feedback line)
        public int? PlatzID { get; set; }
        public int PlatzIDValue => PlatzID.GetValueOrDefault();
    }
}
