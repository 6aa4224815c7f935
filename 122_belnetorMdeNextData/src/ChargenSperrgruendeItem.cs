/*
 * Holds one Sperrgrund row of dalnoViaSperrgruende for a Charge of an Artikelnummer, keyed also by
 * Mandant and AuspraegungID. It carries Bearbeiter and Datum pairs for Gesperrt and Freigabe, plus
 * Massnahme and Kommentar.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("dalnoViaSperrgruende")]
    public class ChargenSperrgruendeItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Artikelnummer { get; set; }
        [Key]
        public string Charge { get; set; }
        [Key]
        public int Sperrgrund { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>
        /// A plain non-nullable short; unlike the flags in several other classes it has no bool
        /// wrapper, so callers handle the number directly.
        /// </summary>
        public short IstGesperrt { get; set; }
        public string GesperrtBearbeiter { get; set; }
        public DateTime? GesperrtDatum { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public string Massnahme { get; set; }
        public string Kommentar { get; set; }
        [Key]
        public int AuspraegungID { get; set; }

        public ChargenSperrgruendeItem Clone() => (ChargenSperrgruendeItem)MemberwiseClone();
    }
}
