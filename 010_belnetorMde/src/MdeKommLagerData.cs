/*
 * Manages the working table abaTmpMdeKommissionierlagerFuellen. Each MdeKommLager row names an
 * article, optionally with Auspraegung and Stuecklistentyp, its source and target Lagerkennung or
 * place, and several quantities. Get loads either all rows of one ConnId or those matching an
 * MdeKommLagerShortItem. Save inserts or updates depending on ID. Delete and UpdateMemo act on a
 * single row by ID. Every call runs inside the caller's transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;


namespace belnetor.Mde
{
    /// <summary>
    /// Lookup criteria for the second Get overload. A blank HerkunftsLagerkennung or
    /// ZielLagerkennung leaves that column unfiltered.
    /// </summary>
    public class MdeKommLagerShortItem
    {
        public Int32 ConnID { get; set; }
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public Int32? AuspraegungID { get; set; }
        public Int16? Stuecklistentyp { get; set; }
        public string HerkunftsLagerkennung { get; set; }
		public string ZielLagerkennung { get; set; }
	}

    public class MdeKommLager : MdeKommLagerShortItem
    {
        public Int32 ID { get; set; }
        public Int32? HerkunftslagerplatzID { get; set; }
		public Int32? ZiellagerplatzID { get; set; }
		public decimal? MengeBasis { get; set; }
		public decimal? MengeLager { get; set; }
		public decimal? MengeBasisVK { get; set; }
		public decimal? MengeLagerVK { get; set; }
        public Guid? Guid { get; set; }
        public decimal? MengeBasisVerwendet { get; set; }

        public Int32? MdeBelegFarbeID { get; set; }
        public string MdeBelegFarbeIDHex { get; set; }
        public string Memo { get; set; }
        public bool IstManuell { get; set; }
        
        /// <summary>
        /// Shallow copy that also keeps ID. Saving the copy therefore updates the original's row
        /// unless ID is set back to 0 first.
        /// </summary>
        public MdeKommLager Clone()
        {
            return (MdeKommLager)this.MemberwiseClone();
        }

        /// <summary>
        /// Sets all five quantity fields to 0 rather than null. Keys, places, colour and memo are
        /// kept, so a following Save stores an explicit zero quantity for the same row.
        /// </summary>
        public void ResetMenge()
        {
            MengeLager = 0;
            MengeBasis = 0;
            MengeBasisVK = 0;
            MengeLagerVK = 0;
            MengeBasisVerwendet = 0;
        }

	}

	public static class MdeKommLagerData
    {
        private const string _kommLagerTempTable = "abaTmpMdeKommissionierlagerFuellen";
        private const string _clause = "ID = @ID";

        /// <summary>
        /// Returns every row of one ConnId for the Mandant, or an empty sequence. The
        /// readuncommitted hint may include rows written by uncommitted transactions.
        /// </summary>
        public static IEnumerable<MdeKommLager> Get(IDbConnection conn, IDbTransaction trans, short manId
            , Int32 connId)
        {
            var sb = @"select * from abaTmpMdeKommissionierlagerFuellen with (readuncommitted) where Mandant = @Mandant and ConnId = @connId";

            return conn.Query<MdeKommLager>(sb, new
            {
                Mandant = manId,
                connId = connId
            }, trans); ;
        }

        public static IEnumerable<MdeKommLager> Get(IDbConnection conn, IDbTransaction trans,MdeKommLagerShortItem item)
        {
            // Null-safe equality for AuspraegungId and Stuecklistentyp: plain = never matches NULL
            // in SQL, so a null criterion must explicitly match rows where the column is null.
            // Example: AuspraegungID null finds rows without Auspraegung, while 12 finds only rows
            // with 12.
            string sb = @"select * from abaTmpMdeKommissionierlagerFuellen with (readuncommitted) where Mandant = @Mandant and ConnId = @ConnID and Artikelnummer = @Artikelnummer" +
                " and (AuspraegungId = @AuspraegungID or (AuspraegungId is null and @AuspraegungID is null))" +
                " and (Stuecklistentyp = @Stuecklistentyp or (Stuecklistentyp is null and @Stuecklistentyp is null))";
			// The Lagerkennung filters are appended only when set. Their parameters are sent
			// either way and are simply unreferenced when the filter is absent.
			if (!string.IsNullOrWhiteSpace(item.HerkunftsLagerkennung))
				sb += " and HerkunftsLagerkennung = @HerkunftsLagerkennung";
			if (!string.IsNullOrWhiteSpace(item.ZielLagerkennung))
				sb += " and ZielLagerkennung = @ZielLagerkennung";

			return conn.Query<MdeKommLager>(sb, new
            {
                Mandant = item.Mandant,
                ConnID = item.ConnID,
                Artikelnummer = item.Artikelnummer,
                AuspraegungID = item.AuspraegungID,
                Stuecklistentyp = item.Stuecklistentyp,
				HerkunftsLagerkennung = item.HerkunftsLagerkennung,
				ZielLagerkennung = item.ZielLagerkennung

			}, trans); ;
        }

        /// <summary>
        /// ID 0 means the row is not stored yet, so the insert path runs. The scalar the insert
        /// returns is written to item.ID, so a later Save of the same object takes the update path.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeKommLager item)
        {
            if (item.ID != 0)
            {
                var sqlUpdate = SqlBuilder.GetSqlUpdateString<MdeKommLager>(conn, trans, _kommLagerTempTable, _clause, identityColumn:"ID", useTransaction: true);
                conn.Execute(sqlUpdate, item, trans);
            }
            else
            {
                var sqlInsert = SqlBuilder.GetSqlInsertString<MdeKommLager>(conn, trans, _kommLagerTempTable, null, identityColumn: "ID", useTransaction: true);
                item.ID = conn.ExecuteScalar<int>(sqlInsert, item, trans);
            }
        }

        /// <summary>
        /// Deleting an ID that no longer exists affects no rows and raises no error.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, Int32 id)
        {
            var sql = @"delete from abaTmpMdeKommissionierlagerFuellen where ID = @ID";

            conn.Execute(sql, new
            { ID = id }, trans);
        }

        /// <summary>
        /// Changes only Memo and leaves quantities untouched, so callers do not need a complete
        /// MdeKommLager to edit the note.
        /// </summary>
        public static void UpdateMemo(IDbConnection conn, IDbTransaction trans, Int32 id, string memo)
        {
            var sql = @"update abaTmpMdeKommissionierlagerFuellen set Memo = @memo where ID = @ID";

            conn.Execute(sql, new
            {
                ID = id,
                memo = memo
            }, trans);
        }


    }

}
