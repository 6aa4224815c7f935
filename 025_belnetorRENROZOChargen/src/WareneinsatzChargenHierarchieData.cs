/*
 * Builds two flattened batch hierarchies from abaWareneinsatzChargen with recursive CTEs and
 * stores every path found. The Out table follows each batch to the rows that used it; the In table
 * follows each row back to the rows that produced its input. Each Rebuild first deletes the rows
 * of the requested first-level key, then inserts. With no key it inserts for the whole Mandant
 * without deleting, so a full rebuild depends on Delete with an empty key having run first. Get
 * reads the stored KeyValueLevel paths to find the first-level keys under which a key appears.
 */
using System.Collections.Generic;
using System.Linq;
using Dapper;
using System.Data;
using System.Data.SqlClient;

namespace belnetor.RENROZO.Chargen
{
    public static class WareneinsatzChargenHierarchieData
    {
        private const string TableIn = "abaWareneinsatzChargenHierarchieIn";

        private const string TableOut = "abaWareneinsatzChargenHierarchieOut";

        /// <summary>
        /// The status picks the table. Example: a stored path "A;B;C" becomes ";A;B;C;"; key "B"
        /// and key "A;B" both match it, but key "AB" does not.
        /// </summary>
        public static IEnumerable<string> Get(IDbConnection conn, IDbTransaction trans, short manId, string keyValue, WareneinsatzStatus wareneinsatzStatus)
        {
            // The LIKE matches the key as a whole element of the ';'-separated path. A null key
            // becomes empty, which matches every row of the Mandant.
            var query = "select distinct KeyValueFirstLevel from " + GetTable(wareneinsatzStatus) + " where Mandant = @Mandant and (@KeyValue = '' or ';' + KeyValueLevel + ';' like '%;' + @KeyValue + ';%')";
            // Passing true buffers the result, so all rows are read before the method returns.
            var result = conn.Query<string>(query, new { Mandant = manId, KeyValue = keyValue ?? string.Empty }, trans, true);
            return result;
        }

