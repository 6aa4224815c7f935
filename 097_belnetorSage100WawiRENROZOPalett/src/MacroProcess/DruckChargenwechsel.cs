/*
 * Holds the data for a batch-change printout: connection id, shipping unit, document year and up
 * to two batch entries, each with its quantity and external batch number.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    class DruckChargenwechsel
    {
        public int ConnID { get; set; }
        public string Charge1 { get; set; }
        public decimal? Charge1Menge { get; set; }
        public string Charge1Extern { get; set; }
        public string Charge2 { get; set; }
        public decimal? Charge2Menge { get; set; }
        public string Charge2Extern { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }

        public DruckChargenwechsel()
        {
        }

        /// <summary>
        /// charge1 is dereferenced and must not be null. When charge2 is null, the second batch
        /// shows "&lt;keine&gt;" with quantity 0 and an empty external number.
        /// </summary>
        public DruckChargenwechsel(int connID, long versandeinheit, short belegjahr, ChargenEintrag charge1,
                                   ChargenEintrag charge2)
        {
            ConnID = connID;
            Versandeinheit = versandeinheit;
            Belegjahr = belegjahr;
            Charge1 = charge1.Charge;
            Charge1Menge = charge1.Menge;
            // The external batch number comes from the entry's USER_ChargeExtern bag value when
            // that value is present, otherwise it is an empty string.
            Charge1Extern = charge1.Bag.ExistParameter("USER_ChargeExtern") ? charge1.Bag.StringValues["USER_ChargeExtern"] : string.Empty;
            Charge2 = "<keine>";
            Charge2Menge = 0;
            Charge2Extern = string.Empty;
            if (charge2 != null)
            {
                Charge2 = charge2.Charge;
                Charge2Menge = charge2.Menge;
                Charge2Extern = charge2.Bag.ExistParameter("USER_ChargeExtern") ? charge2.Bag.StringValues["USER_ChargeExtern"] : string.Empty;
            }
        }
    }
}
