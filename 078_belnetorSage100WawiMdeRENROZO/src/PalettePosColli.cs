/*
 * Reads, caches and writes colli rows that link palette positions to document positions and
 * Stückliste entries. PalettePosColli mirrors one row of the EK or VK colli table, and
 * PalettePosColliData queries and upserts those rows. ColliesManager keeps one list per document
 * position and per Stückliste entry in its GARRITIX properties, loaded from the database on first
 * access. AddCollies appends numbered rows built from an MDE palette entry to these cached lists.
 * Execute then gathers the lists of the whole document and upserts them, so AddCollies has to run
 * before Execute.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
    public class PalettePosColli
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public int BelPosStID { get; set; }
        public Int64 Versandeinheit { get; set; }
        public Int16 Belegjahr { get; set; }
        public int StID { get; set; }
        public int ColliID { get; set; }
        public decimal? Menge { get; set; }
        public Guid GUID { get; set; }
        public string GRAI { get; set; }
    }

    public static class PalettePosColliData
    {
        /// <summary>
        /// Key columns for the upsert; both statements are built once from the properties of
        /// PalettePosColli and differ only in their table.
        /// </summary>
        private static readonly string _clause = "Mandant = @Mandant and BelId = @BelID and BelPosID = @BelPosID and BelPosStID = @BelPosStID and ColliID=@ColliID";
        private static readonly string _insertStatementEK =
            SqlBuilder.GetSqlUpsertString(new PalettePosColli(), "abaEKPalettenPosCollis", clause: _clause);
        private static readonly string _insertStatementVK =
            SqlBuilder.GetSqlUpsertString(new PalettePosColli(), "abaVKPalettenPosCollis", clause: _clause);

        public static List<PalettePosColli> GetCollies(Mandant man, Erfassungsart erfassungsart, int belId, int? belPosId, int? belPosStId)
        {
            var tableName = erfassungsart == Erfassungsart.Bestellen ? "abaEKPalettenPosCollis" : "abaVKPalettenPosCollis";
            var sql = "select * from " + tableName + " with (readuncommitted) where Mandant = @manId and BelId = @belId";
            // Without belPosId, every row of the document is returned.
            if (belPosId != null) sql+= " and BelPosID = @belPosId";
            // The sub-position filter applies only to Lieferung; for other capture types
            // belPosStId is ignored and rows of all sub-positions are returned.
            if (belPosStId != null && erfassungsart == Erfassungsart.Lieferung) sql += " and BelPosStID = @belPosStId";

            var colliList = new List<PalettePosColli>();
            colliList.AddRange(man.MainDevice.Query<PalettePosColli>(sql, new { manId = man.Id, belId = belId, belPosId = belPosId, belPosStId = belPosStId }).ToList());
            return colliList;
        }

        public static void Upsert(Mandant man, Erfassungsart erfassungsart, IEnumerable<PalettePosColli> collies)
        {
            // Only Bestellen writes to the EK table; every other capture type writes to the VK
            // table. This matches GetCollies, which picks EK only for Bestellen.
            var sql = erfassungsart == Erfassungsart.Bestellen ? _insertStatementEK : _insertStatementVK;
            foreach (var colli in collies)
            {
                // Each colli is sent as its own statement, with its properties bound as
                // parameters.
                man.MainDevice.Execute(sql, colli);
            }
        }

        /// <summary>
        /// Only Mandant, the palette's Versandeinheit and Belegjahr, quantity, GRAI and GUID are
        /// filled; the document ids and ColliID are set later by AddCollies.
        /// </summary>
        public static List<PalettePosColli> ToPalettePosCollies(this MdeBelegPositionReferenzPal mdePal)
        {
            var colliList = new List<PalettePosColli>();
            foreach (var refPalColli in mdePal.Collies)
            {
                colliList.Add(new PalettePosColli
                {
                    Mandant = refPalColli.Mandant,
                    Versandeinheit = mdePal.Versandeinheit,
                    Belegjahr = mdePal.Belegjahr,
                    Menge = refPalColli.Menge,
                    GRAI = refPalColli.GRAI,
                    GUID = refPalColli.RowGuid,
                });
            }
            return colliList;
        }
    }

    public static class ColliesManager
    {
        private const string ColliGarritixProperty = "belnetorColli";

        /// <summary>
        /// The list is loaded once and cached in the position's GARRITIX properties. Later calls return
        /// the same list object, so the colli lists added by AddCollies are what Execute writes.
        /// </summary>
        private static List<PalettePosColli> GetCollies(Mandant man, BelegPosition belPos)
        {
            if (!belPos.GARRITIXProperties.ExistParameter(ColliGarritixProperty))
                belPos.GARRITIXProperties.ObjectValues[ColliGarritixProperty] = PalettePosColliData.GetCollies(man, belPos.Erfassungsart, belPos.Parent.HandleNew, belPos.HandleNew, null);
            return belPos.GARRITIXProperties.ObjectValues[ColliGarritixProperty] as List<PalettePosColli>;
        }
        private static List<PalettePosColli> GetCollies(Mandant man, BelegStueckliste belStck)
        {
            // Stückliste lists are cached separately under the same property name on the
            // Stückliste entry and are loaded with its own handle as BelPosStID.
            if (!belStck.GARRITIXProperties.ExistParameter(ColliGarritixProperty))
                belStck.GARRITIXProperties.ObjectValues[ColliGarritixProperty] = PalettePosColliData.GetCollies(man, belStck.Parent.Erfassungsart, belStck.Parent.Parent.HandleNew, belStck.Parent.HandleNew, belStck.HandleNew);
            return belStck.GARRITIXProperties.ObjectValues[ColliGarritixProperty] as List<PalettePosColli>;
        }

        public static void AddCollies(Mandant man, MdeBelegPositionReferenz mdeRef, MdeBelegPositionReferenzPal mdePal, BelegPosition belPos)
        {
            // A reference that already has collis adds nothing and leaves the colli count
            // untouched.
            if (mdeRef.Collis.Any()) return;
            var colliList = GetCollies(man, belPos);
            var palColliList = mdePal.ToPalettePosCollies();
            // Numbering continues after the cached rows: with 3 rows, two new collis get ColliID 4
            // and 5.
            var i = colliList.Count;
            palColliList.ForEach(c =>
            {
                i++;
                // Saved handles take precedence, and HandleNew is used while Handle is still 0;
                // position-level collis carry BelPosStID 0.
                c.BelID = belPos.Parent.Handle == 0 ? belPos.Parent.HandleNew : belPos.Parent.Handle;
                c.BelPosID = belPos.Handle == 0 ? belPos.HandleNew : belPos.Handle;
                c.BelPosStID = 0;
                c.ColliID = i;
            });
            colliList.AddRange(palColliList);

            // Table Pal remove the start position from the colliAnzahl. Do the oposite here
            if (mdeRef.Parent.UserDefinedFields.Contains("USER_ColliAnzahl"))
            {
                // The count is raised only when the MDE position's own value is 0 or missing and
                // new collis exist: a document value of 2 plus 3 collis becomes 5.
                if ((mdeRef.Parent.UserDefinedFields["USER_ColliAnzahl"].GetValue<decimal>()??0) == 0 && palColliList.Count > 0)
                    belPos.UserProperties["USER_ColliAnzahl"].Value = (belPos.UserProperties["USER_ColliAnzahl"].Value).ToDecimal() + palColliList.Count;
            }
        }

        /// <summary>
        /// Unlike the position overload, this one does not check for existing reference collis or
        /// update a colli count, and BelPosStID comes from the Stückliste entry.
        /// </summary>
        public static void AddCollies(Mandant man, MdeBelegPositionReferenzPal mdePal, BelegStueckliste belPosStck)
        {
            var colliList = GetCollies(man, belPosStck);
            var palColliList = mdePal.ToPalettePosCollies();
            var i = colliList.Count;
            palColliList.ForEach(c =>
            {
                i++;
                c.BelID = belPosStck.Parent.Parent.Handle == 0 ? belPosStck.Parent.Parent.HandleNew : belPosStck.Parent.Parent.Handle;
                c.BelPosID = belPosStck.Parent.Handle == 0 ? belPosStck.Parent.HandleNew : belPosStck.Parent.Handle;
                c.BelPosStID = belPosStck.Handle == 0 ? belPosStck.HandleNew : belPosStck.Handle;
                c.ColliID = i;
            });
            colliList.AddRange(palColliList);
        }

        private static List<PalettePosColli> GetColliesRecursive(Mandant man, BelegStueckliste stck)
        {
            // Copies the cached list before adding nested lists depth first, so the caches
            // themselves are not extended.
            var colliList = new List<PalettePosColli>(GetCollies(man, stck));
            foreach (var strckStck in stck.Stuecklisten) colliList.AddRange(GetColliesRecursive(man, strckStck));
            return colliList;
        }

        public static void Execute(Mandant man, Beleg beleg)
        {
            var colliList = new List<PalettePosColli>();
            // Only article and free-text positions are collected, each with its whole Stückliste
            // tree, and everything is upserted in one pass into the table chosen by the document's
            // capture type.
            foreach(var pos in beleg.Positionen.Where(p=>p.Positionstyp==Positionstyp.Artikel || p.Positionstyp == Positionstyp.Freitext))
            {
                colliList.AddRange(GetCollies(man, pos));
                foreach(var stck in pos.Stueckliste) colliList.AddRange(GetColliesRecursive(man, stck));
            }
            PalettePosColliData.Upsert(man, beleg.Erfassungsart, colliList);
        }
    }
}