        /// <summary>
        /// The anchor takes WEKeyValue as the first-level key. The recursive part then joins rows
        /// whose WE batch equals the parent's plain batch, following each batch to the rows that
        /// used it. Only parents with MitAufloesenWareneinsatz = -1 are expanded. The CHARINDEX
        /// test stops a path once a WEKeyValue is already in it, and MAXRECURSION 0 lifts SQL
        /// Server's default limit of 100 levels.
        /// </summary>
        public static void RebuildWareneinsatzOut(IDbConnection conn, IDbTransaction trans, short manId, string keyValueFirstLevel, int? timeout = null)
        {
            const WareneinsatzStatus wareneinsatzStatus = WareneinsatzStatus.Out;

            var table = GetTable(wareneinsatzStatus);
            if (!string.IsNullOrWhiteSpace(keyValueFirstLevel))
                Delete(conn, trans, manId, keyValueFirstLevel, WareneinsatzStatus.Out);

            // The varchar(4096) casts are needed because the anchor and recursive members of a CTE
            // must have matching column types. The path columns grow up to that length.
            var query = " WITH Anchor AS ( SELECT w.WareneinsatzID, w.Mandant, w.BelID, w.Artikelnummer, w.AuspraegungID, w.Charge, w.KeyValue, w.MengeFM, w.WEArtikelnummer, w.WEAuspraegungID, w.WECharge, w.WEKeyValue, w.MengeMA, w.Faktor " +
            ", w.Faktor AS FaktorToFirstLevel, CAST(w.WEKeyValue AS varchar(4096)) AS KeyValueFirstLevel, CAST(w.WEKeyValue AS varchar(4096)) AS KeyValueLevel, 0 AS [Level], CAST('000:0001' AS varchar(4096)) AS LevelIndex, w.MitAufloesenWareneinsatz " +
            "FROM dbo.abaWareneinsatzChargen AS w WITH (READUNCOMMITTED) WHERE w.Mandant = @Mandant";
            if (!string.IsNullOrEmpty(keyValueFirstLevel))
               query += " AND w.WEKeyValue = @keyValueFirstLevel"; 
            // A child with MitAufloesenWareneinsatz 0 gets Faktor 0 and leaves FaktorToFirstLevel
            // and Level unchanged. Example: parent factor 2 and child Faktor 0.5 give 1.0 and
            // Level + 1 when the flag is -1, but stay at 2 when it is 0. The LevelIndex is built
            // from the two-digit level, the last part of the parent index and the row number:
            // parent '000:0001' gives child '01:0001.0001'.
            query += "),  RECURSIVE AS ( SELECT * FROM Anchor UNION ALL  SELECT c.WareneinsatzID, c.Mandant, c.BelID, c.Artikelnummer, c.AuspraegungID, c.Charge, c.KeyValue, c.MengeFM, c.WEArtikelnummer " +
            ", c.WEAuspraegungID, c.WECharge, c.WEKeyValue, c.MengeMA " +
            ", CASE c.MitAufloesenWareneinsatz WHEN 0 THEN 0 ELSE c.Faktor END AS Faktor " +
            ", CASE c.MitAufloesenWareneinsatz   WHEN 0 THEN p.FaktorToFirstLevel ELSE p.FaktorToFirstLevel * c.Faktor END AS FaktorToFirstLevel " +
            ", p.KeyValueFirstLevel, CAST(p.KeyValueLevel + ';' + c.WEKeyValue AS varchar(4096)) AS KeyValueLevel " +
            ", CASE c.MitAufloesenWareneinsatz WHEN 0 THEN p.[Level] ELSE p.[Level] + 1 END AS [Level] " +
            ", CAST(CONCAT(RIGHT('00' + CAST(CASE c.MitAufloesenWareneinsatz WHEN 0 THEN p.[Level] ELSE p.[Level] + 1 END AS varchar(2)), 2), ':', PARSENAME(REPLACE(p.LevelIndex, ':', '.'), 1), CASE WHEN CHARINDEX(':', p.LevelIndex) > 0 THEN '' ELSE '' END, '.', RIGHT('0000' + CAST(ROW_NUMBER() OVER (PARTITION BY p.WareneinsatzID ORDER BY c.Artikelnummer, c.AuspraegungID, c.Charge, c.WEKeyValue, "+
            "        c.WareneinsatzID) AS varchar(4)), 4)) AS varchar(4096)) AS LevelIndex, c.MitAufloesenWareneinsatz " +
            "FROM dbo.abaWareneinsatzChargen AS c WITH (READUNCOMMITTED)  INNER JOIN RECURSIVE AS p ON p.Mandant = c.Mandant AND p.Artikelnummer  = c.WEArtikelnummer AND p.AuspraegungID  = c.WEAuspraegungID AND p.Charge = c.WECharge WHERE p.MitAufloesenWareneinsatz = -1  AND CHARINDEX(';' + c.WEKeyValue + ';', ';' + p.KeyValueLevel + ';') = 0) " +
            "INSERT INTO " + table + " (WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM " +
            ", WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel " +
            ", KeyValueFirstLevel, KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz) " +
            "SELECT WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM, WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel " +
            ",KeyValueFirstLevel , KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz FROM RECURSIVE " +
            "ORDER BY KeyValueFirstLevel, LevelIndex OPTION (MAXRECURSION 0);";
           
            // The keyValueFirstLevel property binds @keyValueFirstLevel and is sent even when the
            // query does not use it. A null timeout leaves Dapper's default in place.
            conn.Execute(query, new { Mandant = manId, keyValueFirstLevel }, trans, timeout);
        }


