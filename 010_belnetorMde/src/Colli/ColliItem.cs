/*
 * A colli record shared by three subclasses, each of which adds the keys of its own table: a
 * document position for Abf, a production feedback for Pps and a stock booking for Lager. The To
 * methods copy the ten base fields into a new subclass instance. The added key fields keep their
 * default of 0 until they are set, before an insert through the matching ColliData class.
 */
namespace belnetor.Mde.Colli
{
    public class ColliItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public int ColliID { get; set; }
        public string Charge { get; set; }
        public string Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }
        public string GRAI { get; set; }
        public decimal? Menge { get; set; }

        /// <summary>
        /// The copy is made field by field. A property added to ColliItem must be added to all
        /// three conversions as well, or it is silently lost.
        /// </summary>
        public ColliItemAbf ToColliItemAbf()
        {
            return new ColliItemAbf
            {
                ID = ID,
                Mandant = Mandant,
                ColliID = ColliID,
                Charge = Charge,
                Seriennummer = Seriennummer,
                Versandeinheit = Versandeinheit,
                Belegjahr = Belegjahr,
                StID = StID,
                GRAI = GRAI,
                Menge = Menge,
            };
        }

        public ColliItemLager ToColliItemLager()
        {
            return new ColliItemLager
            {
                ID = ID,
                Mandant = Mandant,
                ColliID = ColliID,
                Charge = Charge,
                Seriennummer = Seriennummer,
                Versandeinheit = Versandeinheit,
                Belegjahr = Belegjahr,
                StID = StID,
                GRAI = GRAI,
                Menge = Menge
            };
        }

        public ColliItemPps ToColliItemPps()
        {
            return new ColliItemPps
            {
                ID = ID,
                Mandant = Mandant,
                ColliID = ColliID,
                Charge = Charge,
                Seriennummer = Seriennummer,
                Versandeinheit = Versandeinheit,
                Belegjahr = Belegjahr,
                StID = StID,
                GRAI = GRAI,
                Menge = Menge
            };
        }
    }

    /// <summary>
    /// BelID, BelPosID and BelPosStID correspond to the columns that ColliDataAbf.Get filters on.
    /// </summary>
    public class ColliItemAbf : ColliItem
    {
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public int BelPosStID { get; set; }
    }

    /// <summary>
    /// RueckmeldungID corresponds to the column that ColliDataPps.Get filters on.
    /// </summary>
    public class ColliItemPps : ColliItem
    {
        public int BelID { get; set; }
        public int RueckmeldungID { get; set; }
    }

    /// <summary>
    /// BuchungsID corresponds to the column that ColliDataLager.Get filters on.
    /// </summary>
    public class ColliItemLager : ColliItem
    {
        public int BuchungsID { get; set; }
    }
}
