/*
 * Carries values only: every member is an auto-property with public get and set, so the class
 * computes nothing from the quantity, factor and amount fields it holds.
 */
using System;

namespace belnetor.Chargenkosten.Entities
{
    public class BelegeZusatzkostenChargenItem
    {
        public Int16 Erfassungsart { get; set; }
        public Int16 Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Charge { get; set; }
        public int BelID { get; set; }
        /// <summary>
        /// PosMengeBasis, MengeCharge and FaktorChargenmenge are stored independently, so setting
        /// one leaves the others unchanged.
        /// </summary>
        public decimal PosMengeBasis { get; set; }
        public decimal MengeCharge { get; set; }
        public decimal FaktorChargenmenge { get; set; }
        public string Kostenart { get; set; }
        public string KostenartBezeichnung { get; set; }
        public decimal KostenBetragEwPos { get; set; }
        public decimal KostenBetragEwCharge { get; set; }
    }
}
