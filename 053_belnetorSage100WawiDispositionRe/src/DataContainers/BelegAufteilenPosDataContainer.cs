/*
 * Gives typed access to the named fields of a document position container: quantities and decimal
 * places in base and purchase units, two conversion factors, a delivery date, minimum order and
 * package quantities, and a ParameterBag. Each getter reads through GetValue with its type, and
 * each setter writes through the indexer. No property computes or adjusts another, so MengeBasis
 * and MengeEK, for example, must be kept in step by the caller.
 */
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers
{
    public class BelegAufteilenPosDataContainer: Renlarex.Core.Data.DataContainer
    {
        public BelegAufteilenPosDataContainer()
            : base()
        {
        }

        /// <summary>
        /// Builds the typed view over an existing container element, so its fields are read through
        /// the properties below.
        /// </summary>
        public BelegAufteilenPosDataContainer(Renlarex.Core.Data.IDataContainerElement dc)
            : base(dc)
        {
        }

        public int DezimalstellenBasis
        {
            get { return GetValue<int>("DezimalstellenBasis"); }
            set { this["DezimalstellenBasis"] = value; }
        }

        public int DezimalstellenEK
        {
            get { return GetValue<int>("DezimalstellenEK"); }
            set { this["DezimalstellenEK"] = value; }
        }

        /// <summary>
        /// Setting this quantity leaves MengeEK and the decimal place counts untouched; nothing
        /// here rounds the value.
        /// </summary>
        public decimal MengeBasis
        {
            get { return GetValue<decimal>("MengeBasis"); }
            set { this["MengeBasis"] = value; }
        }

        public decimal MengeEK
        {
            get { return GetValue<decimal>("MengeEK"); }
            set { this["MengeEK"] = value; }
        }

        /// <summary>
        /// Nothing here uses this factor to convert between MengeBasis and MengeEK; it is only
        /// stored.
        /// </summary>
        public decimal UmrechnungsfaktorEK
        {
            get { return GetValue<decimal>("UmrechnungsfaktorEK"); }
            set { this["UmrechnungsfaktorEK"] = value; }
        }

        public decimal UmrechnungsfaktorVPEK
        {
            get { return GetValue<decimal>("UmrechnungsfaktorVPEK"); }
            set { this["UmrechnungsfaktorVPEK"] = value; }
        }

        public DateTime Liefertermin
        {
            get { return GetValue<DateTime>("Liefertermin"); }
            set { this["Liefertermin"] = value; }
        }

        public decimal Mindestbestellmenge
        {
            get { return GetValue<decimal>("Mindestbestellmenge"); }
            set { this["Mindestbestellmenge"] = value; }
        }

        public decimal Gebindemenge
        {
            get { return GetValue<decimal>("Gebindemenge"); }
            set { this["Gebindemenge"] = value; }
        }

        /// <summary>
        /// Holds a ParameterBag object in a container field; the setter stores the reference it is
        /// given.
        /// </summary>
        public ParameterBag Bag
        {
            get { return GetValue<ParameterBag>("Bag"); }
            set { this["Bag"] = value; }
        }
    }
}
