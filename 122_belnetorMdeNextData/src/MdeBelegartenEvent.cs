/*
 * Holds the data for event-driven stored procedure calls. MdeBelegartenEventItem carries one
 * configuration row read by MdeBelegartenEventData.GetEvents. MdeBelegartenEventRequest carries
 * the context values that ProcessBelegartEvent hands to each procedure. The request is not mapped
 * field by field: its public properties are matched by exact, case-sensitive name against each
 * procedure's parameters, so a property reaches only those procedures that declare a parameter of
 * the same name.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{


    /// <summary>
    /// Maps one row of abaMdeBelegartenEvents. The GetEvents query selects only Mandant,
    /// Kennzeichen, Priority, Event and StoredProcedure, so EventId, Matchcode and Parameter keep
    /// their defaults when filled from it.
    /// </summary>
    public class MdeBelegartenEventItem
    {
        public int EventId { get; set; }
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public short Priority { get; set; }
        public string Matchcode { get; set; }
        public string Event { get; set; }
        public string Parameter { get; set; }
        public string StoredProcedure { get; set; }
    }
    public class MdeBelegartenEventRequest
    {
        public string Input { get; set; }
        public string Output { get; set; }
        /// <summary>
        /// EventName, Mandant and Kennzeichen choose which events run. Like every other property,
        /// they are also passed to any procedure that declares a parameter with the same name.
        /// </summary>
        public string EventName { get; set; }
        public short Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public int SessionID { get; set; }
        public string MachineID { get; set; }
        public long MdeBelID { get; set; }
        public short Geschaeftsjahr { get; set; }
        public string Standort { get; set; }
        public string Arbeitsplatz { get; set; }
        public int FaBelID { get; set; }
        public int FaBelPosID { get; set; }
        public string Arbeitsgangnummer { get; set; }
        public string Empfaenger { get; set; }
        /// <summary>
        /// An unset nullable property is passed to a matching procedure parameter as SQL NULL.
        /// </summary>
        public int? MdeBelPosID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public decimal? Menge { get; set; }
        public decimal? IstMenge { get; set; }
        public short? PosType { get; set; }
        public string SollMachineID { get; set; }
        public int? SollSessionID { get; set; }
        public long? SollMdeBelID { get; set; }
        public int? SollMdeBelPosID { get; set; }
        public string SollArtikelnummer { get; set; }
        public int? SollAuspraegungID { get; set; }
        public decimal? RestMenge { get; set; }
        public int? LagerPlatzID { get; set; }
        public int? HerkunftsLPKennung { get; set; }
        public string Charge { get; set; }
        public string ChargeExtern { get; set; }
        public string Seriennummer { get; set; }
        public decimal? ColliGewicht { get; set; }
        public string MdeErfasser { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Bezeichnung3 { get; set; }
        public string Bezeichnung4 { get; set; }
        public string Bezeichnung5 { get; set; }
        public string Bezeichnung6 { get; set; }
        public string Bezeichnung7 { get; set; }
        public string Sprache { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public string OnlineProduktionKopfArtikel { get; set; }
        public int? OnlineProduktionKopfAuspraegungId { get; set; }
        public decimal? OnlineProduktionKopfMenge { get; set; }
        public int? Vorgang { get; set; }
        public string Ladungstraeger { get; set; }
        public decimal? Bruttogewicht { get; set; }
        public decimal? Nettogewicht { get; set; }
        public decimal? Taragewicht { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public int? AnzahlLagen { get; set; }
        public int? AnzahlIEKartonProLage { get; set; }
        public UserDefinedFieldsCollection UserDefinedFields { get; set; }
        public string LabelCaption1 { get; set; }
        public string LabelCaption2 { get; set; }
        public string Label1 { get; set; }
        public string Label2 { get; set; }
        public int? Label1Id { get; set; }
        public int? Label2Id { get; set; }
        public string Bereich { get; set; }
    }
}
