  /*
   * Describes one capture session entry for a batch cost on a document line. It holds the session,
   * user and dates, the capture kind and the document and line IDs. It also holds article and
   * cost-type text and a total in an EW currency. It is a plain data carrier: attributes give the
   * SQL column names where they differ from the property names. Bag is kept out of that mapping.
   */
  using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using Convert = System.Convert;
using System.Data.SqlTypes;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung
{
    public class BelegZuordnungChargeSitzungItem
    {
        public BelegZuordnungChargeSitzungItem()
        {
            Bag = new ParameterBag();

            // EwNks starts at 2 unless it is set later.
            EwNks = 2;
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag { get; set; }

        public Int16 Mandant { get; set; }
        public Int32 Sitzung { get; set; }

        public string Bezeichnung { get; set; }

        public string Benutzer { get; set; }

        public DateTime? Datum { get; set; }

        public DateTime? DatumGeaendert { get; set; }

        public Erfassungsart Erfassungsart { get; set; }

        /// <summary>
        /// The attribute maps this property to the column named exactly BelID, because the casing
        /// differs from the property name.
        /// </summary>
        [SqlColumnNameProperty("BelID")]
        public Int32 BelId { get; set; }

        [SqlColumnNameProperty("BelPosID")]
        public Int32 BelPosId { get; set; }

        public string BelegUid { get; set; }
        public string BelegPosUid { get; set; }

        public string Positionstext { get; set; }

        public string Artikelnummer { get; set; }

        public Int32 AuspraegungId { get; set; }

        public string Matchcode { get; set; }

        public string Bezeichnung1 { get; set; }

        public string Bezeichnung2 { get; set; }

        public string VariantenText { get; set; }

        public string Kostenart { get; set; }

        public string KostenartBezeichnung { get; set; }

        /// <summary>
        /// The column is named GesamtpreisEW; the property name uses different casing, so it is
        /// mapped by this attribute.
        /// </summary>
        [SqlColumnNameProperty("GesamtpreisEW")]
        public decimal? GesamtpreisEw { get; set; }

        public string EwWkz { get; set; }
        public Int16 EwNks { get; set; }
        public Byte[] Timestamp { get; set; }
    }
}
