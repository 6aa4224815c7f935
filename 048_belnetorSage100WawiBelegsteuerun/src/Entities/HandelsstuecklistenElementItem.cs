using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Belegsteuerung.Entities
{
    /// <summary>
    /// Holds one element of a bill of materials together with the document line it belongs to.
    /// Properties starting with "Pos" describe that line; the others describe the bill-of-materials
    /// entry or its component. The unit, quantity and price fields each have a matching "Nks" field
    /// that gives their decimal places. Unit conversions go through the factors from the base unit
    /// to the trade unit and to the packaging unit. Prices are split into the calculated unit
    /// price, the total price, and the internal total used for whole-number component quantities.
    /// </summary>
    public class HandelsstuecklistenElementItem
    {
        /// <summary>
        /// Belegkopf BelID
        /// </summary>
        public int BelID { get; set; }
        /// <summary>
        /// Positionszeilenhandle
        /// </summary>
        public int BelPosID { get; set; }
        /// <summary>
        /// Zeilenhandle der aufgeklappten Artikelstückliste
        /// </summary>
        public int BelPosStID { get; set; }
        /// <summary>
        /// Referenz-Handle
        /// </summary>
        public int Referenz { get; set; }
        /// <summary>
        /// Artikelnummer der Belegposition
        /// </summary>
        public string PosArtikelnummer { get; set; }
        /// <summary>
        /// Artikelausprägungs-ID der Belegposition-Artikel
        /// </summary>
        public int PosAuspraegungID { get; set; }
        /// <summary>
        /// Artikelbezeichnung 1 der Belegposition-Artikel
        /// </summary>
        public string PosBezeichnung1 { get; set; }
        /// <summary>
        /// Artikelbezeichnung 2 der Belegposition-Artikel
        /// </summary>
        public string PosBezeichnung2 { get; set; }
        /// <summary>
        /// Artikelausprägungstext der Belegposition-Artikel
        /// </summary>
        public string PosAuspraegungText { get; set; }
        /// <summary>
        /// Menge der Belegposition
        /// </summary>
        public decimal PosMenge { get; set; }
        /// <summary>
        /// Nachkommastellen für Menge der Belegposition
        /// </summary>
        public short PosMengeNks { get; set; }
        /// <summary>
        /// Mengeneinheit der Belegposition
        /// </summary>
        public string PosMengeneinheit { get; set; }
        /// <summary>
        /// Menge der Belegposition in Basiseinheit der Artikel-Warenwirtschaft-ME
        /// </summary>
        public decimal PosMengeBasis { get; set; }
        /// <summary>
        /// Nachkommastellen für Menge der Belegposition in Basiseinheit der Artikel-Warenwirtschaft-ME
        /// </summary>
        public short PosMengeBasisNks { get; set; }
        /// <summary>
        /// Basiseinheit Warenwirtschaft ME des Artikel aus der Belegposition
        /// </summary>
        public string PosMengeBasiseinheit { get; set; }
        /// <summary>
        /// Handelseinheit Warenwirtschaft ME des Artikel aus der Belegposition
        /// </summary>
        public string PosMengeHandeleinheit { get; set; }
        /// <summary>
        /// Nachkommastellen für Handelseinheit Warenwirtschaft ME des Artikel aus der Belegposition
        /// </summary>
        public short PosMengeHandelNks { get; set; }
        /// <summary>
        /// Umrechnungsfaktor Basis in Handelseinheit Warenwirtschaft ME des Artikel aus der Belegposition
        /// </summary>
        public decimal PosUmrechnungsfaktorHandelME { get; set; }
        /// <summary>
        /// Verpackungseinheit der Artikel-ME aus der Belegposition
        /// </summary>
        public string PosMengeVerpackungseinheit { get; set; }
        /// <summary>
        /// Nachkommastellen für Verpackungseinheit der Artikel-ME aus der Belegposition
        /// </summary>
        public short PosMengeVerpackungNks { get; set; }
        /// <summary>
        /// Umrechnungsfaktor Basis in Verpackung Warenwirtschaft ME des Artikel aus der Belegposition
        /// </summary>
        public decimal PosUmrechnungsfaktorVerpackungsME { get; set; }
        /// <summary>
        /// Mengenart der Belegposition
        /// </summary>
        public ArtikelMengenart PosMengenart { get; set; }
        /// <summary>
        /// Einzelpreis der Belegposition
        /// </summary>
        public decimal PosEinzelpreis { get; set; }
        /// <summary>
        /// Berechneter Einzelpreis der Belegposition
        /// </summary>
        public decimal PosEinzelpreisBerechnet { get; set; }
        /// <summary>
        /// Nachkommastellen für Einzelpreis der Belegposition
        /// </summary>
        public short PosEinzelpreisNks { get; set; }
        /// <summary>
        /// Kennzeichen, ob der Verkaufspreis manuell eingegeben wurde oder nicht
        /// </summary>
        public bool PosIstEinzelpreisManuell { get; set; }
        /// <summary>
        /// Stücklistenhandle
        /// </summary>
        public string Stueckliste { get; set; }
        /// <summary>
        /// Artikelausprägungshandle der Stückliste
        /// </summary>
        public int StuecklisteAuspraegungID { get; set; }
        /// <summary>
        /// Artikelnummer der Stückliste
        /// </summary>
        public string Artikelnummer { get; set; }
        /// <summary>
        /// Artikelausprägungs-ID
        /// </summary>
        public int AuspraegungID { get; set; }
        /// <summary>
        /// Artikelbezeichnung 1
        /// </summary>
        public string Bezeichnung1 { get; set; }
        /// <summary>
        /// Artikelbezeichnung 2
        /// </summary>
        public string Bezeichnung2 { get; set; }
        /// <summary>
        /// Artikelausprägungstext
        /// </summary>
        public string AuspraegungText { get; set; }
        /// <summary>
        /// Stücklistenart
        /// </summary>
        public Stuecklistentyp StuecklistenTyp { get; set; }
        /// <summary>
        /// Kalkulierter Preis der Stückliste
        /// </summary>
        public decimal Einzelpreis { get; set; }
        /// <summary>
        /// Gibt an, ob der Gesamtpreis manuell eingegeben wurde oder nicht.
        /// </summary>
        public bool IstEinzelpreisManuell { get; set; }
        /// <summary>
        /// Nachkommastellen des Gesamtpreises
        /// </summary>
        public short EinzelpreisNks { get; set; }
        /// <summary>
        /// Gesamtpreis der Stückliste.
        /// Dieser entspricht der Stücklistenmenge multipliziert mit dem Einzelpreis.
        /// </summary>
        public decimal Gesamtpreis { get; set; }
        /// <summary>
        /// Gesamtpreis bei internen Belegen mit ganzzahligen Stücklistenmengen.
        /// Dieser entspricht den eingekaufte Artikelpreisen.<br></br>
        /// Gilt auch für gemischte Stücklisten ganzzahliger Komponentenmengen
        /// </summary>
        public decimal GesamtpreisInternEW { get; set; }
        /// <summary>
        /// Mengenfaktor der Komponente
        /// </summary>
        public decimal MengeFaktor { get; set; }
        /// <summary>
        /// Menge in der Basiseinheit des Artikel-Warenwirtschaft-ME 
        /// </summary>
        public decimal MengeBasis { get; set; }
        /// <summary>
        /// Basiseinheit des Artikel-Warenwirtschaft-ME 
        /// </summary>
        public string MengeBasiseinheit { get; set; }
        /// <summary>
        /// Nachkommastellen der Menge in der Basiseinheit des Artikel-Warenwirtschaft-ME 
        /// </summary>
        public short MengeBasisNks { get; set; }
        /// <summary>
        /// Preiseinheit der Stücklistenkomponente
        /// </summary>
        public int Preiseinheit { get; set; }
        /// <summary>
        /// Sortierung der Stückliste (Positionsnummer)
        /// </summary>
        public int Sortierung { get; set; }
        /// <summary>
        /// Gibt an, ob das Element gelöscht wurde
        /// </summary>
        public bool Uebernehmen { get; set; }

    }
}
