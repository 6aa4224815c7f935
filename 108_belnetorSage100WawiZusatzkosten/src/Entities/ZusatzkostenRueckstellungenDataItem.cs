using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Speichert Werte, die sich auf eine Rückstellungseintrag beziehen. Ein 
    /// <see cref="ZusatzkostenRueckstellungenDataItem"/> besteht aus Rückstellungsbuchung
    /// (<see cref="TZusatzkostenRueckstellungenItem"/>) und Referenzbeleg
    /// (<see cref="ReferenceDataItem"/>)
    /// </summary>
    /// <history>12.06.2012 Store: Table name and column name changed</history>
    /// <history>03.07.2012 Store: Table name and column name changed</history>
    public class ZusatzkostenRueckstellungenDataItem
    {
        /// <summary>Mandant</summary>
        public short Mandant { get; set; }

        /// <summary>ID (Spaltenname: ID)</summary>
        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }

        /// <summary>ZusatzkostenConnectId (Spaltenname: ConnID)</summary>
        [SqlColumnNameProperty("ConnID")]
        public int ConnId { get; set; }

        /// <summary>ID der Rückstellungsbuchung (Spaltenname: RueckstellungsID)</summary>
        [SqlColumnNameProperty("RueckstellungsID")]
        public int RueckstellungsId { get; set; }

        /// <summary>ZusatzkostenErfassungID</summary>
        [SqlColumnNameProperty("ZusatzkostenErfassungID")]
        public int ZusatzkostenErfassungId { get; set; }

        /// <summary>
        /// TAN der Erfassungsbuchung, auf welche sich diese Zeile bezieht
        /// </summary>
        public int BuchungserfassungTan { get; set; }

        /// <summary>Kreditor der Rückstellung</summary>
        public string Kreditor { get; set; }

        /// <summary>Buchungsnr. der Debitoren-/Kreditoren-Buchung der Rückstellung</summary>
        [SqlColumnNameProperty("RueckstellungsOP")]
        public string RueckstellungsOp { get; set; }

        /// <summary>Rückstellungsbetrag</summary>
        public decimal SRueckstellungsbetrag { get; set; }

        /// <summary>Auflösungsbetrag</summary>
        public decimal SAufloesungsbetrag { get; set; }

        /// <summary>
        /// ist die Rückstellung voll ausgebucht (auch Teilsummen wie
        /// Skonto etc.)?
        /// </summary>
        public bool IstAusgebucht { get; set; }

        /// <summary>Änderungsdatum</summary>
        public DateTime Aenderungsdatum { get; set; }

        /// <summary>RueckstellungsbuchungTAN</summary>
        [SqlColumnNameProperty("zkRB_ID")]
        public int ZkRbId { get; set; }

        /// <summary>
        /// ID der Buchung der Rückstellung (Spaltenname Rueckstellungsbuchungen.RueckstellungsBuchungsID)
        /// </summary>
        [SqlColumnNameProperty("RueckstellungsBuchungsID")]
        public int RueckstellungsBuchungsId { get; set; }

        /// <summary>
        /// ID des korrespondierenden OP (Spaltenname Rueckstellungsbuchungen.RueckstellungsOPID)
        /// </summary>
        [SqlColumnNameProperty("RueckstellungsOpID")]
        public int RueckstellungsOpId { get; set; }

        /// <summary>Fibu-Konto (Debitor/Kreditor)</summary>
        public string Konto { get; set; }

        /// <summary>Fibu-Gegenkonto</summary>
        public string Gegenkonto { get; set; }

        /// <summary>TAN der Fibubuchung der Rückstellung</summary>
        public int FibuTan { get; set; }

        /// <summary>
        /// Referenzfeld der Buchung zum Wiederfinden einer Buchung
        /// (Spaltenname: Rueckstellungsbuchungen.ReferenzID)
        /// </summary>
        [SqlColumnNameProperty("ReferenzID")]
        public int ReferenzId { get; set; }

        /// <summary>ist das Buch Rückstellung?</summary>
        public bool IstRueckstellung { get; set; }

        /// <summary>ist das Buch Auflösung?</summary>
        public bool IstAufloesung { get; set; }

        /// <summary>
        /// ist die Buchung storniert? Fibu kennt dies nicht, da die
        /// Buchungen dort entfernt werden.
        /// </summary>
        public bool IstStorniert { get; set; }

        /// <summary>Ist der Eintrag eine Entlastung des OP?</summary>
        public bool IstOpAusbuchung { get; set; }

        /// <summary>
        /// Betrag, der auf dem Konto/Gegenkonto verbucht wird
        /// </summary>
        /// <remarks>aus BBuchungen.Betrag</remarks>
        public decimal Buchungsbetrag { get; set; }

        /// <summary>Buchungsdatum</summary>
        /// <remarks>aus Buchungen.Datum</remarks>
        public DateTime Buchungsdatum { get; set; }

        /// <summary>Buchungstext in der Fibu</summary>
        public string Buchungstext { get; set; }

        /// <summary>Buchungsmemo in der Fibu</summary>
        public string Buchungsmemo { get; set; }

        /// <summary>Belegtyp</summary>
        /// <returns>
        /// Belegtyp in FIBU Kreditoren (2), Debitoren (3), Sonstiges (6).
        /// </returns>
        public short Belegtyp { get; set; }

        /// <summary>ID des Wareneingang-Beleges</summary>
        [SqlColumnNameProperty("BelID")]
        public int BelId { get; set; }

        /// <summary>Fremdbelegnummer (BLognummer) des Wareneingang-Beleges</summary>
        public string Belegnummer { get; set; }

        /// <summary>Fremdbelegnummer (BLognummer) des Wareneingang-Beleges</summary>
        public string Belegmatchcode { get; set; }

        /// <summary>Adressenmatchcode des Kostenauslösers (Adresse vom Wareneingang-Beleges)</summary>
        public string BelegA0Empfaenger { get; set; }
    }
}
