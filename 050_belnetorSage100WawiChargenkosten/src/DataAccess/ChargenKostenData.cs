/*
 * Reads, updates and flags batch cost rows in ELBELORChargen, each addressed by client, article,
 * variant and batch, and answers two production questions around them. Select and update text is
 * built once from ChargenKostenItem by SqlBuilder, and rows read are passed through InitAfterRead
 * before they are returned. A tracked update first copies the stored row into the tracking table
 * and then writes the new values. The changed flag USER_IstKostenGeaendert can be listed and reset
 * per client or per batch. Methods with a try block log an exception and rethrow it unchanged.
 */
#region Using
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.LagerEngine.Entities;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
#endregion

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    /// <summary>
    /// Reads and writes cost fields of batch records in ELBELORChargen, keyed by client, article,
    /// variant and batch.
    /// </summary>
    public static class ChargenKostenData
    {
        #region Constants / Static Members

        /// <summary>
        /// Clause and ClauseMandant are constants, so these static initializers can use them even
        /// though they are declared further down.
        /// </summary>
        static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ChargenKostenItem(), "ELBELORChargen", Clause);
        static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ChargenKostenItem(), "ELBELORChargen", Clause);
        static readonly string SelectStatementMandant = SqlBuilder.GetSqlSelectString(new ChargenKostenItem(), "ELBELORChargen", ClauseMandant);
        const string Table = "ELBELORChargen";

        private const string Clause = "Mandant = @Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge";
        private const string ClauseMandant = "Mandant = @Mandant";
        
        #endregion

        /// <summary>
        /// Gibt die gewünschte Chargen-Kostenposition zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="charge"></param>
        /// <returns></returns>
        public static ChargenKostenItem Get(Mandant man, string artikel, int auspraegungId, string charge)
        {
            var strSQL = SelectStatement;

            var param = new
            {
                Mandant = man.Id,
                Artikel = artikel,
                AuspraegungID = auspraegungId,
                Charge = charge
            };

            // Returns null when no row matches the four key parts; InitAfterRead runs only on a
            // found row.
            var result = GenericDeviceDapper.QueryFirstOrDefault<ChargenKostenItem>(man.MainDevice, strSQL, param);
            if (result != null)
            {
                result.InitAfterRead();
            }

            return result;
        }

        public static IList<ChargenKostenItem> GetList(Mandant man, string artikel, int auspraegungId, string charge)
        {
            var strSQL = SelectStatement;

            var param = new
            {
                Mandant = man.Id,
                Artikel = artikel,
                AuspraegungID = auspraegungId,
                Charge = charge
            };

            // Uses the same key filter as Get but returns every matching row, each initialised
            // after read; no match gives an empty list.
            List<ChargenKostenItem> result = GenericDeviceDapper.Query<ChargenKostenItem>(man.MainDevice, strSQL, param).ToList();

            result.ForEach(c => c.InitAfterRead());
            return result;
        }

        public static void Update(Mandant man, IEnumerable<ChargenKostenItem> list, bool track)
        {
            // Each item is written on its own, with its own tracking read; no transaction is
            // opened here, so if one item throws, the items before it stay written and the rest
            // are skipped.
            foreach (var item in list)
                Update(man, item, track);
        }

        public static void Update(Mandant man, ChargenKostenItem item, bool track)
        {
            try
            {
                if (track)
                {
                    // The stored row must be read before the update runs, because afterwards its
                    // old values are gone; the tracking entry therefore holds the state before
                    // this write, and nothing is tracked when no row exists yet.
                    var orig = Get(man, item.Artikel, item.AuspraegungId, item.Charge);
                    if (orig != null)
                    {
                        var chargenKostenTrackingItem = new ChargenKostenTrackingItem(orig);
                        ChargenKostenTrackingData.Insert(man, chargenKostenTrackingItem);
                    }
                }

                // The item itself supplies the parameters, so its key properties select the row
                // and its cost properties become the new values.
                GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // throw; keeps the original stack trace after logging.
                throw;
            }
        }

        /// <summary>
        /// Zurücksetzen der Kennzeichen IstKostenGeaendert in den Chargenkosten
        /// </summary>
        /// <param name="man"></param>
        /// <param name="chargeKosten"></param>
        public static void ResetIstKostenGeaendert(Mandant man, ChargenKostenItem chargeKosten)
        {
            try
            {
                // The ISNULL condition limits the update to rows whose flag is set, treating NULL
                // as not set, so rows already at 0 or NULL are not rewritten.
                var strSQL = "UPDATE ELBELORChargen " +
                             " SET USER_IstKostenGeaendert = 0" +
                             " WHERE Mandant = @Mandant" +
                             " AND ISNULL(USER_IstKostenGeaendert, 0) <> 0";

                // A null item resets the flag for the whole client; otherwise the batch key is
                // appended to the WHERE clause.
                if (chargeKosten == null)
                {
                    var param = new
                    {
                        Mandant = man.Id
                    };
                    GenericDeviceDapper.Execute(man.MainDevice, strSQL, param);
                }
                else
                {
                    strSQL += " AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge";

                    var param = new
                    {
                        Mandant = man.Id,
                        Artikel = chargeKosten.Artikel,
                        AuspraegungID = chargeKosten.AuspraegungId,
                        Charge = chargeKosten.Charge
                    };

                    GenericDeviceDapper.Execute(man.MainDevice, strSQL, param);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Convenience form that resets the flag for every batch of the client.
        /// </summary>
        public static void ResetIstKostenGeaendert(Mandant man)
        {
            ResetIstKostenGeaendert(man, null);
        }


        /// <summary>
        /// Prüft ob eine Chargennummer bereits erzeugt wurde
        /// </summary>
        /// <param name="man"></param>
        /// <param name="artikel"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="charge"></param>
        /// <returns></returns>
        public static bool IsChargeProduced(Mandant man, string artikel, int auspraegungId, string charge)
        {
            try
            {

                // A batch counts as produced when at least one completion report (type
                // Fertigmeldung) for the article and variant has a batch row with this batch
                // number. TOP 1 is enough because only existence matters. readuncommitted reads
                // without waiting for locks, so rows not yet committed can be seen.
                string sql = "SELECT TOP 1 r.BelID" +
                    " FROM ELBELORPpsRueckmeldungen r WITH (readuncommitted)" +
                    " INNER JOIN ELBELORPpsRueckmeldungenChargen rc WITH (readuncommitted) " +
                    " ON r.Mandant = rc.Mandant" +
                    " AND r.RueckmeldungID = rc.RueckmeldungID" +
                    " WHERE r.Typ = @Typ" +
                    " AND r.Mandant = @Mandant" +
                    " AND r.Artikelnummer = @Artikel" +
                    " AND r.AuspraegungID = @AuspraegungID" +
                    " AND rc.Charge = @Charge";


                var param = new
                {
                    Typ = (short)ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung,
                    Mandant = man.Id,
                    Artikel = artikel,
                    AuspraegungID = auspraegungId,
                    Charge = charge
                };

                var isProduced = false;

                using (var reader = GenericDeviceDapper.ExecuteReader(man.MainDevice, sql, param))
                {
                    // Any row read means produced; an empty result leaves false.
                    if (reader.Read())
                    isProduced = true;
                }
                return isProduced;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Liefert die Chargenkosten, deren Kosten geändert wurden
        /// </summary>
        /// <param name="man"></param>
        /// <returns></returns>
        public static List<ChargenKostenItem> GetChargenKostenGeandert(Mandant man)
        {
            try
            {
                // Rows whose flag is NULL do not satisfy <> 0 in SQL and are not returned.
                string sql = SelectStatementMandant + " AND USER_IstKostenGeaendert <> 0";

                var param = new
                {
                    Mandant = man.Id
                };

                List<ChargenKostenItem> result =
                    GenericDeviceDapper.Query<ChargenKostenItem>(man.MainDevice, sql, param).ToList();

                result.ForEach(c => c.InitAfterRead());
                return result;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Liefert vom Anfrage-Parameter-Objekt die Vor-/Fertigungsaufträge zurück, die nach entsprechender Filterung 
        /// noch verblieben sind.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="recalcOptions"></param>
        /// <returns></returns>
        internal static List<int> GetFerigungsauftraegeList(Mandant man, RecalcOptions recalcOptions)
        {
            // Both arguments are required; a null raises ArgumentNullException before any SQL is
            // built.
            if (man == null)
                throw new ArgumentNullException("man");
            if (recalcOptions == null)
                throw new ArgumentNullException("recalcOptions");

            // The option filter is rendered against the aliases b for the order table and c for
            // the batch table; c is only joined when NurChargenMitBestand is set.
            string clause = recalcOptions.ToFilterClausePps("b", "c");

            // Only report rows with BatchID 0 are joined, and DISTINCT turns several reports of
            // one order into a single order ID.
            string sql = "SELECT DISTINCT b.BelID FROM ELBELORPpsFaBelege  b WITH (ReadUnCommitted)" +
                " INNER JOIN ELBELORPpsRueckmeldungen  r WITH (ReadUnCommitted) " +
                " ON r.Mandant = b.Mandant AND r.BelID = b.BelID AND r.BatchID = 0";
            // With NurChargenMitBestand, an order is kept only if one of its report batches also
            // exists in ELBELORChargen for the same article and client.
            if (recalcOptions.NurChargenMitBestand)
            {
                sql += " INNER JOIN ELBELORPpsRueckmeldungenChargen  rc WITH (ReadUnCommitted) " +
                        " ON rc.Mandant = r.Mandant AND rc.RueckmeldungID = r.RueckmeldungID AND rc.BatchID = r.BatchID" +
                        " INNER JOIN ELBELORChargen  c WITH (ReadUnCommitted)" +
                       " ON c.Artikel = r.Artikelnummer AND c.Charge = rc.Charge AND c.Mandant = rc.Mandant";
            }
            // Orders need a positive actual quantity (NULL counts as 0) and a completion or
            // material report.
            sql += " WHERE b.Mandant = @Mandant AND ISNULL(b.Istmenge, 0) > 0" +
                    " AND ((r.Typ = @TypFM) OR (r.Typ = @TypMA))";
            if (!string.IsNullOrWhiteSpace(clause)) sql += clause;
            sql += " ORDER BY b.BelID";

            // Unset range values are passed as their type's default, so every parameter the filter
            // clause may reference is always supplied.
            var param = new
            {
                Mandant = man.Id,
                TypFM = ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung,
                TypMA = ChargenkostenEnum.RueckmeldungsTyp.Material,

                FertigungsauftragVon = recalcOptions.FertigungsauftragVon.GetValueOrDefault(),
                FertigungsauftragBis = recalcOptions.FertigungsauftragBis.GetValueOrDefault(),
                IstStartterminVon = recalcOptions.IstStartterminVon.GetValueOrDefault(),
                IstStartterminBis = recalcOptions.IstStartterminBis.GetValueOrDefault(),
                BeendetDatumVon = recalcOptions.BeendetDatumVon.GetValueOrDefault(),
                BeendetDatumBis = recalcOptions.BeendetDatumBis.GetValueOrDefault()
            };

            var idList = new List<int>();
            // IDs come back in ascending order because of ORDER BY b.BelID.
            idList.AddRange(GenericDeviceDapper.Query<int>(man.MainDevice, sql, param));
            return idList;
        }

    }
}
