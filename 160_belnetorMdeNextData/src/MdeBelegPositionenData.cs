/*
 * Loads the positions of one MDE document, keyed by tenant, session, machine and document ID, and
 * returns them as a tree. Get runs one joined query in the order GetSortierung picks. It then
 * fetches load carriers and references once for the whole document and hands each position its own
 * rows by MdeBelPosID. DistributeArtikeln attaches article records and BuildHierarchie nests
 * sub-positions, so callers get only top-level positions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
    public static class MdeBelegPositionenData
    {
        public const string TableBelegePositionen = "abaMdeBelegePositionen";
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        private static void DistributeArtikeln(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<MdeBelegPosition> positions)
        {
            // An empty list returns before any article lookup is made.
            if (!positions.Any())
            {
                return;
            }

            // One lookup serves all non-blank article numbers, and each position then takes its
            // match case-insensitively, so "ab-1" finds article "AB-1". A null or empty number
            // leaves ArtikelItem untouched.
            var articles = ArtikelData.Get(conn, trans, manId, positions.Where(a => !string.IsNullOrWhiteSpace(a.Artikelnummer)).Select(p => p.Artikelnummer).ToArray());
            foreach (var pos in positions)
            {
                if (!string.IsNullOrEmpty(pos.Artikelnummer))
                {
                    pos.ArtikelItem = articles.FirstOrDefault(a => a.Artikelnummer.ToLower() == pos.Artikelnummer.ToLower());
                }
            }
        }

        private static IEnumerable<MdeBelegPosition> BuildHierarchie(IEnumerable<MdeBelegPosition> positionen)
        {
            foreach (var pos in positionen)
            {
                // Children are the rows whose MdeBelPosStID equals this row's MdeBelPosID: with
                // rows 10 (StID 0), 11 and 12 (StID 10), rows 11 and 12 become children of 10.
                pos.SubPositionen = positionen.Where(p => p.MdeBelPosStID == pos.MdeBelPosID).OrderBy(r => r.MdeBelPosID).ThenBy(r => r.MdeBelPosStID).ToList();
            }

            // Only roots, whose StID is null or zero, are returned, and children stay reachable
            // through SubPositionen. A row whose StID matches no row ends up in neither.
            return positionen.Where(p => p.MdeBelPosStID.GetValueOrDefault() == 0);
        }

        public static IEnumerable<MdeBelegPosition> Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string mdeBelegkennzeichen)
        {
            // isnull(..., 0) joins a missing place ID against place 0. The two Lagerplaetze
            // aliases supply short names for the storage place and the origin place.
            var sql = "select p.*, avt.AuspraegungText, lpL.Kurzbezeichnung as KurzbezeichnungLagerplatz, lpH.Kurzbezeichnung as KurzbezeichnungHerkunftsLPKennung " +
                       "from abaMdeBelegePositionen p with (readuncommitted) " +
                       " left join ELBELORArtikel a with (readuncommitted) on p.Mandant = a.Mandant and p.Artikelnummer = a.Artikelnummer " +
                       " left join ELBELORArtikelVarianten av with (readuncommitted) on p.Mandant = av.Mandant and p.Artikelnummer = av.Artikelnummer and p.AuspraegungID = av.AuspraegungID" +
                       " left join ELBELORVariantenAnzeigeTexte avt with (readuncommitted) on p.Mandant = avt.Mandant and p.AuspraegungID = avt.AuspraegungID " +
                       " left join ELBELORLagerplaetze lpL with (readuncommitted) on lpL.Mandant = p.Mandant and lpL.PlatzID = isnull(p.LagerplatzID, 0) " +
                       " left join ELBELORLagerplaetze lpH with (readuncommitted) on lpH.Mandant = p.Mandant and lpH.PlatzID = isnull(p.HerkunftsLPKennung, 0) " +
                       " where p.Mandant = @Mandant and p.SessionID = @SessionID and p.MachineID = @MachineID and p.MdeBelID = @MdeBelID " +
                       "order by " + GetSortierung(conn, trans, manId, mdeBelegkennzeichen);

            // For the VSql engine the T-SQL table hint is dropped and isnull becomes ifnull.
            if (conn.DBEngine() == DatabaseEngine.VSql)
            {
                sql = sql.Replace("isnull(", "ifnull(");
                sql = sql.Replace("with (readuncommitted)", "");
            }
            var ret = conn.QueryWithUserFields<MdeBelegPosition>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            // Each child table is read once for the whole document and then split per position
            // below.
            var ladungstraeger = MdeBelegePositionenLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
            var referenzen = MdeBelegePositionenReferenzData.Get(conn, trans, manId, sessionId, machineId, mdeBelId);
            foreach (var mdePos in ret)
            {
                mdePos.Ladungstraeger = ladungstraeger.Where(r => mdePos.MdeBelPosID == r.MdeBelPosID).ToList();
                mdePos.Ladungstraeger.ForEach(r => r.Parent = mdePos);

                mdePos.Referenzen = referenzen.Where(r => mdePos.MdeBelPosID == r.MdeBelPosID).OrderBy(r => r.ReferenzBelPosID).ThenBy(r => r.ReferenzBelPosStID).ToList();
                mdePos.Referenzen.ForEach(r => r.Parent = mdePos);
            }

            DistributeArtikeln(conn, trans, manId, ret);
            return BuildHierarchie(ret);
        }

        private static string GetSortierung(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen)
        {
            // Reads setting 10101 as the sort order. Mandant desc prefers a tenant row over the
            // Mandant 0 row, and Bereich desc chooses between '*' and a matching area within one
            // Mandant.
            var sql = $"select top 1 e.Wert from abaEigenschaften e with (readuncommitted)" +
                      $" where e.Mandant in (0, {manId}) and e.Eigenschaft = 10101 " +
                      $" and (e.Bereich = '*' or e.Bereich like @Bereich) order by e.Mandant desc, e.Bereich desc";
            if (conn.DBEngine() == DatabaseEngine.VSql)
            {
                sql = sql.Replace("select top 1", "select");
                sql = sql.Replace("isnull(", "ifnull(");
                sql = sql.Replace("with (readuncommitted)", "");

                sql += " limit 1";
            }
            var positionenSortierung = conn.QueryFirstOrDefault<string>(sql, new { Bereich = $"%{mdeBelegkennzeichen}%" }, trans);
            // Stored columns are separated by ';', which is turned into ','. For example
            // "p.Posindex;p.MdeBelPosID" gives "p.Posindex,p.MdeBelPosID". A blank or missing
            // value falls back to the default order.
            return !string.IsNullOrWhiteSpace(positionenSortierung) ? positionenSortierung.Replace(";", ",") : "p.Posindex, p.MdeBelPosID, p.MdeBelPosStID";
        }

        internal static void UpdateBearbeitet(IDbConnection conn, IDbTransaction trans, MdeBelegPosition mdePos)
        {
            // Changes only BearbeitetVon of the one row with this position's keys and MdeBelPosID,
            // all bound from mdePos.
            var sql = $"update abaMdeBelegePositionen set BearbeitetVon = @BearbeitetVon where {_clause} and MdeBelPosID = @MdeBelPosID";
            conn.Execute(sql, mdePos, trans);
        }
    }
}