        /// <summary>
        /// This walks the opposite way. The anchor takes KeyValue as the first-level key, and each
        /// step joins rows whose plain batch equals the parent's WE batch, so it reaches the rows
        /// that produced the parent's input. The path appends c.KeyValue, and cycle and expansion
        /// rules match the Out rebuild.
        /// </summary>
        public static void RebuildWareneinsatzIn(IDbConnection conn, IDbTransaction trans, short manId, string keyValueFirstLevel, int? timeout = null)
        {
            const WareneinsatzStatus wareneinsatzStatus = WareneinsatzStatus.In;


            var table = GetTable(wareneinsatzStatus);
            if (!string.IsNullOrWhiteSpace(keyValueFirstLevel))
                Delete(conn, trans, manId, keyValueFirstLevel, WareneinsatzStatus.In);

            // The anchor index is '000.' plus a four-digit number per KeyValue. Each step appends
            // '.' and another number, so '000.0002' becomes '000.0002.0001' and grows by five
            // characters per level.
            var query = " WITH Wareneinsatz AS ( SELECT w.WareneinsatzID, w.Mandant, w.BelID, w.Artikelnummer, w.AuspraegungID, w.Charge, w.KeyValue, w.MengeFM, w.WEArtikelnummer, w.WEAuspraegungID, w.WECharge, w.WEKeyValue, w.MengeMA " +
             ", w.Faktor, w.Faktor AS FaktorToFirstLevel, CAST(w.KeyValue AS varchar(4096)) AS KeyValueFirstLevel, CAST(w.KeyValue AS varchar(4096)) AS KeyValueLevel, 0 AS [Level], CAST(CONCAT('000.', RIGHT('0000' + CONVERT(varchar(4), ROW_NUMBER() OVER (PARTITION BY w.KeyValue ORDER BY w.WareneinsatzID)), 4)) AS varchar(4096)) AS LevelIndex, w.MitAufloesenWareneinsatz  " +
             "FROM dbo.abaWareneinsatzChargen AS w WITH (READUNCOMMITTED) WHERE w.Mandant = @Mandant";

            if (!string.IsNullOrWhiteSpace(keyValueFirstLevel))
                query += " AND w.KeyValue = @keyValueFirstLevel";

            query += " ), RECURSIVE AS ( SELECT * FROM Wareneinsatz UNION ALL SELECT c.WareneinsatzID, c.Mandant, c.BelID, c.Artikelnummer, c.AuspraegungID, c.Charge, c.KeyValue, c.MengeFM " +
            ",c.WEArtikelnummer, c.WEAuspraegungID, c.WECharge, c.WEKeyValue, c.MengeMA " +
            ", CASE c.MitAufloesenWareneinsatz WHEN 0 THEN 0 ELSE c.Faktor END AS Faktor " +
            ", CASE c.MitAufloesenWareneinsatz WHEN 0 THEN p.FaktorToFirstLevel ELSE p.FaktorToFirstLevel * c.Faktor END AS FaktorToFirstLevel " +
            ", p.KeyValueFirstLevel, CAST(CONCAT(p.KeyValueLevel, ';', c.KeyValue) AS varchar(4096)) AS KeyValueLevel " +
            "	, CASE c.MitAufloesenWareneinsatz WHEN 0 THEN p.[Level] ELSE p.[Level] + 1 END AS [Level] " +
            "	, CAST(CONCAT(p.LevelIndex, '.', RIGHT('0000' + CONVERT(varchar(4), ROW_NUMBER() OVER (PARTITION BY c.KeyValue ORDER BY c.WareneinsatzID)), 4)) AS varchar(4096)) AS LevelIndex " +
            ", c.MitAufloesenWareneinsatz " +
            "FROM dbo.abaWareneinsatzChargen AS c WITH (READUNCOMMITTED) " +
            "INNER JOIN RECURSIVE AS p ON p.Mandant = c.Mandant AND p.WEArtikelnummer = c.Artikelnummer AND p.WEAuspraegungID = c.AuspraegungID AND p.WECharge = c.Charge " +
            "WHERE p.MitAufloesenWareneinsatz = -1 AND CHARINDEX(CONCAT(';', c.KeyValue, ';'), CONCAT(';', p.KeyValueLevel, ';')) = 0 ) " +
            "INSERT INTO " + table + " (WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM " +
            ", WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel " +
            ", KeyValueFirstLevel, KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz) " +
            "SELECT WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM " +
            ",WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel " +
            ",KeyValueFirstLevel, KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz FROM RECURSIVE OPTION (MAXRECURSION 0);";

            conn.Execute(query, new { Mandant = manId, keyValueFirstLevel }, trans, timeout);
        }


        /// <summary>
        /// An empty or null key deletes every row of the Mandant in the chosen table. The Rebuild
        /// methods call this without a timeout.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, string keyValueFirstLevel, WareneinsatzStatus wareneinsatzStatus, int? timeout = null)
        {
            var query = "delete from " + GetTable(wareneinsatzStatus) + " where Mandant = @Mandant";
            if (!string.IsNullOrEmpty(keyValueFirstLevel))
                query += " and KeyValueFirstLevel = @keyValueFirstLevel";
            conn.Execute(query, new { Mandant = manId, keyValueFirstLevel }, trans, timeout);
        }


        /// <summary>
        /// Any status other than In maps to the Out table.
        /// </summary>
        private static string GetTable(WareneinsatzStatus wareneinsatzStatus)
        {
            return wareneinsatzStatus == WareneinsatzStatus.In ? TableIn : TableOut;
        }
    }
}
