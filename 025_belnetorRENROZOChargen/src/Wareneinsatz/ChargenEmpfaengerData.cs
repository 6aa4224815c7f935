/*
 * Walks forward from one batch, given as Artikelnummer, AuspraegungID and Charge, and writes each
 * batch reached as a row under one ConId and Mandant. FillChargenOut optionally clears that set,
 * inserts the start batch and then calls FillChargenOutSub. FillChargenOutSub reads the next stage
 * from the PPS feedback tables, from dalnoViaWareneinsatz, or from both. It inserts each batch not
 * yet present and recurses into it. Depth is capped by maxLevel, or, when maxLevel is 0, by
 * stopping at batches already in the set. Every statement runs on the caller's connection and
 * transaction, so nothing is committed here.
 */
using System.Data;
using Dapper;

namespace belnetor.RENROZO.Chargen.Wareneinsatz
{
    /// <summary>
    /// Fills tdalnoViaNachweis, scoped by connection id and Mandant, with every batch that
    /// received the given batch either directly or through further stages.
    /// </summary>
    public static class ChargenEmpfaengerData
    {
        #region Private Fields

        /// <summary>
        /// Used only by ClearChargenNachweis; the insert statements below name the table literally,
        /// so a rename must touch both places.
        /// </summary>
        private const string Table = "tdalnoViaNachweis";

        #endregion

        #region Public Constants

        /// <summary>
        /// Compared against ELBELORPpsRueckmeldungen.Typ. GetQueryChargenOutPps formats
        /// PpsRmTypMaterial and PpsRmTypFertigmeldung into its SQL as literals, not as parameters.
        /// </summary>
        public const int PpsRmTypArbeitsplatz = 1;
        public const int PpsRmTypMaterial = 2;
        public const int PpsRmTypVerschnitt = 7; 
        public const int PpsRmTypFertigmeldung = 6;

        #endregion


        /// <summary>
        /// Removes only the rows of this ConId and Mandant, so sets built under other connection
        /// ids in the same table stay intact.
        /// </summary>
        public static void ClearChargenNachweis(IDbConnection conn, IDbTransaction tran, int connId, short mandantId)
        {
            var qu = "DELETE FROM " + Table + " WHERE Mandant = @Mandant AND ConId = @ConnId";
            var par = new {ConnId = connId, Mandant = mandantId};

            conn.Execute(qu, par, tran);
        }

        /// <summary>
        /// If mitPpsRueck and mitWareneinsatz are both false, only the start row is written.
        /// Passing clearTable false lets several start batches accumulate in one set.
        /// </summary>
        public static void FillChargenOut(IDbConnection conn, IDbTransaction tran,
            int connId, short mandantId, string artikelnummer, int auspraegungId, string charge,
            bool mitPpsRueck, bool mitWareneinsatz, short maxLevel,
            bool clearTable)
        {
            // evtl. bisherigen Inhalt löschen
            if (clearTable)
            {
                ClearChargenNachweis(conn, tran, connId, mandantId);
            }

            // FillChargenOutSub increments the level before reading, so direct receivers are level
            // 1. With maxLevel 2, level 1 recurses because 1 < 2, and level 2 stops because 2 < 2
            // is false, so two stages get recorded.
            short level = 0;

            string qu = "INSERT INTO tdalnoViaNachweis (ConId, Mandant, Artikelnummer, AuspraegungID, Charge) ";
            qu += " VALUES ";
            qu += "(@ConnId, @Mandant, @Artikelnummer, @AuspraegungID, @Charge)";

           // The start batch is written before the walk. A later stage that leads back to it then
           // finds its row, so with maxLevel 0 the walk does not start over from it.
           var par = new { ConnId = connId, Mandant = mandantId, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Charge = charge };
            conn.Execute(qu, par, tran);

            // und die erste Ebene füllen
            FillChargenOutSub(conn, tran,
                connId, mandantId, artikelnummer, auspraegungId, charge,
                mitPpsRueck, mitWareneinsatz, level, maxLevel);
        }

