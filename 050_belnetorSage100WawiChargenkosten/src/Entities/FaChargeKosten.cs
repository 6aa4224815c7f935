/*
 * Pairs one cost type and amount with a statistics account, two FaBelegFibu postings and a
 * Transaktion, all as public fields.
 */
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class FaChargeKosten
    {
        public ChargenkostenEnum.KostenType KostenType;
        public string StatistikSachKonto;
        public decimal Kosten;
        public FaBelegFibu BuchungProcessed;
        public FaBelegFibu BuchungNew;
        public Transaktion Transaction;
    }
}
