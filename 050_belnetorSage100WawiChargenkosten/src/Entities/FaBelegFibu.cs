/*
 * Holds one posting line built for a production order and its batch, with debit and credit
 * accounts, amounts, a FibuTan and a transfer date, plus error text. Errors is created on first
 * access and marked SqlIgnoreProperty, so it is kept out of SQL mapping. Clone copies the data
 * fields. UebergabeEqual compares only the amount and the two accounts.
 */
using System;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class FaBelegFibu
    {
        /// <summary>
        /// Stays null until Errors is first read.
        /// </summary>
        private ApplicationStateInfo _errors;

        public Int16 Mandant { get; set; }

        public int FaBelId { get; set; }
        public string Artikelnummer { get; set; }
        [Shared.Data.SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }

        public ChargenkostenEnum.KostenType KostenType { get; set; }

        public string KtoSoll { get; set; }
        public string KtoHaben { get; set; }

        public decimal Menge { get; set; }
        public decimal Kosten { get; set; }
        public decimal Betrag { get; set; }
        public int FibuTan { get; set; }
        public DateTime? UebergabeDatum { get; set; }

        public string Fehler { get; set; }

        [SqlIgnoreProperty]
        public ApplicationStateInfo Errors
        {
            get { return _errors ?? (_errors = new ApplicationStateInfo()); }
        }

        /// <summary>
        /// Fehler and the Errors collection are not copied, so a clone starts with empty Fehler and
        /// its own fresh error state.
        /// </summary>
        public FaBelegFibu Clone()
        {
            FaBelegFibu clone = new FaBelegFibu();
            clone.Mandant = this.Mandant;
            clone.FaBelId = this.FaBelId;
            clone.Artikelnummer = this.Artikelnummer;
            clone.AuspraegungId = this.AuspraegungId;
            clone.Charge = this.Charge;
            clone.KostenType = this.KostenType;
            clone.KtoSoll = this.KtoSoll;
            clone.KtoHaben = this.KtoHaben;
            clone.Kosten = this.Kosten;
            clone.Menge = this.Menge;
            clone.Betrag = this.Betrag;
            clone.FibuTan = this.FibuTan;
            clone.UebergabeDatum = this.UebergabeDatum;
            return clone;
        }

        /// <summary>
        /// Menge, Kosten, FibuTan, UebergabeDatum and the keys are ignored here. Decimal equality
        /// ignores scale, so Betrag 10.00 equals 10.0. The account strings compare by value, so
        /// null and "" count as different.
        /// </summary>
        [SqlIgnoreProperty]
        public bool UebergabeEqual(FaBelegFibu belegFibu)
        {
            if (belegFibu == null)
                return false;
            if (belegFibu.Betrag != this.Betrag)
                return false;
            if (belegFibu.KtoSoll != this.KtoSoll)
                return false;
            if (belegFibu.KtoHaben != this.KtoHaben)
                return false;
            return true;
        }
    }
}
