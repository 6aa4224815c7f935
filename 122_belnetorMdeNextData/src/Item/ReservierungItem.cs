using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Item
{
    /// <summary>
    /// Reservation of stock for a document position or a pallet.
    /// </summary>
    public class ReservierungItem
    {
        //
        // Zusammenfassung:
        //     Reservierungs-ID
        public int ReservierungsID { get; set; }
        //
        // Zusammenfassung:
        //     Mandant
        public short Mandant { get; set; }
        //
        // Zusammenfassung:
        //     Reservierungstype
        public short? Type { get; set; }
        //
        // Zusammenfassung:
        //     Positions-ID auf welcher die Reservierung erstellt wurde.
        public int? BelPosID { get; set; }
        //
        // Zusammenfassung:
        //     Stük-ID auf welcher die Reservierung erstellt wurde falls es sich um Wochenlieferbelege
        //     handelt.
        public int? BelPosStID { get; set; }
        //
        // Zusammenfassung:
        //     Platz-ID von/auf welchen die Reservierung sich auswirkt.
        public int? PlatzID { get; set; }
        //
        // Zusammenfassung:
        //     Positions-ID von welcher die Reservierung erstellt wurde (Quell-Positions-ID).
        public int? VorPosID { get; set; }
        //
        // Zusammenfassung:
        //     Artikelnummer
        public string Artikelnummer { get; set; }
        //
        // Zusammenfassung:
        //     Auspraegung-ID
        public int? AuspraegungID { get; set; }
        //
        // Zusammenfassung:
        //     Reservierte Menge in Lagereinheit
        public decimal? MengeLager { get; set; }
        //
        // Zusammenfassung:
        //     Reservierte Menge in Basiseinheit
        public decimal? MengeBasis { get; set; }
        //
        // Zusammenfassung:
        //     Reservierungswirkung: - 1 für einen Abgang - gleich 1 für einen Zugang
        public short? ReservierungWirkung { get; set; }
        //
        // Zusammenfassung:
        //     Belegkopf-ID LagBel
        public int? BelID { get; set; }
        //
        // Zusammenfassung:
        //     Status datum. Einmaliges internes Datum erstellt um den Zugang zu gewähren
        //     um WWS-weite Abfragen zu machen.
        public DateTime? StatusDatum { get; set; }
        //
        // Zusammenfassung:
        //     Benutzer
        public string StatusBenutzer { get; set; }
        //
        // Zusammenfassung:
        //     Ablaufdatum
        public DateTime? Ablaufdatum { get; set; }
        //
        // Zusammenfassung:
        //     Position Identnummer
        public string Charge { get; set; }
        //
        // Zusammenfassung:
        //     NICHT IMPLEMENTIERT. Position Serienummer (existiert aktuell nicht, wird bei Bedarf
        //     später implementiert.)
        [SqlIgnoreProperty]
        public string Seriennummer { get; set; }
        //
        // Zusammenfassung:
        //     Wenn true wird die Reservierung durch Waaren- oder Schlussschein freigegeben.
        public bool IstGeloescht { get; set; }
        //
        // Zusammenfassung:
        //     Versandeinheit.
        public long? Versandeinheit { get; set; }
        //
        // Zusammenfassung:
        //     Belegjahr.
        public short? Belegjahr { get; set; }
        //
        // Zusammenfassung:
        //     ST-ID Wird benutzt um WEs auf die Quelle der Reservierung zurückzulegen.
        public int? StID { get; set; }
        //
        // Zusammenfassung:
        //     MDE Beleg
        public long? MdeBelID { get; set; }
        //
        // Zusammenfassung:
        //     MDE Position
        public int? MdeBelPosID { get; set; }
        //
        // Zusammenfassung:
        //     Temporär. Ist Temporär wird die Reservierung in CreateCheckpoint null gesetzt,
        //     wenn ein Wareneinsatz durchgeführt wird.
        public bool IstTemporaer { get; set; }
        //
        // Zusammenfassung:
        //     ERstell-Datum
        public DateTime ErstelltDatum { get; set; }
        //
        // Zusammenfassung:
        //     ID vom Element der Richtung von der im Wareneinsatz reserviert wurde (WE-ID für
        //     Position, Stk-ID für Stückliste)
        public int? ErfassungsID { get; set; }
        //
        // Zusammenfassung:
        //     ID für die Subpositon von der im Wareneinsatz reserviert wurde
        public int? ErfassungsIdSub { get; set; }
        //
        // Zusammenfassung:
        //     Bestand unserer verfügbaren Menge (Bestand - andere Reservierungen)
        [SqlIgnoreProperty]
        public decimal BestandBasis { get; set; }

    }
}
