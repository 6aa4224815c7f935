/*
 * Carries values only, as auto-properties with public get and set. Several properties carry a
 * SqlColumnNameProperty attribute whose string is the property name in different casing, for
 * example "ID" on Id and "AuspraegungID" on AuspraegungId.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Chargenkosten.Entities
{
    public class ChargenKostenDataItem
    {
        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }
        public Int16 Mandant { get; set; }
        public string Artikelnummer { get; set; }
        [SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        /// <summary>
        /// The amounts are decimal?, so null stays distinct from zero. Lifted arithmetic such as a
        /// + b gives null when either side is null, so sums need HasValue checks or ?? 0.
        /// </summary>
        public decimal? KostenArbeitsplatz { get; set; }
        public decimal? KostenArbeitsplatzLohn { get; set; }
        public decimal? KostenMaterial { get; set; }
        public decimal? KostenKosten { get; set; }
        public decimal? KostenFremdfertigung { get; set; }
        public decimal? KostenStillstand { get; set; }
        public decimal? KostenStillstandLohn { get; set; }
        public decimal? KostenVerschnitt { get; set; }
        public decimal? KostenWerkzeug { get; set; }
        public decimal? Fertigungsmenge { get; set; }
        public decimal? AnzahlStundenArbeitsplatz { get; set; }
        public decimal? AnzahlStundenStillstand { get; set; }
        public string VerursacherTyp { get; set; }
        [SqlColumnNameProperty("VerursacherBelID")]
        public int? VerursacherBelId { get; set; }
        [SqlColumnNameProperty("VerursacherBelPosID")]
        public int? VerursacherBelPosId { get; set; }
        [SqlColumnNameProperty("VerursacherID")]
        public int? VerursacherId { get; set; }
        public Int16? RueckmeldungsTyp { get; set; }
        [SqlColumnNameProperty("RueckmeldungID")]
        public int? RueckmeldungId { get; set; }
        public string VerursacherBelegnummer { get; set; }
        public string VerursacherText { get; set; }
        public string Kostenart { get; set; }
        public string Bezeichnung { get; set; }
        public decimal? GesamtBetrag { get; set; }
        /// <summary>
        /// Faktor is float? while the amounts are decimal?, and C# has no implicit conversion
        /// between float and decimal, so combining them needs an explicit cast.
        /// </summary>
        public float? Faktor { get; set; }
        public decimal? Betrag { get; set; }
        public bool IstBetragManuell { get; set; }
        public bool IstManuell { get; set; }
        public Int16 Zuordnungsart { get; set; }
        public string ReferenzTyp { get; set; }
        public int? ReferenzBelId { get; set; }
        [SqlColumnNameProperty("ReferenzBelPosID")]
        public int? ReferenzBelPosId { get; set; }
        [SqlColumnNameProperty("ReferenzID")]
        public int? ReferenzId { get; set; }
        public string ReferenzBelegnummer { get; set; }
        public string ReferenzText { get; set; }
        public DateTime? Datum { get; set; }
        public DateTime? Aenderungsdatum { get; set; }
        /// <summary>
        /// This is a plain stored flag: changing other properties does not set it, because every
        /// setter is an auto-property.
        /// </summary>
        public bool IstGeaendert { get; set; }
        /// <summary>
        /// byte[] is a reference type, so assigning this property to another instance shares the
        /// same array.
        /// </summary>
        public byte[] Timestamp { get; set; }
    }
}
