/*
 * Reads and writes production feedback rows. GetStartetBatches groups an employee's open rows that
 * carry a BatchId into batch objects and attaches their work operations with one lookup. SaveBatch
 * replaces all stored rows of a batch with the batch's current rows and mints clock-based IDs for
 * new ones. InsertFaBelegeZeits inserts or updates a single row and, for a multiple pause start,
 * opens a follow-up row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeRueckmeldungenData
    {
        public static IEnumerable<MdeRueckmeldungBatchItem> GetStartetBatches(IDbConnection conn, IDbTransaction trans, short manId, string mitarbeiterNummer)
        {
            // A row is open when a BatchId is set and no end time is recorded yet. Sorting by
            // BatchId makes the groups come out in BatchId order.
            const string sql = "select * from abaMderueckmeldungen where Mandant = @manId and Mitarbeiternummer = @mitarbeiterNummer and not BatchId is null and DatumZeitEnde is null order by BatchId";
            var queryResult = conn.Query<MdeRueckMeldungenItem>(sql, new { manId, mitarbeiterNummer }, trans);
            var ret = new List<MdeRueckmeldungBatchItem>();

            foreach (var g in queryResult.GroupBy(a => a.BatchId))
            {
                var batchItem = new MdeRueckmeldungBatchItem { BatchId = g.Key ?? "", Rueckmeldungen = g.ToList() };
                ret.Add(batchItem);
            }

            // Work operations are fetched once for the distinct non-blank Arbeitsgang values of
            // all batches. Each batch then takes the exact match by Arbeitsgangnummer, or null.
            var arbeitsgaenge = PpsArbeitsgaengeData.Get(conn, trans, manId, ret.Where(a => !string.IsNullOrWhiteSpace(a.Arbeitsgang)).Select(a => a.Arbeitsgang).Distinct().ToArray());
            foreach (var item in ret)
            {
                item.ArbeitsgangItem = arbeitsgaenge.FirstOrDefault(a => a.Arbeitsgangnummer == item.Arbeitsgang);
            }

            return ret;
        }

        public static void SaveBatch(IDbConnection conn, IDbTransaction trans, short manId, MdeRueckmeldungBatchItem batchItem)
        {
            if (string.IsNullOrWhiteSpace(batchItem.BatchId))
            {
                // A batch without an ID gets a new GUID, which the loop below copies to every row.
                batchItem.BatchId = Guid.NewGuid().ToString();
            }

            var lastId = 0L;
            foreach (var rm in batchItem.Rueckmeldungen)
            {
                rm.BatchId = batchItem.BatchId;
                // New rows get an ID from the current time. A row stamped within the same tick as
                // the previous one gets the previous ID plus one.
                if (rm.MdeRueckMeldungID == 0)
                {
                    // Example: two new rows whose stamps both read 500 get IDs 500 and 501. Rows
                    // that already have a nonzero ID keep it and do not move lastId.
                    var newId = DateTime.Now.ToLongStamp();
                    if (newId <= lastId)
                    {
                        newId = lastId + 1;
                    }
                    rm.MdeRueckMeldungID = newId;
                    lastId = newId;
                }
            }

            // Deleting every stored row of this tenant's batch and then inserting the current list
            // makes the saved batch equal the list, so rows dropped from the list disappear. IDs
            // are assigned first, so each insert already has its key.
            var sql = "delete from abaMdeRueckMeldungen where Mandant = @manId and BatchId = @batchId";
            conn.Execute(sql, new { manId, batchId = batchItem.BatchId }, trans);

            foreach (var rm in batchItem.Rueckmeldungen)
            {
                conn.Insert(trans, rm);
            }
        }

        public static void InsertFaBelegeZeits(IDbConnection conn, IDbTransaction trans, short manId, MdeRueckMeldungenItem rm)
        {
            try
            {
                rm.Mandant = manId;
                // Zero marks a row not yet stored: it gets a clock-based ID and is inserted. Any
                // other ID is updated in place.
                if (rm.MdeRueckMeldungID == 0)
                {
                    rm.MdeRueckMeldungID = DateTime.Now.ToLongStamp();
                    conn.Insert(trans, rm);
                }
                else
                {
                    conn.Update(trans, rm);

                    if (rm.IsMultiplePauseStart)
                    {
                        // The follow-up row copies the identifying fields and starts, as a pause,
                        // at the moment the updated row ended.
                        var rmStart = new MdeRueckMeldungenItem()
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
                        conn.Insert(trans, rmStart);
                        rm = rmStart;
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
