/*
 * Reads article-specific analysis feature settings and pairs each one with its general feature
 * record. ArtikelAnalysenMerkmaleData.Get first loads the article's rows for one client, article
 * and variant. It then calls the second Get overload with the collected MerkmalIDs and attaches
 * the matching AnalysenMerkmaleItem to each row. Flag columns store true as -1 and false as 0, and
 * the bool wrapper properties translate in both directions.
 */
using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction("abaArtikelAnalysenMerkmale")]
    public class ArtikelAnalysenMerkmaleItem
    {
        /// <summary>
        /// Filled by ArtikelAnalysenMerkmaleData.Get after the query rather than read from the
        /// table; it stays null when no feature with the same MerkmalID is found.
        /// </summary>
        [SqlIgnoreProperty]
        public AnalysenMerkmaleItem AnalysenMerkmaleItem { get; set; }

        [Key]
        public short Mandant { get; set; }

        [Key]
        public string Artikelnummer { get; set; } = "";

        [Key]
        public int MerkmalID { get; set; }

        public decimal? SollwertNum { get; set; }

        public decimal? ToleranzAbsolutMinNum { get; set; }

        public decimal? ToleranzAbsolutMaxNum { get; set; }

        public string SollwertText { get; set; }

        public string ToleranzAbsolutMinText { get; set; }

        public string ToleranzAbsolutMaxText { get; set; }

        public DateTime? SollwertDate { get; set; }

        public DateTime? ToleranzAbsolutMinDate { get; set; }

        public DateTime? ToleranzAbsolutMaxDate { get; set; }

        public short? MDE { get; set; }
        /// <summary>
        /// A null MDE maps to null, -1 maps to true, and any other value, including 1, maps to
        /// false.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? MDEBool { get => MDE == null ? (bool?)null : MDE == -1; set => MDE = value == null ? null : (value == true ? (short)-1 : (short)0); }

        [Key]
        public int AuspraegungID { get; set; }

        public short? AnzeigeIndex { get; set; }

        public short Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get => Aktiv == -1; set { if (value) { Aktiv = -1; } else { Aktiv = 0; } } }

        /// <summary>
        /// Shallow copy: the clone shares the same AnalysenMerkmaleItem instance as the original.
        /// </summary>
        public ArtikelAnalysenMerkmaleItem Clone()
        {
            return (ArtikelAnalysenMerkmaleItem)this.MemberwiseClone();
        }
    }

    public class ArtikelAnalysenMerkmaleData
    {
        public static IEnumerable<ArtikelAnalysenMerkmaleItem> Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
        {
            // Only rows that are both active and enabled for MDE, each flagged -1, are returned.
            string sql = "select * from abaArtikelAnalysenMerkmale where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Aktiv = -1 and MDE = -1";
            // Dapper buffers Query results by default, so the items changed in the loop below are
            // the same objects that are returned.
            IEnumerable<ArtikelAnalysenMerkmaleItem> data = conn.Query<ArtikelAnalysenMerkmaleItem>(sql, new { manId, artikelnummer, auspraegungId}, transaction: trans);
            IEnumerable<AnalysenMerkmaleItem> analysenMerkmaleItems = Get(conn, trans, manId, data.Select(x => x.MerkmalID).ToArray());
            foreach (ArtikelAnalysenMerkmaleItem item in data)
            {
                item.AnalysenMerkmaleItem = analysenMerkmaleItems.FirstOrDefault(x => x.MerkmalID == item.MerkmalID);
            }
            return data;
        }

        public static IEnumerable<AnalysenMerkmaleItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] merkmalIds)
        {
            string sql = "select * from abaAnalysenMerkmale where Mandant = @manId and MerkmalID in @merkmalIds";
            return conn.Query<AnalysenMerkmaleItem>(sql, new { manId, merkmalIds }, transaction: trans);
        }
    }
}
