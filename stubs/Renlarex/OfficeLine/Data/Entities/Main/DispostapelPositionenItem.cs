// Stand-in for the Renlarex host: a disposition stack line, a row of ELBELORDispoStapelPositionen (Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenItem).
using System;
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DispostapelPositionenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public string Stapelkennung { get; set; }
        public string Artikelnummer { get; set; }
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int? AuspraegungID { get; set; }
        public int AuspraegungIDValue => AuspraegungID ?? 0;
        public string Lieferant { get; set; }
        public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Referenzbezeichnung1 { get; set; }
        public string Referenzbezeichnung2 { get; set; }
        public string Dimensionstext { get; set; }
        public string Langtext { get; set; }
        public string Sprache { get; set; }
        public string SpracheValue => Sprache ?? string.Empty;
        public DateTime? Bestelltermin { get; set; }
        public int? Bestellwoche { get; set; }
        public DateTime? Liefertermin { get; set; }
        public DateTime LieferterminValue => Liefertermin ?? default(DateTime);
        public string Projektnummer { get; set; }
        public int? Lieferwoche { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }
        public decimal? Menge { get; set; }
        public decimal? MengeBasis { get; set; }
        public string MengeBasisEinheit { get; set; }
        public short? MengeBasisNKS { get; set; }
        public string MengeEKEinheit { get; set; }
        public decimal? MengeEKUmrechnung { get; set; }
        public short? MengeEKNKS { get; set; }
        public decimal? MengeEKMindest { get; set; }
        public decimal? MengeEKGebinde { get; set; }
        public decimal? Einzelpreis { get; set; }
        public short? EinzelpreisNks { get; set; }
        public int? Preiseinheit { get; set; }
        public decimal? Rabatt { get; set; }
        public decimal? Gesamtpreis { get; set; }
        public decimal? GesamtpreisIntern { get; set; }
        public string WKz { get; set; }
        public short? Besteuerung { get; set; }
        public string EULand { get; set; }
        public string EUUStID { get; set; }
        public short? Steuerklasse { get; set; }
        public short? Erloescode { get; set; }
        public short? ErloescodeLieferant { get; set; }
        public string Kostenstelle { get; set; }
        public string Kostentraeger { get; set; }
            // members the availability check (101) reads and writes
        public decimal? MengeBedarf { get; set; }
        public decimal? MengeBasisBedarf { get; set; }
        public short? Ursprungsart { get; set; }
        public short? Steuercode { get; set; }
        public string MengeEKBerechnung { get; set; }
        public string MengeEKDimensionen { get; set; }
        public int? RahmenvertragsID { get; set; }
        public int? RavPosId { get; set; }
        public string StapelkennungValue => Stapelkennung ?? string.Empty;
        public DateTime BestellterminValue => Bestelltermin ?? default(DateTime);
        public int BestellwocheValue => Bestellwoche ?? 0;
        public short WiederbeschaffungszeitValue => Wiederbeschaffungszeit ?? 0;
        public string WKzValue => WKz ?? string.Empty;
        public decimal MengeValue => Menge ?? 0m;
        public string LieferantValue => Lieferant ?? string.Empty;
}
}
