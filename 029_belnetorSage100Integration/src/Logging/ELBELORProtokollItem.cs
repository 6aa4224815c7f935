/*
 * Holds the connection and ProtokollTyp of an entry, its Beleg fields, Kto, Matchcode and Wkz, an
 * error number and text, a status flag, and numbered slots: Anzahl1 and Anzahl2, Betrag to
 * Betrag7, Text1 to Text8, and Datum1 to Datum3.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Logging
{
    /// <summary>
    /// One row of tELBELORProtokoll; property names have to match the column names for the generated
    /// insert and for Dapper.
    /// </summary>
    public class ELBELORProtokollItem
    {

        /// <summary>
        /// Excluded from the generated insert; ELBELORProtokollData.Insert fills it afterwards from
        /// SCOPE_IDENTITY.
        /// </summary>
        [SqlIgnoreProperty]
        public Int32 ID { get; set; }
        /// <summary>
        /// A ConnID of 0 is replaced on insert by the current multi-user connection id, and Delete
        /// selects rows by this value.
        /// </summary>
        public Int32 ConnID { get; set; }
        public Int32? ProtokollTyp { get; set; }
        public Int32? BelegID { get; set; }
        public string Belegnummer { get; set; }
        public DateTime? Belegdatum { get; set; }
        public Int16? Belegjahr { get; set; }
        public string Belegart { get; set; }
        public string Kto { get; set; }
        public string Matchcode { get; set; }
        public string Wkz { get; set; }
        public Int32? FehlerID { get; set; }
        public string FehlerText { get; set; }
        /// <summary>
        /// StatusKz is not nullable, so an item that never sets it is written as false.
        /// </summary>
        public bool StatusKz { get; set; }
        public Int32? Anzahl1 { get; set; }
        public Int32? Anzahl2 { get; set; }
        public Decimal? Betrag { get; set; }
        public Decimal? Betrag2 { get; set; }
        public Decimal? Betrag3 { get; set; }
        public Decimal? Betrag4 { get; set; }
        public Decimal? Betrag5 { get; set; }
        public Decimal? Betrag6 { get; set; }
        public string Text1 { get; set; }
        public string Text2 { get; set; }
        public string Text3 { get; set; }
        public string Text4 { get; set; }
        public string Text5 { get; set; }
        public string Text6 { get; set; }
        public string Text7 { get; set; }
        public string Text8 { get; set; }
        public DateTime? Datum1 { get; set; }
        public DateTime? Datum2 { get; set; }
        public DateTime? Datum3 { get; set; }
        public Decimal? Betrag7 { get; set; }
    }
}
