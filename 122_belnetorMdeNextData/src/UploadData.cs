/*
 * Writes one uploaded dataset as a single unit of work. It first collects updates that mark
 * referenced abaMdeBelege rows as processed. It then saves scanned positions and the feedback time
 * bookings through helper classes, runs the collected updates, and finally inserts the document
 * collections. Every step uses the same transaction, so a failure anywhere undoes all of them when
 * the transaction is owned here.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Extensions.Data;
using Dapper;

namespace belnetor.Mde.Next.Data
{
    public static class UploadData
    {
        /// <summary>
        /// Saves one upload in a single transaction. A caller-supplied transaction is used as is
        /// and neither committed nor rolled back here; otherwise one is started, committed on
        /// success and rolled back on failure. The connection is closed at the end unless the
        /// caller supplied the transaction.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, UploadDataset upload)
        {
            // Updates are only collected here and are executed after the scanned positions and
            // feedback have been saved.
            var cmds = new List<CommandDefinition>();
            var commit = false;
            // Captured before trans is reassigned below. It decides whether the connection is
            // closed at the end.
            var callerTrans = trans != null;
            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    // commit marks a transaction started here. It stays true until a successful
                    // commit, so the finally block rolls back exactly when this method began a
                    // transaction that did not complete.
                    commit = true;
                }

                // Only documents with a non-zero ReferenzMdeBelId and ZielbelegDrucken 1 produce
                // an update. That update sets IstVerarbeitet and IstBearbeitet to -1 on the
                // referenced row, matched by Mandant, id, session and machine. The foreach is the
                // if's body despite the missing braces.
                if (upload.MdeBelege != null)
                foreach (var beleg in upload.MdeBelege.Where(a => (a.ReferenzMdeBelId != 0 && (a.ZielbelegDrucken.GetValueOrDefault() == 1))))
                    cmds.Add(new CommandDefinition(
                            "Update abaMdeBelege set IstVerarbeitet = -1, IstBearbeitet = -1 where Mandant = @Mandant " +
                            "and MdeBelID = @ReferenzMdeBelId and SessionID = @ReferenzSessionId and MachineID = @ReferenzMachineId",
                        new
                        {
                            beleg.Mandant,
                            beleg.ReferenzMdeBelId,
                            beleg.ReferenzMachineId,
                            beleg.ReferenzSessionId
                        }, trans));

                GescanntePositionenData.Save(conn, trans, upload.GescanntePositionen);
                
                if (upload.MdeRueckmeldungen != null)
                foreach (var ru in upload.MdeRueckmeldungen)
                    MdeRueckmeldungenData.InsertFaBelegeZeits(conn, trans, manId, ru);

                // Each CommandDefinition carries the transaction it was built with, so the updates
                // run inside the same transaction.
                foreach (var cmd in cmds)
                    conn.Execute(cmd);

                // Documents are inserted first, followed by their pictures, load carriers,
                // positions, references, collies, batches, serials and pallets.
                conn.Insert(upload.MdeBelege, trans);
                conn.Insert(upload.MdeBelegeBilder, trans);
                conn.Insert(upload.MdeBelegeLadungstraeger, trans);
                conn.Insert(upload.MdePositionen, trans);
                conn.Insert(upload.MdeReferenzen, trans);
                conn.Insert(upload.MdeCollies, trans);
                conn.Insert(upload.MdeChargen, trans);
                conn.Insert(upload.MdeSerien, trans);
                conn.Insert(upload.MdePaletten, trans);

                if (commit)
                {
                    // Commit, dispose, then clear commit so the finally block does not try to roll
                    // back a committed transaction.
                    trans.Commit();
                    trans.Dispose();
                    commit = false;
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (commit)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
                // When no transaction was passed in, the connection is closed even if it was
                // already open before the call.
                if (!callerTrans)
                    conn.Close();
            }
        }
    }
}
