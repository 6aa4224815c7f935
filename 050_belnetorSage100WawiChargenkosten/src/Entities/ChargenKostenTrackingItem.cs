/*
 * Holds one batch cost tracking record whose properties map to SQL columns, most of them through
 * SqlColumnNameProperty attributes that name USER_ columns. The two filling constructors check a
 * ChargenKostenItem source and, when asked, replace it with the stored item from
 * ChargenKostenData.Get for the given Mandant. They then copy its values into the new object
 * through Utils.CopyValuesFromOther, skipping Timestamp and IsDirty. The parameterless constructor
 * leaves every property at its default.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class ChargenKostenTrackingItem
    {
        public int TrackingId { get; set; }
        public Int16 Mandant { get; set; }
        public string Artikel { get; set; }
        [Shared.Data.SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }

        public string Benutzer { get; set; }
        public DateTime? Datum { get; set; }

        [Shared.Data.SqlColumnNameProperty("USER_KostenArbeitsplatz")]
        public decimal? KostenArbeitsplatz { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenArbeitsplatzLohn")]
        public decimal? KostenArbeitsplatzLohn { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenMaterial")]
        public decimal? KostenMaterial { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenKosten")]
        public decimal? KostenKosten { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenFremdfertigung")]
        public decimal? KostenFremdfertigung { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenStillStand")]
        public decimal? KostenStillStand { get; set; }
        /// <summary>
        /// The column name is spelled StillStand while the property uses Stillstand; the attribute
        /// carries the column's own spelling, so the two need not match.
        /// </summary>
        [Shared.Data.SqlColumnNameProperty("USER_KostenStillStandLohn")]
        public decimal? KostenStillstandLohn { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenWerkzeug")]
        public decimal? KostenWerkzeug { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenVerschnitt")]
        public decimal? KostenVerschnitt { get; set; }

        /// <summary>
        /// Each Gesamt property has its own column next to the matching single cost column above,
        /// and every one of them is nullable, so null stays distinct from a stored zero.
        /// </summary>
        [Shared.Data.SqlColumnNameProperty("USER_KostenArbeitsplatzGesamt")]
        public decimal? KostenArbeitsplatzGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenArbeitsplatzLohnGesamt")]
        public decimal? KostenArbeitsplatzLohnGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenMaterialGesamt")]
        public decimal? KostenMaterialGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenKostenGesamt")]
        public decimal? KostenKostenGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenFremdfertigungGesamt")]
        public decimal? KostenFremdfertigungGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenStillStandGesamt")]
        public decimal? KostenStillStandGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenStillStandLohnGesamt")]
        public decimal? KostenStillstandLohnGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenWerkzeugGesamt")]
        public decimal? KostenWerkzeugGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_KostenVerschnittGesamt")]
        public decimal? KostenVerschnittGesamt { get; set; }

        [Shared.Data.SqlColumnNameProperty("USER_KostenGesamt")]
        public decimal? KostenGesamt { get; set; }

        [Shared.Data.SqlColumnNameProperty("USER_ArbeitsplatzAnzahlStunden")]
        public decimal? ArbeitsplatzAnzahlStunden { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_ArbeitsplatzAnzahlStundenGesamt")]
        public decimal? ArbeitsplatzAnzahlStundenGesamt { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_StillstandAnzahlStunden")]
        public decimal? StillstandAnzahlStunden { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_StillstandAnzahlStundenGesamt")]
        public decimal? StillstandAnzahlStundenGesamt { get; set; }

        // Falls Kosten parallel händisch geändert werden können, wird hier das Flag gehalten
        [Shared.Data.SqlColumnNameProperty("USER_IstKostenManuell")]
        public bool IstKostenManuell { get; set; }
        // Falls Kosten untersätzig gefertigt wurden die Menge zurückgeschrieben
        [Shared.Data.SqlColumnNameProperty("USER_Fertigungsmenge")]
        public decimal? Fertigungsmenge { get; set; }

        [Shared.Data.SqlColumnNameProperty("USER_PreisLager")]
        public decimal? PreisLager { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_PreisVK")]
        public decimal? PreisVk { get; set; }
        [Shared.Data.SqlColumnNameProperty("USER_PreisDifferenz")]
        public decimal? PreisDifferenz { get; set; }

        /// <summary>
        /// Leaves every property at its default: zero for the ints, null for the strings and
        /// nullable values, false for IstKostenManuell.
        /// </summary>
        public ChargenKostenTrackingItem(){ }

        public ChargenKostenTrackingItem(ChargenKostenItem chargenkostenItem)
            : this()
        {
            if (chargenkostenItem == null) throw new ArgumentNullException("chargenkostenItem");
            // A blank or whitespace Artikel or Charge also raises ArgumentNullException, named
            // after the property rather than a parameter.
            if (String.IsNullOrWhiteSpace(chargenkostenItem.Artikel)) throw new ArgumentNullException("Artikel");
            if (String.IsNullOrWhiteSpace(chargenkostenItem.Charge)) throw new ArgumentNullException("Charge");
            // No database read happens here; the given item is copied exactly as passed.
            CopyValuesFromKosten(chargenkostenItem);
        }

        /// <summary>
        /// With readData true the stored record for the same Artikel, AuspraegungId and Charge
        /// replaces the passed item. If the load returns null, the passed item is used instead, so
        /// the object is filled either way.
        /// </summary>
        public ChargenKostenTrackingItem(Mandant man, ChargenKostenItem chargenkostenItem, bool readData)
            : this()
        {
            if (man == null) throw new ArgumentNullException("man");
            if (chargenkostenItem == null) throw new ArgumentNullException("chargenkostenItem");
            if (String.IsNullOrWhiteSpace(chargenkostenItem.Artikel)) throw new ArgumentNullException("Artikel");
            // Validation runs only on the passed item, before any load, so a loaded item is copied
            // without these checks.
            if (String.IsNullOrWhiteSpace(chargenkostenItem.Charge)) throw new ArgumentNullException("Charge");
            ChargenKostenItem item = chargenkostenItem;
            if (readData)
            {
                // The lookup key comes from the passed item. For example, Artikel "A1",
                // AuspraegungId 0 and Charge "C7" fetch the stored row with those values for this
                // Mandant.
                var tmp = LoadChargenkostenItem(man, chargenkostenItem.Artikel, chargenkostenItem.AuspraegungId, chargenkostenItem.Charge);
                if (tmp != null)
                    item = tmp;
            }
            CopyValuesFromKosten(item);
        }

        private ChargenKostenItem LoadChargenkostenItem(Mandant man, string artikel, int auspraegungId, string charge)
        {
            return ChargenKostenData.Get(man, artikel, auspraegungId, charge);
        }

        private void CopyValuesFromKosten(ChargenKostenItem item)
        {
            // The skipped property names are given as one comma-separated string, not as a list.
            var ignorierteProperties = @"Timestamp,IsDirty";
            // TraceLog.Logger is handed to the copy helper, so any logging during the copy goes
            // there.
            Utils.CopyValuesFromOther(item, this, ignorierteProperties, TraceLog.Logger);
        }
    }
}
