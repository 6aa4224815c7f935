/*
 * Holds one history position as a plain property bag with no logic beyond formatting. It carries
 * the document and article data of the position, the stored quantities, and the quantity typed in
 * per unit (MengeEingabe) and per packing unit (MengeVPEingabe), each with its own unit text. The
 * only computed members are the two read-only strings, which format each entered quantity with its
 * own count of decimal places.
 */
using System;

namespace belnetor.Artikelschnellerfassung.valreLio
{
    /// <summary>One history position of the form, with the quantities entered against it (unit and packing unit).</summary>
    public class HistoriePosContainerItem
    {
        public string KeyValue { get; set; }
        public string UuidValue { get; set; }
        public string VersionStamp { get; set; }
        public short Mandant { get; set; }
        public int ConnID { get; set; }
        public int ID { get; set; }
        public int BelID { get; set; }
        public string A0Empfaenger { get; set; }
        public string A0Matchcode { get; set; }
        public string Belegkennzeichen { get; set; }
        public string Belegart { get; set; }
        public int Belegjahr { get; set; }
        public DateTime Belegdatum { get; set; }
        public int Belegnummer { get; set; }
        public string Referenznummer { get; set; }
        public int BelPosID { get; set; }
        public string Artikelnummer { get; set; }
        public string ArtikelMatchcode { get; set; }
        public int AuspraegungID { get; set; }
        public string VarianteText { get; set; }
        public short Chargenpflicht { get; set; }
        public short Nachweispflicht { get; set; }
        public decimal Einzelpreis { get; set; }
        /// <summary>
        /// Two decimal places for the unit price until a caller sets another count.
        /// </summary>
        public short EinzelpreisNKS { get; set; } = 2;
        public int Erfassungsart { get; set; }
        public string Langtext { get; set; }
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public short Mengeart { get; set; }
        public short MengeNKS { get; set; } = 3;
        public string Mengeneinheit { get; set; }
        public string MengeBasiseinheit { get; set; }
        /// <summary>
        /// Both conversion factors start at 1 rather than 0, so a position whose factors are never
        /// assigned holds a neutral factor.
        /// </summary>
        public decimal UmrechnungsFaktorVK { get; set; } = 1m;
        public decimal UmrechnungsFaktorVPVK { get; set; } = 1m;
        public string WKZ { get; set; }
        public decimal MengeEingabe { get; set; }
        public string MengeEingabeME { get; set; }
        /// <summary>
        /// "N" plus MengeNKS builds a standard number format such as "N3". With MengeNKS 3, a value
        /// of 1234.5 gives "1,234.500" under an English culture; the separators follow the current
        /// culture. The string is recomputed on every read.
        /// </summary>
        public string MengeEingabeString => MengeEingabe.ToString("N" + MengeNKS);
        public decimal MengeVP { get; set; }
        public short MengeVPNKS { get; set; } = 3;
        public string MengeVPEinheit { get; set; }
        public decimal MengeVPEingabe { get; set; }
        public string MengeVPEingabeME { get; set; }
        /// <summary>
        /// Same formatting for the packing-unit entry, but with its own MengeVPNKS, which also
        /// defaults to 3.
        /// </summary>
        public string MengeVPEingabeString => MengeVPEingabe.ToString("N" + MengeVPNKS);
        public short MengenartNewPos { get; set; }
    }
}
