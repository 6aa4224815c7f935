/*
 * Data rows mapped by Dapper: document types for the quick entry's type lists and history
 * positions, whose property names also serve as the history table's columns and parameters.
 */
using System;

namespace belnetor.Artikelschnellerfassung.Entities
{
    /// <summary>A document type (Kennzeichen) the history is read from or taken into.</summary>
    public class BelegartItem
    {
        public string Kennzeichen { get; set; }
        public string Bezeichnung { get; set; }
    }

    /// <summary>One earlier document position in the history of a session (ConnID), with the quantity entered against it.</summary>
    public class HistoriePositionen
    {
        /// <summary>
        /// Number within the session, 1..n as assigned by HistorieData.GetHistorie.
        /// </summary>
        public int ID { get; set; }
        public short Mandant { get; set; }
        public int ConnID { get; set; }
        /// <summary>
        /// 4000 for sales rows, 4100 for purchase rows.
        /// </summary>
        public int Erfassungsart { get; set; }
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public string Belegkennzeichen { get; set; }
        public string Belegart { get; set; }
        public int Belegjahr { get; set; }
        public int Belegnummer { get; set; }
        public DateTime Belegdatum { get; set; }
        public string A0Empfaenger { get; set; }
        public string A0Matchcode { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string ArtikelMatchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        /// <summary>
        /// Quantity in the position unit; with MengeBasis it gives the conversion factor in
        /// HistorieContainerHelper.
        /// </summary>
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public string Mengeneinheit { get; set; }
        public string MengeBasiseinheit { get; set; }
        public decimal Einzelpreis { get; set; }
        /// <summary>
        /// Rows with a value above zero become document positions in BelegBuilder.FillBeleg.
        /// </summary>
        public decimal MengeEingabe { get; set; }
        /// <summary>
        /// Kept separately from MengeEingabe and saved by SavePositionMengeVP.
        /// </summary>
        public decimal MengeVPEingabe { get; set; }
    }
}
