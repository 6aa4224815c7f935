/*
 * Writes one device upload in a single transaction. It marks referenced documents as processed,
 * saves scanned positions and feedback time entries, then inserts documents, images, load
 * carriers, positions and their reference details such as colli, batches, serials and pallets. Any
 * exception leaves the method's own transaction rolled back.
 */
using belnetor.Data;
using belnetor.Mde.Next.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    public static class UploadData
    {
        /// <summary>
        /// Runs on the caller's transaction if one is given, otherwise opens its own and commits or
        /// rolls it back. The connection is closed at the end only when this method opened its own transaction.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction? trans, short manId, UploadDataset upload)
        {

            // The reference updates are built first but run only after the scanned positions and
            // feedback entries are saved.
            List<CommandDefinition> mdeBelegeUpdate = new List<CommandDefinition>();

            // closeTrans is true while this method's own transaction is still uncommitted.
            // ownTrans records that the transaction was created here at all.
            bool closeTrans = false;
            bool ownTrans = false;

            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    closeTrans = true;
                    ownTrans = true;
                }

                //Changed belege such dass verarbeitet ist 
                foreach (var mbel in upload.MdeBelege.Where(a => a.ReferenzMdeBelId != 0 && a.ZielbelegDrucken == 1))
                {
                    CommandDefinition cdf = new CommandDefinition(
                        "Update abaMdeBelege set IstVerarbeitet = -1, IstBearbeitet = -1 where Mandant = @Mandant and MdeBelID = @ReferenzMdeBelId and SessionID = @ReferenzSessionId and MachineID = @ReferenzMachineId",
                        new
                        {
                            mbel.Mandant,
                            mbel.ReferenzMdeBelId,
                            mbel.ReferenzMachineId,
                            mbel.ReferenzSessionId
                        },
                        transaction: trans,
                        flags: CommandFlags.Buffered);

                    mdeBelegeUpdate.Add(cdf);
                }

                GescanntePositionenData.Save(conn, trans, upload.GescanntePositionen);

                // A null feedback list is skipped. Each entry is inserted on its own.
                if (upload.MdeRueckmeldungen != null)
                foreach (MdeRueckMeldungenItem mrm in upload.MdeRueckmeldungen)
                {
                    MdeRueckmeldungenData.InsertFaBelegeZeits(conn, trans, manId, mrm);
                }

                //Update ReferenzMdeBelege
                foreach (var cdf in mdeBelegeUpdate)
                {
                    conn.Execute(cdf);
                }



                // Document headers are inserted before their images, load carriers, positions and
                // position details.
                conn.Insert<MdeBeleg>(trans, upload.MdeBelege);
                conn.Insert<MdeBelegeBilderItem>(trans, upload.MdeBelegeBilder);
                conn.Insert<MdeBelegLadungstraeger>(trans, upload.MdeBelegeLadungstraeger);
                conn.Insert<MdeBelegPosition>(trans, upload.MdePositionen);
                conn.Insert<MdeBelegPositionLadungstraeger>(trans, upload.MdePositionenLaungstraeger);
                conn.Insert<MdeBelegPositionReferenz>(trans, upload.MdeReferenzen);
                conn.Insert<MdeBelegPositionReferenzColli>(trans, upload.MdeCollies);
                conn.Insert<MdeBelegPositionReferenzCh>(trans, upload.MdeChargen);
                conn.Insert<MdeBelegPositionReferenzSn>(trans, upload.MdeSerien);
                conn.Insert<MdeBelegPositionReferenzPal>(trans, upload.MdePaletten);

                // Setting closeTrans back to false after the commit keeps the finally block from
                // rolling back a committed transaction.
                if (closeTrans)
                {
                    trans.Commit();
                    trans.Dispose();
                    closeTrans = false;
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // The inner finally disposes the transaction even if Rollback throws.
                if (closeTrans)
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

                // The connection is closed only when the transaction was this method's own, even
                // if the connection was already open on entry.
                if (ownTrans)
                    conn.Close();
            }
        }
    }
}
