using System;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Chargen - Sonderfreigaben, da können pro Charge Sonderfreigaben angefügt werden 
    /// </summary>
    public class ChargeSonderfreigabeItem
    {
        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant { get; set; }
        /// <summary>
        /// Artikelnummer
        /// </summary>
        public string Artikelnummer { get; set; }
        /// <summary>
        /// Artikel Chargen-Verwaltung
        /// </summary>
        public string Charge { get; set; }
        /// <summary>
        /// Kennzeichen für HACCP, es handelt sich eigentlich um die Sperrgründe, die HACCP Gründe heißen hier Sonderfreigabe
        /// </summary>
        public int Sonderfreigabe { get; set; }
        /// <summary>
        /// Textbezeichung des Haccp-Grunds
        /// </summary>
        public string Bezeichnung { get; set; }
        /// <summary>
        /// Set to the command's Benutzer, or to StatusBenutzer when Benutzer is empty.
        /// </summary>
        public string FreigabeBearbeiter { get; set; }
        /// <summary>
        /// Datum, wann der Grund HACCP angelegt wurde
        /// </summary>
        public DateTime? FreigabeDatum { get; set; }
        /// <summary>
        /// Kennz, ob der HACCP-Fall noch aktuell ist.
        /// </summary>
        public bool? Aktiv {get;set;}
        /// <summary>
        /// Stamped when the row is written and again when a reset sets it inactive.
        /// </summary>
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        /// <summary>
        /// Part of the row key, together with Mandant, Artikelnummer, Charge and Sonderfreigabe.
        /// </summary>
        public int AuspraegungID {get;set;}
    }
}
