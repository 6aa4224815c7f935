/*
 * Builds the disposition article set for one Mandant. It loads the template rows, classifies each
 * article, sets planning buffers and derived replenishment times, and filters by the
 * production-tracking flags. It then replaces the stored abaDisArtikel rows with the result.
 * Everything runs on the caller's connection and transaction between a start and an end timing log
 * entry, so the delete and the bulk insert commit or roll back together.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition
{
    internal static class DisArtikelDataHelper
    {
        private const string ArtTypBeidesNicht = "beides nicht";
        private const string ArtTypBestell = "Bestellartikel";
        private const string ArtTypProduct = "Fertigungsartikel";
        private const string ArtTypBoth = "beides";

        public static IEnumerable<DisArtikel> PrepareArtikel(IDbConnection conn, IDbTransaction trans, short manId, MandantConfig manConfig, int prodTrackConfig)
        {
            var started = AusfuerungsZeitenData.LogStart(conn, trans, manId, "DisModel.Artikel");

            var items = DisArtikelData.GetTemplate(conn, trans, manId);

            foreach (var item in items)
            {
                // A value of -1 marks a set flag. The four checks are exclusive and cover every
                // pair; for example, production -1 with order 0 gives Fertigungsartikel.
                if (item.IstFertigungsartikel != -1 && item.IstBestellartikel != -1)
                    item.ArtikelTyp = ArtTypBeidesNicht;

                if (item.IstFertigungsartikel != -1 && item.IstBestellartikel == -1)
                    item.ArtikelTyp = ArtTypBestell;

                if (item.IstFertigungsartikel == -1 && item.IstBestellartikel != -1)
                    item.ArtikelTyp = ArtTypProduct;

                if (item.IstFertigungsartikel == -1 && item.IstBestellartikel == -1)
                    item.ArtikelTyp = ArtTypBoth;

                // For any other setting, the template's buffer values stay as loaded.
                if (manConfig.TerminierungNachWBZ == TerminierungNachWBZ.KeineBeruecksichtigung)
                {
                    item.PpsTerminierungPufferzeitVor = 0;
                    item.PpsTerminierungPufferzeitNach = 0;
                }

                if (manConfig.TerminierungNachWBZ == TerminierungNachWBZ.BenutzerDefWbz)
                {
                    item.PpsTerminierungPufferzeitVor = manConfig.TerminierungVorPufferzeit;
                    item.PpsTerminierungPufferzeitNach = manConfig.TerminierungNachPufferzeit;
                }

                // A null correction counts as 0, so 10 + 2 + 1 + 5 days gives 18.
                item.WiederbeschaffungszeitKomplett =
                    (short) (item.Wiederbeschaffungszeit + item.WiederbeschaffungszeitKorrektur.GetValueOrDefault() +
                             item.Qualitaetssicherungszeit + item.Planungszyklus);

                // Production articles use both buffers plus the PPS lead time, for example 1 + 7 +
                // 2 = 10, and quality time 1 then gives 11. Other articles use lead time plus
                // correction.
                item.WiederbeschaffungszeitIntern = item.IstFertigungsartikel == -1
                    ? (short) (item.PpsTerminierungPufferzeitVor + item.PpsWiederbeschaffungszeit +
                               item.PpsTerminierungPufferzeitNach)
                    : (short) (item.Wiederbeschaffungszeit + item.WiederbeschaffungszeitKorrektur.GetValueOrDefault());
                item.WiederbeschaffungszeitIntern += (short) item.Qualitaetssicherungszeit;
            }

            // An unset flag removes that kind of article, so with prodTrackConfig 0 only articles
            // that are neither production nor order articles remain. Where is lazy over the
            // buffered list, so the returned sequence filters again on each enumeration.
            if ((prodTrackConfig & (int) ProdTrackingFlags.WithoutLoseSetzenFert) == 0)
                items = items.Where(a => a.IstFertigungsartikel != -1);
            if ((prodTrackConfig & (int) ProdTrackingFlags.WithoutLoseSetzenBest) == 0)
                items = items.Where(a => a.IstBestellartikel != -1);

            // Deleting first makes the bulk insert a full replacement of this Mandant's rows.
            conn.Execute("delete from abaDisArtikel where Mandant = @mandant", new {mandant = manId}, trans, commandTimeout: 0);
            if (conn == null) throw new System.NotSupportedException("Only SqlConnection Supported");
            DisArtikelData.BulkInsert(conn, trans, items);

            AusfuerungsZeitenData.LogEnde(conn, trans, manId, "DisModel.Artikel", started);
            return items;
        }
    }
}
