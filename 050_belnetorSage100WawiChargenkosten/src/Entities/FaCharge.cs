/*
 * Groups one batch of a production order with its cost centre, cost unit and quantity.
 * ChargeKosten is created on first access and kept out of SQL mapping.
 */
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class FaCharge
    {
        private IList<FaChargeKosten> _chargeKosten;
        
        public short Mandant { get; set; }
        public int FaBelId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public  string Charge { get; set; }
        public string KostenStelle { get; set; }
        public string KostenTraeger { get; set; }
        public decimal Menge { get; set; }

        [SqlIgnoreProperty]
        public IList<FaChargeKosten> ChargeKosten
        {
            // The getter creates the list once and always returns that same instance, so callers
            // add items to it directly.
            get { return _chargeKosten ?? (_chargeKosten = new List<FaChargeKosten>());}
        }
    }
}