        private static void FillChargenOutSub(IDbConnection conn, IDbTransaction tran,
            int connId, short mandantId, string artikelnummer, int auspraegungId, string charge,
            bool mitPpsRueck, bool mitWareneinsatz, short level, short maxLevel)
        {
            level++;

            string query = "";

            // Suchen nach Datensätzen in PPS-Rückmeldungen
            if (mitPpsRueck)
                query = GetQueryChargenOutPps();

            // UNION matches columns by position and drops duplicates across both sources. Both
            // queries select Charge, Artikelnummer, AuspraegungID in that order, and that order
            // must stay aligned.
            if (mitWareneinsatz)
            {
               var query1 = GetQueryChargenOutWareneinsatz();
                if (!string.IsNullOrWhiteSpace(query))
                    query += " UNION ";
                query += query1;
            }

            // No source is selected, so no query runs and no further rows are added.
            if (string.IsNullOrWhiteSpace(query)) return;

            var par = new { Mandant = mandantId, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Charge = charge };

            // The reader stays open while the inserts and recursive calls below run on the same
            // connection, so each depth keeps its own reader open.
            using (var rdr = conn.ExecuteReader(query, par, tran, null))
            {
                while (rdr.Read())
                {
                    // Convert.ToString turns DBNull into an empty string, while Convert.ToInt32
                    // throws on DBNull, so a NULL AuspraegungID fails here.
                    string newArtikelnummer = System.Convert.ToString(rdr["Artikelnummer"]);
                    int newAuspraegungId = System.Convert.ToInt32(rdr["AuspraegungID"]);
                    string newCharge = System.Convert.ToString(rdr["Charge"]);

                    // A row equal to the current batch is skipped, which ends a batch that lists
                    // itself as its own receiver.
                    if (artikelnummer != newArtikelnummer ||
                        auspraegungId != newAuspraegungId ||
                        charge != newCharge)
                    {
                        // The existence check prevents duplicate rows, and the recursion only
                        // continues into batches that were not recorded yet.
                        query = "IF NOT EXISTS (SELECT 1 FROM tdalnoViaNachweis t1 ";
                        query += " WHERE t1.ConId = @ConnId AND t1.Mandant = @Mandant AND t1.Artikelnummer = @Artikelnummer AND t1.AuspraegungID = @AuspraegungID AND t1.Charge = @Charge) ";
                        query += "INSERT INTO tdalnoViaNachweis (ConId, Mandant, Artikelnummer, AuspraegungID, Charge) ";
                        query += " VALUES ";
                        query += "(@ConnId, @Mandant, @Artikelnummer, @AuspraegungID, @Charge)";

                        var par2 = new { ConnId = connId, Mandant = mandantId, Artikelnummer = newArtikelnummer, AuspraegungID = newAuspraegungId, Charge = newCharge };
                        // The count is taken before the insert, so isNew tells whether another
                        // path or stage had already recorded this batch.
                        bool isNew = conn.ExecuteScalar<int>("SELECT COUNT(1) FROM tdalnoViaNachweis t1 WHERE t1.ConId = @ConnId AND t1.Mandant = @Mandant AND t1.Artikelnummer = @Artikelnummer AND t1.AuspraegungID = @AuspraegungID AND t1.Charge = @Charge", par2, tran) == 0;
                        conn.Execute(query, par2, tran);

                        // Without a depth limit, batches that already existed are not walked
                        // again; with one, a shorter path may still reach further.
                        if (maxLevel == 0 ? isNew : level < maxLevel)
                        {
                            // The incremented level is passed on, so the next call counts one
                            // stage deeper.
                            FillChargenOutSub(conn, tran,
                                connId, mandantId, newArtikelnummer, newAuspraegungId, newCharge,
                                mitPpsRueck, mitWareneinsatz, level, maxLevel);
                        }
                    }
                }
            }
        }

        private static string GetQueryChargenOutPps()
        {
            string query = "SELECT DISTINCT ELBELORPpsRueckmeldungenChargen.Charge AS Charge ";
            query = query + " , ELBELORPpsRueckmeldungen.Artikelnummer AS Artikelnummer ";
            query = query + " , ELBELORPpsRueckmeldungen.AuspraegungID AS AuspraegungID ";
            query = query + "FROM ";
            query = query + "ELBELORPpsRueckmeldungen WITH (ReadUncommitted) INNER JOIN ";
            query = query + "ELBELORPpsRueckmeldungenChargen WITH (ReadUncommitted) ";
            query = query + "ON ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID ";
            query = query + "AND ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant";

            query = query + string.Format(" WHERE ");
            query = query + string.Format("    (ELBELORPpsRueckmeldungen.Typ = {0}) ", PpsRmTypFertigmeldung);
            query = query + string.Format("AND (ELBELORPpsRueckmeldungen.Mandant = @Mandant) ");
            query = query + string.Format("AND (ELBELORPpsRueckmeldungen.BelID IN ");
            query = query + string.Format("  (SELECT DISTINCT ELBELORPpsRueckmeldungen.BelID ");
            query = query + string.Format("    FROM ELBELORPpsRueckmeldungen " +
                                          " WITH (ReadUncommitted) INNER JOIN ");
            query = query + string.Format("        ELBELORPpsRueckmeldungenChargen " +
                                          " WITH (ReadUncommitted) ON ");
            query = query + string.Format("        ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID AND ");
            query = query + string.Format("        ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant");
            query = query + string.Format("        WHERE ");
            query = query + string.Format("     (ELBELORPpsRueckmeldungen.Typ = {0})",
                PpsRmTypMaterial);
            query = query + string.Format("        AND (ELBELORPpsRueckmeldungenChargen.Charge = @Charge) ");
            query = query + string.Format("        AND (ELBELORPpsRueckmeldungen.Artikelnummer = @Artikelnummer) ");
            query = query + string.Format("        AND (ELBELORPpsRueckmeldungen.AuspraegungID = @AuspraegungID) ");
            query = query + string.Format("        AND (ELBELORPpsRueckmeldungen.Mandant = @Mandant)))");
            return query;
        }

        /// <summary>
        /// Finds rows whose WE columns equal the given batch and returns their plain columns, which
        /// are the batch that received it.
        /// </summary>
        private static string GetQueryChargenOutWareneinsatz()
        {
            string query = "SELECT DISTINCT Charge, Artikelnummer, AuspraegungID ";
            query = query + "FROM dalnoViaWareneinsatz WITH (ReadUncommitted) ";
            query = query + "WHERE (Mandant = @Mandant) ";
            query = query + "AND (WECharge = @Charge) ";
            query = query + "AND (WEArtikelnummer = @Artikelnummer) ";
            query = query + "AND (WEAuspraegungID = @AuspraegungID) ";
            return query;
        }
    }
}
