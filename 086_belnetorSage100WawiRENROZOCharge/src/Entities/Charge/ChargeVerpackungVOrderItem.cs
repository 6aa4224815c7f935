using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Data item for one packaging-scale order, keyed by Id and Mandant. The weight values are
    /// nullable, so a missing scale reading stays null instead of becoming zero.
    /// </summary>
    public class ChargeVerpackungVOrderItem
    {
        /// <summary>
        /// Readonly and created in the constructor, so Bag is never null and always refers to the
        /// same instance for the life of the item.
        /// </summary>
        private readonly ParameterBag _bag;

        public ChargeVerpackungVOrderItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Extra values that have no typed property can travel with the item through this bag.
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
        /// MachineNo
        /// </summary>
        public int? MachineNo { get; set; }

        /// <summary>
        /// ChargeNo
        /// </summary>
        public string ChargeNo { get; set; }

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
        /// Gr.
        /// </summary>
        public decimal? Gross { get; set; }

        /// <summary>
        /// T Verp
        /// </summary>
        public decimal? Tare { get; set; }

        /// <summary>
        /// Nettogewicht
        /// </summary>
        public decimal? Net { get; set; }

        /// <summary>
        /// Dev
        /// </summary>
        public decimal? Dev { get; set; }

        /// <summary>
        /// Decimals
        /// </summary>
        public int? Decimals { get; set; }

        /// <summary>
        /// ME
        /// </summary>
        public string Unit { get; set; }

        /// <summary>
        /// Zonen
        /// </summary>
        public string Zone { get; set; }

        /// <summary>
        /// Zeitpunkt
        /// </summary>
        public string Zeitpunkt { get; set; }

        /// <summary>
        /// AlibiNr.
        /// </summary>
        public int? AlibiNr { get; set; }
    }
}
