/*
 * Reads and inserts the rows that belong to one document, identified by Mandant, SessionId,
 * MachineID and MdeBelID, across seven table families. Each family has a standard, a Historie and
 * an Archiv table, and the table is chosen by TableMode. Every Get runs a Dapper select with a
 * readuncommitted hint. MdeBelegePositionenReferenzData.Get builds a tree from these reads: it
 * loads the position reference rows, then the Ch rows (which pull their analyses), the Sn rows,
 * the collis and the Pal rows (which pull their own collis), and hangs each child list on its
 * parent by matching key columns in memory. Inserts build their SQL through SqlBuilder for the
 * chosen table, and the two update methods write processing status and result numbers back to the
 * standard table only.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Mde
{
    /// <summary>
    /// Pal rows of a document. Get also attaches their colli rows from
    /// MdeBelegePositionenReferenzPalCollisData, so callers receive each Pal row with its Collies
    /// list already filled.
    /// </summary>
    public static class MdeBelegePositionenReferenzPalData
    {
        /// <summary>
        /// The three table names feed GetModeTable only. Every class below follows this pattern of
        /// one standard, one Historie and one Archiv table.
        /// </summary>
        public const string TableBelegePositionenReferenzPal = "abaMdeBelegePositionenReferenzPal";
        public const string TableBelegePositionenReferenzPalHistorie = "abaMdeHistorieBelPosRefPal";
        public const string TableBelegePositionenReferenzPalArchiv = "abaMdeArchivBelPosRefPal";

        /// <summary>
        /// Filters on all four document keys. Get binds the same four values, so a read always
        /// returns every row of one document in one table, never a single position.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId"; 

        /// <summary>
        /// Archiv and Historie map to their own tables. Every other TableMode value falls through
        /// to the default branch and gets the standard table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzPalArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzPalHistorie;
                default:
                    return TableBelegePositionenReferenzPal;
            }
        }

        public static IEnumerable<MdeBelegPositionReferenzPal> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            // Only the table name is spliced into the SQL text, and the keys go in as parameters.
            // The readuncommitted hint lets the select read rows that other transactions have not
            // yet committed, without waiting on their locks.
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            // Dapper buffers by default, so palNoCollis is a materialized list and the Collies
            // assigned in the loop below stay on the returned objects.
            var palNoCollis = conn.Query<MdeBelegPositionReferenzPal>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            // All colli rows of the document are fetched in one query from the table of the same
            // mode and matched in memory, instead of running one query per Pal row.
            var collies = MdeBelegePositionenReferenzPalCollisData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);

            foreach (var pal in palNoCollis)
            {
                // Matches on MdeBelPosPalID, MdeBelPosID and ReferenzBelPosID only. A Pal row with
                // no matching colli gets an empty list, not null. Example: Pal rows 1 and 2 and
                // five collis, three carrying MdeBelPosPalID 1, give lists of three and two when
                // the other keys agree.
                pal.Collies = collies.Where(c => c.MdeBelPosPalID == pal.MdeBelPosPalID && c.MdeBelPosID == pal.MdeBelPosID && c.ReferenzBelPosID == pal.ReferenzBelPosID).ToList();
            }

            return palNoCollis;
        }

        /// <summary>
        /// Writes only the Pal row itself. Nothing in this method touches its Collies list.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzPal item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            // Outside Archiv mode the column name AenderungsNr is passed to SqlBuilder as the
            // identity argument. For the archive table null is passed instead. The other Insert
            // methods use the same rule.
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;

            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzPal>(conn, trans, tableName, null, identity);

            // Unlike the other Insert methods, the parameters come from
            // item.GetDynamicParameters() rather than from the item object itself.
            int recordAffected = conn.Execute(sql, item.GetDynamicParameters(), transaction: trans);
        }
    }

    /// <summary>
    /// Colli rows that belong to Pal rows. This class reads them only as a flat list with no
    /// children; MdeBelegePositionenReferenzPalData.Get joins them to their Pal rows.
    /// </summary>
    public static class MdeBelegePositionenReferenzPalCollisData
    {
        public const string TableBelegePositionenReferenzPalCollis = "abaMdeBelegePositionenReferenzPalCollis";
        public const string TableBelegePositionenReferenzPalCollisHistorie = "abaMdeHistorieBelPosRefPalCol";
        public const string TableBelegePositionenReferenzPalCollisArchiv = "abaMdeArchivBelPosRefPalCollis";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzPalCollisArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzPalCollisHistorie;
                default:
                    return TableBelegePositionenReferenzPalCollis;
            }
        }

        /// <summary>
        /// Returns every colli row of the document from the mode's table. Filtering per Pal row is
        /// left to the caller.
        /// </summary>
        public static IEnumerable<MdeBelegPositionReferenzPalColli> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            var collies = conn.Query<MdeBelegPositionReferenzPalColli>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            return collies;
        }

        /// <summary>
        /// Writes one colli row, with Dapper binding the item's properties directly as parameters.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzPalColli item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzPalColli>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }
    }

    /// <summary>
    /// Analysis rows for Ch rows. MdeBelegePositionenReferenzChData.Get reads them through this
    /// class and attaches them to the Ch rows.
    /// </summary>
    public static class MdeBelegePositionenReferenzChAnalysenData
    {
        public const string TableBelegePositionenReferenzChAnalysen = "abaMdeBelegePositionenReferenzChAnalysen";
        public const string TableBelegePositionenReferenzChAnalysenHistorie = "abaMdeHistorieBelPosRefChAnalysen";
        public const string TableBelegePositionenReferenzChAnalysenArchiv = "abaMdeArchivBelPosRefChAnalysen";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzChAnalysenArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzChAnalysenHistorie;
                default:
                    return TableBelegePositionenReferenzChAnalysen;
            }
        }

        /// <summary>
        /// Flat list of all analysis rows of the document, with no filtering by position or Ch row.
        /// </summary>
        public static IEnumerable<MdeBelegPositionReferenzChAnalyse> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            var chargenAnalysen = conn.Query<MdeBelegPositionReferenzChAnalyse>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            return chargenAnalysen;
        }

        /// <summary>
        /// Writes one analysis row to the table for saveMode.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzChAnalyse item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzChAnalyse>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }
    }

    /// <summary>
    /// Sn rows of a document. They are read as a flat list and passed to
    /// MdeBelegePositionenReferenzData.Get, which assigns them and sets each row's Parent.
    /// </summary>
    public static class MdeBelegePositionenReferenzSnData
    {
        public const string TableBelegePositionenReferenzSn = "abaMdeBelegePositionenReferenzSn";
        public const string TableBelegePositionenReferenzSnHistorie = "abaMdeHistorieBelPosRefSn";
        public const string TableBelegePositionenReferenzSnArchiv = "abaMdeArchivBelPosRefSn";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzSnArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzSnHistorie;
                default:
                    return TableBelegePositionenReferenzSn;
            }
        }

        /// <summary>
        /// No children are attached and no values are changed. The rows are returned as Dapper maps
        /// them.
        /// </summary>
        public static IEnumerable<MdeBelegPositionReferenzSn> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            var snNoChAnalyses = conn.Query<MdeBelegPositionReferenzSn>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            return snNoChAnalyses;
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzSn item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzSn>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }
    }

    /// <summary>
    /// Ch rows of a document. Get returns them with their analysis rows attached and their Charge
    /// text trimmed.
    /// </summary>
    public static class MdeBelegePositionenReferenzChData
    {
        public const string TableBelegePositionenReferenzCh = "abaMdeBelegePositionenReferenzCh";
        public const string TableBelegePositionenReferenzChHistorie = "abaMdeHistorieBelPosRefCh";
        public const string TableBelegePositionenReferenzChArchiv = "abaMdeArchivBelPosRefCh";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzChArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzChHistorie;
                default:
                    return TableBelegePositionenReferenzCh;
            }
        }

        public static IEnumerable<MdeBelegPositionReferenzCh> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            // Buffered like the other reads, so the trimming and the Analysen assignment below
            // change the objects that are returned.
            var chNoChAnalyses = conn.Query<MdeBelegPositionReferenzCh>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            // Only non-blank Charge values are trimmed, which keeps Trim from being called on
            // null. Whitespace-only values are left as they are. Example: "  A12 " becomes "A12",
            // while "   " stays unchanged.
            foreach (var charge in chNoChAnalyses.Where(c => !string.IsNullOrWhiteSpace(c.Charge)))
            {
                charge.Charge = charge.Charge.Trim();
            }

            // Analyses are read once for the whole document, from the table of the same mode as
            // the Ch rows, and matched in memory below.
            var chargenAnalysen = MdeBelegePositionenReferenzChAnalysenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            foreach (var ch in chNoChAnalyses)
            {
                // Matches on four keys: MdeBelPosChID, MdeBelPosID, ReferenzBelPosID and
                // ReferenzBelPosStID. An analysis reaches only the Ch row that shares all four. No
                // Parent link is set on analyses.
                ch.Analysen = chargenAnalysen.Where(c => c.MdeBelPosChID == ch.MdeBelPosChID && c.MdeBelPosID == ch.MdeBelPosID && c.ReferenzBelPosID == ch.ReferenzBelPosID && c.ReferenzBelPosStID == ch.ReferenzBelPosStID).ToList();
            }

            return chNoChAnalyses;
        }

        /// <summary>
        /// Writes only the Ch row. Its Analysen list is not written by this method.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzCh item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzCh>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }
    }

    /// <summary>
    /// Eigenschaft rows of a document. Get returns them exactly as mapped, with no children
    /// attached and no trimming.
    /// </summary>
    public static class MdeBelegePositionenEigenschaftenData
    {
        public const string TableBelegePositionenEigenschaften = "abaMdeBelegePositionenEigenschaften";
        public const string TableBelegePositionenEigenschaftenHistorie = "abaMdeHistorieBelPosEigenschaften";
        public const string TableBelegePositionenEigenschaftenArchiv = "abaMdeArchivBelPosEigenschaften";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenEigenschaftenArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenEigenschaftenHistorie;
                default:
                    return TableBelegePositionenEigenschaften;
            }
        }

        public static IEnumerable<MdeBelegPositionEigenschaft> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            var eigenschaftenNoOptions = conn.Query<MdeBelegPositionEigenschaft>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            return eigenschaftenNoOptions;
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionEigenschaft item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionEigenschaft>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }
    }

    /// <summary>
    /// Root of the read tree. Get returns position reference rows with Chargen, Collis, Serien and
    /// Paletten filled in, and the two update methods write processing results back row by row.
    /// </summary>
    public static class MdeBelegePositionenReferenzData
    {
        public const string TableBelegePositionenReferenz = "abaMdeBelegePositionenReferenz";
        public const string TableBelegePositionenReferenzHistorie = "abaMdeHistorieBelPosRef";
        public const string TableBelegePositionenReferenzArchiv = "abaMdeArchivBelPosReferenz";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenReferenzArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenReferenzHistorie;
                default:
                    return TableBelegePositionenReferenz;
            }
        }

        /// <summary>
        /// Every child read uses the same connection, transaction, keys and mode as the parent
        /// read. Besides their own select, the Ch and Pal reads each issue a further select for
        /// their children, so a single call runs several queries.
        /// </summary>
        public static IEnumerable<MdeBelegPositionReferenz> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause}";
            var posRefsNoChs = conn.Query<MdeBelegPositionReferenz>(sql, new
            {
                Mandant = manId,
                SessionId = sessionId,
                MachineId = machineId,
                MdeBelId = mdeBelId
            }, transaction: trans);

            // Despite the variable name, these Ch rows come back from
            // MdeBelegePositionenReferenzChData.Get with their Analysen already attached and their
            // Charge values trimmed.
            var chargenNoAnalyses = MdeBelegePositionenReferenzChData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            var snen = MdeBelegePositionenReferenzSnData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            // These collis come from MdeBelegePositionenReferenzColliData, which is a different
            // class from MdeBelegePositionenReferenzPalCollisData, whose rows end up under the Pal
            // rows.
            var collis = MdeBelegePositionenReferenzColliData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            var paletten = MdeBelegePositionenReferenzPalData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);

            // Every child list is filtered on the same three keys: MdeBelPosID, ReferenzBelPosID
            // and ReferenzBelPosStID. A reference row without children gets empty lists. Example:
            // two reference rows sharing MdeBelPosID 5 but with ReferenzBelPosStID 1 and 2 each
            // receive only the Chargen carrying their own ReferenzBelPosStID.
            foreach (var posRef in posRefsNoChs)
            {
                posRef.Chargen = chargenNoAnalyses.Where(c => c.MdeBelPosID == posRef.MdeBelPosID && c.ReferenzBelPosID == posRef.ReferenzBelPosID && c.ReferenzBelPosStID == posRef.ReferenzBelPosStID).ToList();
                // Chargen, Collis and Serien get a Parent back-link to their reference row.
                // Paletten are assigned without one.
                posRef.Chargen.ForEach(c => c.Parent = posRef);
                posRef.Collis = collis.Where(c => c.MdeBelPosID == posRef.MdeBelPosID && c.ReferenzBelPosID == posRef.ReferenzBelPosID && c.ReferenzBelPosStID == posRef.ReferenzBelPosStID).ToList();
                posRef.Collis.ForEach(c => c.Parent = posRef);
                posRef.Serien = snen.Where(s => s.MdeBelPosID == posRef.MdeBelPosID && s.ReferenzBelPosID == posRef.ReferenzBelPosID && s.ReferenzBelPosStID == posRef.ReferenzBelPosStID).ToList();
                posRef.Serien.ForEach(s => s.Parent = posRef);
                posRef.Paletten = paletten.Where(p => p.MdeBelPosID == posRef.MdeBelPosID && p.ReferenzBelPosID == posRef.ReferenzBelPosID && p.ReferenzBelPosStID == posRef.ReferenzBelPosStID).ToList();
            }

            return posRefsNoChs;
        }

        /// <summary>
        /// Writes only the reference row. None of its child lists are written here.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenz item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            string identity = (saveMode != TableMode.Archiv) ? "AenderungsNr" : null;
            var sql = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenz>(conn, trans, tableName, null, identity);

            int recordAffected = conn.Execute(sql, item, transaction: trans);
        }

        /// <summary>
        /// Writes IstVerarbeitet, MengeVerarbeitet, MdeFehler and MdeWarnungen back for each given
        /// row. It always targets the standard table, whatever mode the rows were read from.
        /// </summary>
        public static void UpdateBelegStatusMengeVerarbeitet(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPositionReferenz> posRefs)
        {
            var tableName = GetModeTable(TableMode.Standard);
            // Rows are identified by the document keys plus MdeBelPosId, ReferenzBelPosId and
            // ReferenzBelPosStID, the same keys Get uses to tell positions apart.
            var sql = $"update {tableName} SET IstVerarbeitet=@IstVerarbeitet, MengeVerarbeitet=@MengeVerarbeitet "
                    + ",MdeFehler=@MdeFehler, MdeWarnungen=@MdeWarnungen "
                    + $"where {_clause} and MdeBelPosId = @MdeBelPosId " +
                    " and ReferenzBelPosId = @ReferenzBelPosId and ReferenzBelPosStID = @ReferenzBelPosStID";

            // Runs one update per item inside the caller's transaction. Every parameter, including
            // the four document keys in _clause, is bound from the item's own properties, so each
            // item must carry its Mandant, SessionId, MachineId and MdeBelId. An empty sequence
            // executes nothing.
            foreach (var item in posRefs)
            {
                conn.Execute(sql, item, transaction: trans);
            }
        }

        /// <summary>
        /// Writes BelegnummerELBELOR, BelIdELBELOR and BelPosIdELBELOR for each given row, again
        /// only in the standard table.
        /// </summary>
        public static void UpdateBelegResults(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPositionReferenz> posRefs)
        {
            var tableName = GetModeTable(TableMode.Standard);
            // Uses the same key as the status update: MdeBelPosId, ReferenzBelPosId and
            // ReferenzBelPosStID.
            var sql = $"update {tableName} SET BelegnummerELBELOR=@BelegnummerELBELOR, BelIdELBELOR=@BelIdELBELOR, BelPosIdELBELOR=@BelPosIdELBELOR "
                    + $"where {_clause} and MdeBelPosId = @MdeBelPosId " +
                    " and ReferenzBelPosId = @ReferenzBelPosId and ReferenzBelPosStID = @ReferenzBelPosStID";

            // Uses the same per-item loop as UpdateBelegStatusMengeVerarbeitet. An item whose keys
            // match no row updates zero rows, and the loop carries on without an error.
            foreach (var item in posRefs)
            {
                conn.Execute(sql, item, transaction: trans);
            }
        }
    }
}
