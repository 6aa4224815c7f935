// Own type the first commit names but does not hold: the fields of a captured document that the print rules
// (abaErwDrucksteuerung) are matched on, filled by ErwDruckHelper.GetBeleg and read by DruckAbfBelegData.GetAbfBelege.
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    public class DruckAbfBeleg
    {
        public int BelID { get; set; }
        public Erfassungsart Erfassungsart { get; set; }
        public string Belegkennzeichen { get; set; }
        public string BelegartVariante { get; set; }
        public string Formularvariante { get; set; }
        public string Bearbeiter { get; set; }
        public string Kto { get; set; }
        public string KtoMatchcode { get; set; }
        public string KtoGruppe { get; set; }
        public string KtoRechnungsempfaenger { get; set; }
        public string Rechnungskreis { get; set; }
        public string Versandart { get; set; }
        public short Belegjahr { get; set; }
        public int Belegnummer { get; set; }
        public int Periode { get; set; }
        public int Vorgang { get; set; }
        public string Referenznummer { get; set; }
        public int ReferenzBelId { get; set; }
        public string Sprache { get; set; }
    }
}
