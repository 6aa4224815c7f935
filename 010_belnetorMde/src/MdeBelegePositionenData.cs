/*
 * Reads and writes document positions in one of three tables chosen by TableMode. Get runs four
 * queries for one document: positions, references, properties and load carriers. It attaches the
 * children to each position by MdeBelPosID and returns only the top-level positions, with
 * sub-positions nested under them. Insert writes a single row, and the two update methods write
 * back processed quantities or error texts, one statement per position, always in the standard
 * table. A further query finds the positions of a referenced target document that are locked by
 * another user.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
    public static class MdeBelegePositionenData
    {
        public const string TableBelegePositionen = "abaMdeBelegePositionen";
        public const string TableBelegePositionenHistorie = "abaMdeHistorieBelPos";
        public const string TableBelegePositionenArchiv = "abaMdeArchivBelPos";

        /// <summary>
        /// The four keys that identify one document; the update statements add MdeBelPosID to reach
        /// a single position.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        /// <summary>
        /// Any mode other than Archiv or Historie maps to the standard table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegePositionenArchiv;
                case TableMode.Historie:
                    return TableBelegePositionenHistorie;
                default:
                    return TableBelegePositionen;
            }
        }

        /// <summary>
        /// Each position gets as sub-positions every row whose MdeBelPosStID equals its id. The
        /// result keeps only rows with null or 0 parent id, so nested rows are reached only through
        /// SubPositionen. The returned sequence is filtered lazily when it is enumerated.
        /// </summary>
        private static IEnumerable<MdeBelegPosition> BuildHierarchie(IEnumerable<MdeBelegPosition> positionen)
        {
            foreach (MdeBelegPosition pos in positionen)
            {
                pos.SubPositionen = positionen.Where(p => p.MdeBelPosStID == pos.MdeBelPosID).OrderBy(r => r.MdeBelPosID).ThenBy(r => r.MdeBelPosStID).ToList();
            }

            return positionen.Where(p => (p.MdeBelPosStID ?? 0) == 0);
        }

        public static IEnumerable<MdeBelegPosition> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            // The read-uncommitted hint also returns rows of transactions that are not yet
            // committed. The ordering gives the sort order of the top-level result.
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where {_clause} order by MdeBelPosID, MdeBelPosStID";
            IEnumerable<MdeBelegPosition> positionen = conn.QueryWithUserFields<MdeBelegPosition>(sql, new { Mandant = manId, SessionID = sessionId, MachineId = machineId, MdeBelId = mdeBelId }, trans);
            IEnumerable<MdeBelegPositionReferenz> referenzen = MdeBelegePositionenReferenzData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            IEnumerable<MdeBelegPositionEigenschaft> eigenschaften = MdeBelegePositionenEigenschaftenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);
            IEnumerable<MdeBelegPositionLadungstraeger> ladungstraeger = MdeBelegePositionenLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mode);

            foreach(MdeBelegPosition p in positionen)
            {
                // Children are matched only by MdeBelPosID because all four queries are limited to
                // the same document.
                p.Ladungstraegers = ladungstraeger.Where(e => p.MdeBelPosID == e.MdeBelPosID).ToList();
                // A non-empty single carrier value in the position's own Ladungstraeger column is
                // merged into the carrier list.
                AddLadungstraeger(p, p.Ladungstraeger);

                p.Eigenschaften = eigenschaften.Where(e => p.MdeBelPosID == e.MdeBelPosID).ToList();
                p.Referenzen = referenzen.Where(r => p.MdeBelPosID == r.MdeBelPosID).OrderBy(r => r.ReferenzBelPosID).ThenBy(r => r.ReferenzBelPosStID).ToList();
                // References are linked back to their position, as AddReferenz does for new ones.
                p.Referenzen.ForEach(r => r.Parent = p);
            }

            return BuildHierarchie(positionen);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPosition item, TableMode saveMode)
        {
            string tableName = GetModeTable(saveMode);
            // The archive table is written without a change-number column; the other tables pass
            // AenderungsNr as that column.
            string aenderungsIndexColumn = (saveMode == TableMode.Archiv) ? null : "AenderungsNr";
            string sql = SqlBuilder.GetSqlInsertString<MdeBelegPosition>(conn, trans, tableName, null, aenderungsIndexColumn);
            conn.Execute(sql, item.GetDynamicParameters(), trans);
        }

        public static IEnumerable<int> GetMdeBelegePositionenBearbeitetSollbeleg(IDbConnection conn, IDbTransaction trans, short manId, MdeBeleg mdeBeleg)
        {
            // Returns ids of positions in the document this one refers to, limited to target
            // documents (IstSollbeleg = -1). A position is returned only when it is locked
            // (non-zero SperrStatus) and InBearbeitung names someone other than this document's
            // recorder. A null InBearbeitung is replaced by the recorder and so is left out.
            string sql = $@"select mp.MdeBelPosId from { GetModeTable(TableMode.Standard) } mp with (readuncommitted) 
                            inner join { MdeBelegeData.GetModeTable(TableMode.Standard) } m with (readuncommitted) on m.Mandant = mp.Mandant and m.SessionId = mp.SessionId and m.MachineId = mp.MachineId and m.MdeBelId = mp.MdeBelId
                            where m.Mandant = @manId and m.MdeBelegkennzeichen = @MdeBelegkennzeichen AND m.ReferenzTyp = @ReferenzTyp and m.MachineId = @ReferenzMachineId 
                            and m.SessionId = @ReferenzSessionId and m.MdeBelId = @ReferenzMdeBelId and m.IstSollbeleg = -1 and isnull(mp.SperrStatus, 0) != 0 and isnull(mp.InBearbeitung, @MdeErfasser) != @MdeErfasser";
            // The key values are passed as interpolated strings, so each goes in as its ToString
            // text and a null becomes an empty string. The company key comes from manId, not from
            // the document.
            return conn.Query<int>(sql, new
            {
                manId,
                mdeBeleg.ReferenzSessionId,
                mdeBeleg.ReferenzMdeBelId,
                MdeBelegkennzeichen = $"{mdeBeleg.MdeBelegkennzeichen}",
                ReferenzTyp = $"{mdeBeleg.ReferenzTyp}",
                ReferenzMachineId = $"{mdeBeleg.ReferenzMachineId}",
                MdeErfasser = $"{mdeBeleg.MdeErfasser}"
            }, trans);
        }

        public static void UpdateVerarbeitet(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPosition> positionen)
        {
            // Dapper binds the named parameters to the position's properties of the same name; an
            // empty list runs no statement.
            string sql = $"update { GetModeTable(TableMode.Standard) } set MengeVerarbeitet=@MengeVerarbeitet, BearbeitetVon=@BearbeitetVon  where {_clause} and MdeBelPosID = @MdeBelPosID";

            foreach (MdeBelegPosition position in positionen)
            {
                conn.Execute(sql, position, trans);
            }
        }

        public static void UpdateError(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPosition> positionen)
        {
            string sql = $"update { GetModeTable(TableMode.Standard) } set MdeFehler=@MdeFehler, MdeWarnungen=@MdeWarnungen where {_clause} and MdeBelPosID = @MdeBelPosID";

            foreach (MdeBelegPosition position in positionen)
            {
                conn.Execute(sql, position, trans);
            }
        }

        /// <summary>
        /// Counts occurrences of a carrier name on a position, ignoring case. A blank name is
        /// skipped. An unknown name is first added as a main carrier with count 0, and the matching
        /// entry is then raised by one. Example: an entry "PAL-1" with count 2 and input "pal-1"
        /// gives 3, while a new name ends up at 1.
        /// </summary>
        private static void AddLadungstraeger(MdeBelegPosition p, string lt)
        {
            if (string.IsNullOrWhiteSpace(lt))
                return;

            if (!p.Ladungstraegers.Exists(b => b.Ladungstraeger.ToLower() == lt.ToLower()))
            {
                p.Ladungstraegers.Add(new MdeBelegPositionLadungstraeger()
                {
                    AenderungsNr = p.AenderungsNr,
                    Mandant = p.Mandant,
                    MachineID = p.MachineID,
                    MdeBelID = p.MdeBelID,
                    SessionID = p.SessionID,
                    MdeBelPosID = p.MdeBelPosID,
                    Ladungstraeger = lt,
                    Typ = LadungstraegerTyp.Ladungstraeger,
                    IstHauptLadungstraeger = true,
                    Anzahl = 0
                });
            }

            p.Ladungstraegers.Find(b => b.Ladungstraeger.ToLower() == lt.ToLower()).Anzahl += 1;
        }
    }
}
