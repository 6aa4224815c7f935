/*
 * Row shape shared by the statistic query and the work-table insert. Query results fill the public
 * properties through matching column aliases, and the INSERT column list is built from this same
 * class.
 */
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.Entities
{
    public class KundenhierarchieStatistikItem
    {
        private Mandant _mandant;
        private int _connID;

        /// <summary>
        /// These two are not selected by the query. Insert sets them just before writing the row to
        /// the Mandant ID and connection ID that the work-table delete uses.
        /// </summary>
        public short Mandant { get; set; }
        public int ConnId { get; set; }
        public string Artikel { get; set; }
        public string Artikelnummer { get; set; }
        public string Matchcode { get; set; }
        public string ArtikelgruppeTempSelectKey { get; set; }
        public string Artikelgruppe { get; set; }
        public string Kunde { get; set; }
        public string Inlet { get; set; }
        public string Kontor { get; set; }
        public string Zentrale { get; set; }
        public string IntZentrale { get; set; }
        /// <summary>
        /// The three Menge2 properties are selected only when the unit property holds 0, 2, 3 or
        /// -1.
        /// </summary>
        public decimal Menge2Umrechnung { get; set; }
        public string Menge2Einheit { get; set; }
        public int Menge2NKS { get; set; }
        public decimal MengeUmrechnung { get; set; }
        public string MengeEinheit { get; set; }
        public int MengeNKS { get; set; }
        public decimal Menge { get; set; }
        public decimal VergleichsMenge { get; set; }
        public decimal Umsatz { get; set; }
        public decimal VergleichsUmsatz { get; set; }

        public KundenhierarchieStatistikItem() { }

        public KundenhierarchieStatistikItem(Mandant mandant)
        {
            _mandant = mandant;
            _connID = mandant.MultiUserServiceMain.ConnectionId;
        }
    }
}
