/*
 * Reads and writes rows of abaMdeRueckMeldungen on the caller's connection and transaction.
 * GetStartetBatches loads an employee's unfinished rows that carry a batch id, groups them per
 * batch, and looks up the work step details for all batches in one call. SaveBatch replaces a
 * batch's stored rows with its in-memory list. InsertFaBelegeZeits inserts or updates a single row
 * and can start a follow-up pause row.
 */
using belnetor.Extensions.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class MdeRueckmeldungenData
    {

        public static IEnumerable<MdeRueckmeldungBatchItem> GetStartetBatches(IDbConnection conn, IDbTransaction trans, short manId, string mitarbeiterNummer)
        {
            // Unfinished means DatumZeitEnde is null. GroupBy keeps the order in which keys first
            // appear, so batches come out sorted by BatchId.
            var sql = "select * from abaMderueckmeldungen where Mandant = @manId and Mitarbeiternummer = @mitarbeiterNummer and not BatchId is null and DatumZeitEnde is null order by BatchId";
            var items = conn.Query<MdeRueckMeldungenItem>(sql, new { manId, mitarbeiterNummer }, trans);
            var batches = new List<MdeRueckmeldungBatchItem>();
            foreach (var grp in items.GroupBy(a => a.BatchId))
            {
                var batchItem = new MdeRueckmeldungBatchItem()
                {
                    BatchId = grp.Key,
                    Rueckmeldungen = grp.ToList()
                };
                batches.Add(batchItem);
            }

            // Batches with a blank Arbeitsgang are left out of the lookup, and duplicates are
            // collapsed so each number is requested once.
            var arbeitsgaenge = PpsArbeitsgaengeData.Get(conn, trans, manId, batches.Where(a => !string.IsNullOrWhiteSpace(a.Arbeitsgang)).Select(a => a.Arbeitsgang).Distinct().ToArray());
            foreach (var item in batches)
            {
                // ArbeitsgangItem stays null if no fetched work step matches, including for
                // batches with a blank Arbeitsgang.
                item.ArbeitsgangItem = arbeitsgaenge.FirstOrDefault(a => a.Arbeitsgangnummer == item.Arbeitsgang);
            }
            return batches;

        }

        public static void SaveBatch(IDbConnection conn, IDbTransaction trans, short manId, MdeRueckmeldungBatchItem batchItem)
        {
            // A batch without an id gets a new GUID string, so all of its rows share the key used
            // by the delete below.
            if(string.IsNullOrWhiteSpace(batchItem.BatchId))
            {
                batchItem.BatchId = Guid.NewGuid().ToString();
            }

            long lastId = 0;
            foreach (var item in batchItem.Rueckmeldungen)
            {
                item.BatchId = batchItem.BatchId;
                // A zero id marks a new row; ids come from the current time, and a row stamped
                // within the same clock tick as the previous one gets the next higher id.
                if(item.MdeRueckMeldungID == 0)
                {
                    var id = DateTime.Now.ToLongStamp();
                    if (id <= lastId)
                        id = lastId + 1;
                    lastId = id;
                    item.MdeRueckMeldungID = id;
                }
            }

            // The whole batch is deleted and then re-inserted. Rows dropped from the list vanish
            // from the table, and kept rows are written again under their existing ids.
            var sql = $"delete from abaMdeRueckMeldungen where Mandant = @manId and BatchId = @batchId";
            conn.Execute(sql, new { manId, batchId = batchItem.BatchId }, trans);
            foreach (var item in batchItem.Rueckmeldungen)
            {
                conn.Insert(item, trans);
            }

        }

        public static void InsertFaBelegeZeits(IDbConnection conn, IDbTransaction trans, short manId, MdeRueckMeldungenItem rm)
        {
            try
            {
                // Mandant is set to manId before either branch, so both insert and update use the
                // given client.
                rm.Mandant = manId;
            if (rm.MdeRueckMeldungID == 0)
            {
                // An id of zero means a new row; its id is taken from the current time.
                rm.MdeRueckMeldungID = DateTime.Now.ToLongStamp();
                conn.Insert(rm, trans);
            }
            else
            {
                conn.Update(rm, trans);
                // If the updated row is flagged as a multiple pause start, a new row is inserted
                // that copies its identifying fields. The new row starts and pauses at the updated
                // row's end time and has no end time set.
                if(rm.IsMultiplePauseStart)
                {
                    var pause = new MdeRueckMeldungenItem()
                    {
                        Mandant = rm.Mandant,
                        Typ = rm.Typ,
                        MdeBelegkennzeichen = rm.MdeBelegkennzeichen,
                        Mitarbeiternummer = rm.Mitarbeiternummer,
                        IstRuesten = rm.IstRuesten,
                        ReferenzBelID = rm.ReferenzBelID,
                        ReferenzBelPosID = rm.ReferenzBelPosID,
                        Arbeitsplatznummer = rm.Arbeitsplatznummer,
                        MachineID = rm.MachineID,
                        Stillstandnummer = rm.Stillstandnummer,
                        MdeErfasserStart = rm.MdeErfasserStart,
                        DatumZeitStart = rm.DatumZeitEnde,
                        PauseStart = rm.DatumZeitEnde,
                        MdeRueckMeldungID = DateTime.Now.ToLongStamp()
                    };
                    conn.Insert(pause, trans);
                }
            }
            }
            catch (Exception)
            {

                throw;
            }
        }
    }
}
