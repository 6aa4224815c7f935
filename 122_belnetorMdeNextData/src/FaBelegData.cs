/*
 * Reads FaBeleg documents with their positions and, for time booking, the employee's rows from
 * abaMdeRueckmeldungen. Each query has a SQL Server form, with read-uncommitted hints and isnull,
 * and a SQLite form, with ifnull and no hints; conn.DBEngine() picks between them. The readers run
 * a head query, then one position query for all heads found, and attach the positions to each head
 * in memory by BelId. The two Active checks look for a row flagged Aktiv = -1.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public static class FaBelegData
    {
        #region SqlServer
        /// <summary>
        /// Lagermengeneinheit falls back to the base unit when it is null, and DezimalstellenLager
        /// takes the decimals of the unit in use: a null or empty stock unit gives
        /// DezimalstellenBasis.
        /// </summary>
        const string tsqlHead = "select b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
            "isnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, case when isnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
            "b.IstBeendet, b.IstEingelastet, b.Memo from ELBELORPpsFaBelege as b with (readuncommitted) inner join ELBELORArtikel as a with (readuncommitted) on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer";
        /// <summary>
        /// RessourceNummerAg comes from the AG position when one exists, otherwise from the
        /// position itself; a position with several AG rows appears once for each AG row.
        /// </summary>
        const string tsqlPositions = "select p.*, isnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID from ELBELORPpsFaBelegePositionen as p with (readuncommitted) " +
            " left join ELBELORPpsFaBelegeAGPositionen as pAG with (readuncommitted) on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID";
        #endregion

        #region Sqlite
        const string sqliteHead = "select b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, b.Istmenge, " +
            "ifnull(a.Lagermengeneinheit, a.Basismengeneinheit) as Lagermengeneinheit, case when ifnull(a.Lagermengeneinheit, '') != '' then a.DezimalstellenLager else a.DezimalstellenBasis end as DezimalstellenLager, " +
            "b.IstBeendet, b.IstEingelastet, b.Memo from ELBELORPpsFaBelege as b " +
            " inner join ELBELORArtikel as a on b.Mandant = a.Mandant and b.Artikelnummer = a.Artikelnummer";
        const string sqlitePositions = "select p.*, ifnull(pAg.RessourceNummerAg, p.RessourceNummerAg) as RessourceNummerAg, pAg.BelAGPosID from ELBELORPpsFaBelegePositionen as p " +
            " left join ELBELORPpsFaBelegeAGPositionen as pAG on p.Mandant = pAg.Mandant and p.BelPosID = pAG.BelPosID";
        #endregion
        public static IEnumerable<FaBelegItem> Get(IDbConnection conn, IDbTransaction trans, Dictionary<string, object> prms)
        {
            var engine = conn.DBEngine();
            // With a BelId key one document is read whatever its state; without it, every document
            // of the Mandant with IstBeendet = 0 and IstEingelastet = -1 is read.
            var stmt = (engine == DatabaseEngine.SQLite ? sqliteHead : tsqlHead)
                + " where b.Mandant = @Mandant"
                + (prms.ContainsKey("BelId")
                    ? " and b.BelId = @BelId"
                    : " and b.IstBeendet = 0 and b.IstEingelastet = -1");
            // Every dictionary key becomes a parameter, so the keys must be named Mandant and,
            // optionally, BelId to match the SQL.
            DynamicParameters dynParams = new DynamicParameters();
            foreach (var kvp in prms)
                dynParams.Add(kvp.Key, kvp.Value);

            var fabel = conn.Query<FaBelegItem>(stmt, dynParams, trans);
            // Positions for all heads come from one query, with the head ids passed as an IN list,
            // rather than one query per head.
            stmt = (engine == DatabaseEngine.SQLite ? sqlitePositions : tsqlPositions)
                + " where p.Mandant = @Mandant and p.BelId in @faBelIds";
            dynParams = new DynamicParameters();
            // prms must contain Mandant, or this indexer throws KeyNotFoundException.
            dynParams.Add("Mandant", prms["Mandant"]);
            dynParams.Add("faBelIds", fabel.Select(f => f.BelId).ToArray());

            var fabelPos = conn.Query<FaBelegPositionItem>(stmt, dynParams, trans);

            // Each head gets its own list of matching positions, and a head with none gets an
            // empty list.
            foreach (var bel in fabel)
                bel.Positions = fabelPos.Where(p => p.BelID == bel.BelId).ToList();
            return fabel;
        }

        public static IEnumerable<FaBelegZeitItem> GetFaBelegeZeits(IDbConnection conn, IDbTransaction trans, Int16 manId,
            string mitarbeiterNummer, string search)
        {
            string stmt;
            // Both forms select @mitarbeiterNummer as the Mitarbeiternummer column, so each
            // returned row carries the employee that was passed in.
            if (conn.DBEngine() == DatabaseEngine.SQLite)
            {
                // SQLite has no "top"; the row limit is appended after the filter clauses.
                stmt = "select b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, " +
                    "b.Istmenge, @mitarbeiterNummer as Mitarbeiternummer from ELBELORPpsFaBelege as b " +
                    "where b.Mandant = @manId and b.IstBeendet = 0 and b.IstEingelastet = -1";
            }
            else
            {
                stmt = "select top 500 b.Mandant, b.BelID, b.Projekt as Projektnummer, b.Artikelnummer, b.AuspraegungID, b.Matchcode, b.PlatzID, b.Fertigungmenge, " +
                    "b.Istmenge, @mitarbeiterNummer as Mitarbeiternummer from ELBELORPpsFaBelege as b with (readuncommitted) " +
                    "where b.Mandant = @manId and b.IstBeendet = 0 and b.IstEingelastet = -1";
            }
            // The search text may match anywhere in Matchcode, Projekt or BelId as text: "12"
            // finds BelId 4123 through the pattern %12%.
            if (!string.IsNullOrWhiteSpace(search))
            {
                stmt += " and (b.Matchcode like @input or b.Projekt like @input or cast(b.BelId as varchar(100)) like @input)";
            }
            if (conn.DBEngine() == DatabaseEngine.SQLite)
                stmt += " limit 500";
            var input = "%" + search + "%";
            var faZeits = conn.Query<FaBelegZeitItem>(stmt, new { manId, mitarbeiterNummer, input }, trans);
            var faBelIds = faZeits.Select(f => f.BelId).ToArray();
            // Rows for all found documents are read in one query, limited to this employee, and
            // then split per document by ReferenzBelID.
            var items = conn.Query<MdeRueckMeldungenItem>("select * from abaMdeRueckmeldungen where Mandant = @manId and ReferenzBelID in @faBelIds and Mitarbeiternummer = @mitarbeiterNummer", new { manId, faBelIds, mitarbeiterNummer }, trans);
            foreach (var fa in faZeits)
            {
                fa.MdeRueckmeldungen = items.Where(p => p.ReferenzBelID == fa.BelId).ToList();
            }

            return faZeits;
        }

        /// <summary>
        /// Loads the given ids whatever their IstBeendet or IstEingelastet values and attaches
        /// positions as Get does; ids that are not found are absent from the result.
        /// </summary>
        public static IEnumerable<FaBelegItem> GetFaBelege(IDbConnection conn, IDbTransaction trans, Int16 manId, int[] faBelids)
        {
            var engine = conn.DBEngine();
            var stmt = (engine == DatabaseEngine.SQLite ? sqliteHead : tsqlHead) + " where b.Mandant = @manId and b.BelId in @faBelids";
            var fabel = conn.Query<FaBelegItem>(stmt, new { manId, faBelids }, trans);
            stmt = (engine == DatabaseEngine.SQLite ? sqlitePositions : tsqlPositions) + " where p.Mandant = @manId and p.BelId in @faBelids";
            var fabelPos = conn.Query<FaBelegPositionItem>(stmt, new { manId, faBelids }, trans);
            foreach (var bel in fabel) bel.Positions = fabelPos.Where(a => a.BelID == bel.BelId).ToList();
            return fabel;
        }

        public static FaBelegItem GetFaBeleg4Zeit(IDbConnection conn, IDbTransaction trans, Int16 manId, int belId, string mitarbeiterNummer)
        {
            var engine = conn.DBEngine();
            var stmt = (engine == DatabaseEngine.SQLite ? sqliteHead : tsqlHead) + " where b.Mandant = @manId and b.BelId = @belId";

            var fa = conn.QueryFirstOrDefault<FaBelegItem>(stmt, new { manId, belId }, trans);
            // Returns null when the document does not exist, before any position or feedback query
            // runs.
            if (fa == null)
                return null;

            stmt = (engine == DatabaseEngine.SQLite ? sqlitePositions : tsqlPositions) + " where p.Mandant = @manId and p.BelId = @belId";

            var fabelPos = conn.Query<FaBelegPositionItem>(stmt, new { manId, belId }, trans);
            fa.Positions = fabelPos.ToList();

            // Only rows for this employee that are still open, with no DatumZeitEnde, are
            // attached.
            var items = conn.Query<MdeRueckMeldungenItem>("select * from abaMdeRueckmeldungen where Mandant = @manId and ReferenzBelID = @belId and Mitarbeiternummer = @mitarbeiterNummer and DatumZeitEnde is null", new { manId, belId, mitarbeiterNummer }, trans);
            fa.MdeRueckmeldungen = items.ToList();

            return fa;
        }


        /// <summary>
        /// Checks through conn.Exists for an ELBELORPpsArbeitsplaetze row of this Mandant and
        /// number with Aktiv = -1; ArbeitsgangActive does the same for ELBELORPpsArbeitsgaenge.
        /// </summary>
        public static bool ArbeitsplatzActive(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsplatznummer)
        {
            return conn.Exists("ELBELORPpsArbeitsplaetze", "Mandant = @manId and Arbeitsplatznummer = @arbeitsplatznummer and Aktiv = -1", new { manId, arbeitsplatznummer }, trans);
        }
        public static bool ArbeitsgangActive(IDbConnection conn, IDbTransaction trans, short manId, string arbeitsgangnummer)
        {
            return conn.Exists("ELBELORPpsArbeitsgaenge", "Mandant = @manId and Arbeitsgangnummer = @arbeitsgangnummer and Aktiv = -1", new { manId, arbeitsgangnummer }, trans);
        }

    }
}
