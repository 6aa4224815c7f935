/*
 * Holds one condition row for the sales print table, filled from the current print engine state
 * and from a condition.
 */
using System;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.Wawi.Konditionen.Entities;

namespace belnetor.Sage100.Wawi.Konditionen.Print.Entities
{
    public class KonditionenPrintItem
    {
        /// <summary>
        /// Blank instance, which the data layer uses to build its insert statement.
        /// </summary>
        public KonditionenPrintItem() { }

        public KonditionenPrintItem(PrintEngine printEngine, KonditionAbfItem kondition, decimal betrag)
        {
            ConnID = printEngine.ConnectionID;
            ID = printEngine.CurrentTableItemIndex;
            InfodruckId = printEngine.InfodruckID;
            InfodruckDatum = printEngine.InfodruckDatum;
            // Called once for each constructed item, whether or not the item is later saved; the
            // result is narrowed to short.
            DruckIndex = (short) printEngine.NextDruckIndex();
            Ebene = kondition.Ebene;
            BezeichnungGruppe = kondition.BezeichnungGruppe;
            KonditionenBetrag = betrag;
            // A missing rate or scale quantity is stored as 0.
            KonditionSatz = kondition.KonditionSatz ?? 0;
            StaffelMenge = kondition.StaffelMenge ?? 0;
        }

        public int ConnID { get; set; }
        public int ID { get; set; }
        public int InfodruckId { get; set; }
        public DateTime InfodruckDatum { get; set; }
        public short DruckIndex { get; set; }
        public short Ebene { get; set; }
        public string BezeichnungGruppe { get; set; }
        public decimal KonditionSatz { get; set; }
        public decimal KonditionenBetrag { get; set; }
        public decimal StaffelMenge { get; set; }
    }
}
