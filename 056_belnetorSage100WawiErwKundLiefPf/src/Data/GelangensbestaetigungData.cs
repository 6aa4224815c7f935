/*
 * Get selects invoiced sales lines to one account with an EU country in a date range, net of
 * reversing documents and linked to a delivery note where one exists. Insert stores a
 * Gelangensbestaetigung header and its lines in one transaction, and Load reads them back
 * together. SetBelegRueckerhalt flags an invoice document. All SQL runs on the mandant's main
 * device through GenericDeviceDapper, and the header and line inserts use statements generated
 * once from the entity types.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Data
{
    public static class GelangensbestaetigungData
    {
        /// <summary>
        /// These are the header and line table names that the generated insert statements target.
        /// </summary>
        private const string Table = "abaGelangensbestaetigung";
        private const string TablePos = "abaGelangensbestaetigungPositionen";
        private const string ReadonlyProperties = "ID, Timestamp";

        public static List<GelangensbestaetigungPosItem> Get(Renlarex.OfficeLine.Engine.Mandant mandant, string kto, DateTime datumVon, DateTime datumBis, bool mitChargen, bool mitSeriennummern, Konstanten.GelangensbestaetigungModus modus)
        {
            // The leading semicolon ends any preceding statement, which WITH requires. Storno
            // totals, per referenced invoice line (Referenz1), this customer's EU lines whose
            // document type has a negative invoiced effect. Lieferschein takes, per
            // VorID/VorPosID, the highest BelID among delivery documents and joins back for that
            // document's number and date.
            string sql =
@";WITH
 BelegartenGeliefert AS(SELECT Kennzeichen FROM KHKVKBelegarten WITH (READUNCOMMITTED) WHERE GGGeliefert = -1 AND GGGeliefertWirkung >= 1),
 BelegartenStorno AS(SELECT Kennzeichen FROM KHKVKBelegarten WITH (READUNCOMMITTED) WHERE GGBerechnet = -1 AND GGBerechnetWirkung < 0),
 Storno AS(SELECT b.Mandant, bpr.Referenz1 AS BelPosID, SUM(bp.Gesamtpreis) AS Gesamtpreis, SUM(bp.Menge) AS Menge, SUM(bp.MengeBasis) AS MengeBasis
       FROM KHKVKBelege b WITH(READUNCOMMITTED)
           INNER JOIN KHKVKBelegePositionen bp WITH(READUNCOMMITTED) ON b.Mandant = bp.Mandant AND b.BelID = bp.BelID
           INNER JOIN KHKVKBelegePositionenReferenz bpr WITH(READUNCOMMITTED) ON bpr.Mandant = bp.Mandant AND bpr.BelID = bp.BelID AND bpr.BelPosID = bp.BelPosID
       WHERE b.Mandant = @manId AND b.EULand IS NOT NULL AND b.A0Empfaenger = @kunde AND bp.PosType = 1 AND b.Belegkennzeichen IN(SELECT Kennzeichen FROM BelegartenStorno)
       GROUP BY b.Mandant, bpr.Referenz1),
 Lieferschein AS(SELECT InnerSQL.Mandant, InnerSQL.VorID, InnerSQL.VorPosID, InnerSQL.BelID, b.Belegjahr, b.Belegnummer, b.Belegart, b.Belegdatum
                   FROM(SELECT b.Mandant, b.VorID, bp.VorPosID, MAX(b.BelID) AS BelID
                           FROM KHKVKBelege b WITH(READUNCOMMITTED)
                               INNER JOIN KHKVKBelegePositionen bp WITH (READUNCOMMITTED) ON b.Mandant = bp.Mandant AND b.BelID = bp.BelID
                           WHERE b.Mandant = @manId AND b.EULand IS NOT NULL AND b.A0Empfaenger = @kunde AND bp.PosType = 1 AND b.Belegkennzeichen IN(SELECT Kennzeichen FROM BelegartenGeliefert)
                           GROUP BY b.Mandant, b.VorID, bp.VorPosID) as InnerSQL
                   INNER JOIN KHKVKBelege b WITH(READUNCOMMITTED) ON b.Mandant = InnerSQL.Mandant AND b.BelID = InnerSQL.BelID)";

            // Amount and quantities are reduced by the Storno totals, e.g. an invoice line of 10
            // pieces with 3 reversed gives Menge 7. The delivery note comes from a directly
            // referenced document first and falls back to the Lieferschein expression.
            sql +=
@" SELECT b_rech.Mandant AS Mandant
, b_rech.BelID AS RechnungBelId
, b_rech.Belegart AS RechnungBelegart
, b_rech.Belegjahr AS RechnungBelegjahr
, b_rech.Belegnummer AS RechnungBelegnummer
, b_rech.WKz AS RechnungWkz
, bp_rech.Gesamtpreis - ISNULL(storno.Gesamtpreis, 0) AS RechnungBetrag
, b_rech.Referenznummer AS RechnungReferenznummer
, b_rech.Belegdatum AS RechnungBelegdatum
, ISNULL(b_lief.BelID, l2.BelID) AS LieferscheinBelId
, ISNULL(b_lief.Belegjahr, l2.Belegjahr) AS LieferscheinBelegjahr
, ISNULL(b_lief.Belegnummer, l2.Belegnummer) AS LieferscheinBelegnummer
, ISNULL(b_lief.Belegart, l2.Belegart) AS LieferscheinBelegart
, ISNULL(b_lief.Belegdatum, l2.Belegdatum) AS LieferscheinBelegdatum
, b_rech.A0Empfaenger AS Kto
, b_rech.A0Matchcode AS KtoMatchcode
, bp_rech.BelPosID
, bp_rech.Artikelnummer
, ISNULL(bp_rech.Bezeichnung1, '') + ' ' + ISNULL(bp_rech.Bezeichnung2, '') AS Bezeichnung 
, bp_rech.Menge - ISNULL(storno.Menge, 0) AS Menge
, bp_rech.MengeBasis - ISNULL(storno.MengeBasis, 0) AS MengeBasis
, bp_rech.Mengeneinheit AS Mengeneinheit
, bp_rech.MengeBasiseinheit AS BasisME";

            // Batches of the line are joined into one comma list through FOR XML PATH, and STUFF
            // drops the leading comma, so ',A1,B2' becomes 'A1,B2'. The value is null for articles
            // without Chargenpflicht.
            if (mitChargen)
                sql +=
                    @", CASE WHEN a.Chargenpflicht >= 1
      THEN(SELECT Chargen = STUFF((SELECT ',' + Charge FROM KHKVKBelegePositionenChargen
                    WHERE KHKVKBelegePositionenChargen.Mandant = bp_rech.Mandant
                               AND KHKVKBelegePositionenChargen.BelPosID = bp_rech.BelPosID
                   FOR XML PATH('')), 1, 1, '')
               FROM KHKVKBelegePositionenChargen
               WHERE KHKVKBelegePositionenChargen.Mandant = bp_rech.Mandant
                  AND KHKVKBelegePositionenChargen.BelPosID = bp_rech.BelPosID
               GROUP BY BelPosID
       ) END Chargen";

            // Serial numbers are joined the same way, but only for articles with Nachweispflicht
            // of at least 1.
            if (mitSeriennummern)
                sql +=
                    @", CASE WHEN a.Nachweispflicht >= 1
        THEN(SELECT Seriennummern = STUFF((SELECT ',' + Seriennummer FROM KHKVKBelegePositionenSerienNr
                                     WHERE KHKVKBelegePositionenSerienNr.Mandant = bp_rech.Mandant
                                                AND KHKVKBelegePositionenSerienNr.BelPosID = bp_rech.BelPosID
                                    FOR XML PATH('')), 1, 1, '')
                FROM KHKVKBelegePositionenSerienNr
                WHERE KHKVKBelegePositionenSerienNr.Mandant = bp_rech.Mandant
                    AND KHKVKBelegePositionenSerienNr.BelPosID = bp_rech.BelPosID
                GROUP BY BelPosID
        ) END Seriennummern";

            // Only article lines (PosType 1) with a remaining quantity above zero are kept, so
            // fully reversed lines drop out. Lines without an article row are excluded by the
            // inner join. The b_lief join matches a reference in either direction, so an invoice
            // linked to several delivery documents yields one row per match.
            sql +=
@" FROM KHKVKBelege b_rech WITH(READUNCOMMITTED)
  INNER JOIN KHKVKBelegarten ba_rech WITH(READUNCOMMITTED)
      ON ba_rech.Kennzeichen = b_rech.Belegkennzeichen AND ba_rech.GGBerechnet = -1 AND ba_rech.GGBerechnetWirkung >= 1
  INNER JOIN KHKVKBelegePositionen bp_rech WITH(READUNCOMMITTED)
      ON bp_rech.Mandant = b_rech.Mandant AND bp_rech.BelID = b_rech.BelID
  LEFT JOIN KHKVKBelege b_lief WITH(READUNCOMMITTED)
      ON b_lief.Mandant = b_rech.Mandant AND (b_lief.BelID = b_rech.ReferenzBelID or b_rech.BelID = b_lief.ReferenzBelID)
      AND b_lief.Belegkennzeichen IN(SELECT Kennzeichen FROM KHKVKBelegarten WITH(READUNCOMMITTED) WHERE GGGeliefert = -1 AND GGGeliefertWirkung >= 1)
  LEFT JOIN storno ON storno.Mandant = bp_rech.Mandant AND storno.BelPosID = bp_rech.BelPosID
  LEFT JOIN Lieferschein l2 ON l2.Mandant = b_rech.Mandant AND l2.VorID = b_rech.VorID AND l2.VorPosID = bp_rech.VorPosID
  INNER JOIN ELBELORArtikel a WITH(READUNCOMMITTED)
      ON a.Mandant = bp_rech.Mandant AND a.Artikelnummer = bp_rech.Artikelnummer
 WHERE b_rech.Mandant = @manId
  AND b_rech.EULand IS NOT NULL
  AND b_rech.Belegdatum >= @datumVon
  AND b_rech.Belegdatum <= @datumBis
  AND b_rech.A0Empfaenger = @kunde
  AND bp_rech.PosType = 1
  AND (bp_rech.Menge - ISNULL(storno.Menge, 0)) > 0";

            // Invoices already present in abaGelangensbestaetigungPositionen are dropped, so each
            // invoice is offered only until its first stored record.
            if (modus == Konstanten.GelangensbestaetigungModus.NichtGedruckteBelege)
            {
                sql +=
                    @" AND b_rech.BelID NOT IN(SELECT abaGelangensbestaetigungPositionen.RechnungBelId
                              FROM abaGelangensbestaetigungPositionen WITH(READUNCOMMITTED) 
                              WHERE abaGelangensbestaetigungPositionen.Mandant = b_rech.Mandant 
                                  AND abaGelangensbestaetigungPositionen.RechnungBelId = b_rech.BelID)";
            }

            TraceLog.LogVerbose(sql);

            // Times are stripped, so both bounds compare as whole days and are inclusive against
            // Belegdatum.
            var p = new
            {
                manId = mandant.Id,
                datumVon = datumVon.Date,
                datumBis = datumBis.Date,
                kunde = kto
            };

            var result = GenericDeviceDapper.Query<GelangensbestaetigungPosItem>(mandant.MainDevice, sql, p)
                .ToList();

            return result;
        }

        /// <summary>
        /// Writes the header and takes the returned identity as Id. It stamps that Id on each line
        /// with LieferscheinBelId &gt; 0 and inserts only those lines; lines without a delivery
        /// note are neither linked nor stored. If an exception occurs before the flag is cleared,
        /// finally rolls everything back.
        /// </summary>
        public static void Insert(Renlarex.OfficeLine.Engine.Mandant man, GelangensbestaetigungItem gelangensbestaetigung)
        {
            var schonInTransaktion = false;

            try
            {
                if (!schonInTransaktion)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    schonInTransaktion = true;
                }

                // InsertStatement ends with SELECT SCOPE_IDENTITY(), so the scalar is this
                // header's new ID. It must be set before the lines are stamped.
                gelangensbestaetigung.Id = GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, InsertStatement, gelangensbestaetigung);
                
                gelangensbestaetigung.Positionen.Where(p => p.LieferscheinBelId > 0).ForEach(p => p.GelangenId = gelangensbestaetigung.Id);

                gelangensbestaetigung.Positionen.Where(p => p.LieferscheinBelId > 0).ForEach(p => InsertPos(man, p));

                if (schonInTransaktion)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                }

                // The flag is cleared after commit so that finally does not roll back a committed
                // transaction.
                schonInTransaktion = false;
            }
            catch (Exception exception)
            {
                throw exception;
            }
            finally
            {
                if (schonInTransaktion)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Inserts one line as it stands, so GelangenId must already be set, as Insert does.
        /// </summary>
        public static void InsertPos(Renlarex.OfficeLine.Engine.Mandant man, GelangensbestaetigungPosItem gelangensbestaetigungPos)
        {
            GenericDeviceDapper.Execute(man.MainDevice, InsertStatementPos, gelangensbestaetigungPos);
        }

        /// <summary>
        /// The insert SQL is generated once per type from the entity's properties, excluding ID and
        /// Timestamp. The header form appends SCOPE_IDENTITY to return the new key.
        /// </summary>
        static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new GelangensbestaetigungItem(), Table, null, "ID, Timestamp") + "; SELECT SCOPE_IDENTITY();";
        static readonly string InsertStatementPos = SqlBuilder.GetSqlInsertString(new GelangensbestaetigungPosItem(), TablePos, null, "ID, Timestamp") + ";";

        /// <summary>
        /// Returns null when this mandant has no header with that ID; otherwise it attaches the
        /// header's lines from LoadPos.
        /// </summary>
        public static GelangensbestaetigungItem Load(Renlarex.OfficeLine.Engine.Mandant mandant, int id)
        {
            string sql =
                @"SELECT * FROM abaGelangensbestaetigung with(readuncommitted) where Mandant = @Mandant and ID = @ID";

            GelangensbestaetigungItem item =
                GenericDeviceDapper.QueryFirstOrDefault<GelangensbestaetigungItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, ID = id});

            if (item == null)
                return null;

            item.Positionen = LoadPos(mandant, id);

            return item;
        }

        /// <summary>
        /// Lines are matched by GelangenId, the header ID stamped during Insert.
        /// </summary>
        private static List<GelangensbestaetigungPosItem> LoadPos(Renlarex.OfficeLine.Engine.Mandant mandant, int id)
        {
            string sql =
                @"SELECT * FROM abaGelangensbestaetigungPositionen with(readuncommitted) where Mandant = @Mandant and GelangenId = @ID";

            List<GelangensbestaetigungPosItem> pItems =
                GenericDeviceDapper.Query<GelangensbestaetigungPosItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, ID = id }).ToList();

            return pItems;
        }

        /// <summary>
        /// Sets USER_GelangenRueckerhalt on the invoice to the inverse of delete, so true clears
        /// the flag and false sets it. Returns the affected row count, which is 0 for an unknown
        /// BelID.
        /// </summary>
        public static int SetBelegRueckerhalt(Renlarex.OfficeLine.Engine.Mandant mandant, int belId, bool delete)
        {
            var sql="UPDATE KHKVKBelege SET USER_GelangenRueckerhalt = @Rueckerhalt WHERE Mandant = @Mandant AND BelID = @BelID";

            return GenericDeviceDapper.Execute(mandant.MainDevice, sql, new { Mandant = mandant.Id, BelID = belId, Rueckerhalt = !delete });
        }
    }
}
