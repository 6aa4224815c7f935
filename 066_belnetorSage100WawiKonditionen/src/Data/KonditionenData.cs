/*
 * Loads and saves the condition headers in abaKonditionen together with their item rows. Loading a
 * header also loads its item rows through KonditionenArtikelData and fills the two display labels
 * from ELBELORGruppen. Saving gives a new header an id first, then upserts the header, and then
 * upserts each item row under that id.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using static belnetor.Extensions.Data.DapperIntegration;
using belnetor.Sage100.Wawi.Konditionen.Entities;

namespace belnetor.Sage100.Wawi.Konditionen.Data
{
    public static class KonditionenData
    {
        /// <summary>
        /// The upsert matches on Mandant and KonditionID only, so saving an existing id overwrites
        /// that header.
        /// </summary>
        private static readonly string UpsertStatement = SqlBuilder.GetSqlUpsertString(new KonditionItem(), "abaKonditionen", "Mandant = @Mandant and KonditionID = @KonditionID");

        private const string _clause = "Mandant = @Mandant and KonditionID = @KonditionID";


        /// <summary>
        /// Looks up a label in ELBELORGruppen by type and group code. gruppeTyp decides whether the
        /// group table or the list table is meant.
        /// </summary>
        public static string GetBezeichnung(Mandant man, string kondition, int gruppeTyp)
        {
            const string sqlSelect = @"select Bezeichnung from ELBELORGruppen where Mandant = @mandant and Typ = @typ and Gruppe = @gruppe";
            return man.MainDevice.ExecuteScalar<string>(sqlSelect, new { mandant = man.Id, typ = gruppeTyp, gruppe = kondition });
        }

        public static bool GetBelartIstKonditionenSortieren(Mandant man, string kennzeichen)
        {
            const string sqlSelect = @"select USER_IstKonditionenSortieren from KHKVKBelegarten where Kennzeichen = @Kennzeichen";
            // The flag column is read as a short and converted to bool. This query has no Mandant
            // filter.
            return Renlarex.Core.Tools.ConversionHelper.ToBoolean(man.MainDevice.ExecuteScalar<short>(sqlSelect, new { Kennzeichen = kennzeichen }));
        }

        public static KonditionItem Get(Mandant man, int konditionId)
        {
            const string sqlSelect = @"select * from abaKonditionen where Mandant = @manId and KonditionID = @konditionID";
            var kond = man.MainDevice.QueryFirstOrDefault<KonditionItem>(sqlSelect, new { manId = man.Id, konditionID = konditionId });
            // If no header has this id, no item rows or labels are loaded.
            if (kond == null) return null;

            var belPosKondArtikel = KonditionenArtikelData.GetArtikelList(man, konditionId).ToArray();
            kond.BezeichnungGruppe = GetBezeichnung(man, kond.KonditionGruppe, Constants.KonditionGruppeTyp);
            kond.BezeichnungListe = GetBezeichnung(man, kond.KonditionListeID, Constants.KonditionListeTyp);
            kond.KonditionArtikelList = belPosKondArtikel.Where(a => a.KonditionID == kond.KonditionID).ToList();
            return kond;
        }

        public static void Save(Mandant man, KonditionItem item)
        {
            // A KonditionID of 0 marks a new condition, which gets the next number from GetTan for
            // abaKonditionen. This must come before the upsert and before the loop below, which
            // copies the id onto every item row.
            if (item.KonditionID == 0) item.KonditionID = man.MainDevice.RealConnection().GetTan(man.Id, "abaKonditionen");
            man.MainDevice.Execute(UpsertStatement, item);
            // Each item row is written with its own upsert call. The list must not be null.
            item.KonditionArtikelList.ForEach(a => { a.KonditionID = item.KonditionID; KonditionenArtikelData.Save(man, a); });
        }

        internal static List<KonditionItem> Get(Mandant man, string konditionListeId, DateTime date)
        {
            // ISNULL makes a missing bound always pass. A null GueltigVon becomes @date - 1 and a
            // null GueltigBis becomes @date + 1, so only the dates that are set restrict. BETWEEN
            // is inclusive, so a condition whose GueltigBis equals the date still matches.
            const string sqlSelect = @"select * from abaKonditionen where Mandant = @manId and KonditionListeID = @konditionListeId and @date between ISNULL(GueltigVon, @date - 1) and ISNULL(GueltigBis, @date + 1)";
            var res = man.MainDevice.Query<KonditionItem>(sqlSelect, new { manId = man.Id, konditionListeId = konditionListeId, date = date }).ToList();
            // Returning early means the item query never runs with an empty id list.
            if (!res.Any()) return res;
            // One query fetches the item rows of all found conditions. The loop then splits them
            // by KonditionID, and each condition costs two more label queries.
            var bpka = KonditionenArtikelData.GetArtikelList(man, res.Select(k => k.KonditionID).ToArray()).ToArray();
            foreach (KonditionItem kond in res)
            {
                kond.BezeichnungGruppe = GetBezeichnung(man, kond.KonditionGruppe, Constants.KonditionGruppeTyp);
                kond.BezeichnungListe = GetBezeichnung(man, kond.KonditionListeID, Constants.KonditionListeTyp);
                kond.KonditionArtikelList = bpka.Where(a => a.KonditionID == kond.KonditionID).ToList();
            }
            return res;
        }
    }
}
