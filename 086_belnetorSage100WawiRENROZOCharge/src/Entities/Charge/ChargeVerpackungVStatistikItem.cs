using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Data item for the statistics of one packaging-scale order. It shares Id, Mandant, OrderNo
    /// and ChargeNo with ChargeVerpackungVOrderItem, so both can be matched on those keys. Every
    /// tolerance, counter and weight is nullable, so a value that was not delivered stays null and
    /// is not read as zero.
    /// </summary>
    public class ChargeVerpackungVStatistikItem
    {
        /// <summary>
        /// Readonly and created in the constructor, so Bag is never null and always refers to the
        /// same instance.
        /// </summary>
        private readonly ParameterBag _bag;

        public ChargeVerpackungVStatistikItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Extra values that have no typed property can travel with the statistics item through
        /// this bag.
        /// </summary>
        public ParameterBag Bag
        {
            get { return _bag; }
        }

        /// <summary>
        /// Timestamp
        /// </summary>
        public byte[] Timestamp { get; set; }

        /// <summary>
        /// VOrderID
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant { get; set; }

        /// <summary>
        /// OrderNo
        /// </summary>
        public string OrderNo { get; set; }

        /// <summary>
        /// ChargeNo
        /// </summary>
        public string ChargeNo { get; set; }

        /// <summary>
        /// MachineNo
        /// </summary>
        public int? MachineNo { get; set; }

        /// <summary>
        /// Produktnr
        /// </summary>
        public string Product_No { get; set; }

        /// <summary>
        /// Produktname
        /// </summary>
        public string Product_Name { get; set; }

        /// <summary>
        /// Prod_Target
        /// </summary>
        public decimal? Product_Target { get; set; }

        /// <summary>
        /// T Verp
        /// </summary>
        public decimal? Tare { get; set; }

        /// <summary>
        /// Taremode
        /// </summary>
        public int? Taremode { get; set; }

        /// <summary>
        /// (-) Toleranz
        /// </summary>
        public decimal? TU1 { get; set; }

        /// <summary>
        /// (+) Toleranz
        /// </summary>
        public decimal? TU2 { get; set; }

        /// <summary>
        /// (-) abs. Grenze
        /// </summary>
        public decimal? TO1 { get; set; }

        /// <summary>
        /// (+) abs. Grenze
        /// </summary>
        public decimal? TO2 { get; set; }

        /// <summary>
        /// Decimals
        /// </summary>
        public int? Decimals { get; set; }

        /// <summary>
        /// ME
        /// </summary>
        public string Unit { get; set; }

        /// <summary>
        /// (-) Toleranz %
        /// </summary>
        public decimal? TU1P { get; set; }

        /// <summary>
        /// (+) Toleranz %
        /// </summary>
        public decimal? TU2P { get; set; }

        /// <summary>
        /// TU1Cnt
        /// </summary>
        public int? TU1Cnt { get; set; }

        /// <summary>
        /// TU2Cnt
        /// </summary>
        public int? TU2Cnt { get; set; }

        /// <summary>
        /// OKCnt
        /// </summary>
        public int? OKCnt { get; set; }

        /// <summary>
        /// TO1Cnt
        /// </summary>
        public int? TO1Cnt { get; set; }

        /// <summary>
        /// TO2Cnt
        /// </summary>
        public int? TO2Cnt { get; set; }

        /// <summary>
        /// TotCnt
        /// </summary>
        public int? TotCnt { get; set; }

        /// <summary>
        /// NVCnt
        /// </summary>
        public int? NVCnt { get; set; }

        /// <summary>
        /// TotWgt
        /// </summary>
        public decimal? TotWgt { get; set; }

        /// <summary>
        /// Average
        /// </summary>
        public decimal? Average { get; set; }

        /// <summary>
        /// Sigma
        /// </summary>
        public decimal? Sigma { get; set; }

        /// <summary>
        /// MaxWgt
        /// </summary>
        public decimal? MaxWgt { get; set; }

        /// <summary>
        /// MinWgt
        /// </summary>
        public decimal? MinWgt { get; set; }

        /// <summary>
        /// Result
        /// </summary>
        public string Result { get; set; }
    }
}
