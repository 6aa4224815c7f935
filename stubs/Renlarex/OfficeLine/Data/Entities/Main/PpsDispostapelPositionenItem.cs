// Stand-in for the Renlarex host: a production planning stack line, a row of ELBELORPpsDispoStapelPositionen
// (Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelPositionenItem).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsDispostapelPositionenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public string Stapelkennung { get; set; }
        public int? Dispowoche { get; set; }
        public DateTime? Dispotermin { get; set; }
        public DateTime? Starttermin { get; set; }
        public DateTime StartterminValue => Starttermin ?? default(DateTime);
        public int? Startwoche { get; set; }
        public DateTime? Endtermin { get; set; }
        public DateTime EndterminValue => Endtermin ?? default(DateTime);
        public int? Endwoche { get; set; }
        public short? Terminierung { get; set; }
        public string Artikelnummer { get; set; }
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int? AuspraegungID { get; set; }
        public int AuspraegungIDValue => AuspraegungID ?? 0;
        public string Matchcode { get; set; }
        public string Variante { get; set; }
        public decimal? Bedarfsmenge { get; set; }
        public decimal? Fertigungsmenge { get; set; }
    }
}
